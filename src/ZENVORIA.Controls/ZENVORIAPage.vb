Imports System.ComponentModel
Imports System.ComponentModel.Design
Imports System.Text
Imports System.Web.UI
Imports System.Web.UI.WebControls
Imports ZENVORIA.DataStruct
Imports ZENVORIA.Controls.ZENVORIA.Controls.ITemplate
Imports System.Drawing.Design
''' <summary>
''' A paging bar that builds SQL text for one page at a time, keeps that text in view state and the
''' paging numbers in its labels, and binds each page to the control assigned to PubShowDataObject.
''' Set the SQL properties, PubShowDataObject and PubConnString, then call BindFirstPage; button
''' clicks, page links and key presses then move through the stored queries.
''' </summary>
<DefaultProperty("翻页控件，每次只返回当前页需要的记录。支持SQL Server 、Access、Excel等的分页。"), _
 ToolboxData("<{0}:ZENVORIAPage runat=server></{0}:ZENVORIAPage>")> _
 <BrowsableAttribute(True)> _
Public Class ZENVORIAPage
    Inherits System.Web.UI.Control
    Implements INamingContainer
    ''' <summary>
    ''' DataBindBefore fires at the start of every bind, before any query runs, and DataBindAfter
    ''' after the page links are rebuilt; the early returns in the previous and next branches raise
    ''' only DataBindBefore.
    ''' </summary>
    Event DataBindBefore(ByVal s As Object, ByVal e As System.EventArgs)
    Event DataBindAfter(ByVal s As Object, ByVal e As System.EventArgs)
    Protected Sub OnDataBindAfter(ByVal s As Object, ByVal e As System.EventArgs)
        RaiseEvent DataBindAfter(s, e)
    End Sub
    Protected Sub OnDataBindBefore(ByVal s As Object, ByVal e As System.EventArgs)
        RaiseEvent DataBindBefore(s, e)
    End Sub
  
#Region " 共用函数 "
    ''' <summary>
    ''' Starting point for a fresh listing: "a" selects the first-page branch, which builds the
    ''' queries when none are stored and recounts the records.
    ''' </summary>
    Public Sub BindFirstPage()
        bindShowDataObject("a")
    End Sub
    ''' <summary>
    ''' Rebinds the page number currently shown, building the queries only when none exist; the
    ''' recount runs first, so a changed row total also refreshes the page count and the last-page
    ''' query before binding.
    ''' </summary>
    Public Sub BindThisPage()
        If GetQuery0 = "" Then CreateQuery()
        GetDataCount()
        bindShowDataObject(Value_PageIndex)
    End Sub
    ''' <summary>
    ''' Any SetSQLKind other than "1" selects the nested TOP form; both builders overwrite myQuery,
    ''' FirstQuery and LastQueryTemplate, so call this again whenever a table, column or condition
    ''' property changes.
    ''' </summary>
    Public Sub CreateQuery()
        If SetSQLKind = "1" Then
            _CreateQuery1()
        Else
            _CreateQuery2()
        End If
    End Sub

#End Region

#Region " 共用属性 "
    <CategoryAttribute("SQL的查询条件"), _
     DescriptionAttribute("设置固定的查询条件。查询条件会记录到ViewState里面"), _
     BindableAttribute(True)> _
    Public Property SetQuery() As String
        Get
            ' Fixed condition that SqlQuery ANDs in front of the condition set through SqlQuery
            ' itself; unset reads as empty.
            If ViewState("SetQuery") Is Nothing Then : Return "" : Else : Return ViewState("SetQuery") : End If
        End Get
        Set(ByVal Value As String)
            ViewState("SetQuery") = Value
        End Set
    End Property

    <DefaultValue("首页"), _
Category("按钮的文字"), _
Description("修改首页按钮的文字"), _
Bindable(True)> _
Public Property Btn_FirstText() As String
        Get
            ' The button and label properties keep their values in the child controls, so
            ' EnsureChildControls runs first to create them and apply the myload defaults before
            ' the value is read or written.
            EnsureChildControls()
            Return btn_First.Text
        End Get
        Set(ByVal Value As String)
            EnsureChildControls()
            btn_First.Text = Value
        End Set
    End Property

    <Bindable(True), _
DefaultValue("末页"), _
Category("按钮的文字"), _
Description("修改末页按钮的文字")> _
Public Property Btn_LastText() As String
        Get
            EnsureChildControls()
            Return btn_Last.Text
        End Get
        Set(ByVal Value As String)
            EnsureChildControls()
            btn_Last.Text = Value
        End Set
    End Property

    <Bindable(True), _
 DefaultValue("上一页"), _
 Category("按钮的文字"), _
 Description("修改上一页按钮的文字")> _
Public Property Btn_PrevText() As String
        Get
            EnsureChildControls()
            Return btn_Prev.Text
        End Get
        Set(ByVal Value As String)
            EnsureChildControls()
            btn_Prev.Text = Value
        End Set
    End Property

    <Bindable(True), _
   DefaultValue("下一页"), _
   Category("按钮的文字"), _
   Description("修改下一页按钮的文字")> _
   Public Property Btn_NextText() As String
        Get
            EnsureChildControls()
            Return btn_Next.Text
        End Get
        Set(ByVal Value As String)
            EnsureChildControls()
            btn_Next.Text = Value
        End Set
    End Property

    <Bindable(True), _
            DefaultValue("GO"), _
        Category("按钮的文字"), _
        Description("修改GO按钮的文字")> _
       Public Property Btn_GOText() As String
        Get
            EnsureChildControls()
            Return btn_GO.Text
        End Get
        Set(ByVal Value As String)
            EnsureChildControls()
            btn_GO.Text = Value
        End Set
    End Property


    ''' <summary>
    ''' Count, page index, page count and page size are all kept as label text, carried across
    ''' postbacks by the labels, and turned into numbers by implicit conversion wherever they are
    ''' compared or multiplied.
    ''' </summary>
    <DefaultValue("0"), _
    Category("数据统计"), _
    Description("总记录数"), _
    Bindable(True)> _
        Public Property Value_DataAllCount() As String
        Get
            EnsureChildControls()
            Return lbl_DataAllCount.Text
        End Get
        Set(ByVal Value As String)
            EnsureChildControls()
            lbl_DataAllCount.Text = Value
        End Set
    End Property

    <DefaultValue("1"), _
    Description("当前页数"), _
    Bindable(True), _
    Category("数据")> _
    Public Property Value_PageIndex() As String
        Get
            EnsureChildControls()
            Return lbl_PageIndex.Text
        End Get
        Set(ByVal Value As String)
            EnsureChildControls()
            lbl_PageIndex.Text = Value
        End Set
    End Property

    <DefaultValue("0"), _
   Category("数据"), _
    Description("总页数"), _
   Bindable(True)> _
    Public Property Value_PageCount() As String
        Get
            EnsureChildControls()
            Return lbl_PageCount.Text
        End Get
        Set(ByVal Value As String)
            EnsureChildControls()
            lbl_PageCount.Text = Value
        End Set
    End Property

    <DefaultValue("10"), _
     Description("每页记录数"), _
     Bindable(True), _
        Category("数据")> _
    Public Property Value_PageSize() As String
        Get
            EnsureChildControls()
            Return lbl_PageSize.Text
        End Get
        Set(ByVal Value As String)
            EnsureChildControls()
            lbl_PageSize.Text = Value
        End Set
    End Property

    ''' <summary>
    ''' These caption properties skip EnsureChildControls; myload later overwrites the texts of
    ''' lbl_DataAllCount1 and the three lbl_PageIndex captions unconditionally, while
    ''' lbl_DataAllCount2 and the two page-size captions keep any text already set.
    ''' </summary>
    <DefaultValue("共(100条记录)"), _
    Category("数据"), _
    Description("描述记录数(共)"), _
    Bindable(True)> _
    Public Property Lbl_DataCount1() As String
        Get
            Return lbl_DataAllCount1.Text
        End Get
        Set(ByVal Value As String)
            lbl_DataAllCount1.Text = Value
        End Set
    End Property

    <DefaultValue("(共100)条记录"), _
    Category("数据"), _
    Description("描述记录数(条记录)"), _
     Bindable(True)> _
    Public Property Lbl_DataCount2() As String
        Get
            Return lbl_DataAllCount2.Text
        End Get
        Set(ByVal Value As String)
            lbl_DataAllCount2.Text = Value
        End Set
    End Property

    <DefaultValue("第(1/10页)"), _
    Category("数据"), _
    Description("描述页数(第)"), _
    Bindable(True)> _
    Public Property Lbl_PageCount1() As String
        Get
            Return lbl_PageIndex1.Text
        End Get
        Set(ByVal Value As String)
            lbl_PageIndex1.Text = Value
        End Set
    End Property

    <DefaultValue("(第1)/(10页)"), _
    Category("数据"), _
    Description("描述页数(\)"), _
    Bindable(True)> _
    Public Property Lbl_PageCount2() As String
        Get
            Return lbl_PageIndex2.Text
        End Get
        Set(ByVal Value As String)
            lbl_PageIndex2.Text = Value
        End Set
    End Property

    <DefaultValue("(第1/10)页"), _
    Category("数据"), _
    Description("描述页数(页)"), _
    Bindable(True)> _
    Public Property Lbl_PageCount3() As String
        Get
            Return lbl_PageIndex3.Text
        End Get
        Set(ByVal Value As String)
            lbl_PageIndex3.Text = Value
        End Set
    End Property

    <DefaultValue("每页显示(100条记录)"), _
    Category("数据"), _
    Description("描述每页记录数(每页显示)"), _
    Bindable(True)> _
    Public Property Lbl_PageSize1() As String
        Get
            Return lbl_PageSizeA.Text
        End Get
        Set(ByVal Value As String)
            lbl_PageSizeA.Text = Value
        End Set
    End Property

    <DefaultValue("(每页显示100)条记录"), _
    Category("数据"), _
    Description("描述每页记录数(条记录)"), _
        Bindable(True)> _
    Public Property Lbl_PageSize2() As String
        Get
            Return lbl_PageSizeB.Text
        End Get
        Set(ByVal Value As String)
            lbl_PageSizeB.Text = Value

        End Set
    End Property

    <DefaultValue("(每页显示100)条记录"), _
    Category("数据"), _
    Description("描述每页记录数(条记录)"), _
    Bindable(True)> _
    Public Property CssClass() As String
        Get
            ' Read when the child controls are built: the class is copied to the buttons and
            ' written into the table cell markup at that moment, so a value set afterwards does
            ' not reach them. Defaults to cssPage.
            If ViewState("css") Is Nothing Then : Return "cssPage" : Else : Return ViewState("css") : End If
        End Get
        Set(ByVal Value As String)
            ViewState("css") = Value
        End Set
    End Property


#End Region

    ''' <summary>
    ''' 显示查询语句
    ''' </summary>
    <CategoryAttribute("显示查询语句"), DefaultValue("")> _
    Public ReadOnly Property GetQuery0() As String
        Get
            ' Stays empty until one of the query builders has run, which is how BindThisPage
            ' decides whether to build the queries.
            If ViewState("myQuery") Is Nothing Then
                Return ""
            Else
                Return ViewState("myQuery")
            End If
        End Get
    End Property
#Region "SQL的查询条件"
    <DefaultValue(""), _
    Category("查询语句"), _
    Description("表名。该字段会加在from的后面，所以多表联合也是可以实现的"), _
    Bindable(True)> _
    Public Property SqlTableNames() As String
        Get
            If ViewState("TableNames") Is Nothing Then
                ' When no table is set, a message goes out through PublicClass.ResponseWrite
                ' instead of a value; if that call returns, the getter yields Nothing.
                PublicClass.ResponseWrite("请给SqlTableNames属性赋值。", True)
            Else

                Return ViewState("TableNames")
            End If
        End Get
        Set(ByVal Value As String)
            ViewState("TableNames") = Value
        End Set
    End Property

    <DefaultValue(""), _
    Category("查询语句"), _
    Description("要显示的字段,可以是 * 。称序会自动加top ，所以不要传入top 。"), _
    Bindable(True)> _
    Public Property SqlColumns() As String
        Get
            If ViewState("SqlColumns") Is Nothing Then
                ' An unset column list falls back to every column.
                Return "*"
            Else
                Return ViewState("SqlColumns")
            End If
        End Get
        Set(ByVal Value As String)
            ViewState("SqlColumns") = Value
        End Set
    End Property

    <DefaultValue(""), _
    Category("高效查询语句"), _
    Description("排序字段"), _
    Bindable(True)> _
    Public Property SqlOrderColumn() As String
        Get
            ' Reported like SqlTableNames when unset; this column is both the sort key and the
            ' seek column of the efficient queries.
            If ViewState("OrderColumn") Is Nothing Then
                PublicClass.ResponseWrite("请给SqlOrderColumn属性赋值。", True)
            Else
                Return ViewState("OrderColumn")
            End If
        End Get
        Set(ByVal Value As String)
            ViewState("OrderColumn") = Value
        End Set
    End Property

    <DefaultValue(""), _
    Category("高效查询语句"), _
    Description("排序字段的类型"), _
    Bindable(True)> _
    Public Property SqlOrderColumnKind() As String
        Get
            If ViewState("OrderColumnKind") Is Nothing Then
                ' Must be int, string, datetime or float: _CreateQuery1 declares the @id variable
                ' from it and writes no declaration for any other value.
                PublicClass.ResponseWrite("请给OrderColumnKind属性赋值。", True)
            Else
                Return ViewState("OrderColumnKind")
            End If
        End Get
        Set(ByVal Value As String)
            ViewState("OrderColumnKind") = Value
        End Set
    End Property

    <Category("高效查询语句"), _
    Description("是否按降序排序。true:降序；false:升序"), _
    Bindable(True)> _
    Public Property IsOrderDesc() As Boolean
        Get
            If ViewState("IsOrderDesc") Is Nothing Then
                ' Unset means descending order in the efficient queries.
                Return True
            Else
                Return ViewState("IsOrderDesc")
            End If
        End Get
        Set(ByVal Value As Boolean)
            ViewState("IsOrderDesc") = Value
        End Set
    End Property

    <DefaultValue("10"), _
    Category("查询语句"), _
    Description("每一页的记录数"), _
    Bindable(True)> _
    Public Property SqlPageSize() As Integer
        Get
            EnsureChildControls()
            ' Shares lbl_PageSize with Value_PageSize, so both properties set the same page size;
            ' an empty label reads as 20.
            If lbl_PageSize.Text = "" Then
                Return "20"
            Else
                Return lbl_PageSize.Text
            End If
        End Get
        Set(ByVal Value As Integer)
            EnsureChildControls()
            lbl_PageSize.Text = Value
        End Set
    End Property

    <DefaultValue(""), _
    Category("查询语句"), _
    Description("查询条件，加在where 的后面"), _
    Bindable(True)> _
    Public Property SqlQuery() As String
        Get
            ' Joins the two conditions as written, without parentheses: with SetQuery "a=1" and a
            ' request condition "b=2" it returns "a=1 and b=2"; with only one set it returns that
            ' one, and with neither an empty string.
            If SetQuery = "" Then
                If ViewState("Query") Is Nothing Then
                    Return ""
                Else
                    Return ViewState("Query")
                End If
            Else
                If Convert.ToString(ViewState("Query")) = "" Then
                    Return ViewState("SetQuery")
                Else
                    Return ViewState("SetQuery") + " and " + ViewState("Query")
                End If
            End If
        End Get
        Set(ByVal Value As String)
            ViewState("Query") = Value
        End Set
    End Property

    <DefaultValue(""), _
    Category("高级查询语句"), _
    Description("全能查询语句：主键"), _
    Bindable(True)> _
    Public Property SqlPowerIDColumn() As String
        Get
            If ViewState("PowerIDColumn") = Nothing Then
                ' An unset key column is reported through PublicClass.ResponseWrite, and the
                ' getter then yields Nothing.
                PublicClass.ResponseWrite("没有设置SqlPowerOrderColumnA的属性", True)
            Else
                Return ViewState("PowerIDColumn")
            End If
        End Get
        Set(ByVal Value As String)
            ViewState("PowerIDColumn") = Value
        End Set
    End Property

    <DefaultValue(""), _
    Category("高级查询语句"), _
    Description("全能查询语句：排序字段。可以是多个排序字段"), _
    Bindable(True)> _
    Public Property SqlPowerOrderColumnA() As String
        Get
            If ViewState("PowerOrderColumnA") = Nothing Then
                ' Unlike the key column, this getter returns the stored value even after
                ' reporting. The nested query sorts its inner TOP {a} and its final result by
                ' order A and its middle step by order B, so B must run opposite to A for the
                ' middle TOP to pick the last page-size keys of the inner set, e.g. A "AddedDate
                ' desc" with B "AddedDate asc".
                PublicClass.ResponseWrite("没有设置SqlPowerOrderColumnA的属性", True)
            End If
            Return ViewState("PowerOrderColumnA")
        End Get
        Set(ByVal Value As String)
            ViewState("PowerOrderColumnA") = Value
        End Set
    End Property

    <DefaultValue(""), _
    Category("高级查询语句"), _
    Description("全能查询语句：排序字段。可以是多个排序字段"), _
    Bindable(True)> _
    Public Property SqlPowerOrderColumnB() As String
        Get
            If ViewState("PowerOrderColumnB") = Nothing Then
                PublicClass.ResponseWrite("没有设置SqlPowerOrderColumnB的属性", True)
            End If
            Return ViewState("PowerOrderColumnB")
        End Get
        Set(ByVal Value As String)
            ViewState("PowerOrderColumnB") = Value
        End Set
    End Property

    <DefaultValue(""), _
    Category("高级查询语句"), _
    Description("全能查询语句：排序字段。可以是多个排序字段"), _
    Bindable(True)> _
    Public Property SqlPowerHasMoreValue() As Boolean
        Get
            ' When true, the key column is appended to each ORDER BY of the paging query as a
            ' tie-breaker, with desc in the inner and outer sorts and without it in the middle
            ' sort; FirstQuery and LastQueryTemplate stay unchanged.
            If ViewState("PowerHasMoreValue") = Nothing Then
                Return False
            Else
                Return ViewState("PowerHasMoreValue")
            End If
        End Get
        Set(ByVal Value As Boolean)
            ViewState("PowerHasMoreValue") = Value
        End Set
    End Property
#End Region

#Region "共用属性"

    <DefaultValue("1"), _
    Category("共用属性"), _
    Description("设置数据源的类型。1：DataTable；2：BaseTitle；3：IntroductionTitle 。其他待定"), _
    Bindable(True)> _
    Public Property SetDataSourceKind() As Integer
        Get
            ' 1, the default, binds a DataTable; 2 and 3 bind a BaseTitle array; 4 binds the
            ' result of RunSqlStructCusTitle. Any other value leaves the target's data source as
            ' it was before DataBind.
            If ViewState("DataSourceKind") Is Nothing Then
                Return 1
            Else
                Return ViewState("DataSourceKind")

            End If
        End Get
        Set(ByVal Value As Integer)
            ViewState("DataSourceKind") = Value
        End Set
    End Property

    <DefaultValue("1"), _
    Category("共用属性"), _
    Description("如果使用了BaseTitle，如果有时间的话，需要设置时间格式。"), _
    Bindable(True)> _
    Public Property SetDateFormat() As String
        Get
            ' Passed with the page size and the two title counts to RunSqlStructBaseTitle when
            ' SetDataSourceKind is 2 or 3; unset reads as an empty string.
            If ViewState("DateFormat") Is Nothing Then
                Return ""
            Else
                Return ViewState("DateFormat")
            End If
        End Get
        Set(ByVal Value As String)
            ViewState("DateFormat") = Value
        End Set
    End Property

    <DefaultValue("1"), _
    Category("共用属性"), _
    Description("如果使用了BaseTitle，如果有时间的话，需要设置时间格式。"), _
    Bindable(True)> _
    Public Property SetTitleCount() As Integer
        Get
            ' Unset reads as 0; only used as an argument to RunSqlStructBaseTitle, as is
            ' SetIntroTitleCount below.
            If ViewState("TitleCount") Is Nothing Then
                Return 0
            Else
                Return ViewState("TitleCount")
            End If
        End Get
        Set(ByVal Value As Integer)
            ViewState("TitleCount") = Value
        End Set
    End Property

    <DefaultValue("1"), _
    Category("共用属性"), _
      Description("如果使用了BaseTitle，如果有时间的话，需要设置时间格式。"), _
      Bindable(True)> _
      Public Property SetIntroTitleCount() As Integer
        Get
            If ViewState("IntroTitleCount") Is Nothing Then
                Return 0
            Else
                Return ViewState("IntroTitleCount")
            End If
        End Get
        Set(ByVal Value As Integer)
            ViewState("IntroTitleCount") = Value
        End Set
    End Property

    <DefaultValue(""), _
    Category("共用属性"), _
    Description("显示数据的控件。包括DataGrid、DataList、Repeater、DropDownList等可以用DataSet绑顶的所有控件"), _
    Bindable(True)> _
     Public Property PubShowDataObject() As Object
        Get
            ' The target is held in a plain field, not view state, so it must be assigned on every
            ' request before a paging button, page link or GO click is handled. It is used
            ' late-bound: anything with DataSource and DataBind members works.
            If obj_ShowData Is Nothing Then
                PublicClass.ResponseWrite("没有设置显示数据的控件。即PubShowDataObject属性", True)
            Else
                Return obj_ShowData
            End If
        End Get
        Set(ByVal Value As Object)
            obj_ShowData = Value
        End Set

    End Property

    <DefaultValue("GO"), _
      Category("共用属性"), _
      Description("翻页算法。1：高效算法；2：万能算法"), _
        Bindable(True)> _
       Public Property SetSQLKind() As String
        Get
            ' "1" when unset, which selects the efficient seek queries in CreateQuery;
            ' bindShowDataObject uses the nested offset formula only when the value is exactly
            ' "2".
            If ViewState("SQLKind") Is Nothing Then
                Return "1"
            Else
                Return ViewState("SQLKind")
            End If
        End Get
        Set(ByVal value As String)
            ViewState("SQLKind") = value
        End Set
    End Property

    <DefaultValue(""), Category("共用属性"), _
    Bindable(True), _
    Description("数据库类型.1：MS SQL Server；2：OleDb。其他未定义。")> _
     Public Property PubDataIsSQL() As String
        Get
            If ViewState("DataIsSQL") Is Nothing Then
                Return "1"
            Else
                Return ViewState("DataIsSQL")
            End If
        End Get
        Set(ByVal value As String)
            ViewState("DataIsSQL") = value
            EnsureChildControls()
        End Set
    End Property

    <DefaultValue(""), _
    Category("共用属性"), _
     Description("修改连接字符串"), _
      Bindable(True)> _
    Public Property PubConnString() As String
        Get
            ' The connection string lives on the dal field, created with each control instance, so
            ' it is not carried across postbacks and must be set on every request before any query
            ' runs.
            Return dal.cnString
        End Get
        Set(ByVal Value As String)
            EnsureChildControls()
            dal.cnString = Value
        End Set
    End Property
#End Region

#Region "变量申明 "
    ''' <summary>
    ''' One data access object per control instance; every query goes through it, and its ErrorMsg
    ''' is checked after the count and after each bind.
    ''' </summary>
    Dim dal As New DataAccessLayer
    Dim obj_ShowData As Object
    Private btn_Prev As New LinkButton
    Private btn_Next As New LinkButton
    Private btn_First As New LinkButton
    Private btn_Last As New LinkButton
    Private lbl_DataAllCount1 As New Label
    Private lbl_DataAllCount As New Label
    Private lbl_DataAllCount2 As New Label
    Private lbl_PageIndex1 As New Label
    Private lbl_PageIndex As New Label
    Private lbl_PageIndex2 As New Label
    Private lbl_PageCount As New Label
    Private lbl_PageIndex3 As New Label
    Private lbl_PageSizeA As New Label
    Private lbl_PageSize As New Label
    Private lbl_PageSizeB As New Label
    ''' <summary>
    ''' Left as Nothing until CreateChildControls builds the tree; that method uses txt_PageNo being
    ''' Nothing as its guard.
    ''' </summary>
    Private txt_PageNo As ZENVORIATextBox
    Private btn_GO As LinkButton
    ''' <summary>
    ''' Holds the numbered page links, one repeater item per link; bindShowDataObject rebinds it
    ''' after every page change.
    ''' </summary>
    Private Rpt_pageList As New Repeater

#End Region

    Protected Overrides Sub OnInit(ByVal e As EventArgs)

        MyBase.OnInit(e)

    End Sub

#Region "页面加载及初始化"
    Private Sub myload()
        ' These IDs form the client IDs that WritePageJS looks up, such as ClientID + "_btn_Prev"
        ' under this naming container, so renaming one breaks the matching keyboard shortcut.
        btn_Prev.ID = "btn_Prev"
        btn_Next.ID = "btn_Next"
        btn_First.ID = "btn_First"
        btn_Last.ID = "btn_Last"
        lbl_DataAllCount1.ID = "lbl_AllCount1"
        lbl_DataAllCount.ID = "lbl_AllCount11"
        lbl_DataAllCount2.ID = "lbl_AllCount2"
        lbl_PageIndex1.ID = "lbl_PageIndex1"
        lbl_PageIndex.ID = "lbl_PageIndex11"
        lbl_PageIndex2.ID = "lbl_PageIndex2"
        lbl_PageCount.ID = "lbl_PageIndex21"
        lbl_PageIndex3.ID = "lbl_PageIndex3"
        lbl_PageSizeA.ID = "lbl_PageSize1"
        lbl_PageSize.ID = "lbl_PageSize"
        lbl_PageSizeB.ID = "lbl_PageSize2"
        Rpt_pageList.ID = "RptPageList"

        ' bindShowDataObject reads these letters: a first page, b previous, c next, d last; page
        ' numbers from the links and the GO box take its other branch.
        btn_Prev.CommandArgument = "b"
        btn_Next.CommandArgument = "c"
        btn_First.CommandArgument = "a"
        btn_Last.CommandArgument = "d"

        If btn_Prev.Text.Length = 0 Then btn_Prev.Text = "上一页"
        If btn_Next.Text.Length = 0 Then btn_Next.Text = "下一页"
        If btn_First.Text.Length = 0 Then btn_First.Text = "首页"
        If btn_Last.Text.Length = 0 Then btn_Last.Text = "末页"
        ' Assigned before the labels join the control tree, so they serve as first-request values;
        ' the count, index and page count are replaced by each later count and bind.
        lbl_DataAllCount1.Text = "共"
        lbl_DataAllCount.Text = "0"
        If lbl_DataAllCount2.Text.Length = 0 Then lbl_DataAllCount2.Text = "条记录"

        lbl_PageIndex1.Text = "第"
        lbl_PageIndex.Text = "1"
        lbl_PageIndex2.Text = "/"
        lbl_PageCount.Text = "1"
        lbl_PageIndex3.Text = "页"
        ' Page size and the two captions are only filled when empty, so texts set earlier are
        ' kept.
        If lbl_PageSize.Text.Length = 0 Then lbl_PageSize.Text = "20"
        If lbl_PageSizeA.Text.Length = 0 Then lbl_PageSizeA.Text = "每页显示"
        If lbl_PageSizeB.Text.Length = 0 Then lbl_PageSizeB.Text = "条记录"

        '-以下为可设属性
        lbl_DataAllCount.ForeColor = System.Drawing.Color.Red
        ' The numeric labels are coloured red to stand apart from the captions.
        lbl_PageIndex.ForeColor = System.Drawing.Color.Red
        lbl_PageCount.ForeColor = System.Drawing.Color.Red
        '-以上为可设属性
    End Sub

    ''' <summary>
    ''' Writes a keyboard handler into the page. It is registered under the key "a", so only one
    ''' such script is emitted per page even if the page holds several pagers.
    ''' </summary>
    Private Sub WritePageJS()

        Dim strClientID As String
        Dim str As New System.Text.StringBuilder
        str.Append("<script language=""javascript"">")
        str.Append("function page(){")
        ' Key presses inside form fields are ignored, so typing in a text box or moving through a
        ' list does not turn pages.
        str.Append("switch (event.srcElement.type){")
        str.Append("	case ""text"": case ""hidden"":case ""password"":case ""file"":")
        str.Append("	case ""textarea"": case ""checkbox"":case ""radio"":case ""select-one"":")
        str.Append("	case ""select-multiple"": return;}	")
        str.Append("ikeyCode=window.event.keyCode;")
        str.Append("switch(ikeyCode){")
        ' Codes 37 and 33 click the previous button, 39 and 34 the next, 36 the first and 35 the
        ' last, through the server button IDs built from this control's ClientID.
        str.Append("	case 37: case 33:")
        strClientID = Me.ClientID
        str.Append("		document.getElementById(""" & strClientID & "_btn_Prev"").click();break;")
        str.Append("	case 39: case 34:")
        str.Append("		document.getElementById(""" & strClientID & "_btn_Next"").click();break;")
        str.Append("	case 36:")
        str.Append("		document.getElementById(""" & strClientID & "_btn_First"").click();break;")
        str.Append("	case 35:")
        str.Append("		document.getElementById(""" & strClientID & "_btn_Last"").click();break;")
        str.Append("}")
        ' The digit handling runs only when both the page box and the GO button exist.
        str.Append("txt = document.getElementById(""" & strClientID & "_txt_No"");")
        str.Append("go = document.getElementById(""" & strClientID & "_btn_GO"");")
        str.Append(" if (txt) {")
        str.Append("  if (go) {")
        str.Append("    switch(ikeyCode){")
        ' Digit codes 49 to 57 and keypad codes 97 to 105 write 1 to 9 into the page box, 48 and
        ' 96 write 10, and GO is clicked, so btn_GO_click clamps and binds the chosen page.
        str.Append("	  case 49: case 97:txt.value = ""1"";go.click();break;")
        str.Append("		case 50: case 98:txt.value = ""2"";go.click();break;")
        str.Append("		case 51: case 99:txt.value = ""3"";go.click();break;")
        str.Append("		case 52: case 100:txt.value = ""4"";go.click();break;")
        str.Append("		case 53: case 101:txt.value = ""5"";go.click();break;")
        str.Append("		case 54: case 102:txt.value = ""6"";go.click();break;")
        str.Append("		case 55: case 103:txt.value = ""7"";go.click();break;")
        str.Append("		case 56: case 104:txt.value = ""8"";go.click();break;")
        str.Append("		case 57: case 105:txt.value = ""9"";go.click();break;")
        str.Append("		case 48: case 96:txt.value = ""10"";go.click();break;")
        str.Append("}}}")
        ' The handler replaces body.onkeydown for the whole document.
        str.Append("}document.body.focus();document.body.onkeydown=page;</script>")
        Me.Page.RegisterStartupScript("a", str.ToString())

    End Sub

    Protected Overrides Sub CreateChildControls()

        ' myload runs on each call, but the tree itself is built only while txt_PageNo is still
        ' Nothing, so a second call adds no duplicate controls.
        myload()
        If txt_PageNo Is Nothing Then
            ' The script is registered only when the tree is first built.
            WritePageJS()
            txt_PageNo = New ZENVORIATextBox
            btn_GO = New LinkButton
            txt_PageNo.ID = "txt_No"
            btn_GO.ID = "btn_GO"
            btn_GO.Text = "GO"
            txt_PageNo.Width = Unit.Pixel(25)
            txt_PageNo.Attributes.Add("size", "2")
            btn_GO.Font.Bold = True


     
            btn_Prev.CssClass = CssClass
            btn_Next.CssClass = CssClass
            btn_First.CssClass = CssClass
            btn_Last.CssClass = CssClass
            btn_GO.CssClass = CssClass

            ' All four navigation buttons share one handler, which passes the clicked button's
            ' CommandArgument on.
            AddHandler btn_Prev.Click, AddressOf btn_Page_click
            AddHandler btn_Next.Click, AddressOf btn_Page_click
            AddHandler btn_First.Click, AddressOf btn_Page_click
            AddHandler btn_Last.Click, AddressOf btn_Page_click
            AddHandler btn_GO.Click, AddressOf btn_GO_click

            ' Each item built by this template must contain a LinkButton with ID linkBtnID, which
            ' bindShowDataObject looks up to set its text and page number; its command reaches the
            ' ItemCommand handler.
            Rpt_pageList.ItemTemplate = New AddLinkButtonTemplate
            AddHandler Rpt_pageList.ItemCommand, AddressOf Rpt_pageList_ItemCommand

            ' The pager renders as one table row whose cells hold counts, page position, page
            ' size, links, navigation buttons and the GO box, in the order they are added.
            Me.Controls.Add(New LiteralControl("<table ID=""Tbl_Page"" width=""100%"" height=""26""  border=""0"" cellpadding=""0"" cellspacing=""1""><tr><TD ID=""TD_DataCount"" align=""center"" class='" & CssClass & "'>"))
            Me.Controls.Add(lbl_DataAllCount1)
            Me.Controls.Add(lbl_DataAllCount)
            Me.Controls.Add(lbl_DataAllCount2)
            Me.Controls.Add(New LiteralControl("</TD><TD ID=""TD_PageCount"" align=""center"" class='" & CssClass & "'>"))
            Me.Controls.Add(lbl_PageIndex1)
            Me.Controls.Add(lbl_PageIndex)
            Me.Controls.Add(lbl_PageIndex2)
            Me.Controls.Add(lbl_PageCount)
            Me.Controls.Add(lbl_PageIndex3)
            Me.Controls.Add(New LiteralControl("</TD><TD ID=""TD_PageSize"" align=""center"" class='" & CssClass & "'>"))
            Me.Controls.Add(lbl_PageSizeA)
            Me.Controls.Add(lbl_PageSize)
            Me.Controls.Add(lbl_PageSizeB)
            ' A view state value of "0" under IsShowPageIndex drops the numbered links cell; any
            ' other value, including none, keeps it. IsShowPageUpDown does the same for the four
            ' navigation buttons in the two blocks below, and both must be set before the tree is
            ' built.
            If (Not ViewState("IsShowPageIndex") = "0") Then
                Me.Controls.Add(New LiteralControl("</TD><TD ID=""TD_Navi"" align=""center""  class='" & CssClass & "'>"))
                Me.Controls.Add(Rpt_pageList)
            End If
            If (Not ViewState("IsShowPageUpDown") = "0") Then
                Me.Controls.Add(New LiteralControl("</TD><TD ID=""TD_First"" align=""center""  class='" & CssClass & "'>"))
                Me.Controls.Add(btn_First)
                Me.Controls.Add(New LiteralControl("</TD><TD ID=""TD_Prev"" align=""center""  class='" & CssClass & "'>"))
                Me.Controls.Add(btn_Prev)
            End If
            If (Not ViewState("IsShowPageUpDown") = "0") Then
                Me.Controls.Add(New LiteralControl("</TD><TD ID=""TD_Next"" align=""center""  class='" & CssClass & "'>"))
                Me.Controls.Add(btn_Next)
                Me.Controls.Add(New LiteralControl("</TD><TD ID=""TD_Last"" align=""center""  class='" & CssClass & "'>"))
                Me.Controls.Add(btn_Last)
            End If
            Me.Controls.Add(New LiteralControl("</TD><TD ID=""TD_PageNo"" align=""center""  class='" & CssClass & "'>"))
            Me.Controls.Add(txt_PageNo)
            Me.Controls.Add(New LiteralControl("&nbsp;"))
            Me.Controls.Add(btn_GO)
            Me.Controls.Add(New LiteralControl("</TD></TR></table>"))
        End If
    End Sub
    ''' <summary>
    ''' Any access to Controls builds the child tree first, so the framework and callers never see
    ''' it empty.
    ''' </summary>
    Public Overrides ReadOnly Property Controls() As System.Web.UI.ControlCollection
        Get
            EnsureChildControls()
            Return MyBase.Controls
        End Get
    End Property
#End Region

#Region "页面控件事件处理"

    Private Sub btn_Page_click(ByVal Sender As Object, ByVal E As System.EventArgs)
        ' Sender is used late-bound; the CommandArgument is one of the letters a to d set in
        ' myload.
        bindShowDataObject(Sender.CommandArgument)
    End Sub

    Private Sub btn_GO_click(ByVal Sender As Object, ByVal E As System.EventArgs)
        ' With no records there is no page to jump to.
        If Value_DataAllCount = 0 Then Exit Sub
        Dim toPage = txt_PageNo.Text
        ' Val and Fix turn the typed text into a whole number: "12.7" becomes 12, and text with no
        ' leading digits becomes 0, which the next line raises to 1; with 10 pages a typed 25 is
        ' lowered to 10.
        toPage = Fix(Val(toPage))
        If Integer.Parse(toPage) < 1 Then toPage = "1"
        If Integer.Parse(toPage) > Integer.Parse(Value_PageCount) Then toPage = Value_PageCount
        bindShowDataObject(toPage)
        ' The box is emptied after binding so the next entry starts fresh.
        txt_PageNo.Text = ""
    End Sub


    Private Sub Rpt_pageList_ItemCommand(ByVal Sender As Object, ByVal E As RepeaterCommandEventArgs)
        ' The argument is the page number stored on the link during the last bind, so it takes the
        ' numeric branch of bindShowDataObject.
        bindShowDataObject(E.CommandArgument)
    End Sub


#End Region

#Region " 绑定数据 "
    ''' <summary>
    ''' Binds one page: toPageIndex is a letter from a to d or a page number, the matching stored
    ''' query is chosen and its {a} placeholder filled with a row offset, the result goes to
    ''' PubShowDataObject, then the button states and numbered links are rebuilt for the new page.
    ''' </summary>
    Private Sub bindShowDataObject(ByVal toPageIndex As String)
        OnDataBindBefore(Me, New System.EventArgs)
        If obj_ShowData Is Nothing Then
            PublicClass.ResponseWrite("请给PubShowDataObject属性赋值。也就是显示数据的控件！", True)
        End If
        ' Both values are read before the Select changes the page index, so the offsets below use
        ' the page being left.
        Dim nowPageIndex As Integer = Value_PageIndex
        Dim newPageSize As Integer = Value_PageSize
        Dim myQuery As String

        Select Case toPageIndex
            Case "a"
                ' The first-page query is built on demand, then the page index is reset to 1 and
                ' the count refreshed, which also prepares LastQuery.
                myQuery = ViewState("FirstQuery")
                If myQuery Is Nothing Or myQuery = "" Then
                    CreateQuery()
                    myQuery = ViewState("FirstQuery")
                End If
                Value_PageIndex = "1"
                GetDataCount()
            Case "b"
                If Integer.Parse(Value_PageIndex) < 1 Then Return
                myQuery = ViewState("myQuery")
                ' Offset for the previous page, e.g. page size 10 leaving page 3: the nested form
                ' takes the top 10*(3-1)=20 keys and keeps the last 10, rows 11 to 20; the seek
                ' form uses 10*(3-2)+1=11, so the page starts at row 11.
                If SetSQLKind = "2" Then
                    myQuery = myQuery.Replace("{a}", newPageSize * (nowPageIndex - 1))
                Else
                    myQuery = myQuery.Replace("{a}", newPageSize * (nowPageIndex - 2) + 1)
                End If
                Value_PageIndex = Value_PageIndex - 1
            Case "c"
                ' From the second-to-last page, next goes straight to the last-page query, which
                ' returns only the rows left over. Otherwise, with size 10 leaving page 2, the
                ' nested form uses 30 and the seek form 21, both giving rows 21 to 30; on the last
                ' page nothing is bound.
                If Integer.Parse(Value_PageIndex) = Integer.Parse(Value_PageCount) - 1 Then
                    myQuery = ViewState("LastQuery")
                    Value_PageIndex = Value_PageCount
                ElseIf Integer.Parse(Value_PageIndex) < Integer.Parse(Value_PageCount) Then
                    myQuery = ViewState("myQuery")
                    If SetSQLKind = "2" Then
                        myQuery = myQuery.Replace("{a}", newPageSize * (nowPageIndex + 1))
                    Else
                        myQuery = myQuery.Replace("{a}", newPageSize * nowPageIndex + 1)
                    End If
                    Value_PageIndex = Value_PageIndex + 1
                Else
                    Return
                End If
            Case "d"
                ' The last-page query as filled by the most recent GetDataCount.
                myQuery = ViewState("LastQuery")
                Value_PageIndex = Value_PageCount
            Case Else
                ' A page number equal to the page count uses the last-page query. Otherwise, for
                ' page 4 with size 10, the nested form uses 40 and the seek form 31; toPageIndex
                ' is a string and is converted implicitly in the arithmetic.
                If (Integer.Parse(toPageIndex) = Integer.Parse(Value_PageCount)) Then
                    myQuery = ViewState("LastQuery")
                    Value_PageIndex = Value_PageCount
                Else
                    myQuery = ViewState("myQuery")
                    If SetSQLKind = "2" Then
                        myQuery = myQuery.Replace("{a}", newPageSize * toPageIndex)
                    Else
                        myQuery = myQuery.Replace("{a}", newPageSize * (toPageIndex - 1) + 1)
                    End If
                End If
                Value_PageIndex = toPageIndex
        End Select


        Select Case SetDataSourceKind
            Case 1
                ' Each kind calls its own dal method with the finished query; kinds 2 and 3 also
                ' pass the page size and the title and date settings.
                obj_ShowData.DataSource = dal.RunSqlDataTable(myQuery)
            Case 2, 3
                Dim dataTitle() As BaseTitle = dal.RunSqlStructBaseTitle(myQuery, newPageSize, SetTitleCount, SetDateFormat, SetIntroTitleCount)
                ' When the BaseTitle call returns more entries than there are records, only the
                ' first Value_DataAllCount entries are copied into a new array: with 3 records and
                ' 10 entries, 3 are bound; with no records nothing is bound.
                If Value_DataAllCount < dataTitle.Length Then
                    Dim dataAllCount As Integer = Value_DataAllCount
                    Select Case dataAllCount
                        Case 0
                            obj_ShowData.DataSource = Nothing
                        Case Else
                            Dim m(dataAllCount - 1) As BaseTitle
                            Dim mi As Integer = 0
                            Dim dt As BaseTitle
                            For Each dt In dataTitle
                                m(mi).ID = dt.ID
                                m(mi).URL = dt.URL
                                m(mi).Title = dt.Title
                                m(mi).AllTitle = dt.AllTitle
                                m(mi).AddedDate = dt.AddedDate
                                m(mi).Hits = dt.Hits
                                m(mi).ImagePath = dt.ImagePath
                                m(mi).Introduction = dt.Introduction
                                mi = mi + 1
                                If mi = dataAllCount Then Exit For
                            Next
                            obj_ShowData.DataSource = m
                    End Select
                Else
                    obj_ShowData.DataSource = dataTitle
                End If
            Case 4
                obj_ShowData.DataSource = dal.RunSqlStructCusTitle(myQuery, newPageSize)
        End Select
        ' The data is bound before the error text is checked; an ErrorMsg longer than two
        ' characters counts as an error and is reported.
        obj_ShowData.DataBind()
        If dal.ErrorMsg.Length > 2 Then
            PublicClass.ResponseWrite(dal.ErrorMsg, True)
        End If

        btn_First.Enabled = True
        btn_Last.Enabled = True
        btn_Next.Enabled = True
        btn_Prev.Enabled = True
        ' All four buttons are re-enabled, then first and previous are switched off on page 1,
        ' next and last on the final page, and all four when there are no records; GO is switched
        ' off with no records or a single page.
        If Value_PageIndex = "1" Or Value_DataAllCount = 0 Then btn_First.Enabled = False : btn_Prev.Enabled = False
        If Value_PageIndex = Value_PageCount Or Value_DataAllCount = 0 Then btn_Next.Enabled = False : btn_Last.Enabled = False
        If Value_DataAllCount = 0 Or Value_PageCount = 1 Then btn_GO.Enabled = False
        '上面是页面的功能。
        Dim toPageNum As Integer = 10
        ' Builds a window of numbered links, ten pages per window. With at most ten pages the
        ' links run from 1 to the page count. Otherwise item 0 and item 11 are "..." links to the
        ' pages just before and after the window, and the first window has no leading link.
        Dim mydt As New DataTable
        Dim mydr As DataRow
        mydt.Columns.Add("a1")

        Dim allPage As Integer = Value_PageCount
        Dim nowPage As Integer = Value_PageIndex
        ' cyNum is the zero-based window holding the current page: page 14 gives (14-1)\10 = 1,
        ' the window 11 to 20.
        Dim cyNum As Integer = (nowPage - 1) \ toPageNum
        Dim cyFirst As Integer = 1
        Dim cyLast As Integer = toPageNum

        If allPage <= toPageNum Then
            cyLast = allPage
        Else
            If nowPage < toPageNum + 1 Then
                ' Page in the first window: items 1 to 11, pages 1 to 10 and a trailing "..." to
                ' page 11.
                cyLast = toPageNum + 1
            Else
                ' Trace with 25 pages: on page 14 the items run 0 to 11, "..." to 10, pages 11 to
                ' 20, "..." to 21; on page 23 the last window is short, (25-1) Mod 10 + 1 = 5, so
                ' items 0 to 5 give "..." to 20 and pages 21 to 25.
                cyFirst = 0

                If cyNum < (allPage - 1) \ toPageNum Then
                    cyLast = toPageNum + 1
                Else
                    cyLast = (allPage - 1) Mod toPageNum + 1
                End If
            End If
        End If
        ' From here cyNum is the page offset added to each item number, 10 for the second window.
        cyNum = cyNum * toPageNum
        ' Only the row count matters; each empty row becomes one repeater item, and with zero
        ' pages the loop adds none.
        For id As Integer = cyFirst To cyLast
            mydr = mydt.NewRow
            mydt.Rows.Add(mydr)
        Next

        Rpt_pageList.DataSource = mydt
        Rpt_pageList.DataBind()
        Dim aPage As Integer
        Dim refNum As Integer
        Dim btn_page As LinkButton
        aPage = cyFirst

        For Each myRepeaterItem As RepeaterItem In Rpt_pageList.Items
            btn_page = CType(myRepeaterItem.FindControl("linkBtnID"), LinkButton)
            refNum = aPage + cyNum
            ' Items 0 and 11 are the "..." jumps; the others show the page number, dashed for the
            ' current page and bracketed otherwise.
            Select Case aPage
                Case 0
                    btn_page.Text = "..." & "&nbsp;"
                Case toPageNum + 1
                    btn_page.Text = "..." & "&nbsp;"
                Case Else
                    If refNum = Value_PageIndex Then
                        btn_page.Text = "-" & refNum & "-" & "&nbsp;"
                    Else
                        btn_page.Text = "[" & refNum & "]" & "&nbsp;"
                    End If
            End Select
            ' The page number travels as the command argument to Rpt_pageList_ItemCommand.
            btn_page.CommandArgument = refNum
            aPage = aPage + 1
        Next myRepeaterItem

        OnDataBindAfter(Me, New System.EventArgs)
    End Sub

#End Region

#Region "获取总记录数"
    ''' <summary>
    ''' Counts the rows matching the table and condition, stores the count and page count, and fills
    ''' the last-page query. It reads LastQueryTemplate, so one of the query builders must have run
    ''' first.
    ''' </summary>
    Private Sub GetDataCount()
        Dim sbd = New StringBuilder
        Dim _sqlTable As String = SqlTableNames
        Dim _sqlQuery As String = SqlQuery
        sbd.Append(" select count(1) from ")
        sbd.Append(_sqlTable)
        ' A condition of one character or less is treated as no condition, here and in both query
        ' builders.
        If _sqlQuery.Length > 1 Then
            sbd.Append(" where ")
            sbd.Append(_sqlQuery)
        End If
        Value_DataAllCount = dal.RunSqlGetID(sbd.ToString)
        ' On a data error the count is set to 0 and the message reported.
        If dal.ErrorMsg.Length > 2 Then
            Value_DataAllCount = "0"
            PublicClass.ResponseWrite(dal.ErrorMsg, True)
        End If
        Dim dataCount As Integer = Value_DataAllCount
        Dim pageSize As Integer = Value_PageSize
        ' The page count rounds up: 95 rows at 10 per page give 9 + 1 = 10 pages, and the last
        ' page takes {o} = 95 - 10*9 = 5 rows; 100 rows give 10 pages with {o} = 10. With no rows
        ' there are 0 pages and {o} becomes the page size.
        Value_PageCount = dataCount \ pageSize + IIf((dataCount Mod pageSize) = 0, 0, 1)
        ViewState("LastQuery") = ViewState("LastQueryTemplate").Replace("{o}", dataCount - pageSize * (Value_PageCount - 1))
    End Sub
#End Region

#Region "创建查询语句"

#Region "万能分页查询语句生成"
    ''' <summary>
    ''' Builds the nested TOP queries: the keys of a page are found by taking the top {a} keys in
    ''' order A, keeping the last page-size of them by reversing to order B, then selecting the full
    ''' rows for those keys in order A. {a} stays a placeholder for bindShowDataObject.
    ''' </summary>
    Private Sub _CreateQuery2()
        ViewState("myQuery") = ""
        ViewState("FirstQuery") = ""
        ViewState("LastQuery") = ""

        Dim sbd = New StringBuilder(300)
        Dim _sqlTable As String = SqlTableNames
        Dim _sqlColums As String = SqlColumns
        Dim _sqlQuery As String = SqlQuery
        Dim _sqlPageSize As Integer = Value_PageSize
        Dim sqlOrderColumn1 As String = SqlPowerOrderColumnA()
        Dim sqlOrderColumn2 As String = SqlPowerOrderColumnB()
        ' Order A without the word desc, e.g. "AddedDate desc" gives "AddedDate"; it is added to
        ' the inner select list only when it differs from the key column, so the derived table aa
        ' has the column order B sorts on.
        Dim sqlOrderColumn3 As String = sqlOrderColumn1.Replace("desc", "").Trim
        Dim sqlIDColumn As String = SqlPowerIDColumn()
        Dim sqlHasMoreValue As Boolean = SqlPowerHasMoreValue()
        sbd.Append(" select ")
        sbd.Append(_sqlColums)
        sbd.Append(" from ")
        sbd.Append(_sqlTable)
        sbd.Append(" where ")
        sbd.Append(sqlIDColumn)
        sbd.Append(" in ( ")
        sbd.Append(" select top ")
        sbd.Append(_sqlPageSize)
        sbd.Append(" ")
        sbd.Append(sqlIDColumn)
        sbd.Append("  from (")    '--万能分页
        sbd.Append(" select top {a} ")
        sbd.Append(sqlIDColumn)


        If sqlOrderColumn3 <> sqlIDColumn Then
            sbd.Append(" , ")
            sbd.Append(sqlOrderColumn3)
        End If

        sbd.Append(" from ")
        sbd.Append(_sqlTable)

        If _sqlQuery.Length > 1 Then
            sbd.Append(" where ")
            sbd.Append(_sqlQuery)
        End If
        sbd.Append(" order by ")
        sbd.Append(sqlOrderColumn1)
        If sqlHasMoreValue Then
            sbd.Append(" ,")
            sbd.Append(sqlIDColumn)
            sbd.Append(" desc")
        End If
        sbd.Append(" ) as aa order by ")
        sbd.Append(sqlOrderColumn2)
        If sqlHasMoreValue Then
            sbd.Append(" ,")
            sbd.Append(sqlIDColumn)
        End If
        sbd.Append(" )order by ")
        sbd.Append(sqlOrderColumn1)
        If sqlHasMoreValue Then
            sbd.Append(" ,")
            sbd.Append(sqlIDColumn)
            sbd.Append(" desc")
        End If
        ViewState("myQuery") = sbd.ToString()
        sbd.Remove(0, sbd.Length)

        '--以上是生成的分页语句，下面是生成的第一页语句
        sbd.Append(" select top ")
        ' The first page needs no offset: the top page-size rows in order A.
        sbd.Append(_sqlPageSize)
        sbd.Append(" ")
        sbd.Append(_sqlColums)
        sbd.Append(" from ")
        sbd.Append(_sqlTable)
        If _sqlQuery.Length > 1 Then
            sbd.Append(" where ")
            sbd.Append(_sqlQuery)
        End If
        sbd.Append(" order by ")
        sbd.Append(sqlOrderColumn1)
        ViewState("FirstQuery") = sbd.ToString()
        sbd.Remove(0, sbd.Length)

        '--以上为第一页语句，下面是末页语句
        sbd.Append(" select * from (select top ")
        ' The last page takes the {o} leftover rows in order B and re-sorts them in order A;
        ' GetDataCount fills {o} from the record count.
        sbd.Append("{o}")
        sbd.Append(" ")
        sbd.Append(_sqlColums)
        sbd.Append(" from ")
        sbd.Append(_sqlTable)
        If _sqlQuery.Length > 1 Then
            sbd.Append(" where ")
            sbd.Append(_sqlQuery)
        End If
        sbd.Append(" order by ")
        sbd.Append(sqlOrderColumn2)
        sbd.Append(" ) as aa order by ")
        sbd.Append(sqlOrderColumn1)
        ViewState("LastQueryTemplate") = sbd.ToString()
        sbd.Remove(0, sbd.Length)
    End Sub
#End Region

#Region "高效分页查询语句生成"
    Private Sub _CreateQuery1()
        ViewState("myQuery") = ""
        ViewState("FirstQuery") = ""
        ViewState("LastQuery") = ""

        Dim sbd = New StringBuilder(300)
        ' This flag decides both the sort direction and whether the page boundary test is <= or
        ' >=.
        Dim _sqlIsDesc = IsOrderDesc
        Dim _sqlTable As String = SqlTableNames
        Dim _sqlColums As String = SqlColumns
        Dim _sqlQuery As String = SqlQuery
        Dim _sqlOrderColumn As String = SqlOrderColumn()
        Dim _sqlOrderColumnKind As String = SqlOrderColumnKind()
        Dim _sqlPageSize As Integer = Value_PageSize
        Select Case _sqlOrderColumnKind
            Case "int"
                sbd.Append("declare @id int ")
            Case "string"
                sbd.Append("declare @id nvarchar(800) ")
            Case "datetime"
                sbd.Append("declare @id datetime ")
            Case "float"
                sbd.Append("declare @id float ")
        End Select

        sbd.Append(" select top ")
        ' bindShowDataObject fills {a} with the row number at which the requested page starts,
        ' e.g. 11 for page 2 at size 10.
        sbd.Append("{a}")
        sbd.Append(" @id=")
        sbd.Append(_sqlOrderColumn)
        sbd.Append(" from ")
        sbd.Append(_sqlTable)
        If _sqlQuery.Length > 1 Then
            sbd.Append(" where ")
            sbd.Append(_sqlQuery)
        End If
        sbd.Append(" order by ")
        sbd.Append(_sqlOrderColumn)
        If _sqlIsDesc Then
            sbd.Append(" desc ")
        End If
        sbd.Append(" select top ")
        sbd.Append(_sqlPageSize)
        sbd.Append(" ")
        sbd.Append(_sqlColums)
        sbd.Append(" from ")
        sbd.Append(_sqlTable)

        If _sqlQuery.Length > 1 Then
            ' With a condition present it is wrapped in parentheses, so an OR inside it cannot
            ' loosen the @id bound.
            sbd.Append(" where ( ")
            sbd.Append(_sqlQuery)
            sbd.Append(" ) and (")
            sbd.Append(_sqlOrderColumn)
            If _sqlIsDesc Then
                ' Descending pages continue downward from @id and ascending ones upward; the row
                ' equal to @id is included as the first row of the page.
                sbd.Append(" <= @ID) ")
            Else
                sbd.Append(" >= @ID) ")
            End If
        Else
            sbd.Append(" where ")
            sbd.Append(_sqlOrderColumn)
            If _sqlIsDesc Then
                sbd.Append(" <= @ID ")
            Else
                sbd.Append(" >= @ID ")
            End If
        End If
        sbd.Append(" order by ")
        sbd.Append(_sqlOrderColumn)
        If _sqlIsDesc Then
            sbd.Append(" desc ")
        End If
        ViewState("myQuery") = sbd.ToString()

        sbd.Remove(0, sbd.Length)
        '--以上是生成的分页语句，下面是生成的第一页语句
        sbd.Append(" select top ")
        ' The first page needs no seek: the top page-size rows in the configured direction.
        sbd.Append(_sqlPageSize)
        sbd.Append(" ")
        sbd.Append(_sqlColums)
        sbd.Append(" from ")
        sbd.Append(_sqlTable)
        If _sqlQuery.Length > 1 Then
            sbd.Append(" where ")
            sbd.Append(_sqlQuery)
        End If
        sbd.Append(" order by ")
        sbd.Append(_sqlOrderColumn)
        If _sqlIsDesc Then
            sbd.Append(" desc ")
        End If
        ViewState("FirstQuery") = sbd.ToString()
        sbd.Remove(0, sbd.Length)

        '--以上为第一页语句，下面是末页语句
        sbd.Append(" select * from (select top ")
        ' The inner sort runs opposite to IsOrderDesc so TOP {o} picks the rows at the end, and
        ' the outer sort on aa restores the configured direction; with descending order, 95 rows
        ' and size 10, it takes the 5 lowest values and shows them descending.
        sbd.Append("{o}")
        sbd.Append(" ")
        sbd.Append(_sqlColums)
        sbd.Append(" from ")
        sbd.Append(_sqlTable)
        If _sqlQuery.Length > 1 Then
            sbd.Append(" where ")
            sbd.Append(_sqlQuery)
        End If
        sbd.Append(" order by ")
        sbd.Append(_sqlOrderColumn)
        If _sqlIsDesc = False Then
            sbd.Append(" desc ")
        End If
        sbd.Append(" ) as aa order by aa.")
        sbd.Append(_sqlOrderColumn)
        If _sqlIsDesc = True Then
            sbd.Append(" desc ")
        End If
        ViewState("LastQueryTemplate") = sbd.ToString()
        sbd.Remove(0, sbd.Length)

    End Sub

#End Region
#End Region

#Region "Render"
    Protected Overrides Sub Render(ByVal output As System.Web.UI.HtmlTextWriter)

        ' In the designer a fixed sample bar is shown instead of the child controls.
        If Not Site Is Nothing AndAlso Site.DesignMode Then
            output.Write("<div style='TEXT-ALIGN: center;width:100%'>第1/100页 &nbsp;&nbsp; 首页&nbsp;&nbsp;上一页&nbsp;&nbsp;[1][2][3] &nbsp;&nbsp; 下一页 &nbsp;&nbsp; 末页 &nbsp;&nbsp; 共1000条记录</div>")
        Else
            ' At run time the children render inside a div whose id is ClientID followed by Page.
            output.Write("<div id='" + Me.ClientID + "Page' style='TEXT-ALIGN: center;width:90%'>")
            MyBase.Render(output)
            output.Write("</div>")
        End If
    End Sub
#End Region

End Class
