' Extends CheckBoxList with helpers that fix its look and binding fields at init, fill its items
' from query results, delimited strings or arrays, and read or write the checked state as
' comma-separated strings. Because OnInit fixes DataValueField to "ID" and DataTextField to "txt",
' any data bound through the Bind methods must supply those two columns. Both Set methods clear
' the selection first, so each call replaces what was checked before, and the Get methods produce
' strings those Set methods can read back.
Imports System
Imports System.Web.UI.WebControls
Imports System.Web.UI

<ToolboxData("<{0}:ZENVORIACheckBoxList runat=server></{0}:ZENVORIACheckBoxList>")> _
Public Class ZENVORIACheckBoxList
    Inherits CheckBoxList

    Protected Overrides Sub OnInit(ByVal e As System.EventArgs)
        MyBase.OnInit(e)
        Me.CssClass = "chk"
        Me.DataValueField = "ID"
        Me.DataTextField = "txt"
        Me.Font.Size = FontUnit.Point(9)
    End Sub

    '按Value选择，传入的参数以半角逗号间隔(,)
    Public Sub SetSelectedByValue(ByVal listValues As String)
        ' "True" and "False" become "1" and "0" only when they make up the whole input, so a
        ' Boolean's string form can check an item valued 1 or 0.
        Me.SelectedIndex = -1
        If (listValues = "True") Then listValues = "1"
        If (listValues = "False") Then listValues = "0"
        Dim i As Integer = 0
        ' Matching is exact and case-sensitive with no trimming, so in "1, 2" the second part " 2"
        ' does not match an item valued "2".
        Dim aryListNumbers() As String = listValues.Split(",")
        For Each oneItem As ListItem In Me.Items
            For i = 0 To aryListNumbers.Length - 1
                If oneItem.Value.Equals(aryListNumbers(i)) Then
                    oneItem.Selected = True
                End If
            Next
        Next
    End Sub

    '按Text选择，传入的参数以半角逗号间隔(,)
    Public Sub SetSelectedByText(ByVal listTexts As String)
        Me.SelectedIndex = -1
        Dim i As Integer
        ' Works like SetSelectedByValue but compares each item's Text, and has no True/False
        ' mapping.
        Dim aryListNumbers() As String = listTexts.Split(",")
        i = 0
        For Each oneItem As ListItem In Me.Items
            For i = 0 To aryListNumbers.Length - 1
                If oneItem.Text.Equals(aryListNumbers(i)) Then
                    oneItem.Selected = True
                End If
            Next
        Next
    End Sub

    '获取选择的值(以半角逗号隔开)
    Public Function GetSelectedValue() As String
        Dim retSelected As String = ""
        For Each oneItem As ListItem In Me.Items
            If oneItem.Selected Then
                retSelected &= oneItem.Value & ","
            End If
        Next
        ' TrimEnd drops the trailing separator, so checking items 1 and 3 gives "1,3". With
        ' nothing checked the result is "".
        retSelected = retSelected.TrimEnd(",")
        Return retSelected
    End Function

    '获取选择的文本(以半角逗号隔开)
    Public Function GetSelectedText() As String
        Dim retSelected As String = ""
        For Each oneItem As ListItem In Me.Items
            If oneItem.Selected Then
                retSelected &= oneItem.Text & ","
            End If
        Next
        retSelected = retSelected.TrimEnd(",")
        Return retSelected
    End Function

    Public Function BindListBySQL(ByVal sqlString As String)
        Dim Dal As New DataAccessLayer
        ' Whatever RunSqlDataTable returns becomes the DataSource, and DataBind reads its "ID" and
        ' "txt" fields as set in OnInit.
        Me.DataSource = Dal.RunSqlDataTable(sqlString)
        Me.DataBind()
        Dal.Dispose()
    End Function

    Public Function BindListBySQL(ByVal sqlString As String, ByVal isAddItem As Boolean)
        Dim Dal As New DataAccessLayer
        Me.DataSource = Dal.RunSqlDataTable(sqlString)
        Me.DataBind()
        Dal.Dispose()
    End Function

    Public Function BindListByStore(ByVal store As String) As String
        Dim Dal As New DataAccessLayer
        Me.DataSource = Dal.RunStoreDataTable(store)
        Me.DataBind()
        Dal.Dispose()
    End Function

    Public Sub ItemAddDate(ByVal lastDay As Integer)
        ' Appends items "1" to lastDay after any existing items. A lastDay of zero or less adds
        ' nothing.
        For i As Integer = 1 To lastDay
            Me.Items.Add(New ListItem(i.ToString, i.ToString))
        Next
    End Sub

    Public Sub ItemAddMonth()
        For i As Integer = 1 To 12
            Me.Items.Add(New ListItem(i.ToString, i.ToString))
        Next
    End Sub

    '添加项，参数以~为间隔符号
    Public Sub AddItemByString(ByVal values As String, ByVal texts As String)
        ' Values and texts are paired by position after splitting on "~". The loop runs once for
        ' each text.
        Dim tw() As String = texts.Split("~")
        Dim vw() As String = values.Split("~")
        For i As Integer = 0 To tw.Length - 1
            Me.Items.Add(New ListItem(tw(i), vw(i)))
        Next
    End Sub

    '添加项，参数以~为间隔符号，前一半为Value，后一半为Text
    Public Sub AddItemByString(ByVal TextsAndValues As String)
        Dim tv() As String = TextsAndValues.Split("~")
        ' Integer division takes half the parts. "a~b~X~Y" gives 2 items: text X with value a, and
        ' text Y with value b. With an odd count, the last part is skipped.
        Dim itemsCount As Integer = tv.Length \ 2
        For i As Integer = 0 To itemsCount - 1
            Me.Items.Add(New ListItem(tv(itemsCount + i), tv(i)))
        Next
    End Sub

    Public Sub AddItemByArray(ByVal values() As String, ByVal texts() As String)
        For i As Integer = 0 To texts.Length - 1
            Me.Items.Add(New ListItem(texts(i), values(i)))
        Next
    End Sub

    '添加项，前一半为Value，后一半为Text
    Public Sub AddItemByArray(ByVal ValuesAndTexts() As String)
        Dim itemsCount As Integer = ValuesAndTexts.Length \ 2
        For i As Integer = 0 To itemsCount - 1
            Me.Items.Add(New ListItem(ValuesAndTexts(itemsCount + i), ValuesAndTexts(i)))
        Next
    End Sub

    '添加项，第一列为Value，第二列为Text
    Public Sub AddItemByArrayTwo(ByVal ValuesAndTexts(,) As String)
        ' Length counts every element of the 2D array. A 3x2 array gives 6/2-1 = 2, so rows 0 to 2
        ' are added, with column 0 as the value and column 1 as the text.
        Dim itemsCount As Integer = CInt(ValuesAndTexts.Length / 2 - 1)
        For i As Integer = 0 To itemsCount
            Me.Items.Add(New ListItem(ValuesAndTexts(i, 1), ValuesAndTexts(i, 0)))
        Next
    End Sub

End Class
