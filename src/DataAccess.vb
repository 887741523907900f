Imports System.Data.SqlClient
Public Class DataAccess
    'Runs the SQL it is given on Module1's connection db; failures go back to the caller.
    Public Function GetRecords(ByVal lSql As String) As SqlDataReader
        Return NewCommand(lSql, Nothing).ExecuteReader()
    End Function
    Public Function GetRecordsCount(ByVal lSql As String, Optional ByVal lTrn As SqlTransaction = Nothing) As Long
        Return Val(NewCommand(lSql, lTrn).ExecuteScalar() & "")
    End Function
    Public Sub InsertUpdateDeleteRecord(ByVal lSql As String, Optional ByVal lTrn As SqlTransaction = Nothing)
        NewCommand(lSql, lTrn).ExecuteNonQuery()
    End Sub
    Public Function GetDataTable(ByVal lSql As String) As DataTable
        Dim dt As New DataTable
        Using da As New SqlDataAdapter(NewCommand(lSql, Nothing))
            da.Fill(dt)
        End Using
        Return dt
    End Function
    Private Function NewCommand(ByVal lSql As String, ByVal lTrn As SqlTransaction) As SqlCommand
        'BackgroundWorker1_DoWork closes db after every sync: open it again for the next one.
        If db.State = ConnectionState.Closed Then db.Open()
        Return New SqlCommand(lSql, db, lTrn)
    End Function
End Class
