' Extends the text box with read accessors that trim the text, and with validation settings
' written as HTML attributes on the rendered input for client script to read. CheckDataType and
' CheckDataReg both write the same check attribute. CheckErrorMessage keeps its text in view state
' and also emits it as the warning attribute. A default CSS class is applied at init only when
' none was given.
Imports System.ComponentModel
Imports System.Web.UI
Imports System.Web.UI.WebControls
<DefaultProperty("Text"), ToolboxData("<{0}:ZENVORIATextBox runat=server></{0}:ZENVORIATextBox>")> _
Public Class ZENVORIATextBox
    Inherits TextBox
    Implements INamingContainer

    Public Sub New()
    End Sub

#Region "文本值"
    ''' <summary>
    ''' 设置文本框的 Text 属性；返回 Text.Trim()。
    ''' </summary>
    <CategoryAttribute("文本值"), DescriptionAttribute("设置文本框的 Text 属性；返回 Text.Trim()。"), Bindable(True)> _
    Public Property TextTrim() As String
        Get
            ' Only the getter trims; the setter stores the value as given.
            Return Me.Text.Trim
        End Get
        Set(ByVal value As String)
            Me.Text = value
        End Set
    End Property
    ''' <summary>
    ''' 设置文本框的 Text 属性；返回去掉单引号的 Text.Trim()。
    ''' </summary>
    <CategoryAttribute("文本值"), DescriptionAttribute("设置文本框的 Text 属性；返回 Text.Trim()。"), Bindable(True)> _
    Public Property TextTrimNone() As String
        Get
            ' Removes every single quote after trimming, e.g. " it's " reads as its.
            Return Me.Text.Trim.Replace("'", "")
        End Get
        Set(ByVal value As String)
            Me.Text = value
        End Set
    End Property
#End Region

#Region "数据验证"
    ''' <summary>
    ''' The default code 101 writes no check attribute.
    ''' </summary>
    Private _dataType As String = "101"
    <Category("数据验证"), Description("验证输入的内容，需要js脚本配合。"), System.ComponentModel.DefaultValue("101")> _
    Public Property CheckDataType() As String
        Get
            If _dataType Is Nothing Then
                Return ""
            Else
                Return _dataType
            End If
        End Get
        Set(ByVal value As String)
            _dataType = value
            ' Codes 102 and 103 both require digits only. 104 allows an optional minus sign and a
            ' decimal part. 105 anchors only the start, so text after the date still matches. 106
            ' requires at least one character. Any other code is stored but writes no attribute.
            Select Case value
                Case "101"
                Case "102"
                    Me.Attributes.Add("check", "^[0-9]+$") '数字类型
                Case "103"
                    Me.Attributes.Add("check", "^[0-9]+$") '数字类型
                Case "104"
                    Me.Attributes.Add("check", "^(\-?[0-9]+(\.[0-9]*)?)$") ' 数字类型，可含小数
                Case "105"
                    Me.Attributes.Add("check", "^\d{4}-\d{1,2}-\d{1,2}") '标准日期类型（yyyy-mm-dd）
                Case "106"
                    Me.Attributes.Add("check", ".+") '必填
            End Select
        End Set
    End Property

    <DescriptionAttribute("验证输入的内容，传入正则表达式。"), Category("数据验证"), System.ComponentModel.DefaultValue("0")> _
    Public Property CheckDataReg() As String
        Get
            ' Reads back whatever pattern the check attribute holds, including one written by
            ' CheckDataType.
            If Me.Attributes("check") Is Nothing Then
                Return ""
            Else
                Return Me.Attributes("check").ToString
            End If
        End Get
        Set(ByVal value As String)
            Me.Attributes.Add("check", value)
        End Set
    End Property

    <DescriptionAttribute("验证错误提示信息")> _
    Public Property CheckErrorMessage() As String
        Get
            ' Returns an empty string until a message has been set.
            If ViewState("msg") Is Nothing Then
                Return ""
            Else
                Return ViewState("msg").ToString
            End If
        End Get
        Set(ByVal value As String)
            ViewState("msg") = value
            Me.Attributes.Add("warning", value)
        End Set
    End Property
#End Region

    Protected Overrides Sub OnInit(ByVal e As System.EventArgs)
        MyBase.OnInit(e)
        ' Markup values are applied before Init, so only a box with no class given gets txts.
        If Me.CssClass = "" Then Me.CssClass = "txts"
    End Sub

End Class
