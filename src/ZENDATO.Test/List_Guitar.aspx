<%@ Page language="c#" Codebehind="List_Guitar.aspx.cs" AutoEventWireup="false" Inherits="ZENDATO.Test.List_Guitar" %>
<!DOCTYPE html>
<html>
<head><meta charset="utf-8" /><title>吉他列表</title></head>
<body>
	<form id="Form1" method="post" runat="server">
		<p><a href="Test/Detail_Guitar.aspx?Kind=1">添加吉他</a></p>
		<asp:DataGrid id="DG" runat="server" AutoGenerateColumns="True">
			<Columns>
				<asp:HyperLinkColumn Text="查看" DataNavigateUrlField="GuitarID" DataNavigateUrlFormatString="Test/Detail_Guitar.aspx?Kind=3&amp;DataID={0}" />
				<asp:HyperLinkColumn Text="编辑" DataNavigateUrlField="GuitarID" DataNavigateUrlFormatString="Test/Detail_Guitar.aspx?Kind=2&amp;DataID={0}" />
			</Columns>
		</asp:DataGrid>
	</form>
</body>
</html>
