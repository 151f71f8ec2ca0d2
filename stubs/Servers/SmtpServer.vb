' SMTP stand-in: EHLO, STARTTLS, AUTH LOGIN and PLAIN (any account), MAIL, RCPT, DATA, RSET,
' NOOP, QUIT; any sender and recipient are taken. Each message is kept whole as an .eml file in the mailbox folder.
Imports System.IO
Imports System.Net.Security
Imports System.Net.Sockets
Imports System.Security.Cryptography.X509Certificates

Public Class SmtpServer
    Private ReadOnly mMailbox As String
    Private ReadOnly mCert As X509Certificate2

    Public Sub New(lMailbox As String, lCert As X509Certificate2)
        mMailbox = lMailbox
        mCert = lCert
        Directory.CreateDirectory(mMailbox)
    End Sub

    Public Sub Serve(lClient As TcpClient)
        Dim lStream As Stream = lClient.GetStream()
        Dim lReader As New StreamReader(lStream, Text.Encoding.Latin1)
        Dim lWriter As New StreamWriter(lStream, Text.Encoding.Latin1) With {.AutoFlush = True, .NewLine = vbCrLf}
        Dim lTls As Boolean = False
        lWriter.WriteLine("220 localhost ESMTP stand-in")
        Do
            Dim lLine = lReader.ReadLine()
            If lLine Is Nothing Then Exit Do
            Dim lVerb = lLine.Split(" "c)(0).ToUpperInvariant()
            Select Case lVerb
                Case "EHLO"
                    lWriter.WriteLine("250-localhost")
                    If Not lTls Then lWriter.WriteLine("250-STARTTLS")
                    lWriter.WriteLine("250 AUTH LOGIN PLAIN")
                ' MAIL and RCPT are answered 250 without being read, and DATA is taken even
                ' without them, where SMTP requires 503 for a command out of sequence.
                Case "HELO", "NOOP", "MAIL", "RCPT", "RSET"
                    lWriter.WriteLine("250 OK")
                Case "STARTTLS"
                    lWriter.WriteLine("220 Ready to start TLS")
                    Dim lSsl As New SslStream(lStream)
                    lSsl.AuthenticateAsServer(mCert, False, Security.Authentication.SslProtocols.Tls Or Security.Authentication.SslProtocols.Tls11 Or Security.Authentication.SslProtocols.Tls12, False)
                    lStream = lSsl
                    lReader = New StreamReader(lStream, Text.Encoding.Latin1)
                    lWriter = New StreamWriter(lStream, Text.Encoding.Latin1) With {.AutoFlush = True, .NewLine = vbCrLf}
                    lTls = True
                Case "AUTH"
                    Dim lParts = lLine.Split(" "c)
                    If lParts(1).ToUpperInvariant() = "LOGIN" Then
                        If lParts.Length < 3 Then
                            lWriter.WriteLine("334 VXNlcm5hbWU6")
                            lReader.ReadLine()
                        End If
                        lWriter.WriteLine("334 UGFzc3dvcmQ6")
                        lReader.ReadLine()
                    ElseIf lParts.Length < 3 Then
                        lWriter.WriteLine("334 ")
                        lReader.ReadLine()
                    End If
                    lWriter.WriteLine("235 Authentication successful")
                Case "DATA"
                    lWriter.WriteLine("354 End data with <CR><LF>.<CR><LF>")
                    Dim lMessage As New Text.StringBuilder
                    Do
                        Dim lData = lReader.ReadLine()
                        If lData Is Nothing OrElse lData = "." Then Exit Do
                        lMessage.Append(If(lData.StartsWith(".."), lData.Substring(1), lData)).Append(vbCrLf)
                    Loop
                    File.WriteAllText(Path.Combine(mMailbox, Now.ToString("yyyyMMddHHmmssfff") & "_" & Guid.NewGuid().ToString("N") & ".eml"), lMessage.ToString(), Text.Encoding.Latin1)
                    lWriter.WriteLine("250 OK queued")
                Case "QUIT"
                    lWriter.WriteLine("221 Bye")
                    Exit Do
                Case Else
                    lWriter.WriteLine("502 Command not implemented")
            End Select
        Loop
    End Sub
End Class
