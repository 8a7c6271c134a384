<%@ Page Language="C#" %>
<%@ Register TagPrefix="cc1" Namespace="ZENVORIA.Controls" Assembly="ZENVORIA.Controls" %>
<script runat="server">
	// An example of the controls that the other pages do not use.
	protected string FenderKey = ZENVORIA.Encryptor.Encrypt("102|Builder|Fender").Replace("+", "_").Replace("/", "!");

	ZENVORIA.DataStruct.BaseTitle Row(RepeaterItem item) { return (ZENVORIA.DataStruct.BaseTitle)item.DataItem; }

	void Page_Load(object sender, EventArgs e)
	{
		// The last page can be short: the rows not filled are left out.
		Rpt_Guitar.DataSource = Array.FindAll(Pager.GetBaseTitle(), t => t.ID != null);
		Rpt_Guitar.DataBind();
		if (!IsPostBack)
		{
			Chk_Company.BindListBySQL("select SponsorComID as ID, SponsorCom as txt from Base_SponsorCom");
			Rdo_Company.BindListBySQL("select SponsorComID as ID, SponsorCom as txt from Base_SponsorCom");
		}
	}
</script>
<!DOCTYPE html>
<html>
<head>
	<meta charset="utf-8" /><title>控件示例</title>
	<script type="text/javascript" src="js/UniteDropDownList.js"></script>
</head>
<body>
	<form id="Form1" method="post" runat="server">
		<h3>ZENVORIAPageByURL</h3>
		<p><a href="Example.aspx">全部吉他</a> <a id="FenderLink" href="Example.aspx?key=<%= FenderKey %>">只看 Fender</a></p>
		<table border="1">
			<asp:Repeater id="Rpt_Guitar" runat="server">
				<ItemTemplate><tr><td><%# Row(Container).ID %></td><td><%# Row(Container).URL %></td><td><%# Row(Container).Title %></td><td><%# Row(Container).AddedDate %></td></tr></ItemTemplate>
			</asp:Repeater>
		</table>
		<cc1:ZENVORIAPageByURL id="Pager" runat="server" TableName="Shop_GuitarInfo" OrderColumn="GuitarID" PageSize="2"
			ShowColumns="GuitarID, SerialNumber, Model, Builder, InventoryID, Type, TopWood" />
		<h3>UniteDropDownList</h3>
		<cc1:UniteDropDownList id="Lst_Sponsor" runat="server" IsAddItemForList2="--请选择--"
			ListBindSQL="select SponsorComKindID as id, SponsorComKind as txt from Base_SponsorComKind select SponsorComKindID as pid, SponsorComID as id, SponsorCom as txt from Base_SponsorCom" />
		<h3>ZENVORIACheckBoxList, ZENVORIARadioButtonList</h3>
		<cc1:ZENVORIACheckBoxList id="Chk_Company" runat="server" RepeatDirection="Horizontal" />
		<cc1:ZENVORIARadioButtonList id="Rdo_Company" runat="server" RepeatDirection="Horizontal" />
		<asp:Button id="Btn_Post" runat="server" Text="提交" />
	</form>
</body>
</html>
