' Binds a chain of drop-down lists from a query that returns one table per level: table 0 fills
' the first list, and each later table is filtered by the parent's selected value through a "pid"
' column. Selections travel as "|"-joined values and texts in two text boxes. Those strings
' preselect the lists on a later bind, and SetTextVaule rebuilds them. The page must call
' ShowList, which runs the query, adds the lists once, binds them, and writes tables 1 and up as
' client arrays. SetListValue reapplies a stored value string to lists that are already bound.
Imports System.Web
Imports System.Web.UI
Imports System.Web.UI.WebControls
Imports System.Data
Imports System.Text

<ToolboxData("<{0}:ZENVORIAUniteList Runat=server></{0}:ZENVORIAUniteList>")> _
Public Class ZENVORIAUniteList
    Inherits System.Web.UI.WebControls.PlaceHolder
    Implements INamingContainer

    '必须要来添加记录集数是否等于联动的下拉个数
    Private IsBindList As Boolean = False
    ''' <summary>
    ''' Its text has the form "v0|v1|...|vn", with one value per level in list order; Txt_Text holds
    ''' the item texts in the same form.
    ''' </summary>
    Dim Txt_Value As New ZENVORIATextBox
    Dim Txt_Text As New ZENVORIATextBox
    ''' <summary>
    ''' Filled by ShowList, then read by both binding methods and PrintJSArr, so ShowList must run
    ''' before SetListValue.
    ''' </summary>
    Dim ds As New DataSet
    Dim JSArray As String = ""
    Public Sub New()

    End Sub

    <System.ComponentModel.Category("联动的级数，最小是2")> _
    <System.ComponentModel.DefaultValue("")> _
    Public Property SetListLevel() As Integer
        Get
            ' The stored value is returned without a fallback check, so a missing value gives the
            ' minimum of two levels.
            If ViewState("ListLevel") Is Nothing Then
                Return 2
            Else
                Return ViewState("ListLevel")
            End If
        End Get
        Set(ByVal Value As Integer)
            ViewState("ListLevel") = Value
        End Set
    End Property

    <System.ComponentModel.Category("绑定下拉列表框的语句"), _
    System.ComponentModel.DefaultValue("")> _
Public Property ListBindSQL() As String
        Get
            If ViewState("Lst_SQL") Is Nothing Then
                PublicClass.ResponseWrite("请给ListBindSQL属性赋值。设置查询语句。", True)
            Else
                Return ViewState("Lst_SQL")
            End If
        End Get
        Set(ByVal Value As String)
            ViewState("Lst_SQL") = Value
        End Set
    End Property

    <System.ComponentModel.Category("list")> _
     <System.ComponentModel.DefaultValue("")> _
     Public Property ListSelectedValue() As String
        Get
            EnsureChildControls()
            Return Txt_Value.Text
        End Get
        Set(ByVal Value As String)
            EnsureChildControls()
            Me.Txt_Value.Text = Value

        End Set
    End Property

    <System.ComponentModel.Category("list")> _
     <System.ComponentModel.DefaultValue("")> _
     Public Property ListSelectedText() As String
        Get
            EnsureChildControls()
            Return Me.Txt_Text.Text
        End Get
        Set(ByVal Value As String)
            EnsureChildControls()
            Me.Txt_Text.Text = Value

        End Set
    End Property

    '客户端的数组，联动用的数组
    Protected Overloads Overrides Sub OnInit(ByVal e As System.EventArgs)
        MyBase.OnInit(e)
        ' Set after the base OnInit, so ClientID already reflects the naming container; for
        ' example, "p1" gives "p1arr1", "p1arr2", and so on.
        JSArray = Me.ClientID & "arr"
    End Sub


    Public Sub ShowList()
        '1.联动下拉列表的级数，如果是3就要绑定第0.1.2号下拉列表
        Dim ListLevel As Integer = SetListLevel
        Dim db As New DataAccessLayer
        ' The data layer is disposed right after the query; the returned DataSet stays in the ds
        ' field for the binding steps.
        ds = db.RunSqlDataSet(ListBindSQL)
        db.Dispose()
        If ds Is Nothing Then
            Exit Sub
        End If

        '1.记录集数量小于下拉列表数量，错误
        If ds.Tables.Count < SetListLevel Then
            ' Each level needs its own table, so three levels need at least three tables. With
            ' fewer tables the response ends here.
            PublicClass.ResponseWrite("记录集数量小于下拉列表的个数！", True)
        End If

        '2.添加列表。
        If IsBindList = False Then
            ' IsBindList stops a second call on the same instance from adding duplicate lists and
            ' text boxes.
            AddList(ListLevel)
        End If

        '3.绑定List第一个
        If Not Page.IsPostBack Then
            ' The first list is bound from data only on first load; on postback it keeps the items
            ' it already has and only the later lists are rebound.
            BindListMaster(ListLevel)
        End If

        '4.绑定其他的列表
        BindListOther(ListLevel)
        If Not Page.IsPostBack Then
            ' On postback the text boxes keep their posted strings instead of being rebuilt from
            ' the lists.
            SetTextVaule()
        End If

        '5.打印数组在客户器端。
        PrintJSArr()

    End Sub

    ''' <summary>
    ''' 添加列表
    ''' </summary>
    ''' <param name="ListLevel">列表的级数</param>
    ''' <remarks></remarks>
    Private Sub AddList(ByVal ListLevel As Integer)
        Dim i As Integer = 0
        Dim LstMaster As ZENVORIADropDownList
        '1.添加两个TEXTBOX以便接收列表的值和文本。
        Txt_Value.ID = "TxtValue"
        Txt_Text.ID = "TxtText"
        Me.Controls.Add(Txt_Value)
        Me.Controls.Add(Txt_Text)

        '2.添加其他列表
        For i = 0 To ListLevel - 1
            '2.添加列表控件
            LstMaster = New ZENVORIADropDownList
            ' IDs "Lst*0" to "Lst*n-1" are the only link between levels, so every lookup through
            ' FindControl depends on this pattern.
            LstMaster.ID = "Lst*" & i.ToString
            LstMaster.myInit()
            If i = ListLevel - 1 Then
                ' Only the last level gets lstLast_change; every earlier level gets lst_change to
                ' refill its child list on the client.
                LstMaster.Attributes.Add("onchange", "lstLast_change(this)")
            Else
                LstMaster.Attributes.Add("onchange", "lst_change(this)")
            End If
            Me.Controls.Add(LstMaster)
        Next
        IsBindList = True
    End Sub

    ''' <summary>
    ''' 绑定第一个 列表
    ''' </summary>
    ''' <param name="ListLevel"></param>
    ''' <remarks></remarks>
    Private Sub BindListMaster(ByVal ListLevel As Integer)
        Dim LstMaster As ZENVORIADropDownList
        Dim ArrMasterValue() As String
        ' Splitting an empty string still gives one empty part, so index 0 always exists.
        ArrMasterValue = Txt_Value.TextTrimNone.Split("|")
        LstMaster = CType(Me.FindControl("Lst*0"), ZENVORIADropDownList)
        LstMaster.DataSource = ds.Tables(0)
        LstMaster.DataBind()
        ' The stored value is "|"-joined. Its first part preselects the first list.
        LstMaster.SetSelectedByValue(ArrMasterValue(0))
    End Sub


    Private Sub BindListOther(ByVal ListLevel As Integer)
        Dim i As Integer = 0, m_dv As DataView
        Dim LstMaster, LstMasterFather As ZENVORIADropDownList
        Dim ArrMasterValue() As String

        ArrMasterValue = Txt_Value.TextTrimNone.Split("|")


        '3.绑定第二个列表到上页面结束列表
        For i = 1 To ListLevel - 1
            LstMaster = CType(Me.FindControl("Lst*" & i.ToString), ZENVORIADropDownList)
            LstMasterFather = CType(Me.FindControl("Lst*" & (i - 1).ToString), ZENVORIADropDownList)
            m_dv = ds.Tables(i).DefaultView
            ' Single quotes are doubled so a parent value such as "a'b" becomes the filter "pid =
            ' 'a''b'". A list bound from an empty parent selection matches no rows.
            m_dv.RowFilter = "pid = '" & LstMasterFather.SelectedValue.Replace("'", "''") & "'"
            LstMaster.DataSource = m_dv
            LstMaster.DataBind()
            ' Shorter stored strings preselect only the levels they cover: "1|5" sets only list 1
            ' here, and deeper lists keep their default item.
            If ArrMasterValue.Length > i Then
                LstMaster.SetSelectedByValue(ArrMasterValue(i))
            End If
        Next
    End Sub

    Public Sub SetListValue()
        Dim LstMaster As ZENVORIADropDownList
        Dim ArrMasterValue() As String

        ArrMasterValue = Txt_Value.TextTrimNone.Split("|")


        '3.绑定第二个列表到上页面结束列表
        LstMaster = CType(Me.FindControl("Lst*0"), ZENVORIADropDownList)
        ' Unlike BindListMaster, this only changes the selection on the existing items, then
        ' rebinds every child level against the new parent.
        LstMaster.SetSelectedByValue(ArrMasterValue(0))

        Dim ListLevel As Integer = SetListLevel
        BindListOther(ListLevel)
        SetTextVaule()
    End Sub

    ''' <summary>
    ''' 将列表的值放到TEXTBOX中
    ''' </summary>
    ''' <remarks></remarks>
    Private Sub SetTextVaule()
        Dim cValue, cText As New System.Text.StringBuilder
        Dim m_int As Integer
        Dim list As ZENVORIADropDownList
        ' Every list needs a selected item here, because its text is read directly.
        For m_int = 0 To SetListLevel - 1
            list = CType(Me.FindControl("Lst*" & m_int.ToString), ZENVORIADropDownList)
            cValue.Append(list.SelectedValue)
            cValue.Append("|")
            cText.Append(list.SelectedItem.Text)
            cText.Append("|")
        Next
        ' Removes the trailing separator: with values 1, 5 and 9 the builder holds "1|5|9|", which
        ' becomes "1|5|9".
        cValue = cValue.Remove(cValue.Length - 1, 1)
        cText = cText.Remove(cText.Length - 1, 1)
        Txt_Value.Text = cValue.ToString
        Txt_Text.Text = cText.ToString
    End Sub

    ''' <summary>
    ''' 打印数组在脚本中用于客户端。
    ''' </summary>
    ''' <remarks></remarks>
    Private Sub PrintJSArr()
        Dim myDT As DataTable
        Dim m_Int1, m_Int2 As Integer
        Dim sb As New StringBuilder(200)
        sb.Append("<script language=""javascript"">")
        ' Table 0 is skipped because the first list is bound on the server; table k becomes array
        ' JSArray & k, and each row keeps its first three columns encoded as string literals.
        For m_Int1 = 1 To ds.Tables.Count - 1
            myDT = ds.Tables(m_Int1)
            sb.Append("var " & JSArray & m_Int1.ToString & " = new Array();var a = " & JSArray & m_Int1.ToString & ";")
            For m_Int2 = 0 To myDT.Rows.Count - 1
                sb.Append("a[")
                sb.Append(m_Int2)
                sb.Append("] = new Array('")
                sb.Append(HttpUtility.JavaScriptStringEncode(myDT.Rows(m_Int2)(0).ToString))
                sb.Append("','")
                sb.Append(HttpUtility.JavaScriptStringEncode(myDT.Rows(m_Int2)(1).ToString))
                sb.Append("','")
                sb.Append(HttpUtility.JavaScriptStringEncode(myDT.Rows(m_Int2)(2).ToString))
                sb.Append("');")
            Next
        Next
        sb.Append("</script>")
        HttpContext.Current.Response.Write(sb.ToString)
    End Sub

    Protected Overloads Overrides Sub Render(ByVal output As System.Web.UI.HtmlTextWriter)
        ' In the designer only a caption is drawn, since no query or child lists exist at design
        ' time.
        If Not (Me.Site Is Nothing) AndAlso Me.Site.DesignMode Then
            output.Write("无限级无刷新联动下拉列表By Contoso")
        Else
            MyBase.Render(output)
        End If
    End Sub

End Class
