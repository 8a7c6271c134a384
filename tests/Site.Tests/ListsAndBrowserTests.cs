/*
 * Tests two pages through the shared Site fixture. The first is Test/_Default.aspx, with its
 * linked two-level list Lst_Test, its get and set buttons and a calculation. The second is
 * zh/_Default.aspx, which logs into the database server with an instance name and password, lists
 * databases and their tables, and pages a table's rows ten at a time. Every step is posted back on
 * the HTML of the step before, so page state carries through each test.
 */
using System;
using System.IO;
using System.Linq;
using System.Text.RegularExpressions;
using TestSupport;
using Xunit;

[Collection("site")]
public class UniteListTests
{
	readonly Site site;
	public UniteListTests(Site site) { this.site = site; }

	[Fact]
	public void TheFirstRequest_ShowsTheFirstKindAndItsCompanies()
	{
		string html = site.Get("Test/_Default.aspx");
		// TxtValue holds the chosen values of both levels joined with '|': kind 1 and its first
		// entry, 10.
		Assert.Equal("1|10", Site.Form(html)["Lst_Test$TxtValue"]);
		Assert.Equal(new[] { "市政府", "教育局" }, Site.Options(Site.Select(html, "Lst_Test$Lst*1")).Select(o => o[1]));
		// The second-level entries are also written into a script array, entry 2 here.
		Assert.Contains("a[2] = new Array('2','20','华为')", html);
	}

	[Fact]
	public void Get_ReadsWhatTheBrowserChose()
	{
		string html = site.Get("Test/_Default.aspx");
		// No script runs in the test, so the hidden value and text fields are set by hand to match
		// the two selects, as the browser would.
		html = site.Post("Test/_Default.aspx", html, "Lst_Test$Lst*0", "2", "Lst_Test$Lst*1", "21",
			"Lst_Test$TxtValue", "2|21", "Lst_Test$TxtText", "企业|联想", "Btn_Get", "取值");
		Assert.Equal("2|21", Site.Form(html)["Txt_Value"]);
		Assert.Equal("企业|联想", Site.Form(html)["Txt_Text"]);
	}

	[Fact]
	public void Set_SelectsTheGivenValues()
	{
		// Setting "2|21" selects kind 2, refills the second list with that kind's entries 20 and
		// 21, and selects 21.
		string html = site.Post("Test/_Default.aspx", site.Get("Test/_Default.aspx"), "Txt_ValueSet", "2|21", "Btn_Set", "设置");
		Assert.Equal("2", Site.Form(html)["Lst_Test$Lst*0"]);
		Assert.Equal(new[] { "20", "21" }, Site.Options(Site.Select(html, "Lst_Test$Lst*1")).Select(o => o[0]));
		Assert.Equal("21", Site.Form(html)["Lst_Test$Lst*1"]);
		Assert.Equal("企业|联想", Site.Form(html)["Lst_Test$TxtText"]);
	}

	[Fact]
	public void TheCalculation_GivesTheResult()
	{
		string html = site.Post("Test/_Default.aspx", site.Get("Test/_Default.aspx"), "Txt1", "100", "Button2", "计算");
		// The expected value is 100 × 0.0234 / 4 × 0.95 = 0.55575, checked both as .NET formats
		// the double and as a literal.
		Assert.Equal((100 * 0.0234 / 4.0 * 0.95).ToString(), Site.Form(html)["Txt2"]);
		Assert.Equal("0.55575", Site.Form(html)["Txt2"]);
	}
}

[Collection("site")]
public class DatabaseBrowserTests
{
	readonly Site site;
	public DatabaseBrowserTests(Site site) { this.site = site; }

	/// <summary>
	/// An empty instance means the default one; the user is always sa.
	/// </summary>
	string Open(string instance, string password)
	{
		return site.Post("zh/_Default.aspx", site.Get("zh/_Default.aspx"), "Txt_SL", instance, "Txt_SA", "sa", "Txt_PWD", password, "Btn_Open", "打开");
	}

	/// <summary>
	/// Picks the option whose text is ZENDATO and posts with Lst_DB as the event target, as the
	/// select's change script would.
	/// </summary>
	string ChooseZendato(string html)
	{
		string value = Site.Options(Site.Select(html, "Lst_DB")).First(o => o[1] == "ZENDATO")[0];
		return site.Post("zh/_Default.aspx", html, "Lst_DB", value, "__EVENTTARGET", "Lst_DB");
	}

	/// <summary>
	/// The numbers in the first cell of each table row, in page order.
	/// </summary>
	static string[] Column(string html)
	{
		return Regex.Matches(html, @"<tr>\s*<td>(\d+)</td>").Cast<Match>().Select(m => m.Groups[1].Value).ToArray();
	}

	/// <summary>
	/// The table link's postback target is read from its __doPostBack call, where &amp;#39; encodes
	/// the quotes.
	/// </summary>
	string OpenTable(string table)
	{
		string html = ChooseZendato(Open("", "zendato"));
		string link = Regex.Match(html, @"__doPostBack\(&#39;([^&]+)&#39;,&#39;&#39;\)"">" + table + "</a>").Groups[1].Value;
		return site.Post("zh/_Default.aspx", html, "__EVENTTARGET", link);
	}

	[Fact]
	public void AWrongPassword_ListsNoDatabaseAndLogsTheError()
	{
		// The log file is named by today's date; its earlier length confines the search to the
		// later part of the file.
		string log = Path.Combine(site.Root, "log", DateTime.Now.ToString("yyyyMMdd") + ".txt");
		long before = File.Exists(log) ? new FileInfo(log).Length : 0;
		string html = Open("", "wrong");
		Assert.Empty(Site.Options(Site.Select(html, "Lst_DB")));
		// The message is the one the database server returns for a wrong login, and it must reach
		// the log.
		Assert.Contains("Login failed for user 'sa'", File.ReadAllText(log).Substring((int)before / 2));
		// A password with a trailing semicolon must not log in either.
		Assert.Empty(Site.Options(Site.Select(Open("", "zendato;"), "Lst_DB")));
	}

	[Fact]
	public void TheLogin_ListsTheDatabasesAndTheirTables()
	{
		string html = Open("", "zendato");
		Assert.Equal(new[] { "master", "ZENDATO" }, Site.Options(Site.Select(html, "Lst_DB")).Select(o => o[1]));
		html = ChooseZendato(html);
		Assert.Contains(">Shop_GuitarInfo</a>", html);
		Assert.Contains(">News</a>", html);
		// Views such as V_Sys_TableInfo are not listed among the tables.
		Assert.DoesNotContain(">V_Sys_TableInfo</a>", html);
	}

	[Fact]
	public void TheNamedInstance_LogsInAsTheDefaultOneDoes()
	{
		// The ZENDATO instance name logs in like the default instance, while an unknown name lists
		// nothing.
		Assert.Equal(new[] { "master", "ZENDATO" }, Site.Options(Site.Select(Open("ZENDATO", "zendato"), "Lst_DB")).Select(o => o[1]));
		Assert.Empty(Site.Options(Site.Select(Open("NOSUCH", "zendato"), "Lst_DB")));
	}

	[Fact]
	public void ATable_IsPagedByItsFirstColumnDescending()
	{
		// Twenty-five rows give three pages of ten, ordered by Num descending: 25 to 16, then 15
		// to 6, then 5 to 1.
		Site.Sql("create table Paging (Num int primary key, Name nvarchar(20))");
		for (int i = 1; i <= 25; i++) Site.Sql("insert into Paging (Num, Name) values (" + i + ", 'row" + i + "')");
		string html = OpenTable("Paging");
		Assert.Equal(Enumerable.Range(16, 10).Reverse().Select(n => n.ToString()), Column(html));
		// The total row count, 25, is shown on the page.
		Assert.Contains(">25</span>", html);

		html = site.Post("zh/_Default.aspx", html, "__EVENTTARGET", "Page1$btn_Next");
		Assert.Equal(Enumerable.Range(6, 10).Reverse().Select(n => n.ToString()), Column(html));
		// The current page number is shown in red.
		Assert.Contains("id=\"Page1_lbl_PageIndex11\" style=\"color:Red;\">2</span>", html);
		html = site.Post("zh/_Default.aspx", html, "__EVENTTARGET", "Page1$btn_Prev");
		Assert.Equal("25", Column(html)[0]);
		html = site.Post("zh/_Default.aspx", html, "__EVENTTARGET", "Page1$btn_Last");
		Assert.Equal(new[] { "5", "4", "3", "2", "1" }, Column(html));
		// The page-number link labelled [2] is found by its text and posted through its own event
		// target.
		string pageTwo = Regex.Match(html, @"__doPostBack\(&#39;([^&]+)&#39;,&#39;&#39;\)"">\[2\]").Groups[1].Value;
		html = site.Post("zh/_Default.aspx", html, "__EVENTTARGET", pageTwo);
		Assert.Equal("15", Column(html)[0]);
		// GO with 3 jumps to the last page, and the red label then reads 3.
		html = site.Post("zh/_Default.aspx", html, "Page1$txt_No", "3", "__EVENTTARGET", "Page1$btn_GO");
		Assert.Equal(new[] { "5", "4", "3", "2", "1" }, Column(html));
		Assert.Contains("id=\"Page1_lbl_PageIndex11\" style=\"color:Red;\">3</span>", html);
	}

	[Fact]
	public void TwentyPages_ListTheLastTenAndGoTakesTheWholePart()
	{
		// Two hundred rows make twenty pages; page 15 starts at 200 − 14 × 10 = 60.
		Site.Sql("create table Pages20 (Num int primary key)" + string.Concat(Enumerable.Range(1, 200).Select(i => " insert into Pages20 (Num) values (" + i + ")")));
		// GO with "15.5" must land on page 15, using only the whole part.
		string html = site.Post("zh/_Default.aspx", OpenTable("Pages20"), "Page1$txt_No", "15.5", "__EVENTTARGET", "Page1$btn_GO");
		Assert.Equal("60", Column(html)[0]);
		var links = Regex.Matches(html, @"linkBtnID[^>]*>([^<]*)&nbsp;</a>").Cast<Match>().Select(m => m.Groups[1].Value);
		// With twenty pages, the links are "...", then [11] to [20], with the current page shown
		// as -15-.
		Assert.Equal(new[] { "...", "[11]", "[12]", "[13]", "[14]", "-15-", "[16]", "[17]", "[18]", "[19]", "[20]" }, links);
	}
}
