Imports System.IO
Imports System.Web.UI
Imports System.Web.UI.WebControls
Imports Xunit

Public Class ZENVORIATextBoxTests

    ''' <summary>
    ''' Renders the control through an HtmlTextWriter into a StringWriter and returns the markup, so
    ''' tests can search for the attributes the control writes while rendering.
    ''' </summary>
    Private Shared Function Render(ByVal box As Control) As String
        Dim sw As New StringWriter
        box.RenderControl(New HtmlTextWriter(sw))
        Return sw.ToString
    End Function

    <Fact>
    Public Sub TextTrimAndTextTrimNone_TrimAndDropQuotes()
        ' Setting TextTrim stores the raw value, which Text still returns. Reading TextTrim trims
        ' the spaces, and TextTrimNone also drops the quote: "  O'Brien  " becomes "O'Brien" and
        ' then "OBrien".
        Dim box As New ZENVORIATextBox
        box.TextTrim = "  O'Brien  "
        Assert.Equal("O'Brien", box.TextTrim)
        Assert.Equal("OBrien", box.TextTrimNone)
        Assert.Equal("  O'Brien  ", box.Text)
    End Sub

    <Fact>
    Public Sub CheckRulesAndWarning_GoOutAsAttributes()
        Dim box As New ZENVORIATextBox
        ' Type code "102" is expected to come out as a check attribute holding ^[0-9]+$. The error
        ' message goes out as a warning attribute and reads back unchanged.
        box.CheckDataType = "102"
        box.CheckErrorMessage = "只能是数字"
        Dim html As String = Render(box)
        Assert.Contains("check=""^[0-9]+$""", html)
        Assert.Contains("warning=""只能是数字""", html)
        Assert.Equal("只能是数字", box.CheckErrorMessage)

        ' Type code "101" is expected to report the same pattern through CheckDataReg.
        box.CheckDataType = "101"
        Assert.Equal("^[0-9]+$", box.CheckDataReg)
        ' A pattern set directly on CheckDataReg replaces the type-derived one in the rendered
        ' check attribute.
        box.CheckDataReg = "^\w+$"
        Assert.Contains("check=""^\w+$""", Render(box))
        ' A box with no rule reports an empty string, not Nothing.
        Assert.Equal("", New ZENVORIATextBox().CheckDataReg)
    End Sub
End Class

Public Class OnInitTests

    ''' <summary>
    ''' OnInit is protected, so it is found with NonPublic and Instance flags and invoked by
    ''' reflection. Invoke dispatches virtually, so the derived control's override runs. Returns
    ''' whether the Init handler fired.
    ''' </summary>
    Private Shared Function RaisesInit(ByVal control As Control) As Boolean
        Dim raised As Boolean = False
        AddHandler control.Init, Sub() raised = True
        ' Gives the control a Page parent before OnInit runs.
        Call New Page().Controls.Add(control)
        GetType(Control).GetMethod("OnInit", Reflection.BindingFlags.NonPublic Or Reflection.BindingFlags.Instance).Invoke(control, {EventArgs.Empty})
        Return raised
    End Function

    <Fact>
    Public Sub OnInit_RaisesInitAndKeepsAGivenClass()
        ' OnInit is expected to keep a CssClass the caller set, and to fill in "txts" only when
        ' none was given.
        Dim box As New ZENVORIATextBox With {.CssClass = "wide"}
        Assert.True(RaisesInit(box))
        Assert.Equal("wide", box.CssClass)
        Dim plain As New ZENVORIATextBox
        RaisesInit(plain)
        Assert.Equal("txts", plain.CssClass)
        ' The list controls are checked only for raising Init.
        Assert.True(RaisesInit(New ZENVORIACheckBoxList))
        Assert.True(RaisesInit(New ZENVORIARadioButtonList))
    End Sub
End Class

Public Class ZENVORIACheckBoxListTests

    <Fact>
    Public Sub AddItemByString_TakesValuesAndTexts()
        Dim list As New ZENVORIACheckBoxList
        ' The two-argument form pairs "~"-separated values with "~"-separated texts. The
        ' one-argument form reads values first and then texts from one string: "3~4~鼓~琴~x" yields
        ' only 3→鼓 and 4→琴, and the trailing "x" adds no item.
        list.AddItemByString("1~2", "吉他~贝斯")
        list.AddItemByString("3~4~鼓~琴~x")
        Assert.Equal({"1", "2", "3", "4"}, list.Items.Cast(Of ListItem).Select(Function(i) i.Value).ToArray)
        Assert.Equal({"吉他", "贝斯", "鼓", "琴"}, list.Items.Cast(Of ListItem).Select(Function(i) i.Text).ToArray)
    End Sub

    <Fact>
    Public Sub AddItemByArray_TakesHalvesAndColumns()
        Dim list As New ZENVORIACheckBoxList
        ' Two arrays pair by index. One array is split in halves, so {"3","4","c","d"} gives 3→c
        ' and 4→d. AddItemByArrayTwo reads each row as value then text, for 2+2+3 = 7 items.
        list.AddItemByArray({"1", "2"}, {"a", "b"})
        list.AddItemByArray({"3", "4", "c", "d"})
        list.AddItemByArrayTwo(New String(,) {{"5", "e"}, {"6", "f"}, {"7", "g"}})
        Assert.Equal(7, list.Items.Count)
        Assert.Equal("d", list.Items.FindByValue("4").Text)
        Assert.Equal("g", list.Items.FindByValue("7").Text)
    End Sub

    <Fact>
    Public Sub ItemAddDateAndMonth_AddNumbers()
        Dim list As New ZENVORIACheckBoxList
        list.ItemAddDate(31)
        Assert.Equal(31, list.Items.Count)
        list.Items.Clear()
        list.ItemAddMonth()
        ' Month values are expected to start at 1, so the twelfth item holds "12".
        Assert.Equal("12", list.Items(11).Value)
    End Sub

    <Fact>
    Public Sub SelectingByValueOrText_ReplacesTheSelection()
        Dim list As New ZENVORIACheckBoxList
        list.AddItemByString("0~1~2~3", "否~是~红~蓝")
        ' Values are given comma-separated. The getters join the selected items with commas in
        ' list order.
        list.SetSelectedByValue("2,3")
        Assert.Equal("2,3", list.GetSelectedValue)
        Assert.Equal("红,蓝", list.GetSelectedText)
        ' "True" is expected to select value "1" and to drop the earlier selection rather than add
        ' to it.
        list.SetSelectedByValue("True")
        Assert.Equal("1", list.GetSelectedValue)
        list.SetSelectedByText("否,蓝")
        Assert.Equal("0,3", list.GetSelectedValue)
        ' A value that matches nothing clears the selection, and the text getter then returns an
        ' empty string.
        list.SetSelectedByValue("9")
        Assert.Equal("", list.GetSelectedText)
    End Sub
End Class

Public Class ZENVORIARadioButtonListTests

    <Fact>
    Public Sub FillingAddsTheItems()
        Dim list As New ZENVORIARadioButtonList
        list.AddItemByString("1~2", "a~b")
        list.AddItemByString("3~c")
        list.AddItemByArray({"4"}, {"d"})
        list.AddItemByArray({"5", "e"})
        list.AddItemByArrayTwo(New String(,) {{"6", "f"}})
        list.ItemAddMonth()
        list.ItemAddDate(2)
        ' 6 items from the five fill calls, plus 12 months and 2 dates, gives 20.
        Assert.Equal(20, list.Items.Count)
        Assert.Equal({"a", "b", "c", "d", "e", "f"}, list.Items.Cast(Of ListItem).Take(6).Select(Function(i) i.Text).ToArray)
    End Sub

    <Fact>
    Public Sub SelectingByValueOrText_PicksOneItem()
        Dim list As New ZENVORIARadioButtonList
        list.AddItemByString("0~1~2", "否~是~红")
        ' "False" is expected to select the item with value "0".
        list.SetSelectedByValue("False")
        Assert.Equal("否", list.SelectedItem.Text)
        list.SetSelectedByText("红")
        Assert.Equal("2", list.SelectedValue)
        ' A leading space is not trimmed, so " 2" matches nothing and leaves no item selected.
        list.SetSelectedByValue(" 2")
        Assert.Null(list.SelectedItem)
    End Sub
End Class
