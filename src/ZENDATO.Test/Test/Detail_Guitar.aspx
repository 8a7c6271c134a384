<%@ Page language="c#" Codebehind="Detail_Guitar.aspx.cs" AutoEventWireup="false" Inherits="ZENDATO.Test.Test.Detail_Guitar" %>
<%@ Register TagPrefix="cc1" Namespace="ZENVORIA.Controls" Assembly="ZENVORIA.Controls" %>
<!DOCTYPE html>
<html>
<head>
	<meta charset="utf-8" /><title>吉他</title>
	<script type="text/javascript" src="../js/form.js"></script>
	<script type="text/javascript">function myReturn() { location.href = '../List_Guitar.aspx'; }</script>
</head>
<body>
	<form id="Form1" method="post" runat="server">
		<table>
			<tr><td>序列号</td><td><cc1:ZENVORIATextBox id="Txt_SerialNumber" runat="server" /></td></tr>
			<tr><td>库存号</td><td><cc1:ZENVORIADropDownList id="Lst_InventoryID" runat="server" /></td></tr>
			<tr><td>制造商</td><td><cc1:ZENVORIATextBox id="Txt_Builder" runat="server" /></td></tr>
			<tr><td>型号</td><td><cc1:ZENVORIATextBox id="Txt_Model" runat="server" /></td></tr>
			<tr><td>类型</td><td><cc1:ZENVORIATextBox id="Txt_Type" runat="server" /></td></tr>
			<tr><td>背板木材</td><td><cc1:ZENVORIATextBox id="Txt_BackWood" runat="server" /></td></tr>
			<tr><td>面板木材</td><td><cc1:ZENVORIATextBox id="Txt_TopWood" runat="server" /></td></tr>
		</table>
		<asp:Button id="Btn_Save" runat="server" Text="保存" /> <a href="../List_Guitar.aspx">返回列表</a>
	</form>
</body>
</html>
