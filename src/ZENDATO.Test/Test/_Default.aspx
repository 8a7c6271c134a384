<%@ Page language="c#" Codebehind="_Default.aspx.cs" AutoEventWireup="false" Inherits="ZENDATO.Test.Test._Default" EnableEventValidation="false" %>
<%@ Register TagPrefix="cc1" Namespace="ZENVORIA.Controls" Assembly="ZENVORIA.Controls" %>
<!DOCTYPE html>
<html>
<head>
	<meta charset="utf-8" /><title>联动下拉列表</title>
	<script type="text/javascript" src="../js/ZENVORIAUniteList.js"></script>
</head>
<body>
	<form id="Form1" method="post" runat="server">
		<p><cc1:ZENVORIAUniteList id="Lst_Test" runat="server" /></p>
		<p><asp:Button id="Btn_Get" runat="server" Text="取值" /> 值 <asp:TextBox id="Txt_Value" runat="server" /> 文本 <asp:TextBox id="Txt_Text" runat="server" /></p>
		<p>值 <asp:TextBox id="Txt_ValueSet" runat="server" /> <asp:Button id="Btn_Set" runat="server" Text="设置" /> <asp:TextBox id="Txt_TextSet" runat="server" /></p>
		<p><asp:TextBox id="Txt1" runat="server" /> × 0.0234 / 4 × 0.95 <asp:Button id="Button2" runat="server" Text="计算" /> <asp:TextBox id="Txt2" runat="server" /></p>
	</form>
</body>
</html>
