' Stand-in servers for DayEndMail's tests and tries, all on 127.0.0.1: the SQL Server stand-in
' (TDS on 1433, on SQLite), the SMTP stand-in (ports 25 and 587) and the page that answers the
' internet check (port 80).
' Usage: Servers <mailbox folder> <certificate.pem> <key.pem> <database file> [T-SQL script ...]
Imports System.IO
Imports System.Net
Imports System.Net.Sockets
Imports System.Threading

Module Program
    Sub Main(args As String())
        Dim lCert = Global.System.Security.Cryptography.X509Certificates.X509Certificate2.CreateFromPemFile(args(1), args(2))
        Dim lSql As New TdsServer(args(3), args.Skip(4))
        Dim lSmtp As New SmtpServer(args(0), lCert)
        Listen(1433, AddressOf lSql.Serve)
        Listen(25, AddressOf lSmtp.Serve)
        Listen(587, AddressOf lSmtp.Serve)
        Listen(80, AddressOf Page)
        Console.WriteLine("ready")
        Thread.Sleep(Timeout.Infinite)
    End Sub

    ' Each port gets a listener thread, each client a thread of its own.
    Private Sub Listen(lPort As Integer, lServe As Action(Of TcpClient))
        Dim lListener As New TcpListener(IPAddress.Loopback, lPort)
        lListener.Start()
        Dim lThread As New Thread(Sub()
                                      Do
                                          Dim lClient = lListener.AcceptTcpClient()
                                          Dim lWorker As New Thread(Sub()
                                                                        Try
                                                                            lServe(lClient)
                                                                        Catch ex As Exception
                                                                            Console.Error.WriteLine(lPort & ": " & ex.Message)
                                                                        Finally
                                                                            lClient.Close()
                                                                        End Try
                                                                    End Sub) With {.IsBackground = True}
                                          lWorker.Start()
                                      Loop
                                  End Sub) With {.IsBackground = True}
        lThread.Start()
    End Sub

    ' The internet check's page: any GET is answered 200.
    Private Sub Page(lClient As TcpClient)
        Dim lStream = lClient.GetStream()
        Dim lReader As New StreamReader(lStream)
        Do While lReader.ReadLine() <> ""
        Loop
        Dim lReply = Text.Encoding.ASCII.GetBytes("HTTP/1.1 200 OK" & vbCrLf & "Content-Type: text/html" & vbCrLf & "Content-Length: 2" & vbCrLf & "Connection: close" & vbCrLf & vbCrLf & "OK")
        lStream.Write(lReply, 0, lReply.Length)
    End Sub
End Module
