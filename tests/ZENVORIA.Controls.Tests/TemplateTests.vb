Imports System.Web.UI
Imports System.Web.UI.WebControls
Imports Xunit
Imports ZENVORIA.Controls.ZENVORIA.Controls.ITemplate

Public Class TemplateTests

    <Fact>
    Public Sub AddLinkButtonTemplate_AddsThePageLink()
        ' A RepeaterItem is a naming container, so FindControl can reach the children the template
        ' adds by their IDs.
        Dim container As New RepeaterItem(0, ListItemType.Item)
        Call New AddLinkButtonTemplate().InstantiateIn(container)
        Dim link As LinkButton = CType(container.FindControl("linkBtnID"), LinkButton)
        Assert.Equal("color_5", link.CssClass)
    End Sub

    <Fact>
    Public Sub TemplateLabel_AddsTheCellsOfARow()
        Dim container As New RepeaterItem(0, ListItemType.Item)
        Call New TemplateLabel().InstantiateIn(container)
        Assert.IsType(Of ZENVORIATextBox)(container.FindControl("txt"))
        Assert.NotNull(container.FindControl("lbl1"))
        ' By default the first cell literal fixes a width of 170.
        Assert.Contains("width=""170""", CType(container.FindControl("TD1"), LiteralControl).Text)
        ' The TR literal closes the current row and opens the next.
        Assert.Equal("</tr><tr>", CType(container.FindControl("TR"), LiteralControl).Text)

        container = New RepeaterItem(0, ListItemType.Item)
        ' ColumnsState "search" is expected to drop the width from the first cell.
        Call New TemplateLabel With {.ColumnsState = "search"}.InstantiateIn(container)
        Assert.DoesNotContain("width", CType(container.FindControl("TD1"), LiteralControl).Text)
    End Sub

    <Fact>
    Public Sub TemplateSaveBottun_AddsSaveAndCancel()
        Dim container As New RepeaterItem(0, ListItemType.Item)
        Call New TemplateSaveBottun().InstantiateIn(container)
        ' The save and cancel buttons are expected to carry these captions.
        Assert.Equal("保存", CType(container.FindControl("btn_save"), Button).Text)
        Assert.Equal("取消", CType(container.FindControl("btn_cancel"), Button).Text)
    End Sub

    <Fact>
    Public Sub TemplateTDLinkBtuuon_ShowsTheRadioCellForKindOne()
        Dim container As New RepeaterItem(0, ListItemType.Item)
        Call New TemplateTDLinkBtuuon().InstantiateIn(container)
        ' The second child is the cell literal. With the default kind, the cell is centred and
        ' visible and holds the rdo control.
        Assert.Equal("<td align=""center"" >", CType(container.Controls(1), LiteralControl).Text)
        Assert.NotNull(container.FindControl("rdo"))

        container = New RepeaterItem(0, ListItemType.Item)
        ' BtuuonKind "2" is expected to hide that cell with display:none.
        Call New TemplateTDLinkBtuuon With {.BtuuonKind = "2"}.InstantiateIn(container)
        Assert.Contains("display:none", CType(container.Controls(1), LiteralControl).Text)
    End Sub
End Class
