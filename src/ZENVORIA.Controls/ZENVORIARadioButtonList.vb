' Wraps the standard radio button list with fixed styling and fixed binding field names. It adds
' helpers that fill the items from SQL text, a stored procedure, number ranges, tilde-delimited
' strings or arrays, and helpers that select items by value or text. The binding helpers depend on
' the field names set in OnInit, so bound tables need columns named ID and txt. The selection
' helpers first clear the current selection and then match against items already in the list, so
' they must run after the list is filled.
Imports System.ComponentModel
Imports System.Web.UI
Imports System.Web.UI.WebControls
<DefaultProperty("Text"), ToolboxData("<{0}:ZENVORIARadioButtonList runat=server></{0}:ZENVORIARadioButtonList>")> _
Public Class ZENVORIARadioButtonList
    Inherits System.Web.UI.WebControls.RadioButtonList

    ''' <summary>
    ''' Markup properties are applied before Init, so the class, font size and field names set here
    ''' replace any given in markup.
    ''' </summary>
    Protected Overrides Sub OnInit(ByVal e As System.EventArgs)
        MyBase.OnInit(e)
        Me.CssClass = "chk"
        Me.DataValueField = "ID"
        Me.DataTextField = "txt"
        Me.Font.Size = FontUnit.Point(9)
    End Sub

    Public Sub SetSelectedByValue(ByVal listValues As String)
        Me.SelectedIndex = -1
        ' Boolean strings are mapped to 1 and 0, so a stored True selects the item whose value is
        ' 1.
        If listValues = "True" Then listValues = "1"
        If listValues = "False" Then listValues = "0"

        Dim item As System.Web.UI.WebControls.ListItem
        ' Takes a comma list, e.g. "2,5" marks the items valued 2 and 5. Matching is exact and
        ' case-sensitive, and unlisted items stay cleared by the reset above.
        Dim value() As String = listValues.Split(",")
        Dim k As Integer = 0
        For Each item In Me.Items
            For k = 0 To value.Length - 1
                If item.Value.Equals(value(k)) Then
                    item.Selected = True
                End If
            Next
        Next
    End Sub

    Public Sub SetSelectedByText(ByVal listTexts As String)
        Me.SelectedIndex = -1

        Dim item As System.Web.UI.WebControls.ListItem
        Dim value() As String = listTexts.Split(",")
        Dim k As Integer = 0
        For Each item In Me.Items
            For k = 0 To value.Length - 1
                ' Same matching as SetSelectedByValue but against item text, with no True/False
                ' mapping.
                If item.Text.Equals(value(k)) Then
                    item.Selected = True
                End If
            Next
        Next
    End Sub

    Function BindListBySQL(ByVal sqlString As String)
        Dim data As New DataAccessLayer
        ' Replaces any earlier data source with the query's table; the data access object is
        ' disposed only after DataBind has read it.
        Me.DataSource = data.RunSqlDataTable(sqlString)
        Me.DataBind()
        data.Dispose()
    End Function

    Public Function BindListBySQL(ByVal sqlString As String, ByVal isAddItem As Boolean)
        Dim data As New DataAccessLayer
        Me.DataSource = data.RunSqlDataTable(sqlString)
        Me.DataBind()
        data.Dispose()
    End Function

    Public Function BindListByStore(ByVal store As String) As String
        Dim data As New DataAccessLayer
        Me.DataSource = data.RunStoreDataTable(store)
        Me.DataBind()
        data.Dispose()
    End Function

    ''' <summary>
    ''' Appends items 1 through lastDay, each with the same text and value; zero or a negative count
    ''' adds nothing, and existing items are kept.
    ''' </summary>
    Public Sub ItemAddDate(ByVal lastDay As Integer)
        Dim i As Integer
        For i = 1 To lastDay
            Me.Items.Add(New ListItem(i.ToString, i.ToString))
        Next
    End Sub

    Public Sub ItemAddMonth()
        Dim i As Integer
        For i = 1 To 12
            Me.Items.Add(New ListItem(i.ToString, i.ToString))
        Next
    End Sub

    Public Sub AddItemByString(ByVal values As String, ByVal texts As String)
        Dim i As Integer
        Dim texts2() As String = texts.Split("~")
        Dim values2() As String = values.Split("~")
        ' The text list sets the item count; the i-th text is paired with the i-th value.
        For i = 0 To texts2.Length - 1
            Me.Items.Add(New ListItem(texts2(i), values2(i)))
        Next
    End Sub
    Public Sub AddItemByString(ByVal TextsAndValues As String)
        Dim i As Integer
        Dim arrTextAndValues() As String = TextsAndValues.Split("~")
        ' The first half of the pieces holds values and the second half texts, e.g. "a~b~X~Y"
        ' gives num 2 and items X/a and Y/b. With an odd count the last piece is ignored.
        Dim num As Integer = arrTextAndValues.Length \ 2
        '第二种，项text和项value在同一数组中
        For i = 0 To num - 1
            Me.Items.Add(New ListItem(arrTextAndValues(num + i), arrTextAndValues(i)))
        Next
    End Sub

    Public Sub AddItemByArray(ByVal values() As String, ByVal texts() As String)
        Dim i As Integer
        For i = 0 To texts.Length - 1
            Me.Items.Add(New ListItem(texts(i), values(i)))
        Next
    End Sub
    Public Sub AddItemByArray(ByVal ValuesAndTexts() As String)
        Dim i As Integer
        ' Same split as the string overload: values first, then texts, with any odd last element
        ' unused.
        Dim num As Integer = ValuesAndTexts.Length \ 2
        '第二种，项text和项value在同一数组中
        For i = 0 To num - 1
            Me.Items.Add(New ListItem(ValuesAndTexts(num + i), ValuesAndTexts(i)))
        Next
    End Sub
    Public Sub AddItemByArrayTwo(ByVal ValuesAndTexts(,) As String)
        Dim i As Integer
        ' Column 0 holds the value and column 1 the text. For a two-column array, 3 rows give
        ' Length 6 and num 2, the last row index.
        Dim num As Integer = CInt(ValuesAndTexts.Length / 2 - 1)
        '第三种，项text和项value分别在两个列中
        For i = 0 To num
            Me.Items.Add(New ListItem(ValuesAndTexts(i, 1), ValuesAndTexts(i, 0)))
        Next
    End Sub

End Class
