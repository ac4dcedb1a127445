' Stand-in for directdata, the maker's data layer: a small layer over FirebirdClient with the
' members the backend calls, the queue interfaces and the stock-level worker. A class maps to the
' table of its name, its public properties to the columns, and its ID property is the key.
Imports BackendServiceClient
Imports FirebirdSql.Data.FirebirdClient

Namespace directdata

    ''' <summary>
    ''' Execute opens the connection when needed and, unless BeginSave started a transaction, closes
    ''' it after each command. Save and Delete between BeginSave(True) and EndSave therefore share
    ''' one transaction, which EndSave commits and RollbackTransaction undoes; both then close the
    ''' connection. Save upserts every public property of the item, keyed on ID. Load reads every
    ''' row and sets each property from the column of the same name, compared without case. A
    ''' property whose column is null or absent keeps its default.
    ''' </summary>
    Public Class DirectDataContext
        Private ReadOnly _con As FbConnection
        Private _tx As FbTransaction

        Public Sub New(connectionString As String)
            _con = New FbConnection(connectionString)
        End Sub

        ' Runs one command; outside a transaction the connection is closed again afterwards.
        Private Function Execute(Of R)(sql As String, parameters As IDictionary(Of String, Object), work As Func(Of FbCommand, R)) As R
            If _con.State <> ConnectionState.Open Then _con.Open()
            Try
                Using cmd As New FbCommand(sql, _con, _tx)
                    If parameters IsNot Nothing Then
                        For Each p In parameters
                            cmd.Parameters.AddWithValue(p.Key, p.Value)
                        Next
                    End If
                    Return work(cmd)
                End Using
            Finally
                If _tx Is Nothing Then _con.Close()
            End Try
        End Function

        Public Function runSQL(sql As String, Optional parameters As IDictionary(Of String, Object) = Nothing) As Integer
            Return Execute(sql, parameters, Function(cmd) cmd.ExecuteNonQuery())
        End Function

        Public Function getSQLvalues(sql As String, Optional parameters As IDictionary(Of String, Object) = Nothing) As List(Of Dictionary(Of String, Object))
            Return Execute(sql, parameters,
                Function(cmd)
                    Dim rows As New List(Of Dictionary(Of String, Object))
                    Using rd = cmd.ExecuteReader()
                        While rd.Read()
                            Dim row As New Dictionary(Of String, Object)
                            For i = 0 To rd.FieldCount - 1
                                row(rd.GetName(i)) = If(rd.IsDBNull(i), Nothing, rd.GetValue(i))
                            Next
                            rows.Add(row)
                        End While
                    End Using
                    Return rows
                End Function)
        End Function

        Public Function All(Of T As New)() As DirectDataQuery(Of T)
            Dim q As New DirectDataQuery(Of T)(Me)
            q.Run()
            Return q
        End Function

        Friend Function Load(Of T As New)() As List(Of T)
            Dim props = GetType(T).GetProperties()
            Return getSQLvalues("SELECT * FROM " & GetType(T).Name).Select(
                Function(row)
                    Dim o As New T
                    For Each p In props
                        Dim v = row.FirstOrDefault(Function(c) String.Equals(c.Key, p.Name, StringComparison.OrdinalIgnoreCase)).Value
                        If v IsNot Nothing Then p.SetValue(o, Convert.ChangeType(v, p.PropertyType))
                    Next
                    Return o
                End Function).ToList()
        End Function

        Public Sub BeginSave(transaction As Boolean, unused As Boolean)
            _con.Open()
            If transaction Then _tx = _con.BeginTransaction()
        End Sub

        Public Sub Save(item As Object, unused As Boolean)
            Dim values = item.GetType().GetProperties().ToDictionary(Function(p) p.Name, Function(p) p.GetValue(item))
            runSQL(String.Format("UPDATE OR INSERT INTO {0} ({1}) VALUES (@{2}) MATCHING (ID)", item.GetType().Name,
                String.Join(", ", values.Keys), String.Join(", @", values.Keys)), values)
        End Sub

        Public Sub Delete(item As Object)
            runSQL(String.Format("DELETE FROM {0} WHERE ID = @ID", item.GetType().Name),
                New Dictionary(Of String, Object) From {{"ID", CallByName(item, "ID", CallType.Get)}})
        End Sub

        Public Sub EndSave(transaction As Boolean)
            If _tx IsNot Nothing Then _tx.Commit()
            Shutdown()
        End Sub

        Public Sub RollbackTransaction()
            If _tx IsNot Nothing Then _tx.Rollback()
            Shutdown()
        End Sub

        Public Sub Shutdown()
            _tx = Nothing
            _con.Close()
        End Sub
    End Class

    Public Class DirectDataQuery(Of T As New)
        Private ReadOnly _ddx As DirectDataContext
        Public Property List As New List(Of T)

        Public Sub New(ddx As DirectDataContext)
            _ddx = ddx
        End Sub

        Public Sub Run()
            List = _ddx.Load(Of T)()
        End Sub

        Public Function asList() As List(Of T)
            Return List
        End Function
    End Class

    ' The data layer's start-up: the database that newDirectDataContext connects to.
    Public Class Main
        Private Shared _connectionString As String

        Public Shared Sub StartUp(server As ServerInfo, database As ServerDatabase)
            _connectionString = New AppCore.AppClass(server, database).getFirebirdConnectionStringNotPooled()
        End Sub

        Public Shared Function newDirectDataContext() As DirectDataContext
            Return New DirectDataContext(_connectionString)
        End Function

        Public Shared Sub ShutDown()
            _connectionString = Nothing
        End Sub
    End Class

    Public Interface IQueueWorker
        ReadOnly Property QueueName As String
        Sub Work(ddx As DirectDataContext, itm As App.Core_Queue)
    End Interface

    ' Sets an item's stock level to the sum of its stock movements.
    Public Class QWStockLevelUpdate
        Implements IQueueWorker

        Public ReadOnly Property QueueName As String = "stocklevelupdate" Implements IQueueWorker.QueueName

        Public Sub Work(ddx As DirectDataContext, itm As App.Core_Queue) Implements IQueueWorker.Work
            ddx.runSQL("UPDATE STOCK_ITEM SET STOCK_LEVEL = (SELECT COALESCE(SUM(QUANTITY), 0) FROM STOCK_MOVEMENT WHERE ITEM_ID = @ID) WHERE ID = @ID",
                New Dictionary(Of String, Object) From {{"ID", itm.qkey}})
        End Sub
    End Class

    Namespace App
        Public Class Core_Queue
            Public Property ID As String = Guid.NewGuid().ToString()
            Public Property queue_name As String
            Public Property qkey As String
            Public Property qvalue As String
            Public Property Database As String
        End Class

        Public Interface IQueueBackend
            ReadOnly Property Count As Integer
            Sub StopRunning()
            Sub Add(qi As RequestResponseObjects.Queue)
        End Interface
    End Namespace
End Namespace
