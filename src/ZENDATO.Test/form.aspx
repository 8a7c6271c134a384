<%@ Page language="c#" Codebehind="form.aspx.cs" AutoEventWireup="false" Inherits="ZENDATO.Test.form" %>
<%@ Register TagPrefix="cc1" Namespace="ZENVORIA.Controls" Assembly="ZENVORIA.Controls" %>
<!DOCTYPE html>
<html>
<head>
	<meta charset="utf-8" /><title>新闻</title>
	<script type="text/javascript" src="js/form.js"></script>
	<script type="text/javascript">function myReturn() { location.href = 'form.aspx?Kind=1'; }</script>
</head>
<body>
	<form id="Form1" method="post" runat="server">
		<table>
			<tr><td>标题</td><td><cc1:ZENVORIATextBox id="Txt_Title" runat="server" /></td></tr>
			<tr><td>分类</td><td>
				<cc1:ZENVORIADropDownList id="Lst_Kind" runat="server">
					<asp:ListItem Value="新闻">新闻</asp:ListItem>
					<asp:ListItem Value="公告">公告</asp:ListItem>
					<asp:ListItem Value="技术">技术</asp:ListItem>
				</cc1:ZENVORIADropDownList></td></tr>
			<tr><td>编辑</td><td><cc1:ZENVORIATextBox id="Txt_Auther" runat="server" /></td></tr>
			<tr><td>内容</td><td><cc1:ZENVORIATextBox id="Txt_Content" runat="server" TextMode="MultiLine" Rows="8" Columns="60" /></td></tr>
		</table>
		<asp:Button id="Btn_Save" runat="server" Text="保存" />
	</form>
</body>
</html>
