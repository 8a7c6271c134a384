/*
 * Drives the guitar list and detail pages, the news form and the MoreTable page over HTTP through
 * the shared Site fixture, then checks both the returned HTML and the rows in ZENDATO via
 * Site.Sql. Each post first fetches its page with Get so that Post can send back the page's own
 * inputs and selects, changed only by the named fields. Both classes sit in collection "site", so
 * they share one running site and one database. For that reason each test works on rows with its
 * own serial numbers or titles.
 */
using System.Text.RegularExpressions;
using TestSupport;
using Xunit;

[Collection("site")]
public class GuitarAndNewsTests
{
	readonly Site site;
	public GuitarAndNewsTests(Site site) { this.site = site; }

	/// <summary>
	/// Inserts a row straight into the table, bypassing the page's checks, and returns the new
	/// GuitarID. Site.Sql skips the insert's column-less result and answers with the first row of
	/// the scope_identity select.
	/// </summary>
	static string NewGuitar(string serial)
	{
		return Site.Sql("insert into Shop_GuitarInfo (SerialNumber, InventoryID, Builder, Model, Type, BackWood, TopWood) values ('" + serial +
			"', 'C300', 'Gibson', 'J-45', 'acoustic', 'Mahogany', 'Sitka') select scope_identity()");
	}

	[Fact]
	public void List_ShowsTheGuitarsNewestFirst()
	{
		string html = site.Get("List_Guitar.aspx");
		// The three serials must appear in this order in the list HTML, newest first.
		Assert.True(html.IndexOf("122784") < html.IndexOf("V95693") && html.IndexOf("V95693") < html.IndexOf("11277"));
		// In the HTML the ampersand of the query string is written as &amp;. Kind=2 with a DataID
		// opens an existing guitar, and Kind=1 opens the empty add form.
		Assert.Contains("Test/Detail_Guitar.aspx?Kind=2&amp;DataID=2", html);
		Assert.Contains("Test/Detail_Guitar.aspx?Kind=1", html);
	}

	[Fact]
	public void AddingAGuitar_StoresIt()
	{
		// The form is fetched first so its hidden inputs go back with the post.
		string form = site.Get("Test/Detail_Guitar.aspx?Kind=1");
		// Site.Form drops submit inputs, so the button that triggers the save must be named here
		// together with its caption.
		string saved = site.Post("Test/Detail_Guitar.aspx?Kind=1", form, "Txt_SerialNumber", "T-ADD-7", "Lst_InventoryID", "B200",
			"Txt_Builder", "Taylor", "Txt_Model", "814ce", "Btn_Save", "保存");
		Assert.Contains("alert('保存成功！')", saved);
		Assert.Contains("myReturn();", saved);
		// Site.Sql joins the columns of the first row with '|'.
		Assert.Equal("Taylor|B200", Site.Sql("select Builder, InventoryID from Shop_GuitarInfo where SerialNumber = 'T-ADD-7'"));
		Assert.Contains("T-ADD-7", site.Get("List_Guitar.aspx"));
	}

	[Fact]
	public void EditingAGuitar_LoadsAndSavesIt()
	{
		string id = NewGuitar("T-EDIT-1");
		string page = "Test/Detail_Guitar.aspx?Kind=2&DataID=" + id;
		string form = site.Get(page);
		// For a select, Site.Form gives the value of the selected option, so this checks that the
		// stored inventory ID was chosen in the list.
		Assert.Equal("Gibson", Site.Form(form)["Txt_Builder"]);
		Assert.Equal("C300", Site.Form(form)["Lst_InventoryID"]);
		// Only the builder changes; every other field is posted back as loaded.
		site.Post(page, form, "Txt_Builder", "Gibson USA", "Btn_Save", "保存");
		Assert.Equal("Gibson USA", Site.Sql("select Builder from Shop_GuitarInfo where GuitarID = " + id));
	}

	[Fact]
	public void ViewingAGuitar_ShowsItReadOnly()
	{
		string id = NewGuitar("T-VIEW-1");
		string form = site.Get("Test/Detail_Guitar.aspx?Kind=3&DataID=" + id);
		// Kind=3 is read-only mode: all six text inputs carry readonly and the inventory list is
		// disabled.
		Assert.Contains("value=\"T-VIEW-1\" readonly=\"ReadOnly\"", form);
		Assert.Equal(6, Regex.Matches(form, "<input type=\"text\"[^>]* readonly=\"ReadOnly\"").Count);
		Assert.Contains("disabled=\"disabled\"", Site.Select(form, "Lst_InventoryID"));
	}

	[Fact]
	public void AnEmptyOrTakenSerialNumber_IsRefused()
	{
		// Neither refused add may change this count.
		string before = Site.Sql("select count(1) from Shop_GuitarInfo");
		string form = site.Get("Test/Detail_Guitar.aspx?Kind=1");
		// A serial made only of spaces must be refused with the empty-name alert, and the page
		// must not return.
		string saved = site.Post("Test/Detail_Guitar.aspx?Kind=1", form, "Txt_SerialNumber", "  ", "Txt_Builder", "Nobody", "Btn_Save", "保存");
		Assert.Contains("alert('姓名不能为空！')", saved);
		Assert.DoesNotContain("myReturn();", saved);
		// V95693 already exists in the list data, so a second guitar with this serial is refused.
		saved = site.Post("Test/Detail_Guitar.aspx?Kind=1", form, "Txt_SerialNumber", "V95693", "Txt_Builder", "Nobody", "Btn_Save", "保存");
		Assert.Contains("alert('已经有这个名称的......了，请......！')", saved);
		Assert.Equal(before, Site.Sql("select count(1) from Shop_GuitarInfo"));

		// Editing another guitar to a taken serial is refused as well, and the serial stays
		// unique.
		string page = "Test/Detail_Guitar.aspx?Kind=2&DataID=" + NewGuitar("T-TAKEN-1");
		Assert.DoesNotContain("myReturn();", site.Post(page, site.Get(page), "Txt_SerialNumber", "V95693", "Btn_Save", "保存"));
		Assert.Equal("1", Site.Sql("select count(1) from Shop_GuitarInfo where SerialNumber = 'V95693'"));
	}

	[Fact]
	public void TheNewsForm_AddsAndEditsAnItem()
	{
		// Kind=1 adds a news item; its unique title then locates the new NewsID for the edit with
		// Kind=2.
		string form = site.Get("form.aspx?Kind=1");
		site.Post("form.aspx?Kind=1", form, "Txt_Title", "新琴到货", "Lst_Kind", "公告", "Txt_Auther", "王五", "Txt_Content", "本周到货", "Btn_Save", "保存");
		string id = Site.Sql("select NewsID from News where Title = '新琴到货'");
		Assert.Equal("公告|王五|本周到货", Site.Sql("select Kind, Auther, Content from News where NewsID = " + id));

		string edit = "form.aspx?Kind=2&DataID=" + id;
		string saved = site.Post(edit, site.Get(edit), "Txt_Title", "新琴已到", "Lst_Kind", "新闻", "Txt_Auther", "王五", "Txt_Content", "已到货", "Btn_Save", "保存");
		Assert.Contains("myReturn();", saved);
		Assert.Equal("新琴已到|新闻|已到货", Site.Sql("select Title, Kind, Content from News where NewsID = " + id));
	}
}

/// <summary>
/// Tests MoreTable.aspx, which lays out one caption and text box per News column and saves them as
/// one row.
/// </summary>
[Collection("site")]
public class MoreTableTests
{
	readonly Site site;
	public MoreTableTests(Site site) { this.site = site; }

	[Fact]
	public void TheForm_ListsTheColumnsOfNews()
	{
		string html = site.Get("MoreTable.aspx");
		// Each match pairs a column name with its caption in the next cell; in .NET, \w also
		// matches Chinese letters.
		var captions = Regex.Matches(html, @"<td[^>]*>(\w+)</td><td>(\w+)</td>");
		Assert.Equal("Kind 分类,Content 内容,Title 标题,Auther 编辑",
			string.Join(",", System.Linq.Enumerable.Select(System.Linq.Enumerable.Cast<Match>(captions), m => m.Groups[1].Value + " " + m.Groups[2].Value)));
		Assert.DoesNotContain("NewsID", html);
	}

	/// <summary>
	/// Gives the names of the grid's text boxes in page order; the first test shows the order is
	/// Kind, Content, Title, Auther.
	/// </summary>
	static string[] Boxes(string html)
	{
		return System.Linq.Enumerable.ToArray(System.Linq.Enumerable.Select(System.Linq.Enumerable.Cast<Match>(
			Regex.Matches(html, @"name=""(myForm\$DG\$ctl\d+\$Txt)""")), m => m.Groups[1].Value));
	}

	[Fact]
	public void SavingInsertsAndUpdates()
	{
		string html = site.Get("MoreTable.aspx");
		var box = Boxes(html);
		// box[0] to box[3] therefore receive Kind, Content, Title and Auther.
		Assert.Contains("保存成功", site.Post("MoreTable.aspx", html, box[0], "技术", box[1], "调音方法", box[2], "如何调音", box[3], "赵六", "myForm$Btn_Save", "保存"));
		string id = Site.Sql("select NewsID from News where Title = '如何调音'");
		Assert.Equal("技术|调音方法|赵六", Site.Sql("select Kind, Content, Auther from News where NewsID = " + id));

		// The edit page is posted with the box names taken from the add page, which assumes both
		// pages name the grid rows alike.
		string page = "MoreTable.aspx?Kind=2&DataID=" + id;
		html = site.Get(page);
		site.Post(page, html, box[0], "技术", box[1], "调音与保养", box[2], "如何调音", box[3], "赵六", "myForm$Btn_Save", "保存");
		Assert.Equal("调音与保养", Site.Sql("select Content from News where NewsID = " + id));
	}
}
