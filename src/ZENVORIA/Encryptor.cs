/*
 * Turns a string into Base64 DES ciphertext and back, using UTF-8 text and the same fixed key and
 * IV in both directions, so Decrypt can only recover text that Encrypt produced with those same
 * bytes.
 */
using System;
using System.IO;
using System.Security.Cryptography;

namespace ZENVORIA
{
	public class Encryptor
	{

		public static string Encrypt(string sourceData)
		{
			// The IV and key must each stay 8 bytes, the DES block and key size. Changing them in
			// only one of the two methods makes earlier ciphertext undecryptable.
			byte[] iV = new byte[] {0x01, 0x02, 0x03, 0x04, 0x05, 0x06, 0x07, 0x08};
			//rgbKey用于对称算法的密钥，注意长度为64位不能更改
			byte[] rgbKey = new byte[] {0x01, 0x02, 0x03, 0x04, 0x05, 0x06, 0x07, 0x08};
			try
			{
				//把字符串放到byte数组中
				byte[] byteArray = System.Text.Encoding.UTF8.GetBytes( sourceData );
				//输入流
				MemoryStream ms = new MemoryStream();
				
				DESCryptoServiceProvider des = new DESCryptoServiceProvider();

				CryptoStream cs = new CryptoStream( ms, des.CreateEncryptor( rgbKey, iV ), CryptoStreamMode.Write );

				cs.Write( byteArray, 0, byteArray.Length );

				// FlushFinalBlock writes the padded last block; without it the output would lack
				// its final bytes. For example, 5 bytes of UTF-8 pad to 8 bytes of ciphertext,
				// which gives 12 Base64 characters.
				cs.FlushFinalBlock();

				//定义字节数组，用来存储加密后的字符
				byte[] data = ms.ToArray();

				return Convert.ToBase64String(data,0,(int)ms.Length);
			}
				//捕获异常
			catch( Exception ex )
			{
				// Any failure reaches the caller as the same exception object.
				throw(ex);
			}

		}

		/// <summary>
		/// 解密
		/// </summary>
		public static string Decrypt(string sourceData)
		{
			//初始化IV参数，IV参数不能更改
			byte[] iV = new byte[] {0x01, 0x02, 0x03, 0x04, 0x05, 0x06, 0x07, 0x08};
			//rgbKey用于对称算法的密钥，注意长度为64位不能更改
			byte[] rgbKey = new byte[] {0x01, 0x02, 0x03, 0x04, 0x05, 0x06, 0x07, 0x08};
			try
			{

				// Input that is not valid Base64 fails here with a FormatException, before any
				// decryption.
				byte[] byteArray = Convert.FromBase64String(sourceData);

				MemoryStream ms = new MemoryStream( byteArray, 0, byteArray.Length );

				DESCryptoServiceProvider des = new DESCryptoServiceProvider();

				CryptoStream cs = new CryptoStream( ms, des.CreateDecryptor( rgbKey, iV ), CryptoStreamMode.Read );

				StreamReader sr = new StreamReader( cs );

				// ReadToEnd pulls the decrypted bytes through the CryptoStream and decodes them,
				// which is how the UTF-8 text from Encrypt comes back as a string.
				return sr.ReadToEnd();
			}
				//捕获异常
			catch( Exception ex )
			{
				throw(ex);
			}
		}

	}



}
