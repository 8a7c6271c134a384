/*
 * A browser for a local SQL Server, using the login typed into Txt_SA and Txt_PWD and an optional
 * instance name in Txt_SL. Btn_Open lists the databases from master's sysdatabases into Lst_DB,
 * picking one lists its user tables into DL, and a command from DL pages the chosen table into DG
 * through the Page1 pager. The page instance and both data access objects are new on each request,
 * so Page_Load sets the connection again on every postback. Page_Load runs before the click and
 * command handlers, which rely on that connection.
 */
using System;
using System.Web;
using System.Web.SessionState;
using System.Web.UI;
using System.Web.UI.WebControls;
using System.Web.UI.HtmlControls;

namespace ZENDATO.Test.zh
{
	/// <summary>
	/// _Default 的摘要说明。
	/// </summary>
	public class _Default : System.Web.UI.Page
	{
		/// <summary>
		/// dal holds the database picked in Lst_DB, while dal_DB only reads the database list from
		/// master, so listing never changes dal's connection.
		/// </summary>
		ZENVORIA.DataAccessLayer dal=new ZENVORIA.DataAccessLayer();
		ZENVORIA.DataAccessLayer dal_DB=new ZENVORIA.DataAccessLayer();

		protected ZENVORIA.Controls.ZENVORIATextBox Txt_SA;

		protected ZENVORIA.Controls.ZENVORIATextBox Txt_PWD;

		protected System.Web.UI.WebControls.Button Btn_Open;

		protected ZENVORIA.Controls.ZENVORIADropDownList Lst_DB;

		protected System.Web.UI.WebControls.DataList DL;

		protected ZENVORIA.Controls.ZENVORIAPage Page1;

		protected ZENVORIA.Controls.ZENVORIATextBox Txt_SL;

		protected System.Web.UI.WebControls.DataGrid DG;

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
			this.Btn_Open.Click += new System.EventHandler(this.Btn_Open_Click);
			this.Lst_DB.SelectedIndexChanged += new System.EventHandler(this.Lst_DB_SelectedIndexChanged);
			this.DL.ItemCommand += new System.Web.UI.WebControls.DataListCommandEventHandler(this.DataList1_ItemCommand);
			this.Load += new System.EventHandler(this.Page_Load);

		}
		#endregion

		private void Page_Load(object sender, System.EventArgs e)
		{
			Response.Cache.SetNoStore();

			Page1.PubShowDataObject = DG;

			// With one item or none in Lst_DB, neither Page1 nor dal gets a connection string on
			// this postback.
			if (IsPostBack && Lst_DB.Items.Count>1)
			{
				string conn=GetConnString(Lst_DB.SelectedItem.Text);
				Page1.PubConnString = conn;
				dal.cnString = conn;
			}
			
		}

		private void Btn_Open_Click(object sender, System.EventArgs e)
		{
			dal_DB.cnString=GetConnString("master");

			Lst_DB.DataSource = dal_DB.RunSqlDataTable("select dbid as id,[name] as txt from sysdatabases ");
			Lst_DB.DataBind();

		}
		private void Lst_DB_SelectedIndexChanged(object sender, System.EventArgs e)
		{
			dal.cnString=GetConnString(Lst_DB.SelectedItem.Text);

			string sql="SELECT id, [name], xtype FROM dbo.sysobjects WHERE (xtype = 'u') AND (name <> N'dtproperties') order by [name]";
			DL.DataSource = dal.RunSqlDataTable(sql);
			DL.DataBind();
		}
		private string GetConnString(string DbName)
		{
			// An empty Txt_SL gives the default local instance "."; "SQLEXPRESS" gives
			// ".\SQLEXPRESS". A SQL login is used with user and password as typed, and the builder
			// quotes values that contain separators.
			string source="";
			
			if (Txt_SL.TextTrimNone.Length==0)
				source=".";
			else
				source=".\\" + Txt_SL.TextTrimNone;
			
			System.Data.SqlClient.SqlConnectionStringBuilder builder = new System.Data.SqlClient.SqlConnectionStringBuilder();
			builder.DataSource = source;
			builder.InitialCatalog = DbName;
			builder.PersistSecurityInfo = false;
			builder.UserID = Txt_SA.TextTrimNone;
			builder.Password = Txt_PWD.TextTrimNone;
			return builder.ConnectionString;
		}

		private void DataList1_ItemCommand(object source, System.Web.UI.WebControls.DataListCommandEventArgs e)
		{
			string TableName=e.CommandArgument.ToString();
			
			// TOP 1 ordered by colorder picks the table's first column. Quotes in the name are
			// doubled so that they stay inside the string literal.
			string sql = "SELECT  top 1 tbl.name AS TableName, tbl.xtype AS TableType, " +
				" col.name AS FieldName, tt.name AS FieldType, col.length AS FieldLength " +
				" FROM dbo.syscolumns col INNER JOIN dbo.sysobjects tbl ON col.id = tbl.id " +
				" INNER JOIN dbo.systypes tt ON col.xtype = tt.xtype" +
				" WHERE (tbl.name = '" + TableName.Replace("'", "''") + "') order by col.colorder ";
			
			string[] KeyField=dal.RunSqlStrings(sql);
			if (dal.ErrorMsg.Length>2)
				Response.Write(dal.ErrorMsg);
			else if (KeyField!=null)
			{
				//分页
				
				Page1.SqlTableNames = TableName;
				Page1.SqlColumns = "*";
				// Index 2 lines up with FieldName, the third column selected above, so the table's
				// first column becomes the sort key for 10 rows per page in descending order.
				Page1.SqlOrderColumn = KeyField[2];
				Page1.SqlOrderColumnKind = "string";
				Page1.SqlPageSize = 10;
				Page1.IsOrderDesc = true;
				
				Page1.CreateQuery();
				Page1.BindFirstPage();
			}
		}




	}
}
