/*
 * Hosts the BaseForm user control. On the first request it fills the control's grid from that
 * control's table metadata, then relabels the second cell of grid rows 1 to 4.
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
	///		MoreTable 的摘要说明。
	/// </summary>
	public class MoreTable : System.Web.UI.Page
	{
		protected ZENDATO.Test.UC.BaseForm myForm;


		private void Page_Load(object sender, System.EventArgs e)
		{
			Response.Cache.SetNoStore();

			if (!IsPostBack)
			{
				// Binding must come first because the grid rows only exist after it; the
				// relabelling needs at least five rows or the indexer throws.
				myForm.BindDataGrid();

				(myForm.DG.Items[1].Cells[1]).Text = "分类";
				(myForm.DG.Items[2].Cells[1]).Text = "内容";
				(myForm.DG.Items[3].Cells[1]).Text = "标题";
				(myForm.DG.Items[4].Cells[1]).Text = "编辑";
			}
		}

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
			this.Load += new System.EventHandler(this.Page_Load);
		}
		#endregion
	}
}
