Public Class clsShareFunction

    ' The reader has a connection of its own, closed when the reader is closed.
    Public Function GetRecords(ByVal lSql As String) As SqlClient.SqlDataReader
        Dim lCon As New SqlClient.SqlConnection(db.ConnectionString)
        lCon.Open()
        Return New SqlClient.SqlCommand(lSql, lCon).ExecuteReader(CommandBehavior.CloseConnection)
    End Function

    ' lTimeOut is the command time-out in seconds; 0 waits as long as the statement runs.
    Public Sub InsertUpdateDeleteRecord(ByVal lSql As String, Optional ByVal lTimeOut As Integer = 0)
        Using lCon As New SqlClient.SqlConnection(db.ConnectionString)
            lCon.Open()
            Dim lCmd As New SqlClient.SqlCommand(lSql, lCon)
            lCmd.CommandTimeout = lTimeOut
            lCmd.ExecuteNonQuery()
        End Using
    End Sub

    ' The first value of a SUM or COUNT query; a NULL sum gives 0.
    Public Function GetRecordsCount(ByVal lSql As String) As Double
        Using lCon As New SqlClient.SqlConnection(db.ConnectionString)
            lCon.Open()
            Return Val(New SqlClient.SqlCommand(lSql, lCon).ExecuteScalar().ToString)
        End Using
    End Function

End Class
