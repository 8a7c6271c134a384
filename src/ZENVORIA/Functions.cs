/*
 * Small page helpers: an integer check, truncation of long text, and alerts or scripts that run
 * once the browser page has loaded.
 */
using System;
using System.Web;
using System.Web.UI;

namespace ZENVORIA
{
	/// <summary>
	/// 常用函数
	/// </summary>
	public class Functions
	{
		/// <summary>
		/// 判断是否为整数
		/// </summary>
		public static bool IsInt(string value)
		{
			int number;
			return int.TryParse(value, out number);
		}

		/// <summary>
		/// 截取字符串，超过count个字符时加上...
		/// </summary>
		public static string strCal(string text, int count)
		{
			// "abcdef" with count 3 gives "abc..."; text at or under count comes back unchanged.
			if (text.Length <= count)
				return text;
			return text.Substring(0, count) + "...";
		}

		/// <summary>
		/// 页面加载后弹出提示
		/// </summary>
		public static void PageRegisterAlert(Page page, string message)
		{
			PageRegisterJavascript(page, "alert('" + HttpUtility.JavaScriptStringEncode(message) + "');");
		}

		/// <summary>
		/// 页面加载后运行脚本
		/// </summary>
		public static void PageRegisterJavascript(Page page, string script)
		{
			// The script doubles as its registration key, so the same script is added once per
			// page. The existing window.onload is wrapped and still runs first.
			page.ClientScript.RegisterStartupScript(typeof(Functions), script, "window.onload=(function(f){return function(){if(f)f();" + script + ";};})(window.onload);", true);
		}
	}
}
