/*
 * Lists every row of Shop_GuitarInfo in the DG grid, newest GuitarID first, and loads it through
 * the data access layer on the first request only.
 */
using System;
using System.Data;
using System.Web;
using System.Web.SessionState;
using System.Web.UI;
using System.Web.UI.WebControls;
using System.Web.UI.HtmlControls;

namespace ZENDATO.Test
{
	/// <summary>
	///		List_Guitar 的摘要说明。
	/// </summary>
	public class List_Guitar : System.Web.UI.Page
	{
		#region 控件定义

		//数据表格
		protected System.Web.UI.WebControls.DataGrid DG;

		#endregion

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

		#region 页面加载

		private void Page_Load(object sender, System.EventArgs e)
		{
			// Marks the response as not storable, so the browser and proxies keep no copy of the
			// list.
			Response.Cache.SetNoStore();

			// Postbacks skip the query and let the grid rebuild its rows from view state.
			if (!IsPostBack)
			{
				BindData();
			}
		}

		#endregion

		#region 绑定数据

		private void BindData()
		{
			ZENVORIA.DataAccessLayer dal=new ZENVORIA.DataAccessLayer();
			string sql = "select * from Shop_GuitarInfo order by GuitarID desc ";

			System.Data.DataTable dt = dal.RunSqlDataTable(sql);
			DG.DataSource = dt;
			DG.DataBind();
		}
		#endregion
	}
}
