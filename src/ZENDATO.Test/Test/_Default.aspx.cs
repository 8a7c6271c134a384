/*
 * A test page for the ZENVORIAUniteList control Lst_Test. The control gets its binding SQL on the
 * first request and has ShowList called on every request. Two buttons copy its selected value and
 * text into text boxes or push a typed value into it, and a third button computes a figure from
 * Txt1 into Txt2. InitializeComponent runs in OnInit before base.OnInit, so all handlers,
 * Page_Load included, are attached before Load fires.
 */
using System;
using System.Web;
using System.Web.SessionState;
using System.Web.UI;
using System.Web.UI.WebControls;
using System.Web.UI.HtmlControls;

using ZENVORIA;

namespace ZENDATO.Test.Test
{
	/// <summary>
	/// _Default 的摘要说明。
	/// </summary>
	public class _Default : System.Web.UI.Page
	{
		protected System.Web.UI.WebControls.Button Button2;
		protected System.Web.UI.WebControls.TextBox Txt1;
		protected System.Web.UI.WebControls.TextBox Txt2;

		protected System.Web.UI.WebControls.Button Btn_Get;
		protected System.Web.UI.WebControls.TextBox Txt_Value;
		protected System.Web.UI.WebControls.TextBox Txt_Text;

		protected System.Web.UI.WebControls.TextBox Txt_ValueSet;
		protected System.Web.UI.WebControls.Button Btn_Set;
		protected System.Web.UI.WebControls.TextBox Txt_TextSet;

		protected ZENVORIA.Controls.ZENVORIAUniteList Lst_Test;

		#region Web 窗体设计器生成的代码
		override protected void OnInit(EventArgs e)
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
			this.Btn_Get.Click += new System.EventHandler(this.Btn_Get_Click);
			this.Button2.Click += new System.EventHandler(this.Button2_Click);
			this.Btn_Set.Click += new System.EventHandler(this.Btn_Set_Click);
			this.Load += new System.EventHandler(this.Page_Load);

		}
		#endregion

		private void Page_Load(object sender, System.EventArgs e)
		{
			// SetNoStore sends Cache-Control: no-store, so the browser keeps no copy of the page.
			Response.Cache.SetNoStore();

			if (!IsPostBack)
			{
				// Both SELECTs go in one string joined only by a space: the first yields id and
				// txt, the second pid, id and txt.
				Lst_Test.ListBindSQL = "select SponsorComKindID as id,SponsorComKind as txt from Base_SponsorComKind  " +
					"select SponsorComKindID as pid ,SponsorComID as id,SponsorCom as txt from Base_SponsorCom  ";
			}

			Lst_Test.ShowList();
		}

		private void Btn_Get_Click(object sender, System.EventArgs e)
		{
			Txt_Value.Text = Lst_Test.ListSelectedValue;
			Txt_Text.Text = Lst_Test.ListSelectedText;
		}
		private void Btn_Set_Click(object sender, System.EventArgs e)
		{
			Lst_Test.ListSelectedValue = Txt_ValueSet.Text;
			Lst_Test.SetListValue();
		}

		private void Button2_Click(object sender, System.EventArgs e)
		{
			int a;

			// Only integer input counts. "100" gives 100 * 0.0234 = 2.34, then / 4 = 0.585, then *
			// 0.95 ≈ 0.55575, written in the current culture. "1.5" or an empty box clears Txt2.
			Txt2.Text = int.TryParse(Txt1.Text, out a) ? (a * 0.0234 / 4.0 * 0.95).ToString() : "";
		}
	}
}
