/*
 * Checks the static GetStruct lookups, which take SQL stored under a FunctionID in the
 * bw_PageInfo, bw_NewInfo and bw_DetailInfo tables and run it against an Articles table. The
 * constructor seeds those tables once per shared database. The sysobjects check guards the seeding
 * because xUnit constructs the class for every test.
 */
using TestSupport;
using Xunit;
using ZENVORIA;

[Collection("db")]
public class GetStructTests
{
	public GetStructTests(StandIn db)
	{
		var dal = new DataAccessLayer();
		if (dal.RunSqlExists("select top 1 1 from sysobjects where name = 'Articles'")) return;
		dal.RunSql("create table Articles (ArticleID int identity(1,1) primary key, Kind nvarchar(20), Title nvarchar(100), Added datetime, Hits int, Img nvarchar(50), Intro ntext)");
		dal.RunSql("insert into Articles (Kind, Title, Added, Hits, Img, Intro) values ('news', N'新琴到货通知', '2026-05-01 08:00:00', 3, '1.png', N'本周新到一批吉他')" +
			" insert into Articles (Kind, Title, Added, Hits, Img, Intro) values ('tech', N'如何调音', '2026-05-02 09:00:00', 8, '2.png', N'调音的方法')" +
			" insert into Articles (Kind, Title, Added, Hits, Img, Intro) values ('news', N'店庆活动', '2026-05-03 10:00:00', 5, '3.png', N'全场九折')");
		dal.RunSql("create table bw_PageInfo (FunctionID int primary key, SQLSelect nvarchar(4000))" +
			" create table bw_NewInfo (FunctionID int primary key, SQLSelect nvarchar(4000), TitleCount int, IntroCount int, DateFormat nvarchar(50), PageSize int)" +
			" create table bw_DetailInfo (FunctionID int primary key, SQLSelect nvarchar(4000), AddHits nvarchar(4000))");
		// Rows 1 and 3 get a fixed top count, while rows 2 and 4 keep the literal {n}, which the
		// tests expect the trailing number argument to fill; '{0}' is filled with the kind string.
		const string columns = "select top {n} ArticleID, Img, Title, Added, Hits, Img, Intro from Articles";
		dal.RunSql("insert into bw_PageInfo values (1, 'select * from Articles')" +
			" insert into bw_NewInfo values (1, '" + columns.Replace("{n}", "2") + " order by ArticleID desc', 2, 0, 'yyyy-MM-dd', 2)" +
			" insert into bw_NewInfo values (2, '" + columns + " order by ArticleID', 0, 2, '', 9)" +
			" insert into bw_NewInfo values (3, '" + columns.Replace("{n}", "5") + " where Kind = ''{0}'' order by ArticleID', 0, 0, '', 2)" +
			" insert into bw_NewInfo values (4, '" + columns + " where Kind = ''{0}'' order by ArticleID desc', 0, 0, '', 9)" +
			" insert into bw_DetailInfo values (1, 'select Title, Hits from Articles where ArticleID = ', 'update Articles set Hits = Hits + 1 where ArticleID = ')");
	}

	[Fact]
	public void GetDataSQL_ReadsThePageSql()
	{
		// A FunctionID with no row gives "1" rather than null.
		Assert.Equal("select * from Articles", GetStruct.GetDataSQL("1"));
		Assert.Equal("1", GetStruct.GetDataSQL("77"));
	}

	[Fact]
	public void GetBaseTitle_RunsTheStoredSqlInItsFourForms()
	{
		// FunctionID 1 takes the two highest ArticleIDs and cuts each title to TitleCount 2
		// characters plus "...".
		var titles = GetStruct.GetBaseTitle("1");
		Assert.Equal(new[] { "店庆...", "如何..." }, new[] { titles[0].Title, titles[1].Title });
		Assert.Equal("2026-05-03", titles[0].AddedDate);

		// TitleCount 0 keeps the whole title, while IntroCount 2 shortens the introduction.
		titles = GetStruct.GetBaseTitle("2", 1);
		Assert.Single(titles);
		Assert.Equal("新琴到货通知", titles[0].Title);
		Assert.Equal("本周...", titles[0].Introduction);

		titles = GetStruct.GetBaseTitle("3", "news");
		Assert.Equal(new[] { "新琴到货通知", "店庆活动" }, new[] { titles[0].Title, titles[1].Title });
		// A kind that contains a quote gives a first entry whose ID is null.
		Assert.Null(GetStruct.GetBaseTitle("3", "news'")[0].ID);

		titles = GetStruct.GetBaseTitle("4", "tech", 1);
		Assert.Equal("如何调音", titles[0].AllTitle);
		Assert.Null(GetStruct.GetBaseTitle("4", "tech'", 1)[0].ID);
		Assert.Null(GetStruct.GetBaseTitle("99"));
	}

	[Fact]
	public void GetDetailString_ReadsTheRowAndGetDetailStringsAddHitCountsTheVisit()
	{
		Assert.Equal(new[] { "如何调音", "8" }, GetStruct.GetDetailString("1", "2"));
		// Hits start at 3; each call returns the count read before its own increment, so the
		// second call sees 4.
		Assert.Equal("3", GetStruct.GetDetailStringsAddHit("1", "1")[1]);
		Assert.Equal("4", GetStruct.GetDetailStringsAddHit("1", "1")[1]);
		Assert.Null(GetStruct.GetDetailString("9", "1"));
	}

	[Fact]
	public void GetQueryStringInt_AcceptsOnlyWholeNumbers()
	{
		StandIn.UseHttpContext("DataID=12");
		Assert.Equal("12", GetStruct.GetQueryStringInt("DataID"));
		var output = StandIn.UseHttpContext("DataID=12a");
		// "12a" is not a whole number, so the result is empty and a message is written to the
		// response captured by UseHttpContext.
		Assert.Equal("", GetStruct.GetQueryStringInt("DataID"));
		Assert.Equal("DataID参数不正确！", output.ToString());
	}
}
