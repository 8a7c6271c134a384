/*
 * Exercises the data access class against a real database. Every class in the "db" collection
 * receives one shared StandIn, so they all hit the same database and xUnit runs them one after
 * another. ReadingTests seed a Books table once and only read from it. WritingTests each create
 * their own table, so table names must stay unique across the collection. EncryptorTests need no
 * database.
 */
using System.Data;
using TestSupport;
using Xunit;
using ZENVORIA;

[CollectionDefinition("db")]
public class DbCollection : ICollectionFixture<StandIn> { }

[Collection("db")]
public class ReadingTests
{
	readonly DataAccessLayer dal = new DataAccessLayer();

	public ReadingTests(StandIn db)
	{
		// xUnit builds a new instance for every test, so the existence check keeps the three rows
		// from being inserted again.
		if (dal.RunSqlExists("select top 1 1 from sysobjects where name = 'Books'")) return;
		dal.RunSql("create table Books (BookID int identity(1,1) primary key, Title nvarchar(100), Added datetime, Hits int, Img nvarchar(50), Intro ntext)");
		dal.RunSql("insert into Books (Title, Added, Hits, Img, Intro) values (N'吉他的保养与调音', '2026-01-02 03:04:05', 7, 'a.png', N'第一本')" +
			" insert into Books (Title, Added, Hits, Img, Intro) values (N'Fender', '2026-02-03 04:05:06', 12, 'b.png', N'第二本')" +
			" insert into Books (Title, Added, Hits, Img, Intro) values (N'Martin', '2026-03-04 05:06:07', 0, 'c.png', N'第三本')");
	}

	[Fact]
	public void RunSqlDataTable_ReturnsTheRows()
	{
		DataTable dt = dal.RunSqlDataTable("select Title, Hits from Books order by BookID");
		Assert.Equal(3, dt.Rows.Count);
		// Rows follow BookID order, so index 1 is the second insert, whose Hits is 12.
		Assert.Equal("Fender", dt.Rows[1]["Title"]);
		Assert.Equal(12, dt.Rows[1]["Hits"]);
	}

	[Fact]
	public void RunSqlDataSet_ReturnsEveryResultSetOfTheBatch()
	{
		// A batch of two selects gives two tables: Hits 7 and 12 pass "> 5", and the count is 3.
		DataSet ds = dal.RunSqlDataSet("select Title from Books where Hits > 5 select count(1) as n from Books");
		Assert.Equal(2, ds.Tables.Count);
		Assert.Equal(2, ds.Tables[0].Rows.Count);
		Assert.Equal("3", ds.Tables[1].Rows[0]["n"].ToString());
	}

	[Fact]
	public void RunSqlDataRow_ReturnsTheFirstRowOrNull()
	{
		Assert.Equal("Martin", dal.RunSqlDataRow("select top 1 Title from Books order by Added desc")["Title"]);
		Assert.Null(dal.RunSqlDataRow("select Title from Books where Hits > 100"));
	}

	[Fact]
	public void RunSqlStrings_ReturnsTheFirstRowOrNull()
	{
		// Only the second row has Hits >= 10, and every column comes back as a string, so the int
		// 12 arrives as "12".
		Assert.Equal(new[] { "Fender", "12", "b.png" }, dal.RunSqlStrings("select Title, Hits, Img from Books where Hits >= 10"));
		Assert.Null(dal.RunSqlStrings("select Title from Books where Title = 'none'"));
	}

	[Fact]
	public void RunSqlStringsByRow_ReturnsTheFirstColumn()
	{
		Assert.Equal(new[] { "Martin", "Fender", "吉他的保养与调音" }, dal.RunSqlStringsByRow("select Title from Books order by BookID desc"));
		// The second argument gives the row count, either as a number in text or as a query that
		// returns it; a count of "0" makes the call return null even though the query has rows.
		Assert.Equal(new[] { "吉他的保养与调音", "Fender" }, dal.RunSqlStringsByRow("select top 2 Title from Books order by BookID", "2"));
		Assert.Equal(new[] { "7", "12", "0" }, dal.RunSqlStringsByRow("select Hits from Books order by BookID", "select count(1) from Books"));
		Assert.Null(dal.RunSqlStringsByRow("select Hits from Books", "0"));
	}

	[Fact]
	public void RunSqlGetID_ReturnsTheFirstValueOrNull()
	{
		// The sum 7 + 12 + 0 = 19 comes back as text, and a query with no rows returns null.
		Assert.Equal("19", dal.RunSqlGetID("select sum(Hits) from Books"));
		Assert.Null(dal.RunSqlGetID("select BookID from Books where Hits = 99"));
	}

	[Fact]
	public void RunSqlExists_TellsWhetherThereIsARow()
	{
		Assert.True(dal.RunSqlExists("select top 1 1 from Books where Title = 'fender'"));
		Assert.False(dal.RunSqlExists("select top 1 1 from Books where Title like '%gibson%'"));
	}

	[Fact]
	public void RunSqlStructBaseTitle_CutsTheTitleAndFormatsTheDate()
	{
		// Columns are read by position in the order BookID, Img, Title, Added, Hits, Img, Intro.
		// The length 4 cuts the eight-character first title to four characters plus "...", while
		// AllTitle keeps it whole. The format string is applied to Added.
		var titles = dal.RunSqlStructBaseTitle("select BookID, Img, Title, Added, Hits, Img, Intro from Books order by BookID",
			"select count(1) from Books", 4, "yyyy-MM-dd", 0);
		Assert.Equal(3, titles.Length);
		Assert.Equal("吉他的保...", titles[0].Title);
		Assert.Equal("吉他的保养与调音", titles[0].AllTitle);
		Assert.Equal("2026-01-02", titles[0].AddedDate);
		Assert.Equal("12", titles[1].Hits);
		Assert.Equal("第三本", titles[2].Introduction);
		// A count query that returns 0 makes the call return null.
		Assert.Null(dal.RunSqlStructBaseTitle("select * from Books", "select count(1) from Books where Hits > 99", 0, "", 0));
	}

	[Fact]
	public void RunSqlStructListTitle_ReadsIdAndText()
	{
		// Hits > 0 drops the third row, leaving two; txt is filled from the second column.
		var list = dal.RunSqlStructListTitle("select BookID, Title from Books where Hits > 0 order by BookID", "select count(1) from Books where Hits > 0");
		Assert.Equal(2, list.Length);
		Assert.Equal("Fender", list[1].txt);
	}

	[Fact]
	public void RunSqlStructCusTitle_KeepsTheOtherColumns()
	{
		// The columns after Title are kept in str, as text and in order: Hits 12 becomes "12",
		// followed by the image name.
		var list = dal.RunSqlStructCusTitle("select BookID, Title, Hits, Img from Books where Hits = 12", 1);
		Assert.Equal("Fender", list[0].Title);
		Assert.Equal(new[] { "12", "b.png" }, list[0].str);
	}
}

[Collection("db")]
public class WritingTests
{
	readonly DataAccessLayer dal = new DataAccessLayer();

	/// <summary>
	/// The fixture parameter only binds this class to the shared database; each test creates its
	/// own table.
	/// </summary>
	public WritingTests(StandIn db) { }

	[Fact]
	public void RunSql_CountsTheRowsItChanged()
	{
		dal.RunSql("create table Counted (ID int identity(1,1) primary key, Flag int)");
		dal.RunSql("insert into Counted (Flag) values (0) insert into Counted (Flag) values (0) insert into Counted (Flag) values (1)");
		dal.RunSql("update Counted set Flag = 2 where Flag = 0");
		// Only the two rows with Flag 0 are updated, so ExecuteRowCount is 2; ErrorMsg "0" means
		// the last call raised no error.
		Assert.Equal(2, dal.ExecuteRowCount);
		Assert.Equal("0", dal.ErrorMsg);
	}

	[Fact]
	public void InsertDataStr_ReturnsTheNewIdAndUpdateDataChangesTheRow()
	{
		dal.RunSql("create table People (PersonID int identity(1,1) primary key, Name nvarchar(50), City nvarchar(50), Note ntext)");
		Assert.Equal("1", dal.InsertDataStr("People", new[] { "Name", "City" }, new[] { "张三", "北京" }));
		// InsertDataStr returns the new identity as text, 1 and then 2. The value "_n_" leaves its
		// column out, so City stays NULL and isnull turns it into "".
		Assert.Equal("2", dal.InsertDataStr("People", new[] { "Name", "City" }, new[] { "李四", "_n_" }));
		Assert.Equal("", dal.RunSqlGetID("select isnull(City, '') from People where PersonID = 2"));

		// In UpdateData, "_n_" also skips the column, so Name keeps its old value while City
		// changes.
		Assert.True(dal.UpdateData("People", new[] { "Name", "City" }, new[] { "_n_", "上海" }, "PersonID = 1"));
		Assert.Equal(new[] { "张三", "上海" }, dal.RunSqlStrings("select Name, City from People where PersonID = 1"));

		// 5000 characters is more than nvarchar(4000) holds, and the ntext column must return them
		// intact.
		string note = new string('吉', 5000);
		Assert.True(dal.UpdateData("People", new[] { "Note" }, new[] { note }, "PersonID = 2"));
		Assert.Equal(note, dal.RunSqlGetID("select Note from People where PersonID = 2"));
	}

	[Fact]
	public void UpdateOrder_MakesRoomFromTheGivenOrder()
	{
		dal.RunSql("create table Menu (MenuID int identity(1,1) primary key, Grp nvarchar(10), orderID int)");
		dal.RunSql("insert into Menu (Grp, orderID) values ('a', 1) insert into Menu (Grp, orderID) values ('a', 2) insert into Menu (Grp, orderID) values ('b', 2)");
		// Starting from orderIDs a:1, a:2, b:2, each row of group a with orderID >= 2 moves up by
		// one, giving 1, 3, 2; the b row is untouched.
		dal.UpdateOrder("Menu", "Grp", "a", "2");
		Assert.Equal(new[] { "1", "3", "2" }, dal.RunSqlStringsByRow("select orderID from Menu order by MenuID"));
		// Without a group the whole table shifts: no row is >= 5, while ">= 2" moves 3 to 4 and 2
		// to 3, giving 1, 4, 3.
		dal.UpdateOrder("Menu", "5");
		Assert.Equal(new[] { "1", "3", "2" }, dal.RunSqlStringsByRow("select orderID from Menu order by MenuID"));
		dal.UpdateOrder("Menu", "2");
		Assert.Equal(new[] { "1", "4", "3" }, dal.RunSqlStringsByRow("select orderID from Menu order by MenuID"));
	}

	[Fact]
	public void FindLastOrderID_GivesTheNextOrder()
	{
		dal.RunSql("create table Steps (StepID int identity(1,1) primary key, Grp nvarchar(10), orderID int)");
		// The next order is the highest orderID plus one: 1 on an empty table or empty group, 4 +
		// 1 for group a, and 9 + 1 over the whole table.
		Assert.Equal(1, dal.FindLastOrderID("Steps"));
		dal.RunSql("insert into Steps (Grp, orderID) values ('a', 4) insert into Steps (Grp, orderID) values ('b', 9)");
		Assert.Equal(5, dal.FindLastOrderID("Steps", "Grp", "a"));
		Assert.Equal(1, dal.FindLastOrderID("Steps", "Grp", "c"));
		Assert.Equal(10, dal.FindLastOrderID("Steps"));
	}

	[Fact]
	public void RunStore_ReturnsOutputParameters()
	{
		dal.RunSql("create procedure AddTen @a int, @name nvarchar(50) = 'x', @sum int output, @text nvarchar(4000) output as set @sum = @a + 10 select @text = @name");
		// Parameters keep the order they were added in, so their positions are @a 0, @name 1, @sum
		// 2, @text 3; those added with only a ParameterKind are read back after the call.
		dal.addNewParameter("@a", 5);
		dal.addNewParameter("@name", "guitar", 50);
		dal.addNewParameter("@sum", ParameterKind.Int);
		dal.addNewParameter("@text", ParameterKind.NVarChar);
		dal.RunStore("AddTen");
		Assert.Equal("15", dal.getParameter("@sum"));
		Assert.Equal("guitar", dal.getParameter(3));

		// setParameter by name or by position changes values in place, so the second call computes
		// 32 + 10 = 42 without re-adding anything.
		dal.setParameter("@a", "32");
		dal.setParameter(1, "bass");
		dal.RunStore("AddTen");
		Assert.Equal("42", dal.getParameter(2));
		Assert.Equal("bass", dal.getParameter("@text"));

		// After ClearParameter, @name is omitted and the procedure falls back to its default 'x'.
		dal.ClearParameter();
		dal.addNewParameter("@a", 1);
		dal.addNewParameter("@sum", ParameterKind.Int);
		dal.addNewParameter("@text", ParameterKind.NVarChar);
		dal.RunStore("AddTen");
		Assert.Equal("x", dal.getParameter("@text"));
	}

	[Fact]
	public void RunStoreDataTableAndDataSet_ReturnTheProcedureResults()
	{
		dal.RunSql("create table Parts (PartID int identity(1,1) primary key, Name nvarchar(50), Price float)");
		dal.RunSql("insert into Parts (Name, Price) values ('nut', 1.5) insert into Parts (Name, Price) values ('saddle', 12.25)");
		dal.RunSql("create procedure PartsAbove @min float as select Name, Price from Parts where Price > @min order by Price select count(1) as n from Parts");
		// With @min 1.0 both prices qualify and are sorted ascending, so row 1 is 12.25. Raising
		// @min to 2 leaves only the second part, while the second result set still counts both
		// rows.
		dal.addNewParameter("@min", 1.0);
		DataTable dt = dal.RunStoreDataTable("PartsAbove");
		Assert.Equal(2, dt.Rows.Count);
		Assert.Equal(12.25, dt.Rows[1]["Price"]);
		dal.setParameter("@min", "2");
		DataSet ds = dal.RunStoreDataSet("PartsAbove");
		Assert.Equal("saddle", ds.Tables[0].Rows[0]["Name"]);
		Assert.Equal("2", ds.Tables[1].Rows[0]["n"].ToString());
	}

	[Fact]
	public void Transactions_KeepCommittedWorkAndDropRolledBackWork()
	{
		dal.RunSql("create table Ledger (LedgerID int identity(1,1) primary key, Amount int)");
		var other = new DataAccessLayer();
		// Reads through the same object inside the transaction see its uncommitted inserts.
		dal.TranBegin();
		dal.RunSql("insert into Ledger (Amount) values (10)");
		string id = dal.InsertDataStr("Ledger", new[] { "Amount" }, new[] { "20" });
		Assert.Equal(id, dal.RunSqlGetID("select max(LedgerID) from Ledger"));
		Assert.Equal(new[] { "20" }, dal.RunSqlStrings("select Amount from Ledger where LedgerID = " + id));
		other.Dispose();
		dal.TranCommit();
		Assert.Equal("2", dal.RunSqlGetID("select count(1) from Ledger"));
		dal.TranBegin();
		Assert.NotEqual("-1", dal.InsertDataStr("Ledger", new[] { "Amount" }, new[] { "30" }));
		Assert.Equal("3", dal.RunSqlGetID("select count(1) from Ledger"));
		dal.RunSql("update Ledger set Amount = 0");
		// Rollback discards both the third insert and the update, which restores 10 and 20.
		dal.TranRollBack();
		Assert.Equal(new[] { "10", "20" }, dal.RunSqlStringsByRow("select Amount from Ledger order by LedgerID"));
	}

	[Fact]
	public void ErrorMsg_IsTheObjectsOwn()
	{
		var failing = new DataAccessLayer();
		// HttpContext.Current is set before the failing query. The error must then stay on the
		// failing instance, while the other instance still reports "0".
		StandIn.UseHttpContext("");
		failing.RunSql("select * from NoSuchTable");
		Assert.Equal("1", dal.RunSqlGetID("select 1"));
		Assert.Contains("NoSuchTable", failing.ErrorMsg);
		Assert.Equal("0", dal.ErrorMsg);
	}
}

public class EncryptorTests
{
	[Fact]
	public void DecryptReversesEncrypt()
	{
		// The ciphertext must differ from the input and decrypt back to it exactly, non-ASCII
		// characters included.
		string key = Encryptor.Encrypt("102|Builder|吉他");
		Assert.NotEqual("102|Builder|吉他", key);
		Assert.Equal("102|Builder|吉他", Encryptor.Decrypt(key));
	}
}
