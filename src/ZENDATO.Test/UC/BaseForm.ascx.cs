/*
 * Reusable edit form that lists the field rows of one table, read from V_Sys_TableInfo by
 * TableName, and saves the values typed into each row. The host page sets TableName and FieldID
 * and calls BindDataGrid. The save button then inserts or updates according to the Kind and DataID
 * query-string values.
 */
using System;
using System.Web.UI;
using System.Web.UI.WebControls;

using ZENVORIA;

namespace ZENDATO.Test.UC
{
	/// <summary>
	///		BaseForm 的摘要说明。
	/// </summary>
	public class BaseForm : System.Web.UI.UserControl
	{
		DataAccessLayer dal = new DataAccessLayer();
		protected string Kind = "1";
		protected string DataID = "";

		private string _TableName = "";
		private string _FieldID = "";

		protected System.Web.UI.WebControls.Button Btn_Save;
		public System.Web.UI.WebControls.DataGrid DG;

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

		public string TableName
		{
			set { _TableName = value; }
			get { return _TableName; }
		}

		public string FieldID
		{
			set { _FieldID = value; }
			get { return _FieldID; }
		}

		private void Page_Load(object sender, System.EventArgs e)
		{
			Kind = Request.QueryString["Kind"] ?? Kind;
			DataID = Request.QueryString["DataID"] ?? DataID;
		}

		/// <summary>
		/// 绑定数据到表格中
		/// </summary>
		public void BindDataGrid()
		{
			// Row 0 of the result is bound but hidden, and Btn_Save_Click skips it as well.
			DG.DataSource = dal.RunSqlDataTable("select * from V_Sys_TableInfo where TableName='" + (_TableName + "").Replace("'", "''") + "'");
			DG.DataBind();

			DG.Items[0].Visible = false;
		}

		#region 保存的方法

		private void Btn_Save_Click(object sender, System.EventArgs e)
		{
			// The arrays hold one slot per row after the first. With 5 grid items, i runs from -1
			// to 3, so row 0 is skipped and rows 1 to 4 fill slots 0 to 3. Each slot gets the
			// field name from cell 0 and the text of the Txt box in cell 2.
			string[] Field = new String[DG.Items.Count - 1];
			string[] Value = new String[DG.Items.Count - 1];

			int i = -1;
			foreach (DataGridItem Itm in DG.Items)
			{
				if (i != -1)
				{
					Field[i] = Itm.Cells[0].Text;
					Value[i] = ((ZENVORIA.Controls.ZENVORIATextBox)Itm.Cells[2].FindControl("Txt")).TextTrimNone;
				}
				i++;
			}

			switch (Kind)
			{
				case "1":
					dal.InsertDataStr(_TableName, Field, Value);
					break;
				case "2":
					// FieldID names the key column matched against DataID.
					dal.UpdateData(_TableName, Field, Value, _FieldID + " = '" + (DataID + "").Replace("'", "''") + "'");
					break;
				default:
					break;
			}


			if (dal.ErrorMsg.Length > 2)
				Functions.PageRegisterAlert(this.Page, "保存数据的时候出现意外情况，请与管理员联系！");
			else
				Functions.PageRegisterAlert(this.Page, "保存成功！");
		}
		#endregion
	}
}
