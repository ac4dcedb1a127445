Imports ServiceStack.Text

''' <summary>
''' Covers the /query endpoint and the queue. Queries answer raw rows, typed objects or a failure
''' message. Queued stock-level updates are checked against retry counts read back from log4net. The
''' database-backed queue must keep its items across instances. The constructor empties CORE_QUEUE
''' in the shared test database, so each test starts with nothing queued.
''' </summary>
<Collection("service")>
Public Class QueryQueueTests
    Private ReadOnly _f As ServiceFixture
    Private ReadOnly _ddx As directdata.DirectDataContext

    Public Sub New(f As ServiceFixture)
        _f = f
        _ddx = f.Ddx(ServiceFixture.Db.DatabasePath)
        _ddx.runSQL("DELETE FROM CORE_QUEUE")
    End Sub

    ''' <summary>
    ''' Deserializes the body into T whatever the status code, so failures can be read as responses
    ''' too.
    ''' </summary>
    Private Function Query(Of T)(request As query_request) As T
        Return JsonSerializer.DeserializeFromString(Of T)(ServiceFixture.Api("POST", "/query", request).Item2)
    End Function

    <Fact>
    Public Sub QueriesAnswerRowsOrTheFailure()
        ' Looks STOCK_ITEM up in the system table RDB$RELATIONS; a count of 1 means the table
        ' exists.
        Dim plain = Query(Of query_response)(New query_request With {.databaseID = "shop1", .sql = "SELECT COUNT(*) AS N FROM RDB$RELATIONS WHERE RDB$RELATION_NAME = 'STOCK_ITEM'"})
        Assert.True(plain.success)
        Assert.Equal("1", plain.result.Single()("N").ToString())
        Dim withParameters = Query(Of query_response)(New query_request With {.databaseID = "shop1", .sql = "SELECT RDB$RELATION_NAME AS NAME FROM RDB$RELATIONS WHERE RDB$RELATION_NAME = @name",
            .parameters = New Dictionary(Of String, Object) From {{"name", "CORE_QUEUE"}}})
        ' Trim is needed because RDB$RELATION_NAME is a fixed-width CHAR column padded with
        ' spaces.
        Assert.Equal("CORE_QUEUE", withParameters.result.Single()("NAME").ToString().Trim())

        _ddx.Save(New directdata.App.Core_Queue With {.queue_name = "q", .qkey = "7"}, False)
        ' With response_type set and no sql, the answer is expected as rows of that type; the row
        ' saved above with qkey 7 must be the only one.
        Dim typed = Query(Of query_response(Of directdata.App.Core_Queue))(New query_request With {.databaseID = "shop1", .response_type = GetType(directdata.App.Core_Queue)})
        Assert.True(typed.success)
        Assert.Equal("7", typed.result.Single().qkey)

        Dim unknown = Query(Of query_response)(New query_request With {.databaseID = "nope", .sql = "SELECT 1 FROM RDB$DATABASE"})
        Assert.False(unknown.success)
        ' An ID that is not registered answers errormsg "Unknown"; a syntax error answers
        ' Firebird's own message, which contains "Token unknown".
        Assert.Equal("Unknown", unknown.errormsg)
        Dim bad = Query(Of query_response)(New query_request With {.databaseID = "shop1", .sql = "SELEC 1"})
        Assert.False(bad.success)
        Assert.Contains("Token unknown", bad.errormsg)
    End Sub

    <Fact>
    Public Sub QueuedStockUpdateSetsTheSumAndFailingItemsAreTriedFiveTimes()
        Dim attempts As New log4net.Appender.MemoryAppender
        ' The memory appender keeps every logged event, so attempts can be counted by their
        ' message prefix.
        log4net.Config.BasicConfigurator.Configure(attempts)
        _ddx.runSQL("DELETE FROM STOCK_MOVEMENT")
        ' Two movements, 5 and 7, mean item 1 should end with a stock level of 12.
        _ddx.runSQL("UPDATE OR INSERT INTO STOCK_ITEM (ID, STOCK_LEVEL) VALUES (1, 0)")
        _ddx.runSQL("INSERT INTO STOCK_MOVEMENT (ID, ITEM_ID, QUANTITY) VALUES (1, 1, 5)")
        _ddx.runSQL("INSERT INTO STOCK_MOVEMENT (ID, ITEM_ID, QUANTITY) VALUES (2, 1, 7)")
        ' A database without a path fails before its data context exists.
        Dim gone As New ServerDatabase With {.DatabaseName = "gone"}
        ' Three items go in: "not a number" and "gone" are expected to fail, and "1" should
        ' succeed.
        For Each key In {"not a number", "1", "gone"}
            Dim res = ServiceFixture.Api("POST", "/queue", New RequestResponseObjects.Queue With {.queue_name = "stocklevelupdate", .qkey = key, .database = If(key = "gone", gone, ServiceFixture.Db)})
            ' Every enqueue answers OK, including the items that fail later, so the work happens
            ' after the response.
            Assert.Equal("OK", JsonSerializer.DeserializeFromString(Of GenericResponse)(res.Item2).result)
        Next
        ' Counts the log messages that begin with QW:stocklevelupdate: followed by the key.
        Dim tries = Function(key As String) attempts.GetEvents().Count(Function(e) e.RenderedMessage.StartsWith("QW:stocklevelupdate:" & key))
        ' Polls up to 200 times at 100 ms, about 20 seconds. The further second afterwards lets
        ' any sixth attempt show, so the checks below prove a cap of 5.
        For i = 1 To 200
            If tries("not a number") >= 5 AndAlso tries("gone") >= 5 Then Exit For
            Threading.Thread.Sleep(100)
        Next
        Threading.Thread.Sleep(1000)
        Assert.Equal(5, tries("not a number"))
        Assert.Equal(5, tries("gone"))
        ' 12D because the value read back must be a boxed Decimal for this equality to hold.
        Assert.Equal(12D, _ddx.getSQLvalues("SELECT STOCK_LEVEL FROM STOCK_ITEM WHERE ID = 1")(0)("STOCK_LEVEL"))
    End Sub

    <Fact>
    Public Sub TheDatabaseBackedQueueKeepsItsItemsInTheDatabase()
        Dim item As New directdata.App.Core_Queue With {.queue_name = "stocklevelupdate", .qkey = "1", .Database = "shop"}
        Dim first As New DatabaseBackedQueue(_f.Work.Server, ServiceFixture.Db)
        first.AddItem(item)
        Dim got As directdata.App.Core_Queue = Nothing
        ' The first GetItem takes the item, and a second GetItem on the same instance finds
        ' nothing left.
        Assert.True(first.GetItem(got))
        Assert.False(first.GetItem(Nothing))
        Dim second As New DatabaseBackedQueue(_f.Work.Server, ServiceFixture.Db)
        ' A new instance sees the item again, since only ItemProcessed removes it from the
        ' database.
        Assert.True(second.GetItem(got))
        Assert.Equal(item.ID, got.ID)
        Assert.Equal("1", got.qkey)
        second.ItemProcessed(got)
        Assert.False(New DatabaseBackedQueue(_f.Work.Server, ServiceFixture.Db).GetItem(got))
    End Sub
End Class
