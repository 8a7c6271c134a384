Imports System.ComponentModel
Imports System.Web
Imports System.Web.UI

#Region " ZENVORIAPageByURL "

''' <summary>
''' PublicPage 的摘要说明。
''' 此为新的翻页控件。执行数据库的分页功能。
''' </summary>
<ToolboxData("<{0}:ZENVORIAPageByURL runat=server></{0}:ZENVORIAPageByURL>"), _
DefaultProperty("翻页控件，每次只返回当前页需要的记录。支持SQL Server 、Access、Excel等的分页。"), _
Browsable(True)> _
Public Class ZENVORIAPageByURL
    Inherits System.Web.UI.WebControls.PlaceHolder
    Implements INamingContainer


#Region "私有变量"
    ''' <summary>
    ''' Shared by GetDataCount and GetBaseTitle, so the count query and the page query both go
    ''' through the connection string that PubConnString sets.
    ''' </summary>
    Dim dal As New DataAccessLayer

    Dim str_URLParameter As String = ""
    Dim int_DataAllCount As Integer
    Dim int_PageIndex As Integer = 1
    ''' <summary>
    ''' Filled by GetDataCount. Read by the Next and Last links, by GetHref(-4) and by the last-page
    ''' row count in GetQueryByPower.
    ''' </summary>
    Dim int_PageCount As Integer
    ''' <summary>
    ''' Default of 20 rows per page. GetDataCount divides the record count by this value, so it must
    ''' stay above zero.
    ''' </summary>
    Dim int_PageSize As Integer = 20
    Dim txt_PageNo As System.Web.UI.HtmlControls.HtmlInputText

    '自己设置固定的查询语句，比如 "productID=1"，此外在这个语句后面加上URL传参的语句后，组成一个完整的SQL条件语句
    Private _SetQuery As String = ""
    ''' <summary>
    ''' Written as the class of every table cell and navigation link that CreateChildControls emits.
    ''' </summary>
    Private _CssClass As String = "cssPage"

    '指定表名
    Private _TableName As String = ""

    '要现实的字段
    Private _ShowColumns As String = "*"
    '排序字段
    Private _OrderColumns As String = ""
    '排序字段类型:1:int；2：string；3：DateTime；4：float；其他待定
    Private _OrderColumnKind As Integer = 1
    'desc 倒序;not desc 正序
    Private _IsOrderDesc As Boolean = True

    Private _SQL As String = ""
    Private _PowerIDColumn As String = ""
    Private _PowerOrder As String = ""
    Private _PowerOrderColHasMoreValue As Boolean = False

    Private _DataSourceKind As Integer = 1
    ''' <summary>
    ''' These three values are not used in this class. GetBaseTitle passes them unchanged to
    ''' dal.RunSqlStructBaseTitle along with PageSize.
    ''' </summary>
    Private _DateFormat As String = ""
    Private _IntroTitleCount As Integer = 0
    Private _TitleCount As Integer = 0
    ''' <summary>
    ''' "1" selects GetFirstQuery and GetQuery, which use OrderColumn and IsOrderDesc. Any other
    ''' value selects the ByPower builders. Inside GetQueryByPower, "2" also changes how many rows
    ''' the inner query takes.
    ''' </summary>
    Private _SQLKind As String = "1"

#End Region


#Region "组件属性"

    ''' <summary>
    ''' GetAllQuery returns this value alone when the URL has no key. Otherwise it puts this value
    ''' in front of the conditions parsed from the key.
    ''' </summary>
    <Category("SQL的查询条件"), Description("设置固定的查询条件。"), Bindable(True)> _
    Public Property SetQuery() As String
        Get
            Return _SetQuery
        End Get
        Set(ByVal Value As String)
            _SetQuery = Value
        End Set
    End Property

    <Category("设置、获取SQL的参数"), _
    Bindable(True), _
    Description("从URL获取参数，用于分类里的分页。")> _
    Public Property SetURLParameter() As String
        Get
            Return str_URLParameter
        End Get
        Set(ByVal Value As String)
            str_URLParameter = Value
        End Set
    End Property

    ''' <summary>
    ''' 自己设置固定的查询语句，比如 "productID=1"，此外在这个语句后面加上URL传参的语句后，组成一个完整的SQL条件语句
    ''' </summary>
    ''' <remarks></remarks>
    <Category("SQL的查询条件"), _
    Bindable(True), _
    Description("从URL获取查询条件。")> _
    Public ReadOnly Property GetAllQuery() As String
        Get
            Dim argn() As String, argvn() As String, temp As String
            Dim tpn As String, sqlresult As String
            Dim strKey As String

            ' Without a "key" query-string value, no URL conditions are parsed and the fixed
            ' SetQuery text is the whole condition.
            strKey = HttpContext.Current.Request.QueryString("key")
            If strKey Is Nothing Then
                Return _SetQuery
            Else
                ' '_' is turned back into '+' and '!' back into '/' before Encryptor.Decrypt. The
                ' result is then URL-decoded and every single quote is removed, so the values
                ' placed into quoted literals below contain no quote.
                strKey = Encryptor.Decrypt(strKey.Replace("_", "+").Replace("!", "/"))  '解密
                strKey = HttpContext.Current.Server.UrlDecode(strKey).Replace("'", "")  '转换编码+去掉单引号
                ' Segments are separated by a backtick. Each segment is "code|column|value", and
                ' at least a value is needed for every code except an unknown one.
                argn = strKey.Split("`")
                temp = ""
                sqlresult = ""
                For Each temp In argn
                    argvn = temp.Split("|")
                    ' The column name is bracketed, each ']' is doubled and each '.' becomes
                    ' "].[". For example "p.name" becomes "[p].[name]".
                    If argvn.Length > 1 Then argvn(1) = "[" & argvn(1).Replace("]", "]]").Replace(".", "].[") & "]"
                    tpn = argvn(0)
                    ' 101 to 103 add AND conditions. 301 to 303 add AND and open a parenthesis.
                    ' 305 to 307 add OR inside that group. 201 to 203 add OR and close it. For
                    ' example "301|a|x`201|b|y" gives " and ([a] like '%x%' or  [b] like '%y%')".
                    Select Case tpn
                        Case "101"
                            ''101,标题,标题关键字 '并且
                            sqlresult = sqlresult & " and " & argvn(1) & " like '%" & argvn(2) & "%'"
                        Case "102"
                            ''102,品牌,品牌选择的值 '并且
                            sqlresult = sqlresult & " and " & argvn(1) & " = '" & argvn(2) & "'"
                        ' NumericValue throws on anything that is not a finite number, so numeric
                        ' codes never add quoted text. The exception leaves GetAllQuery uncaught.
                        Case "103"
                            ''103,数字,数字的选择 '并且
                            sqlresult = sqlresult & " and " & argvn(1) & " = " & NumericValue(argvn(2)) ''没有单引号
                        Case "301"
                            ''301,标题,标题关键字 '或者
                            sqlresult = sqlresult & " and (" & argvn(1) & " like '%" & argvn(2) & "%'"
                        Case "302"
                            ''302,品牌,品牌选择的值 '或者
                            sqlresult = sqlresult & " and (" & argvn(1) & " = '" & argvn(2) & "'"
                        Case "303"
                            ''303,数字,数字的选择 '或者
                            sqlresult = sqlresult & " and (" & argvn(1) & " = " & NumericValue(argvn(2)) ''没有单引号
                        Case "305"
                            ''305,标题,标题关键字 '或者
                            sqlresult = sqlresult & " or  " & argvn(1) & " like '%" & argvn(2) & "%'"
                        Case "306"
                            ''306,品牌,品牌选择的值 '或者
                            sqlresult = sqlresult & " or  " & argvn(1) & " = '" & argvn(2) & "'"
                        Case "307"
                            ''307,数字,数字的选择 '或者
                            sqlresult = sqlresult & " or  " & argvn(1) & " = " & NumericValue(argvn(2)) ''没有单引号
                        Case "201"
                            ''201,标题,标题关键字 '或者
                            sqlresult = sqlresult & " or  " & argvn(1) & " like '%" & argvn(2) & "%')"
                        Case "202"
                            ''202,品牌,品牌选择的值  '或者
                            sqlresult = sqlresult & " or  " & argvn(1) & " = '" & argvn(2) & "')"
                        Case "203"
                            ''203,数字,数字的选择 '或者
                            sqlresult = sqlresult & " or  " & argvn(1) & " = " & NumericValue(argvn(2)) & ")"
                        ' An unrecognised code writes the decoded key to the response and ends the
                        ' request, so no later segment or query runs.
                        Case Else
                            HttpContext.Current.Response.Write(strKey)
                            HttpContext.Current.Response.End()
                    End Select
                Next
            End If
            ' Every parsed condition begins with " and " or " or ", which is five characters.
            ' Without SetQuery the leading " and " is cut off: " and [a] = 1" becomes "[a] = 1".
            If _SetQuery.Length = 0 Then
                Return sqlresult.Substring(5, sqlresult.Length - 5) '去掉第一个and
            Else
                ' SetQuery is joined without a separator. It works because each parsed condition
                ' already starts with its own " and " or " or ".
                Return _SetQuery & sqlresult
            End If
        End Get
    End Property

#End Region

#Region "属性列表：1.数据统计：获取，储存结果集"

    <Category("数据统计"), _
    Bindable(True), Description("总记录数"), _
    DefaultValue("0")> _
    Public Property DataAllCount() As String
        Get
            ' Exposed as a string but stored as an Integer. The setter uses CInt, so GetDataCount
            ' can assign the numeric result or "0".
            Return int_DataAllCount
        End Get
        Set(ByVal Value As String)
            int_DataAllCount = CInt(Value)
        End Set
    End Property

    ''' <summary>
    ''' 当前页数
    ''' </summary>
    ''' <returns></returns>
    ''' <remarks></remarks>
    <Category("数据"), _
    Bindable(True), Description("当前页数"), _
    DefaultValue("1")> _
    Public Property PageIndex() As String
        Get
            ' Reads "pageno" through the Request indexer and returns it as text. Anything
            ' Functions.IsInt rejects gives 1. Callers convert the result with CDbl or compare it
            ' as text. The setter's field is not consulted here.
            Dim strIndex As String = HttpContext.Current.Request("pageno") '当前页数
            If Functions.IsInt(strIndex) Then
                Return strIndex
            Else
                Return 1
            End If
        End Get
        Set(ByVal Value As String)
            int_PageIndex = CInt(Value)
        End Set
    End Property

    <Category("数据"), _
    Bindable(True), Description("总页数"), _
    DefaultValue("0")> _
    Public Property PageCount() As String
        Get
            ' Returned as text. CreateChildControls compares it as a string with PageIndex, so "3"
            ' = "3" marks the last page.
            Return int_PageCount
        End Get
        Set(ByVal Value As String)
            int_PageCount = CInt(Value)
        End Set
    End Property

    <Category("数据"), _
    Bindable(True), Description("每页记录数"), _
    DefaultValue("10")> _
    Public Property PageSize() As Integer
        Get
            Return int_PageSize
        End Get
        Set(ByVal Value As Integer)
            int_PageSize = Value
        End Set
    End Property

    <Category("数据"), _
    Bindable(True), Description("描述每页记录数(条记录)"), _
    DefaultValue("(每页显示100)条记录")> _
    Public Property CssClass() As String
        Get
            Return _CssClass
        End Get
        Set(ByVal Value As String)
            _CssClass = Value
        End Set
    End Property

    ''' <summary>
    ''' 表名。该字段会加在from的后面，所以多表联合也是可以实现的
    ''' </summary>
    ''' <value></value>
    ''' <remarks></remarks>
    <Category("查询语句"), _
    Bindable(True), Description("表名。该字段会加在from的后面，所以多表联合也是可以实现的"), _
    DefaultValue("")> _
    Public Property TableName() As String
        Get
            ' TableName is required. When it is empty, a message goes to PublicClass.ResponseWrite
            ' with True and no table name is returned.
            If _TableName.Length = 0 Then
                PublicClass.ResponseWrite("请给TableName属性赋值。", True)
            Else
                Return _TableName
            End If
        End Get
        Set(ByVal Value As String)
            _TableName = Value
        End Set
    End Property

    ''' <summary>
    ''' 要显示的字段,可以是 * 。称序会自动加top ，所以不要传入top 。
    ''' </summary>
    ''' <value></value>
    ''' <remarks></remarks>
    <Category("查询语句"), _
    Bindable(True), Description("要显示的字段,可以是 * 。称序会自动加top ，所以不要传入top 。"), _
    DefaultValue("")> _
    Public Property ShowColumns() As String
        Get
            Return _ShowColumns
        End Get
        Set(ByVal Value As String)
            _ShowColumns = Value
        End Set
    End Property

    ''' <summary>
    ''' 排序字段
    ''' </summary>
    ''' <value></value>
    ''' <remarks></remarks>
    <Category("高效查询语句"), _
    Bindable(True), Description("排序字段"), _
    DefaultValue("")> _
    Public Property OrderColumn() As String
        Get
            ' OrderColumn is required in the same way as TableName. GetFirstQuery and GetQuery use
            ' it for both ordering and the @id boundary.
            If _OrderColumns.Length = 0 Then
                PublicClass.ResponseWrite("请给OrderColumn属性赋值。", True)
            Else
                Return _OrderColumns
            End If
        End Get
        Set(ByVal Value As String)
            _OrderColumns = Value
        End Set
    End Property

    ''' <summary>
    ''' 排序字段类型:1:int；2：string；3：DateTime；4：float
    ''' </summary>
    ''' <value></value>
    ''' <remarks></remarks>
    <Category("高效查询语句"), _
    Bindable(True), Description("排序字段的类型。1：int；2：string；3：DateTime；4：float。"), _
    DefaultValue("")> _
    Public Property OrderColumnKind() As String
        Get
            ' Exposed as a string and stored as an Integer. GetQuery matches the text "1" to "4"
            ' to choose the declared type of @id. Any other value declares no variable.
            Return _OrderColumnKind
        End Get
        Set(ByVal Value As String)
            _OrderColumnKind = Value
        End Set
    End Property

    ''' <summary>
    ''' 升序和降序排序。
    ''' </summary>
    ''' <value></value>
    ''' <remarks></remarks>
    <Category("高效查询语句"), Bindable(True), _
    Description("是否按降序排序。true:降序；false:升序")> _
    Public Property IsOrderDesc() As Boolean
        Get
            Return _IsOrderDesc
        End Get
        Set(ByVal Value As Boolean)
            _IsOrderDesc = Value
        End Set
    End Property

    ''' <summary>
    ''' 全能查询语句：主键
    ''' </summary>
    ''' <value></value>
    ''' <remarks></remarks>
    <Category("高级查询语句"), _
    Bindable(True), Description("全能查询语句：主键"), _
    DefaultValue("")> _
    Public Property PowerIDColumn() As String
        Get
            ' The key column is required by GetQueryByPower. It uses the column for the IN filter,
            ' the inner selects and the tiebreaker.
            If _PowerIDColumn.Length = 0 Then
                PublicClass.ResponseWrite("没有设置PowerIDColumn的属性", True)
            Else
                Return _PowerIDColumn
            End If
        End Get
        Set(ByVal Value As String)
            _PowerIDColumn = Value
        End Set
    End Property

    ''' <summary>
    ''' 全能查询语句：排序字段。可以是多个排序字段
    ''' </summary>
    ''' <value></value>
    ''' <remarks></remarks>
    <Category("高级查询语句"), _
    Bindable(True), Description("全能查询语句：排序字段。可以是多个排序字段"), _
    DefaultValue("")> _
    Public Property PowerOrderColumn() As String
        Get
            ' Unlike the other required properties, the stored value is returned even after the
            ' message, so an empty order list can still reach the SQL.
            If _PowerOrder.Length = 0 Then
                PublicClass.ResponseWrite("没有设置PowerOrderColumn的属性", True)
            End If
            Return _PowerOrder
        End Get
        Set(ByVal Value As String)
            _PowerOrder = Value
        End Set
    End Property

    ''' <summary>
    ''' 全能查询语句：排序字段的值是否有相同的值
    ''' </summary>
    ''' <value></value>
    ''' <remarks></remarks>
    <Category("高级查询语句"), _
    Bindable(True), Description("全能查询语句：排序字段。可以是多个排序字段"), _
    DefaultValue("")> _
    Public Property PowerHasMoreValue() As Boolean
        Get
            ' When True, GetQueryByPower adds PowerIDColumn as a tiebreaker to each of its three
            ' ORDER BY clauses.
            Return _PowerOrderColHasMoreValue
        End Get
        Set(ByVal Value As Boolean)
            _PowerOrderColHasMoreValue = Value
        End Set
    End Property

    <Category("共用属性"), _
   Bindable(True), Description("设置数据源的类型。1：DataTable；2：BaseTitle；3：IntroductionTitle 。其他待定"), _
   DefaultValue("1")> _
    Public Property SetDataSourceKind() As Integer
        Get
            Return _DataSourceKind
        End Get
        Set(ByVal Value As Integer)
            _DataSourceKind = Value
        End Set
    End Property

    <Category("共用属性"), _
    Bindable(True), Description("如果使用了BaseTitle，如果有时间的话，需要设置时间格式。"), _
    DefaultValue("1")> _
    Public Property SetDateFormat() As String
        Get
            Return _DateFormat
        End Get
        Set(ByVal Value As String)
            _DateFormat = Value
        End Set
    End Property

    <Category("共用属性"), _
    Bindable(True), Description("如果使用了BaseTitle，如果有时间的话，需要设置时间格式。"), _
    DefaultValue("1")> _
    Public Property SetTitleCount() As Integer
        Get
            Return _TitleCount
        End Get
        Set(ByVal Value As Integer)
            _TitleCount = Value
        End Set
    End Property

    ''SetIntroTitleCount
    <Category("共用属性"), _
    Bindable(True), Description("如果使用了BaseTitle，如果有时间的话，需要设置时间格式。"), _
    DefaultValue("1")> _
    Public Property SetIntroTitleCount() As Integer
        Get
            Return _IntroTitleCount
        End Get
        Set(ByVal Value As Integer)
            _IntroTitleCount = Value
        End Set
    End Property

    <Category("共用属性"), _
    Bindable(True), Description("翻页算法。1：高效算法；2：万能算法"), _
    DefaultValue("GO")> _
    Public Property SetSQLKind() As String
        Get
            Return _SQLKind
        End Get
        Set(ByVal Value As String)
            _SQLKind = Value
        End Set
    End Property

    <Category("共用属性"), _
    Bindable(True), Description("修改连接字符串"), _
    DefaultValue("")> _
    Public Property PubConnString() As String
        Get
            ' Reads and writes dal.cnString directly, so setting this changes the connection used
            ' by every query this control runs.
            Return dal.cnString
        End Get
        Set(ByVal Value As String)
            dal.cnString = Value
        End Set
    End Property

#End Region


#Region "方法"

    ''' <summary>
    ''' 数字条件的值，只接受数字
    ''' </summary>
    Private Shared Function NumericValue(ByVal value As String) As String
        ' The value is parsed with the invariant culture and float style. NaN and infinities are
        ' rejected. The trimmed original text is returned, not the parsed number, so "1e3" reaches
        ' the SQL as "1e3".
        Dim d As Double
        Dim v As String = value.Trim()
        If Not Double.TryParse(v, System.Globalization.NumberStyles.Float, System.Globalization.CultureInfo.InvariantCulture, d) _
            OrElse Double.IsNaN(d) OrElse Double.IsInfinity(d) Then
            Throw New ArgumentException("Invalid numeric value.")
        End If
        Return v
    End Function

    ''' <summary>
    ''' 刷新按 ENTER 键事件
    ''' </summary>
    ''' <remarks></remarks>
    Private Sub WritePageJS()
        Dim sb As New System.Text.StringBuilder
        Dim strClientID As String

        sb.Append("<script language=""javascript"">")
        sb.Append("function page(){")
        ' The script returns early when the key event comes from an input, textarea or select.
        ' This keeps typing in form fields from triggering page navigation.
        sb.Append("switch (event.srcElement.type){")
        sb.Append("	case ""text"": case ""hidden"":case ""password"":case ""file"":")
        sb.Append("	case ""textarea"": case ""checkbox"":case ""radio"":case ""select-one"":")
        sb.Append("	case ""select-multiple"": return;}	")
        sb.Append("ikeyCode=window.event.keyCode;")
        ' The first case pair clicks the element with ID ClientID_btn_Prev and the second clicks
        ' _btn_Next. The single cases that follow click _btn_First and _btn_Last.
        sb.Append("switch(ikeyCode){")
        sb.Append("	case 37: case 33:")
        strClientID = Me.ClientID
        sb.Append("		document.getElementById(""" & strClientID & "_btn_Prev"").click();break;")
        sb.Append("	case 39: case 34:")
        sb.Append("		document.getElementById(""" & strClientID & "_btn_Next"").click();break;")
        sb.Append("	case 36:")
        sb.Append("		document.getElementById(""" & strClientID & "_btn_First"").click();break;")
        sb.Append("	case 35:")
        sb.Append("		document.getElementById(""" & strClientID & "_btn_Last"").click();break;")
        sb.Append("}")
        ' Digit handling runs only when both the _txt_No and _btn_GO elements exist. Each key pair
        ' fills the textbox with pages 1 to 9, the final pair with 10, and then clicks GO.
        sb.Append("txt = document.getElementById(""" & strClientID & "_txt_No"");")
        sb.Append("go = document.getElementById(""" & strClientID & "_btn_GO"");")
        sb.Append(" if (txt) {")
        sb.Append("  if (go) {")
        sb.Append("    switch(ikeyCode){")
        sb.Append("	  case 49: case 97:txt.value = ""1"";go.click();break;")
        sb.Append("		case 50: case 98:txt.value = ""2"";go.click();break;")
        sb.Append("		case 51: case 99:txt.value = ""3"";go.click();break;")
        sb.Append("		case 52: case 100:txt.value = ""4"";go.click();break;")
        sb.Append("		case 53: case 101:txt.value = ""5"";go.click();break;")
        sb.Append("		case 54: case 102:txt.value = ""6"";go.click();break;")
        sb.Append("		case 55: case 103:txt.value = ""7"";go.click();break;")
        sb.Append("		case 56: case 104:txt.value = ""8"";go.click();break;")
        sb.Append("		case 57: case 105:txt.value = ""9"";go.click();break;")
        sb.Append("		case 48: case 96:txt.value = ""10"";go.click();break;")
        sb.Append("}}}")
        ' Focusing the body and assigning onkeydown makes the keys work as soon as the page loads.
        sb.Append("}document.body.focus();document.body.onkeydown=page;</script>")

        ' Registered under the key "a", so a second registration with the same key on the page is
        ' ignored.
        Page.RegisterStartupScript("a", sb.ToString())
    End Sub

    ''' <summary>
    ''' 获取连接
    ''' </summary>
    ''' <param name="PageKind"></param>
    ''' <returns></returns>
    ''' <remarks></remarks>
    Private Function GetHref(ByVal PageKind As Integer) As String
        ' PageKind -1 to -4 mean first, previous, next and last. Any other value is used as the
        ' page number itself.
        Dim strPageIndex As String
        Select Case PageKind
            Case -1 '跳到第一页
                strPageIndex = "1"
            Case -2 '跳到上一页
                ' PageIndex is text, so it goes through CDbl. On page 3, previous gives 2 and next
                ' gives 4, and the result is stored back as a string.
                strPageIndex = CDbl(PageIndex) - 1
            Case -3 'Next
                strPageIndex = CDbl(PageIndex) + 1
            Case -4 'Last
                strPageIndex = PageCount
            Case Else
                strPageIndex = PageKind
        End Select

        Dim argn() As String, temp() As String, tpn As String, tdr As String
        Dim ss() As String
        Dim tempurl As String
        Dim i As Integer

        tempurl = HttpContext.Current.Request.Url.AbsolutePath


        ' For /none.aspx the target is rebuilt from the query text split on '/'. Segments from
        ' index 3 up to the second-to-last become folders. The For loop leaves i at the last
        ' index, so the file name is argn(i).
        If tempurl = "/none.aspx" Then
            tdr = HttpContext.Current.Request.Url.Query
            argn = tdr.Split("/")
            tempurl = "/"
            For i = 3 To argn.Length - 2
                tempurl &= argn(i) & "/"
            Next
            ' A last segment without a dot gets "list_N.htm". Otherwise the name before the first
            ' '_' is kept. For example, with folders a and b, "news_2.htm" on page 3 becomes
            ' "/a/b/news_3.htm", and any text after '?' is kept.
            temp = argn(i).Split(".")
            If temp.Length = 1 Then
                tempurl &= argn(i) & "/list_" & strPageIndex & ".htm"
            Else
                tpn = temp(0).Split("_")(0)
                tempurl &= tpn & "_" & strPageIndex & ".htm"
                ss = temp(1).Split("?")
                If ss.Length > 1 Then
                    tempurl &= "?" & ss(1)
                End If
            End If

        Else
            ' For any other path, the current query string without pageno is reused and the page
            ' number follows "pageno=".
            tempurl &= GetWebQuery() & strPageIndex
        End If

        ' The URL is attribute-encoded because CreateChildControls places it inside a
        ' single-quoted href.
        Return HttpUtility.HtmlAttributeEncode(tempurl)
    End Function

    ''' <summary>
    ''' 获取除pageno 外的全部查询语句
    ''' </summary>
    ''' <remarks></remarks>
    Private Function GetWebQuery() As String
        ' Every parameter except pageno is kept in order. "?a=1&pageno=3&b=2" becomes
        ' "?a=1&b=2&pageno=".
        Dim sl As String, argn() As String, temp As String
        Dim ss As String

        ss = ""
        sl = HttpContext.Current.Request.Url.Query
        argn = sl.TrimStart("?").Split("&")
        For Each temp In argn
            If temp.Split("=")(0) <> "pageno" Then
                ss = ss & temp & "&"
            End If
        Next
        ' ss is empty only when pageno was the sole parameter. An empty query still yields one
        ' empty segment, which gives "?&pageno=".
        If ss.Length = 0 Then
            Return "?pageno="
        Else

            Return "?" & ss & "pageno="
        End If
    End Function

#End Region


    Protected Overrides Sub CreateChildControls()
        ' GetDataCount must run before the labels and links below, because they read DataAllCount
        ' and PageCount, which it fills.
        WritePageJS()
        GetDataCount()

        txt_PageNo = New System.Web.UI.HtmlControls.HtmlInputText
        txt_PageNo.ID = "txt_No"
        txt_PageNo.Attributes.Add("size", "2")
        txt_PageNo.Attributes.Add("class", "txts")

        ' Each cell is a separate LiteralControl, and the cells are opened and closed across
        ' consecutive Adds. The table is only well-formed if the closing literal at the end is
        ' always added.
        Me.Controls.Add(New LiteralControl("<table ID=""Tbl_Page"" width=""100%"" height=""26""  border=""0"" cellpadding=""0"" cellspacing=""1""><tr><TD ID=""TD_DataCount"" align=""center"" class='" & CssClass & "'>"))
        Me.Controls.Add(New LiteralControl("共<font color='red'>" & DataAllCount & "</font>条记录"))

        Me.Controls.Add(New LiteralControl("</TD><TD ID=""TD_PageCount"" align=""center"" class='" & CssClass & "'>"))
        Me.Controls.Add(New LiteralControl("第<font color='red'>" & PageIndex & "/" & PageCount & "</font>页"))

        Me.Controls.Add(New LiteralControl("</TD><TD ID=""TD_PageSize"" align=""center"" class='" & CssClass & "'>"))
        Me.Controls.Add(New LiteralControl("每页<font color='red'>" & PageSize & "</font>条"))

        ''首页&nbsp;上一页&nbsp;下一页&nbsp;末页  
        If ViewState("IsShowPageUpDown") <> "0" Then
            ' An unset ViewState entry is Nothing, which Visual Basic compares as an empty string,
            ' so it differs from "0". The first and previous links show unless "0" was stored.
            Me.Controls.Add(New LiteralControl("</TD><TD ID=""TD_First"" align=""center""  class='" & CssClass & "'>"))
            ' On page 1 there is nothing before the current page, so "first" and "previous" are
            ' written as plain text.
            If CDbl(PageIndex) = 1 Then
                Me.Controls.Add(New LiteralControl("首页"))
            Else
                Me.Controls.Add(New LiteralControl("<a id='PAPrev' href='" & GetHref(-1) & "' target='_self' class='" & CssClass & "'>首页</a>"))
            End If

            Me.Controls.Add(New LiteralControl("</TD><TD ID=""TD_Prev"" align=""center""  class='" & CssClass & "'>"))
            If CDbl(PageIndex) = 1 Then
                Me.Controls.Add(New LiteralControl("上一页"))
            Else
                Me.Controls.Add(New LiteralControl("<a id='PAPrev' href='" & GetHref(-2) & "' target='_self' class='" & CssClass & "'>上一页</a>"))
            End If
        End If


        If ViewState("IsShowPageUpDown") <> "0" Then
            Me.Controls.Add(New LiteralControl("</TD><TD ID=""TD_Next"" align=""center""  class='" & CssClass & "'>"))
            ' The text comparison detects the last page. PageCount is 0 when the count found no
            ' rows, and that also keeps "next" and "last" as plain text.
            If PageIndex = PageCount Or CDbl(PageCount) = 0 Then
                Me.Controls.Add(New LiteralControl("下一页"))
            Else
                Me.Controls.Add(New LiteralControl("<a id='PAPrev' href='" & GetHref(-3) & "' target='_self' class='" & CssClass & "'>下一页</a>"))
            End If
            Me.Controls.Add(New LiteralControl("</TD><TD ID=""TD_Last"" align=""center""  class='" & CssClass & "'>"))
            If PageIndex = PageCount Or CDbl(PageCount) = 0 Then
                Me.Controls.Add(New LiteralControl("末页"))
            Else
                Me.Controls.Add(New LiteralControl("<a id='PAPrev' href='" & GetHref(-4) & "' target='_self' class='" & CssClass & "'>末页</a>"))
            End If
        End If


        Me.Controls.Add(New LiteralControl("</TD></TR></table>"))

    End Sub
    ''' <summary>
    ''' Page 1 needs no skipped rows, so it uses the simple TOP query. Later pages use the offset
    ''' builders. EnsureChildControls or CreateChildControls must run first so PageCount is
    ''' available.
    ''' </summary>
    Public Function GetBaseTitle() As DataStruct.BaseTitle()
        If SetSQLKind = "1" Then
            If CDbl(PageIndex) = 1 Then
                Return dal.RunSqlStructBaseTitle(GetFirstQuery, PageSize, SetTitleCount, SetDateFormat, SetIntroTitleCount)
            Else
                Return dal.RunSqlStructBaseTitle(GetQuery, PageSize, SetTitleCount, SetDateFormat, SetIntroTitleCount)
            End If
        Else
            If CDbl(PageIndex) = 1 Then
                Return dal.RunSqlStructBaseTitle(GetFirstQueryByPower, PageSize, SetTitleCount, SetDateFormat, SetIntroTitleCount)
            Else
                Return dal.RunSqlStructBaseTitle(GetQueryByPower, PageSize, SetTitleCount, SetDateFormat, SetIntroTitleCount)
            End If
        End If
    End Function
#Region "数据方法"

    ''' <summary>
    ''' 获取数据总数
    ''' </summary>
    ''' <remarks></remarks>
    Private Sub GetDataCount()
        ' Counts rows over TableName with the same GetAllQuery condition as the page queries, so
        ' the count and the page contents match.
        Dim strSQL As New System.Text.StringBuilder
        Dim strQuery As String = GetAllQuery '查询语句WebQuery 是网址传递过来的
        Dim intCount, intPageSize As Integer

        strSQL.Append(" select count(1) from ")
        strSQL.Append(TableName)

        ' A condition of one character or less is treated as no condition, and no WHERE is added.
        If strQuery.Length > 1 Then
            strSQL.Append(" where ")
            strSQL.Append(strQuery)
        End If

        DataAllCount = dal.RunSqlGetID(strSQL.ToString)
        ' An ErrorMsg longer than two characters is treated as a failure. The count is reset to
        ' "0" and the message is passed to PublicClass.ResponseWrite.
        If dal.ErrorMsg.Length > 2 Then
            DataAllCount = "0"
            PublicClass.ResponseWrite(dal.ErrorMsg, True)
        End If

        intCount = CInt(DataAllCount)
        intPageSize = PageSize
        ' The result is ceiling division. With 45 rows and a page size of 20: 45 \ 20 = 2, and 45
        ' Mod 20 = 5 is not 0, so one is added for 3 pages. With 0 rows the page count is 0.
        PageCount = intCount \ intPageSize + IIf(intCount Mod intPageSize = 0, 0, 1)
    End Sub

#Region "GetPageSQL_Power 万能版本"
    'GetFirstQueryByPower
    Private Function GetFirstQueryByPower() As String
        ' The first page in power mode is the top PageSize rows in PowerOrderColumn order. No
        ' subquery is needed because nothing is skipped.
        Dim strSQL As New System.Text.StringBuilder(300)
        Dim strQuery As String = GetAllQuery '查询语句WebQuery 是网址传递过来的

        strSQL.Append(" select top ")
        strSQL.Append(PageSize)
        strSQL.Append(" ")
        strSQL.Append(ShowColumns)
        strSQL.Append(" from ")
        strSQL.Append(TableName)

        If strQuery.Length > 1 Then
            strSQL.Append(" where ")
            strSQL.Append(strQuery)
        End If
        strSQL.Append(" order by ")
        strSQL.Append(PowerOrderColumn)

        Return strSQL.ToString
    End Function

    Private Function GetQueryByPower() As String
        Dim strSQL As New System.Text.StringBuilder(300)
        Dim strQuery = GetAllQuery '查询语句WebQuery 是网址传递过来的
        ' EnsureChildControls runs CreateChildControls and therefore GetDataCount, so DataAllCount
        ' and PageCount are set before the last-page row count below uses them.
        EnsureChildControls() '末页的记录数要用总记录数

        Dim sqlstring, smdesc, smasc As String
        sqlstring = PowerOrderColumn
        ' "desc" is swapped with "asc" through a {D} marker so the swap does not undo itself. For
        ' example, "addtime desc" becomes "addtime asc" for the middle query that reads rows
        ' backwards.
        smdesc = sqlstring : smdesc = smdesc.Replace("desc", "{D}") : smdesc = smdesc.Replace("asc", "desc") : smdesc = smdesc.Replace("{D}", "asc") '对排序串倒序，用作内嵌查询！
        ' Removing "desc" and "asc" leaves only column names, which the inner select can list next
        ' to PowerIDColumn.
        smasc = sqlstring.Replace("desc", "")   '第一排序列正序
        smasc = smasc.Replace("asc", "") '第一排序列正序
        strSQL.Append(" select ")
        strSQL.Append(ShowColumns)
        strSQL.Append(" from ")
        strSQL.Append(TableName)
        strSQL.Append(" where ")
        strSQL.Append(PowerIDColumn)
        strSQL.Append(" in ( ")
        strSQL.Append(" select top ")
        ' The last page takes only the remaining rows. With 45 rows, a page size of 20 and page 3,
        ' that is 45 - 20 * 2 = 5. Other pages take PageSize.
        strSQL.Append(IIf(PageIndex = PageCount, DataAllCount - PageSize * (PageCount - 1), PageSize))
        strSQL.Append(" ")
        strSQL.Append(PowerIDColumn)
        strSQL.Append("  from (")
        strSQL.Append(" select top ")
        ' With kind "2" the inner query takes PageSize * PageIndex rows, which is 60 on page 3.
        ' Otherwise it takes PageSize * (PageIndex - 1) + 1, which is 41.
        If SetSQLKind = "2" Then
            strSQL.Append(PageSize * CDbl(PageIndex))
        Else
            strSQL.Append(PageSize * (CDbl(PageIndex) - 1) + 1)
        End If

        strSQL.Append("  ")
        strSQL.Append(PowerIDColumn)
        strSQL.Append(" , ")
        strSQL.Append(smasc)
        strSQL.Append(" from ")
        strSQL.Append(TableName)
        If strQuery.Length > 1 Then
            strSQL.Append(" where ")
            strSQL.Append(strQuery)
        End If
        strSQL.Append(" order by ")
        strSQL.Append(sqlstring)

        ' Adding the key column breaks ties in the sort, so the inner TOP cut and the reversed
        ' read agree on row order.
        If PowerHasMoreValue Then '如果排序字段的值不唯一
            strSQL.Append(" ,")
            strSQL.Append(PowerIDColumn)
            strSQL.Append(" desc")
        End If
        ' The derived table aa is read in reverse order, so the outer TOP picks the rows at the
        ' end of the inner set, which are the requested page.
        strSQL.Append(" ) as aa order by ")
        strSQL.Append(smdesc)
        If PowerHasMoreValue Then '如果排序字段的值不唯一
            strSQL.Append(" ,")
            strSQL.Append(PowerIDColumn)
        End If
        ' The outer query restores the original sort order for display, with the same tiebreaker
        ' as the inner query.
        strSQL.Append(" )order by ")
        strSQL.Append(sqlstring)
        If PowerHasMoreValue Then '如果排序字段的值不唯一
            strSQL.Append(" ,")
            strSQL.Append(PowerIDColumn)
            strSQL.Append(" desc")
        End If

        Return strSQL.ToString
    End Function
#End Region


    '第一页SQL语句
    Private Function GetFirstQuery() As String
        ' The first page is just TOP PageSize in OrderColumn order. It applies the descending
        ' suffix only when IsOrderDesc is set.
        Dim strSQL As New System.Text.StringBuilder(300)
        Dim strQuery As String = GetAllQuery '查询语句WebQuery 是网址传递过来的

        strSQL.Append(" select top ")
        strSQL.Append(PageSize)
        strSQL.Append(" ")
        strSQL.Append(ShowColumns)
        strSQL.Append(" from ")
        strSQL.Append(TableName)

        If strQuery.Length > 1 Then
            strSQL.Append(" where ")
            strSQL.Append(strQuery)
        End If
        strSQL.Append(" order by ")
        strSQL.Append(OrderColumn)
        If IsOrderDesc Then
            strSQL.Append(" desc ")
        End If
        Return strSQL.ToString
    End Function

    ''' <summary>
    ''' 获取查询语句
    ''' </summary>
    ''' <returns></returns>
    ''' <remarks></remarks>
    Private Function GetQuery() As String
        Dim strSQL As New System.Text.StringBuilder(300)
        Dim strQuery As String = GetAllQuery '查询语句WebQuery 是网址传递过来的
        ' @id must have the type of OrderColumn so the boundary value can be assigned and
        ' compared. The codes are 1 int, 2 nvarchar(800), 3 datetime and 4 float.
        Select Case OrderColumnKind
            Case "1"
                strSQL.Append("declare @id int ")
            Case "2"
                strSQL.Append("declare @id nvarchar(800) ")
            Case "3"
                strSQL.Append("declare @id datetime ")
            Case "4"
                strSQL.Append("declare @id float ")
        End Select


        ' Assigning @id inside an ordered TOP select leaves the value from its last row. With a
        ' page size of 20 on page 3, the select takes 41 rows, so @id holds row 41's sort value,
        ' which is the first row of the page.
        strSQL.Append(" select top ")
        strSQL.Append(PageSize * (CDbl(PageIndex) - 1) + 1)
        strSQL.Append(" @id=")
        strSQL.Append(OrderColumn)
        strSQL.Append(" from ")
        strSQL.Append(TableName)

        If strQuery.Length > 1 Then
            strSQL.Append(" where ")
            strSQL.Append(strQuery)
        End If
        strSQL.Append(" order by ")
        strSQL.Append(OrderColumn)
        If _IsOrderDesc Then
            strSQL.Append(" desc ")
        End If

        ' The second statement starts at @id: values <= @id when descending, >= @id when
        ' ascending. It then takes PageSize rows in the same order.
        strSQL.Append(" select top ")
        strSQL.Append(PageSize)
        strSQL.Append(" ")
        strSQL.Append(ShowColumns)
        strSQL.Append(" from ")
        strSQL.Append(TableName)
        ' When there is a condition, it is wrapped in parentheses so its OR terms cannot escape
        ' the AND with the @id bound.
        If strQuery.Length > 1 Then
            strSQL.Append(" where ( ")
            strSQL.Append(strQuery)
            strSQL.Append(" ) and (")
            strSQL.Append(OrderColumn)
            If _IsOrderDesc Then
                strSQL.Append(" <= @ID) ")
            Else
                strSQL.Append(" >= @ID) ")
            End If
        Else
            strSQL.Append(" where ")
            strSQL.Append(OrderColumn)
            If _IsOrderDesc Then
                strSQL.Append(" <= @ID ")
            Else
                strSQL.Append(" >= @ID ")
            End If
        End If

        strSQL.Append(" order by ")
        strSQL.Append(OrderColumn)
        If _IsOrderDesc Then
            strSQL.Append(" desc ")
        End If

        Return strSQL.ToString
    End Function

#End Region

    ''' <summary>
    ''' 重写Render方法，避免生成额外的span标记。
    ''' </summary>
    ''' <param name="output"></param>
    ''' <remarks></remarks>
    Protected Overrides Sub Render(ByVal output As System.Web.UI.HtmlTextWriter)
        ' In the designer no data is queried. Fixed sample markup is written instead.
        If Site IsNot Nothing AndAlso Site.DesignMode Then '设计模式中Render方法
            '设计时生成设计时控件
            output.Write("<div style='TEXT-ALIGN: center;width:100%'>第1/100页 &nbsp;&nbsp; 首页&nbsp;&nbsp;上一页&nbsp;&nbsp;[1][2][3] &nbsp;&nbsp; 下一页 &nbsp;&nbsp; 末页 &nbsp;&nbsp; 共1000条记录</div>")
        Else
            ' At run time the child controls are wrapped in a div whose id is the ClientID plus
            ' "Page", so page script or styles can target the whole pager.
            output.Write("<div id='" & Me.ClientID & "Page' style='TEXT-ALIGN: center;width:95%'>")
            MyBase.Render(output)
            output.Write("</div>")
        End If
    End Sub

End Class
#End Region
