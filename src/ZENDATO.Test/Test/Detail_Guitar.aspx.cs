/*
 * Adds, edits or shows one Shop_GuitarInfo record, chosen by the Kind and DataID query-string
 * values: 1 inserts, 2 loads the row and updates it, and 3 loads it read-only. Page_Load fills the
 * InventoryID list and then ShowData copies one row into the controls. Btn_Save_Click runs
 * SaveData, which validates, checks for a duplicate SerialNumber and writes. All of this goes
 * through the one shared dal, which the Unload handler disposes.
 */
using System;
using System.ComponentModel;
using System.Data;
using System.Web;
using System.Web.SessionState;
using System.Web.UI;
using System.Web.UI.WebControls;
using System.Web.UI.HtmlControls;

namespace ZENDATO.Test.Test
{
	/// <summary>
	/// Detail_Guitar 的摘要说明。
	/// </summary>
	public class Detail_Guitar : System.Web.UI.Page
	{
		/// <summary>
		/// One data access object per page instance; every query and write uses it, and
		/// Detail_Guitar_Unload disposes it at the end of the request.
		/// </summary>
		ZENVORIA.DataAccessLayer dal = new ZENVORIA.DataAccessLayer();

		protected string Kind = "";
		protected string DataID = "";


		#region 控件定义

		protected ZENVORIA.Controls.ZENVORIATextBox Txt_SerialNumber;

		protected ZENVORIA.Controls.ZENVORIATextBox Txt_Builder;

		protected ZENVORIA.Controls.ZENVORIATextBox Txt_Model;

		protected ZENVORIA.Controls.ZENVORIATextBox Txt_Type;

		protected ZENVORIA.Controls.ZENVORIATextBox Txt_BackWood;

		protected ZENVORIA.Controls.ZENVORIATextBox Txt_TopWood;

		protected ZENVORIA.Controls.ZENVORIADropDownList Lst_InventoryID;
		protected System.Web.UI.WebControls.Button Btn_Save;

		#endregion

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
			this.Btn_Save.Click += new System.EventHandler(this.Btn_Save_Click);
			this.Unload += new System.EventHandler(this.Detail_Guitar_Unload);
			this.Load += new System.EventHandler(this.Page_Load);
		}
		#endregion

		private void Detail_Guitar_Unload(object sender, System.EventArgs e)
		{
			dal.Dispose();
		}

		#region 页面加载

		private void Page_Load(object sender, System.EventArgs e)
		{
			// Read on every request, postbacks included, because SaveData needs Kind and DataID
			// and these fields are not kept between requests; a missing parameter leaves the empty
			// default, which matches none of the branches.
			Kind = Request.QueryString["Kind"] ?? Kind;
			DataID = Request.QueryString["DataID"] ?? DataID;
			// The client function myCheck can cancel the save postback by returning false.
			Btn_Save.Attributes.Add("onclick", "return myCheck();");
			if (!IsPostBack)
			{
				// The list is bound before ShowData so that SetSelectedByValue can find the stored
				// InventoryID among its items.
				BindList();
				if (Kind == "2")
				{
					ShowData();
				}
				else if (Kind == "3")
				{
					ShowData();
					SetControlReadOnly();
				}
			}
		}

		//绑定选项
		private void BindList()
		{
			#region 选项

			string str = "";

			str += " select InventoryID as id , InventoryID as txt from InventoryID"; 
			#endregion
			
			System.Data.DataSet DataSet1 = dal.RunSqlDataSet(str);

			Lst_InventoryID.DataSource = DataSet1.Tables[0];
			Lst_InventoryID.DataBind();			
		}

		//设置控制为只读
		private void SetControlReadOnly()
		{
			Txt_SerialNumber.ReadOnly=true;
			Lst_InventoryID.Enabled=false;
			Txt_Builder.ReadOnly=true;
			Txt_Model.ReadOnly=true;
			Txt_Type.ReadOnly=true;
			Txt_BackWood.ReadOnly=true;
			Txt_TopWood.ReadOnly=true;
		}
		#endregion

		#region 显示数据
		private void ShowData()
		{
			string sql;
			string[] DataRecord;

			// Single quotes in DataID are doubled so the value stays inside the quoted literal,
			// e.g. 5'1 becomes 5''1.
			sql = "select SerialNumber, InventoryID, Builder, Model, Type, BackWood, TopWood  from Shop_GuitarInfo where GuitarID = '" + (DataID + "").Replace("'", "''") + "'";

			DataRecord = dal.RunSqlStrings(sql);

			// Null means no row was found, and the controls then stay empty; otherwise the array
			// follows the select column order.
			if (DataRecord != null)
			{
				Txt_SerialNumber.Text = DataRecord[0];
				Lst_InventoryID.SetSelectedByValue(DataRecord[1]);
				Txt_Builder.Text = DataRecord[2];
				Txt_Model.Text = DataRecord[3];
				Txt_Type.Text = DataRecord[4];
				Txt_BackWood.Text = DataRecord[5];
				Txt_TopWood.Text = DataRecord[6];
			}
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
			string[] FieldName = new String[] {"SerialNumber", "InventoryID", "Builder", "Model", "Type", "BackWood", "TopWood"};
			string[] FieldValue = new String[7];
			FieldValue[0] = Txt_SerialNumber.TextTrimNone;
			FieldValue[1] = Lst_InventoryID.SelectedValue;
			FieldValue[2] = Txt_Builder.TextTrimNone;
			FieldValue[3] = Txt_Model.TextTrimNone;
			FieldValue[4] = Txt_Type.TextTrimNone;
			FieldValue[5] = Txt_BackWood.TextTrimNone;
			FieldValue[6] = Txt_TopWood.TextTrimNone;
			#endregion
			
			// A blank SerialNumber or a selected InventoryID of "1" stops the save with an alert
			// before any query runs.
			if (FieldValue[0].Length == 0)
			{
				ZENVORIA.Functions.PageRegisterAlert(this.Page, "姓名不能为空！");
				return false;
			}
			else if (FieldValue[1]=="1")
			{
				ZENVORIA.Functions.PageRegisterAlert(this.Page, "请选择部门！");
				return false;
			}

			else
			{
				string sql = "";

				if (Kind == "1")
				{
					// Insert is refused if any row already has this SerialNumber.
					sql = "select top 1 1 from Shop_GuitarInfo where SerialNumber ='" + FieldValue[0].Replace("'", "''") + "'";
					if (dal.RunSqlExists(sql))
					{
						ZENVORIA.Functions.PageRegisterAlert(this.Page, "已经有这个名称的......了，请......！");
						return false;
					}

					dal.InsertDataStr("Shop_GuitarInfo", FieldName, FieldValue);
				}
				else if (Kind == "2")
				{
					// The edit check excludes the record's own GuitarID, so keeping an unchanged
					// SerialNumber is allowed.
					sql = "select top 1 1 from Shop_GuitarInfo where SerialNumber ='" + FieldValue[0].Replace("'", "''") + "'  and GuitarID <> '" + (DataID + "").Replace("'", "''") + "'";
					if (dal.RunSqlExists(sql))
					{
						ZENVORIA.Functions.PageRegisterAlert(this.Page, "已经有这个名称的......了，请......！");
						return false;
					}

					dal.UpdateData("Shop_GuitarInfo", FieldName, FieldValue, " GuitarID='" + (DataID + "").Replace("'", "''") + "'");
				}

				// Kind values other than 1 and 2 write nothing yet still reach this check; an
				// ErrorMsg longer than two characters counts as a failed save.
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
		}

		#endregion
	}
}
