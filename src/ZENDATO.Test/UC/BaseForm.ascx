<%@ Control Language="c#" AutoEventWireup="false" Codebehind="BaseForm.ascx.cs" Inherits="ZENDATO.Test.UC.BaseForm" %>
<%@ Register TagPrefix="cc1" Namespace="ZENVORIA.Controls" Assembly="ZENVORIA.Controls" %>
<asp:DataGrid id="DG" runat="server" AutoGenerateColumns="False" ShowHeader="False">
	<Columns>
		<asp:BoundColumn DataField="FieldName" ItemStyle-ForeColor="Gray" />
		<asp:TemplateColumn />
		<asp:TemplateColumn>
			<ItemTemplate><cc1:ZENVORIATextBox id="Txt" runat="server" /></ItemTemplate>
		</asp:TemplateColumn>
	</Columns>
</asp:DataGrid>
<asp:Button id="Btn_Save" runat="server" Text="保存" />
