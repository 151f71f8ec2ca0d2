Module Module1
    ' The program's own connection. Each reader of gda opens its own connection from the same
    ' string, so several readers can be open at once.
    Public db As New SqlClient.SqlConnection
    Public gda As New clsShareFunction
    Public gAppName As String

    ' ServerDetail.txt holds server, database, user and password, one per line.
    Public Function Connect() As Boolean
        Try
            Dim lDetail() As String = IO.File.ReadAllLines(Application.StartupPath & "\ServerDetail.txt")
            db = New SqlClient.SqlConnection("Data Source=" & lDetail(0) & ";Initial Catalog=" & lDetail(1) & _
                                             ";User ID=" & lDetail(2) & ";Password=" & lDetail(3) & ";Persist Security Info=True")
            db.Open()
            Return True
        Catch ex As Exception
            Return False
        End Try
    End Function
End Module
