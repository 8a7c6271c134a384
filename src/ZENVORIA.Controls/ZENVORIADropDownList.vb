Imports System.Web.UI
Imports System.Web.UI.WebControls

<ToolboxData("<{0}:ZENVORIADropDownList runat=server></{0}:ZENVORIADropDownList>")> _
Public Class ZENVORIADropDownList
    Inherits DropDownList

    Protected Overrides Sub OnInit(ByVal e As System.EventArgs)
        MyBase.OnInit(e)
        ' Runs after the base initialization, so every instance is tied to the id and txt columns
        ' before any DataBind issued later in the page lifecycle.
        myInit()
    End Sub

    '绑定的数据要有 id 和 txt 两列
    Public Sub myInit()
        Me.DataValueField = "id"
        Me.DataTextField = "txt"
    End Sub

    '按Value选择
    Public Sub SetSelectedByValue(ByVal listValue As String)
        ' Clearing first keeps at most one item selected; when no item has this value, the list
        ' ends with nothing selected rather than the previous choice.
        Me.ClearSelection()
        Dim item As ListItem = Me.Items.FindByValue(listValue)
        If item IsNot Nothing Then item.Selected = True
    End Sub

    '按Text选择
    Public Sub SetSelectedByText(ByVal listText As String)
        Me.ClearSelection()
        Dim item As ListItem = Me.Items.FindByText(listText)
        If item IsNot Nothing Then item.Selected = True
    End Sub

End Class
