<%@ Page language="c#" Codebehind="_Default.aspx.cs" AutoEventWireup="false" Inherits="ZENDATO.Test.zh._Default" %>
<%@ Register TagPrefix="cc1" Namespace="ZENVORIA.Controls" Assembly="ZENVORIA.Controls" %>
<script runat="server">
	// The password box keeps what was typed: every postback builds the connection string from it again.
	protected override void OnPreRender(EventArgs e) { base.OnPreRender(e); Txt_PWD.Attributes["value"] = Txt_PWD.Text; }
</script>
<!DOCTYPE html>
<html>
<head><meta charset="utf-8" /><title>数据库浏览</title></head>
<body>
	<form id="Form1" method="post" runat="server">
		<p>实例 <cc1:ZENVORIATextBox id="Txt_SL" runat="server" /> 用户 <cc1:ZENVORIATextBox id="Txt_SA" runat="server" />
			密码 <cc1:ZENVORIATextBox id="Txt_PWD" runat="server" TextMode="Password" />
			<asp:Button id="Btn_Open" runat="server" Text="打开" /></p>
		<p>数据库 <cc1:ZENVORIADropDownList id="Lst_DB" runat="server" AutoPostBack="True" /></p>
		<asp:DataList id="DL" runat="server" RepeatColumns="6">
			<ItemTemplate><asp:LinkButton runat="server" CommandArgument='<%# DataBinder.Eval(Container.DataItem, "name") %>' Text='<%# DataBinder.Eval(Container.DataItem, "name") %>' /></ItemTemplate>
		</asp:DataList>
		<asp:DataGrid id="DG" runat="server" />
		<cc1:ZENVORIAPage id="Page1" runat="server" />
	</form>
</body>
</html>
