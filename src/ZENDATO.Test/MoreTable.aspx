<%@ Page language="c#" Codebehind="MoreTable.aspx.cs" AutoEventWireup="false" Inherits="ZENDATO.Test.MoreTable" %>
<%@ Register TagPrefix="uc1" TagName="BaseForm" Src="UC/BaseForm.ascx" %>
<!DOCTYPE html>
<html>
<head><meta charset="utf-8" /><title>新闻</title></head>
<body>
	<form id="Form1" method="post" runat="server">
		<uc1:BaseForm id="myForm" runat="server" TableName="News" FieldID="NewsID" />
	</form>
</body>
</html>
