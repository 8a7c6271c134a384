/*
 * Saves a News record from the title, kind, author and content controls: Kind 1 from the query
 * string inserts, and Kind 2 updates the row whose NewsID equals DataID. On success the page runs
 * the client function myReturn.
 */
using System;
using System.Web;
using System.Web.SessionState;
using System.Web.UI;
using System.Web.UI.WebControls;
using System.Web.UI.HtmlControls;

namespace ZENDATO.Test
{
	/// <summary>
	///		form 的摘要说明。
	/// </summary>
	public class form : System.Web.UI.Page
	{
		ZENVORIA.DataAccessLayer dal = new ZENVORIA.DataAccessLayer();
		protected string Kind = "";
		protected string DataID = "";

		protected ZENVORIA.Controls.ZENVORIATextBox Txt_Title;

		protected ZENVORIA.Controls.ZENVORIADropDownList Lst_Kind;

		protected ZENVORIA.Controls.ZENVORIATextBox Txt_Auther;

		protected ZENVORIA.Controls.ZENVORIATextBox Txt_Content;

		protected System.Web.UI.WebControls.Button Btn_Save;

		#region Web 窗体设计器生成的代码

		protected override void OnInit(EventArgs e)
		{
			//
			// CODEGEN: 该调用是 ASP.NET Web 窗体设计器所必需的。
			//
			InitializeComponent();
			base.OnInit(e);
		}
		
		/// <summary>
		/// 设计器支持所需的方法 - 不要使用代码编辑器修改
		/// 此方法的内容。
		/// </summary>
		private void InitializeComponent()
		{    
			this.Btn_Save.Click += new System.EventHandler(this.Btn_Save_Click);
			this.Load += new System.EventHandler(this.Page_Load);

		}
		#endregion

		#region 页面加载

		private void Page_Load(object sender, System.EventArgs e)
		{
			// Read on every request, since the save postback needs them; without parameters both
			// stay empty and the save writes nothing.
			Kind = Request.QueryString["Kind"] ?? Kind;
			DataID = Request.QueryString["DataID"] ?? DataID;
			Response.Cache.SetNoStore();

			// Returning false from myCheck in the browser cancels the postback, so the server
			// handler does not run.
			Btn_Save.Attributes.Add("onclick", "return myCheck();");
		}

		#endregion

		#region 保存数据
		private void Btn_Save_Click(object sender, System.EventArgs e)
		{
			if (SaveData())
				ZENVORIA.Functions.PageRegisterJavascript(this.Page, "myReturn()");
		}

		private bool SaveData()
		{
			#region 数据准备
			string[] FieldName = new String[]{"Title","Kind","Auther","Content"};
			string[] FieldValue = new String[4];
			FieldValue[0] = Txt_Title.TextTrimNone;
			FieldValue[1] = Lst_Kind.SelectedValue;
			FieldValue[2] = Txt_Auther.TextTrimNone;
			FieldValue[3] = Txt_Content.TextTrimNone;

			#endregion

			// The control values go straight to the write; any Kind besides 1 and 2 skips it, and
			// only the ErrorMsg check runs.
			switch (Kind)
			{
				case "1":
					dal.InsertDataStr("News", FieldName, FieldValue);
					break;
				case "2":
					dal.UpdateData("News", FieldName, FieldValue, " NewsID='" + (DataID + "").Replace("'", "''") + "'");
					break;
				default:
					break;
			}

			// An ErrorMsg longer than two characters is taken as failure and keeps myReturn from
			// running.
			if (dal.ErrorMsg.Length > 2)
			{
				ZENVORIA.Functions.PageRegisterAlert(this.Page, "保存数据的时候出现意外情况，请与管理员联系！");
				return false;
			}
			else
			{
				ZENVORIA.Functions.PageRegisterAlert(this.Page, "保存成功！");
				return true;
			}
		}

		#endregion	
	}
}
