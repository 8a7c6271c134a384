' Renders a cascading set of drop-down lists: one server-bound first list followed by plain HTML
' selects that are filled in the browser from script arrays. CreateChildControls runs the data
' query through bindFristList. That method binds table 0 to the first list and writes every later
' table to the response as a client-side array. showControl then builds the remaining selects,
' wires their onchange handlers to those arrays, and adds a startup script. Hidden text boxes
' carry the client-side selections back to the server. The file also holds several ITemplate
' classes that emit table-cell fragments, and a helper that writes to the response and can end it.
Imports System.Web
Imports System.Web.UI
Imports System.Web.UI.WebControls
Imports System.Data
Imports System.Text

<ToolboxData("<{0}:UniteDropDownList Runat=server></{0}:UniteDropDownList>")> _
Public Class UniteDropDownList
    Inherits System.Web.UI.Control
    Implements INamingContainer
    ''' <summary>
    ''' Only this first list is a server control bound to data; every later level is an HtmlSelect
    ''' whose options come from client script.
    ''' </summary>
    Private lst1 As New ZENVORIADropDownList      '默认的第一个下拉列表
    Private lst() As System.Web.UI.HtmlControls.HtmlSelect '动态的联动下拉列表
    ''' <summary>
    ''' Hidden through inline style, these two boxes are the only way the values and texts picked in
    ''' the client-filled selects reach the server; ListOtherSelectedValue and ListOtherSelectedText
    ''' read them.
    ''' </summary>
    Dim txt_getValue As New TextBox
    Dim txt_getText As New TextBox
    ''' <summary>
    ''' Set in OnInit from ClientID, so each instance on a page gets its own script array names.
    ''' </summary>
    Private JSArray As String = "" '客户端的客户端数组的名字。

    ''' <summary>
    ''' 第一层
    ''' 要添加 请选择 ？ "0" , "--请选择"
    ''' </summary>
    ''' <value></value>
    ''' <returns></returns>
    ''' <remarks></remarks>
    <System.ComponentModel.Category("给第一个列表框添加 请选择 的选项"), _
   System.ComponentModel.DefaultValue("")> _
     Public Property IsAddItemForList1() As String
        Get
            If ViewState("AddItemForList1") Is Nothing Then
                Return ""
            Else
                Return CStr(ViewState("AddItemForList1"))
            End If

        End Get
        Set(ByVal Value As String)
            ViewState("AddItemForList1") = Value
        End Set
    End Property
    ''' <summary>
    ''' 第二层往下
    ''' </summary>
    ''' <value></value>
    ''' <returns></returns>
    ''' <remarks></remarks>
    <System.ComponentModel.Category("给第其他列表框添加 请选择 的选项"), _
      System.ComponentModel.DefaultValue("")> _
        Public Property IsAddItemForList2() As String
        Get
            If ViewState("AddItemForList2") Is Nothing Then
                Return ""
            Else
                Return CStr(ViewState("AddItemForList2"))
            End If

        End Get
        Set(ByVal Value As String)
            ViewState("AddItemForList2") = Value
        End Set
    End Property


    <System.ComponentModel.Category("Appearance"), _
    System.ComponentModel.DefaultValue("")> _
    Public Property isAddData() As Boolean
        Get
            If ViewState("isAddData") Is Nothing Then
                Return True
            End If
            Return CBool(ViewState("isAddData"))
        End Get
        Set(ByVal Value As Boolean)
            ViewState("isAddData") = Value
        End Set
    End Property


    ''' <summary>
    ''' The level count decides how many selects showControl builds: level n has n - 1 HtmlSelects
    ''' after the first list.
    ''' </summary>
    <System.ComponentModel.Category("联动的级数，最小是2"), _
        System.ComponentModel.DefaultValue("")> _
        Public Property setLevelCount() As Integer
        Get
            If ViewState("LevelCount") Is Nothing Then
                Return 2
            End If
            Return CInt(ViewState("LevelCount"))
        End Get
        Set(ByVal Value As Integer)
            ViewState("LevelCount") = Value
        End Set
    End Property

    <System.ComponentModel.Category("分隔代码。字符串数组，数量要和级数一致，等于级数减一"), _
    System.ComponentModel.DefaultValue("")> _
    Public Property setHTML() As String()
        Get
            ' The default array holds four empty separators, which covers up to five levels;
            ' showControl reads index i - 2 for i = 2 to setLevelCount, so a larger count needs a
            ' longer array.
            If ViewState("LevelHTML") Is Nothing Then
                Dim v(3) As String
                v(0) = ""
                v(1) = ""
                v(2) = ""
                v(3) = ""

                Return v
            Else
                Return CType(ViewState("LevelHTML"), String())
            End If
        End Get
        Set(ByVal Value As String())
            ViewState("LevelHTML") = Value
        End Set
    End Property

    <System.ComponentModel.Category("绑定下拉列表框的语句"), _
    System.ComponentModel.DefaultValue("")> _
Public Property ListBindSQL() As String
        Get
            ' With no query set, the getter writes a prompt and ends the response instead of
            ' returning a value.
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

    <System.ComponentModel.Category("是否是用查询语句"), _
    System.ComponentModel.DefaultValue("")> _
    Public Property isUseSQL() As Boolean
        Get
            If ViewState("isSQL") Is Nothing Then
                Return True
            End If
            Return CBool(ViewState("isSQL"))
        End Get
        Set(ByVal Value As Boolean)
            ViewState("isSQL") = Value
        End Set
    End Property

    <System.ComponentModel.Category("list")> _
    <System.ComponentModel.DefaultValue("")> _
    Public Property ListMasterSelectedValue() As String
        Get
            ' EnsureChildControls runs the binding first, so the first list has its items before
            ' SelectedItem is read.
            EnsureChildControls()
            Return lst1.SelectedItem.Value
        End Get
        Set(ByVal Value As String)
            ' Setting the value only stores it; bindFristList applies it after binding, so it must
            ' be set before the child controls are created.
            ViewState("SetListDefaultValue") = Value
        End Set
    End Property

    <System.ComponentModel.Category("list")> _
    <System.ComponentModel.DefaultValue("")> _
    Public Property ListMasterSelectedText() As String
        Get
            EnsureChildControls()
            Return lst1.SelectedItem.Text
        End Get
        Set(ByVal Value As String)
            ViewState("SetListDefaultText") = Value
        End Set
    End Property

    <System.ComponentModel.Category("list")> _
     <System.ComponentModel.DefaultValue("")> _
     Public Property ListOtherSelectedValue() As String
        Get
            EnsureChildControls()
            Return txt_getValue.Text
        End Get
        Set(ByVal Value As String)
            EnsureChildControls()
            txt_getValue.Text = Value
        End Set
    End Property

    <System.ComponentModel.Category("list")> _
   <System.ComponentModel.DefaultValue("")> _
   Public Property ListOtherSelectedText() As String
        Get
            EnsureChildControls()
            Return txt_getText.Text
        End Get
        Set(ByVal Value As String)
            EnsureChildControls()
            txt_getText.Text = Value
        End Set
    End Property


    '客户端的数组，联动用的数组
    Protected Overloads Overrides Sub OnInit(ByVal e As System.EventArgs)
        ' For example, a ClientID of "u1" gives array names "u1arrListJ2", "u1arrListJ3", and so
        ' on.
        JSArray = Me.ClientID & "arrList"
        MyBase.OnInit(e)
    End Sub

    Public Function bindFristList() As Boolean
        ' A set DataSource marks the list as already bound, so repeated calls neither requery nor
        ' write the script a second time.
        If lst1.DataSource IsNot Nothing Then
            Return True
        End If

        Dim DBConn As New DataAccessLayer
        Dim ds As DataSet
        Dim dt As DataTable

        ' One query returns several tables: table 0 for the first list and one table per later
        ' level.
        ds = DBConn.RunSqlDataSet(Me.ListBindSQL)

        ' A single table means there is no data for any later list, so nothing else is built and
        ' CreateChildControls skips showControl.
        If ds.Tables.Count = 1 Then
            Context.Response.Write("没有设置其他下拉列表框的记录集。当前记录集数：" & ds.Tables.Count)
            Return False
        End If

        lst1.ID = "lst1"
        ' Table 0 must have columns named "id" and "txt".
        lst1.DataValueField = "id"
        lst1.DataTextField = "txt"
        lst1.DataSource = ds.Tables(0)  '绑定默认的第一个列表。主要反映平面列表。
        lst1.DataBind()

        ' The prompt item gets the value "0" and is inserted after DataBind, so binding does not
        ' wipe it out.
        If Me.IsAddItemForList1.Length > 0 Then
            lst1.Items.Insert(0, New ListItem(Me.IsAddItemForList1, "0")) '如果要添加 请选择 或不选择
        End If

        ' The value preset is applied before the text preset, so when both are set the text match
        ' is applied last.
        If Not (ViewState("SetListDefaultValue") Is Nothing) Then

            lst1.SetSelectedByValue(ViewState("SetListDefaultValue"))
        End If

        If Not (ViewState("SetListDefaultText") Is Nothing) Then
            lst1.SetSelectedByText(ViewState("SetListDefaultText"))
        End If

        '2.添加动态列表的size和数组
        Dim i As Integer
        Dim m_Int2 As Integer
        Dim sb_js As New StringBuilder(200)

        sb_js.Append("<script language=""javascript"">")

        ' Table i becomes array "J" & (i + 1), which feeds the select with ID "lst" & (i + 1). For
        ' example, table 1 becomes J2 and fills lst2, the first handler target in showControl.
        For i = 1 To ds.Tables.Count - 1 '动态列表，去掉了第一个


            dt = ds.Tables(i)

            ' Each array is also aliased to the variable a, so the row lines below can use a short
            ' name.
            sb_js.Append("var " & JSArray & "J" & (i + 1).ToString & " = new Array();var a = " & JSArray & "J" & (i + 1).ToString & ";")

            If Me.IsAddItemForList2.Length > 0 Then
                ' The prompt text for the later lists goes into a client variable; the literal
                ' string "null" stands for no prompt.
                sb_js.Append("IsShowItem =""" & Me.IsAddItemForList2 & """;")
            Else
                sb_js.Append("IsShowItem =""null"";")
            End If


            ' Each row becomes a three-item JavaScript array built from the first three columns in
            ' order. The values are string-encoded so quotes and backslashes cannot end the
            ' literal early.
            For m_Int2 = 0 To dt.Rows.Count - 1
                sb_js.Append("a[")
                sb_js.Append(m_Int2)
                sb_js.Append("] = new Array('")
                sb_js.Append(HttpUtility.JavaScriptStringEncode(dt.Rows(m_Int2)(0).ToString))
                sb_js.Append("','")
                sb_js.Append(HttpUtility.JavaScriptStringEncode(dt.Rows(m_Int2)(1).ToString))
                sb_js.Append("','")
                sb_js.Append(HttpUtility.JavaScriptStringEncode(dt.Rows(m_Int2)(2).ToString))
                sb_js.Append("');")
            Next
        Next

        sb_js.Append("</script>")
        ' The script goes straight into the response rather than into the control tree, and it has
        ' to exist before the startup script that calls lst_change runs.
        HttpContext.Current.Response.Write(sb_js.ToString)
        Return True
    End Function

    ''' <summary>
    ''' 添加TEXTBOX服务端保存客户端的列表值ID和值。用于再次h回传
    ''' </summary>
    ''' <remarks></remarks>
    Private Sub setTextBox()
        ' The IDs stay fixed, so within this naming container the boxes keep their client names
        ' and posted values across postbacks.
        txt_getValue.ID = "txtValue"
        txt_getText.ID = "txtText"
        txt_getValue.Attributes.Add("style", "display:none")
        txt_getText.Attributes.Add("style", "display:none")
    End Sub

    Protected Overloads Overrides Sub CreateChildControls()
        MyBase.CreateChildControls()
        ' The dynamic selects and their handlers are built only when binding succeeds, so a
        ' single-table result renders no cascade.
        If bindFristList() = True Then
            showControl()
        End If

    End Sub

    Public Sub showControl()
        Dim i As Integer
        Dim m_Int As Integer = setLevelCount

        Dim m_html() As String = setHTML  '放在HTML代码。
        Dim lst() As System.Web.UI.HtmlControls.HtmlSelect
        ' The array holds m_Int - 1 selects, indexed 0 to m_Int - 2. Select k gets the ID "lst" &
        ' (k + 2).
        ReDim lst(m_Int - 2)
        setTextBox()
        Me.Controls.Add(txt_getValue)
        Me.Controls.Add(txt_getText)
        Me.Controls.Add(lst1)   '第一个列表

        For i = 2 To m_Int  '动态列表，去掉了第一个
            ' The separator HTML for level i comes before that level's select, so entry 0 sits
            ' between the first list and lst2.
            Me.Controls.Add(New LiteralControl(m_html(i - 2)))      '读取反向的数组找列表之间的分隔HTML代码。
            lst(i - 2) = New System.Web.UI.HtmlControls.HtmlSelect '动态创建
            lst(i - 2).ID = "lst" & i.ToString                      ' 动态控件都有的属性。ID
            lst(i - 2).Style.Add("FONT-SIZE", "9pt")
            Me.Controls.Add(lst(i - 2))                              '加入页面。
        Next

        '联动的代码和设置。
        '第一个列表添加CHANGE事件。
        lst1.Attributes.Add("onchange", "lst_change(this.value,'" & lst(0).ClientID & "','" & JSArray & "J2',true)")

        '加入每个动态选择列表的事件
        For i = 0 To m_Int - 3
            ' Select k drives select k + 1 from array "J" & (k + 3). When the loop ends, i equals
            ' m_Int - 2, so the next statement puts lstLast_change on the last select. For
            ' example, with 3 levels the loop runs once for k = 0, then i is 1 and lst(1) gets the
            ' last handler. That handler receives the last select's ClientID without its final
            ' character (for example "x_lst3" becomes "x_lst").
            lst(i).Attributes.Add("onchange", "lst_change(this.value,'" & lst(i + 1).ClientID & "','" & JSArray & "J" & (i + 3).ToString & "',true)")
        Next

        '添加LAST 的联动事件
        lst(i).Attributes.Add("onchange", "lstLast_change('" & lst(i).ClientID.Substring(0, lst(i).ClientID.Length - 1) & "','" & ClientID & "')")

        Dim l_Script As New Label

        l_Script.ID = "myScript"
        ' This default startup call fills lst2 from the first list's current value in the browser
        ' with false as its last argument. It stays in place on postbacks.
        l_Script.Text = "<script language='javascript'>lst_change(document.all." & Me.lst1.ClientID & ".value ,'" & lst(0).ClientID & "','" & JSArray & "J2',false)</script>"

        '添加调用的JAVASCRIPT函数代码。
        '根据回传情况和是否添加数据。用添加模式还是编辑模式


        If Not Page Is Nothing Then             '如果Page不为空，现在这个控件在用户控件中。
            If Not Me.Page.IsPostBack = True Then
                If isAddData = True Then     '如果是添加模式，就添加数据时默认加载的数据，使用添加模式
                    ' On a first load in add mode, the server-side selected value is written into
                    ' the call, with true as the last argument.
                    l_Script.Text = "<script language='javascript'>lst_change('" & Me.lst1.SelectedValue & "','" & lst(0).ClientID & "','" & JSArray & "J2',true)</script>"

                Else
                    l_Script.Text = "<script language='javascript'>lst_change(document.all." & Me.lst1.ClientID & ".value ,'" & lst(0).ClientID & "','" & JSArray & "J2',false)</script>"

                End If
            End If
        Else  '如果Page为空普通页面加载时。
            l_Script.Text = "<script language='javascript'>lst_change(document.all." & Me.lst1.ClientID & ".value ,'" & lst(0).ClientID & "','" & JSArray & "J2',false)</script>"

        End If

        ' The script label is the last child control, so it renders after every select it refers
        ' to.
        Me.Controls.Add(l_Script)

    End Sub

    Protected Overloads Overrides Sub Render(ByVal output As System.Web.UI.HtmlTextWriter)
        ' In the designer only a fixed caption is drawn, so the designer does not run the query
        ' that the child controls need.
        If Not (Me.Site Is Nothing) AndAlso Me.Site.DesignMode = True Then
            output.Write("无限级无刷新级联下拉列表")
        Else
            MyBase.Render(output)
        End If
    End Sub
End Class

Namespace ZENVORIA.Controls.ITemplate
    ''' <summary>
    ''' 添加LinkButtonTemplate
    ''' </summary>
    ''' <remarks></remarks>
    Public Class AddLinkButtonTemplate
        Implements System.Web.UI.ITemplate
        ''' <summary>
        ''' Adds one link button with a fixed ID. A container can therefore find it by "linkBtnID",
        ''' but only one instance fits in each naming container.
        ''' </summary>
        Public Sub InstantiateIn(ByVal container As System.Web.UI.Control) Implements System.Web.UI.ITemplate.InstantiateIn
            Dim linkbtn As New LinkButton
            linkbtn.CssClass = "color_5"
            linkbtn.ID = "linkBtnID"

            container.Controls.Add(linkbtn)
        End Sub
    End Class

    ''' <summary>
    ''' 添加新模版控件，通用说明标签。
    ''' </summary>
    ''' <remarks></remarks>
    Public Class TemplateLabel
        Implements System.Web.UI.ITemplate
        Private _cKind As String 'Label的显示文本
        Private _ColumnsState As String
        <System.ComponentModel.Bindable(True), _
                   System.ComponentModel.Description("")> _
        Public Property controlKind() As String
            Get
                Return _cKind
            End Get
            Set(ByVal Value As String)
                _cKind = Value
            End Set
        End Property

        <System.ComponentModel.Bindable(True), _
                   System.ComponentModel.Description("")> _
        Public Property ColumnsState() As String
            Get
                Return _ColumnsState
            End Get
            Set(ByVal Value As String)
                _ColumnsState = Value
            End Set
        End Property

        ''' <summary>
        ''' The literal fragments split one table row into a right-aligned label cell and a
        ''' left-aligned input cell. The text box, "obj" and the grey second label share that input
        ''' cell. The closing "&lt;/tr&gt;&lt;tr&gt;" literal comes last, so consecutive instances
        ''' chain into rows.
        ''' </summary>
        Public Sub InstantiateIn(ByVal container As System.Web.UI.Control) Implements System.Web.UI.ITemplate.InstantiateIn
            Dim Label1 As New Label
            Label1.ID = "lbl1"

            Dim Label2 As New Label
            Label2.ID = "lbl2"
            Label2.ForeColor = System.Drawing.Color.FromName("#666666")

            Dim tb As New ZENVORIATextBox
            tb.ID = "txt"

            Dim obj As New Label
            obj.ID = "obj"

            Dim row As New LiteralControl
            row.ID = "TR"
            row.Text = "</tr><tr>"
            Dim td1 As LiteralControl
            Dim d As String
            ' For four-column or search layouts the label cell gets no fixed 170 width, so the
            ' columns can share the row width.
            If Me.ColumnsState = "4" Or Me.ColumnsState = "search" Then
                d = "<td height=""25px"" align=""right"" >"
            Else
                d = "<td height=""25px"" width=""170"" align=""right"" >"
            End If
            td1 = New LiteralControl(d)

            td1.ID = "TD1"


            Dim td2 As New LiteralControl("</td><td align=""left"" style=""padding-left:5px;"">")
            td2.ID = "TD2"


            Dim td9 As New LiteralControl("</td>")

            td9.ID = "TD9"

            container.Controls.Add(td1)
            container.Controls.Add(Label1) '添加LABLE


            container.Controls.Add(td2)
            container.Controls.Add(tb)

            container.Controls.Add(obj)

            container.Controls.Add(Label2)

            container.Controls.Add(td9)

            container.Controls.Add(row)


        End Sub
    End Class


    ''' <summary>
    ''' Puts centred save and cancel buttons with fixed IDs "btn_save" and "btn_cancel" into the
    ''' container.
    ''' </summary>
    Public Class TemplateSaveBottun
        Implements System.Web.UI.ITemplate
        Private _cKind As String    'BUTTON类型
        <System.ComponentModel.Bindable(True), _
                   System.ComponentModel.Description("")> _
        Public Property controlKind() As String
            Get
                Return _cKind
            End Get
            Set(ByVal Value As String)
                _cKind = Value
            End Set
        End Property

        Public Sub InstantiateIn(ByVal container As System.Web.UI.Control) Implements System.Web.UI.ITemplate.InstantiateIn
            Dim btn As New Button
            btn.ID = "btn_save"
            btn.Text = "保存"

            Dim btn2 As New Button
            btn2.ID = "btn_cancel"
            btn2.Text = "取消"

            container.Controls.Add(New LiteralControl("<div width='100%' align='center'>"))
            container.Controls.Add(btn)
            container.Controls.Add(New LiteralControl("&nbsp&nbsp"))
            container.Controls.Add(btn2)
            container.Controls.Add(New LiteralControl("</div>"))
        End Sub
    End Class


    ''' <summary>
    ''' 添加GRID中模版列
    ''' </summary>
    ''' <remarks></remarks>
    Public Class TemplateTDLinkBtuuon
        Implements System.Web.UI.ITemplate
        Private _cKind As String
        <System.ComponentModel.Bindable(True), _
                 System.ComponentModel.Description("")> _
        Public Property BtuuonKind() As String
            Get
                ' An unset kind reads as "1", which shows the radio cell in InstantiateIn.
                If _cKind Is Nothing Then
                    Return "1"
                Else
                    Return _cKind
                End If

            End Get
            Set(ByVal Value As String)
                _cKind = Value
            End Set
        End Property
        Public Sub InstantiateIn(ByVal container As System.Web.UI.Control) Implements System.Web.UI.ITemplate.InstantiateIn

            ' The row and radio literals contain "{0}" placeholders that this method writes
            ' unchanged; the row's script handlers and the radio's id and value all use that same
            ' token.
            Dim TR As New LiteralControl("<tr onclick=""show(this,'{0}')"" onmouseout=""out(this)"" onmouseover=""over(this)"">")
            Dim rdo As New LiteralControl("<input type=""radio"" id=""rdo{0}"" name=""rdo"" value=""{0}""/>")
            rdo.ID = "rdo"
            TR.ID = "lc_FTR"
            container.Controls.Add(TR)

            '添加RADIO
            If Me.BtuuonKind = 1 Then
                ' Only kind "1" shows the radio cell. Any other kind still renders it but hides
                ' it, so every row keeps the same number of cells.
                container.Controls.Add(New LiteralControl("<td align=""center"" >"))
            Else
                container.Controls.Add(New LiteralControl("<td align=""center"" style=""display:none;"">"))
            End If
            container.Controls.Add(rdo)
            container.Controls.Add(New LiteralControl("</td>"))

            Dim Data As New LiteralControl("<td  style=""padding-left:5px;""></td>")
            Data.ID = "lc_Data"
            container.Controls.Add(Data)


            Dim TR2 As New LiteralControl("</tr>")
            TR2.ID = "lc_LTR"
            container.Controls.Add(TR2)


        End Sub
    End Class

End Namespace

Public Class PublicClass
    ''' <summary>
    ''' Writes the message to the current response. When isEnd is true, it then ends the response,
    ''' so no further page code runs for that request.
    ''' </summary>
    Public Shared Sub ResponseWrite(ByVal msg As String, ByVal isEnd As Boolean)
        System.Web.HttpContext.Current.Response.Write(msg)
        If isEnd Then
            System.Web.HttpContext.Current.Response.End()
        End If
    End Sub


End Class
