Imports System.Web.UI
Imports TestSupport
Imports Xunit

''' <summary>
''' xUnit builds one StandIn for the whole "db" collection and shares it. Classes in the collection
''' do not run in parallel, so they use the same database one at a time.
''' </summary>
<CollectionDefinition("db")>
Public Class DbCollection
    Implements ICollectionFixture(Of StandIn)
End Class

''' <summary>ZENVORIAPageByURL in its power mode (SetSQLKind 2) on a page, with the SQL Server stand-in.</summary>
<Collection("db")>
Public Class PageByURLPowerTests
    Private ReadOnly db As StandIn

    ''' <summary>
    ''' xUnit passes the shared collection fixture in through this constructor.
    ''' </summary>
    Public Sub New(ByVal db As StandIn)
        Me.db = db
    End Sub

    <Fact>
    Public Sub TheLastPage_ShowsOnlyTheRowsAfterThePreviousPages()
        Dim dal As New DataAccessLayer With {.cnString = db.ConnectionString("TestDB")}
        ' Creates Songs with five rows, song1 to song5, in one batch.
        dal.RunSql("create table Songs (SongID int primary key, Title nvarchar(20))" & String.Concat(Enumerable.Range(1, 5).Select(Function(i) " insert into Songs (SongID, Title) values (" & i & ", 'song" & i & "')")))
        Dim pager As New ZENVORIAPageByURL With {.PubConnString = db.ConnectionString("TestDB"), .TableName = "Songs", .PageSize = 2, .SetSQLKind = "2", .PowerIDColumn = "SongID",
            .PowerOrderColumn = "Title asc", .ShowColumns = "SongID, Title, Title, Title, SongID, Title, Title"}
        Call New Page With {.ClientIDMode = ClientIDMode.AutoID}.Controls.Add(pager)
        ' Requests page 3. With PageSize 2 ordered by Title, the pages hold {1,2}, {3,4} and {5},
        ' so only SongID 5 should remain. The expected list has a second entry whose ID is
        ' Nothing.
        StandIn.UseHttpContext("pageno=3")
        Assert.Equal({"5", Nothing}, pager.GetBaseTitle().Select(Function(t) t.ID))
    End Sub
End Class
