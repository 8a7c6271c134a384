Imports System.Text.RegularExpressions
Imports TestSupport
Imports Xunit

''' <summary>
''' xUnit creates one Site for every test class in the "site" collection and runs that collection's
''' tests one after another, so all these requests hit the same running site.
''' </summary>
<CollectionDefinition("site")>
Public Class SiteCollection
    Implements ICollectionFixture(Of Site)
End Class

''' <summary>The controls as Example.aspx puts them on a page of the running site.</summary>
<Collection("site")>
Public Class ExamplePageTests
    Private ReadOnly site As Site

    Public Sub New(ByVal site As Site)
        Me.site = site
    End Sub

    ''' <summary>
    ''' Each match yields the first two cells of a row as "number text". A row only counts when its
    ''' first cell is all digits and its second cell holds no tags.
    ''' </summary>
    Private Shared Function Rows(ByVal html As String) As String()
        Return Regex.Matches(html, "<tr><td>(\d+)</td><td>([^<]*)</td>").Cast(Of Match).Select(Function(m) m.Groups(1).Value & " " & m.Groups(2).Value).ToArray
    End Function

    ''' <summary>
    ''' Encrypts the code and turns "+" into "_" and "/" into "!". The first check in
    ''' PageByURL_FiltersByTheKey confirms that the page emits a link with exactly this form.
    ''' </summary>
    Private Shared Function Key(ByVal code As String) As String
        Return Global.ZENVORIA.Encryptor.Encrypt(code).Replace("+", "_").Replace("/", "!")
    End Function

    <Fact>
    Public Sub PageByURL_ShowsThePageOfPagenoWithItsLinks()
        ' Three records at two per page give page 1/2 with two rows. On that first page, first and
        ' previous are plain cells while next and last both link to pageno=2.
        Dim html As String = site.Get("Example.aspx")
        Assert.Equal({"3 122784", "2 V95693"}, Rows(html))
        Assert.Contains("共<font color='red'>3</font>条记录", html)
        Assert.Contains("第<font color='red'>1/2</font>页", html)
        Assert.Contains("'cssPage'>首页</TD>", html)
        Assert.Contains("'cssPage'>上一页</TD>", html)
        Assert.Contains("href='/Example.aspx?&amp;pageno=2' target='_self' class='cssPage'>下一页</a>", html)
        Assert.Contains("href='/Example.aspx?&amp;pageno=2' target='_self' class='cssPage'>末页</a>", html)

        html = site.Get("Example.aspx?pageno=2")
        Assert.Equal({"1 11277"}, Rows(html))
        Assert.Contains("href='/Example.aspx?pageno=1' target='_self' class='cssPage'>首页</a>", html)
        Assert.Contains("href='/Example.aspx?pageno=1' target='_self' class='cssPage'>上一页</a>", html)
        Assert.Contains("'cssPage'>末页</TD>", html)
        ' The other query values stay in the paging link, with the apostrophe HTML-encoded as
        ' &#39;.
        Assert.Contains("href='/Example.aspx?name=O&#39;Neil&amp;pageno=1' target='_self'", site.Get("Example.aspx?name=O'Neil&pageno=2"))
    End Sub

    <Fact>
    Public Sub PageByURL_FiltersByTheKey()
        Dim html As String = site.Get("Example.aspx")
        Assert.Contains("Example.aspx?key=" & Key("102|Builder|Fender") & """", html)
        html = site.Get("Example.aspx?key=" & Key("102|Builder|Fender"))
        Assert.Equal({"2 V95693"}, Rows(html))
        Assert.Contains("共<font color='red'>1</font>条记录", html)
        ' A key holds code|field|value, and several conditions are joined with "`". Here two
        ' conditions return two rows.
        html = site.Get("Example.aspx?key=" & Key("101|Model|D-1`306|Builder|Collings") & "&pageno=1")
        Assert.Equal({"3 122784", "1 11277"}, Rows(html))
    End Sub

    <Fact>
    Public Sub PageByURL_AnUnknownKeyCode_EndsThePageWithTheCode()
        ' With an unknown code, the whole response is just the decoded code text.
        Assert.Equal("999|Model|CJ", site.Get("Example.aspx?key=" & Key("999|Model|CJ")))
    End Sub

    <Fact>
    Public Sub UniteDropDownList_RendersTheListsAndTheArraysOfTheLowerOnes()
        Dim html As String = site.Get("Example.aspx")
        Assert.Equal({"1", "2"}, Site.Options(Site.Select(html, "Lst_Sponsor$lst1")).Select(Function(o) o(0)))
        Assert.Contains("<select name=""Lst_Sponsor$lst2""", html)
        ' Array names are the list's ClientID, then "arrListJ", then the level index.
        Assert.Contains("var Lst_SponsorarrListJ2 = new Array();var a = Lst_SponsorarrListJ2;IsShowItem =""--请选择--"";", html)
        Assert.Contains("a[3] = new Array('2','21','联想');", html)
        Assert.Contains("lst_change('1','Lst_Sponsor_lst2','Lst_SponsorarrListJ2',true)", html)
    End Sub

    <Fact>
    Public Sub CheckBoxAndRadioButtonLists_AreBoundBySql()
        Dim html As String = site.Get("Example.aspx")
        ' The four matches count the checkboxes bound from the SQL result. The radio list binds
        ' the same data and carries value 21.
        Assert.Equal(4, Regex.Matches(html, "<input id=""Chk_Company_\d"" type=""checkbox""").Count)
        Assert.Contains("<label for=""Chk_Company_2"">华为</label>", html)
        Assert.Contains("type=""radio"" name=""Rdo_Company"" value=""21"" /><label for=""Rdo_Company_3"">联想</label>", html)
    End Sub
End Class
