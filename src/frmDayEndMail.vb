' Sends day-end report files by e-mail through three separate routes: Outlook automation,
' System.Net.Mail over authenticated SMTP to Gmail, and the older System.Web.Mail with CDO
' configuration fields. Each route takes its recipients from the shared gSendSaleTo array, using
' the first slot as the main recipient and stopping at the first empty slot. mSendFrom and
' mSendPwd are the sender address and login for both SMTP routes, so they must be set before Mail
' or SMTPMail is called. Failures are caught, written by CreateTextFile as a timestamped text file
' in mFileDir, and reported as a False result instead of an exception.
Imports EasyExcelProcess.clsExcelProcess
Imports DayEndMail.clsShareFunction
Imports System.Net.Mail
Imports System.Web
Imports System.IO


Partial Public Class frmDayEndMail
    Dim mexApp, mwBook, mwSheet, mfs As Object
    ''' <summary>
    ''' Mail and SMTPMail use mSendFrom as the From address, the reply address and the SMTP user
    ''' name, with mSendPwd as the password.
    ''' </summary>
    Dim mSendFrom, mSendPwd As String
    ''' <summary>
    ''' The upper bound is 20, so there are 21 slots. Slots never assigned hold Nothing, and VB's =
    ''' treats Nothing as equal to "", so an unset slot also ends each sender's recipient loop.
    ''' Entries must therefore be packed from slot 0.
    ''' </summary>
    Dim gSendSaleTo(20) As String
    Dim mFilename As String
    Dim mInterval As Integer
    Dim mMailTime As Integer
    Dim mStrsql As String
    Dim mReader, mReader1 As SqlClient.SqlDataReader
    Dim mTradeSale As String
    Dim mApolloSale As String
    Dim mBT As String
    Dim mTotSale As String
    Dim mBranch As String
    Dim mCompname As String
    Dim mCompPhn As String
    ''' <summary>
    ''' Error logs go here. CreateTextFile adds its own backslash before the file name.
    ''' </summary>
    Dim mFileDir As String
    Dim mTradeName As String = ""
    Dim mTotItems As Integer
    Dim mTotInvoices As Integer
    Dim mTotOutOfStock As Integer
    Dim lAutoMail As Boolean
    ''' <summary>
    ''' MailOutLook and Mail both take a parameter with this same name, which hides this field
    ''' inside those methods.
    ''' </summary>
    Dim lAttachments As New ArrayList
    Dim mMailType As String
    Dim mDayEndSale As DateTime
    Dim mDayEndManualSale As DateTime

    Public Sub New()
        InitializeComponent()
    End Sub

#Region " Private Sub "

    ''' <summary>
    ''' WriteAllText creates the file or overwrites it. The callers put the time down to hundredths
    ''' of a second (ddMMMyyyyHHmmssff) into the name, so separate failures get separate files.
    ''' </summary>
    Private Sub CreateTextFile(ByVal lFileName As String, Optional ByVal lErrMessage As String = "")
        File.WriteAllText(mFileDir & "\" & lFileName, lErrMessage)
    End Sub

#End Region

#Region " SendMail "
    ''' <summary>
    ''' Starts Outlook only when no process named Outlook is running, and only if the App Paths
    ''' registry entry for OUTLOOK.EXE has a Path value. Otherwise it warns and closes the form, and
    ''' control still returns to the caller.
    ''' </summary>
    Public Sub OpenOutlook()
        Dim obj As Process()
        obj = Process.GetProcessesByName("Outlook")
        If obj.Length < 1 Then
            Dim key As Microsoft.Win32.RegistryKey
            key = Microsoft.Win32.Registry.LocalMachine.OpenSubKey("Software\microsoft\windows\currentversion\app paths\OUTLOOK.EXE")
            ' The If guards against a missing key. GetValue returns Nothing when the Path value is
            ' absent, which also leads to the warning.
            Dim outPath = If(key Is Nothing, Nothing, CType(key.GetValue("Path"), String))
            If outPath IsNot Nothing Then
                System.Diagnostics.Process.Start("OUTLOOK.EXE")
            Else
                MessageBox.Show("There is no Outlook in this computer!", "DorreTra", MessageBoxButtons.OK, MessageBoxIcon.Exclamation)
                Me.Close()
            End If
        End If
    End Sub
    ''' <summary>
    ''' The Outlook route uses late binding, so member errors appear only at run time and land in
    ''' the Catch. The constant 0 asks CreateItem for a plain mail item.
    ''' </summary>
    Public Function MailOutLook(ByVal lAttachments As ArrayList, ByVal lSubject As String, Optional ByVal lbody As String = "Please find attachment...", Optional ByVal lAddcc As Boolean = False, Optional ByVal lFile As String = "SendSaleTo") As Boolean
        'Declare variables
        Const olMailItem As Integer = 0
        Dim objOL, objMsg As Object
        Try
            OpenOutlook()
            'Create new instance of Outlook
            objOL = CreateObject("Outlook.Application")
            'Create new instance of an Outlook e-mail message
            objMsg = objOL.CreateItem(olMailItem)
            'Set the recepient(s)
            If lFile = "SendSaleTo" Then
                ' Recipients are set only when lFile is "SendSaleTo". Slot 0 becomes To with its
                ' commas turned into semicolons. Each later slot is added to CC followed by a
                ' semicolon. For example, slots "a@x,b@x" and "c@x" give To "a@x;b@x" and CC
                ' "c@x;".
                For i = 0 To gSendSaleTo.Length - 1
                    If gSendSaleTo(i) = "" Then Exit For
                    If i = 0 Then
                        objMsg.To = Replace(gSendSaleTo(i), ",", ";")
                    Else
                        objMsg.CC = objMsg.CC & gSendSaleTo(i) & ";"
                    End If
                Next
            End If
            'Set the subject of the message
            objMsg.Subject = lSubject
            'Set the body of the message
            objMsg.Body = lbody
            'Set attachments of the message 
            If Not lAttachments Is Nothing Then
                For Each lFileName As String In lAttachments
                    objMsg.Attachments.Add(lFileName)
                Next
            End If
            'Send the message
            objMsg.Send()
            'Clear objects and memory
            objOL = Nothing
            objMsg = Nothing
            Return True
        Catch ex As Exception
            ' Any failure, including one in OpenOutlook or CreateObject, is logged here and the
            ' function returns False.
            CreateTextFile("ErrlogOutMail_" & Now.ToString("ddMMMyyyyHHmmssff") & ".txt", ex.Message)
            Return False
        End Try
    End Function
    ''' <summary>
    ''' mSendFrom must be a valid address. The MailAddress here and the recipient adds below sit
    ''' outside the Try, so errors there reach the caller and are not logged.
    ''' </summary>
    Private Function Mail(ByVal lAttachments As ArrayList, ByVal lSubject As String, Optional ByVal lbody As String = "Please find attachment...", Optional ByVal lAddcc As Boolean = False, Optional ByVal lFile As String = "SendSaleTo") As Boolean
        Dim message As New System.Net.Mail.MailMessage()
        message.From = New System.Net.Mail.MailAddress(mSendFrom)
        ' To
        If lFile = "SendSaleTo" Then
            ' A Byte index is enough for the 21 slots. To.Add also accepts a comma-separated list,
            ' so slot 0 may hold several addresses.
            For i As Byte = 0 To gSendSaleTo.Length - 1
                If gSendSaleTo(i) = "" Then Exit For
                If i = 0 Then
                    message.To.Add(gSendSaleTo(i))
                Else
                    message.CC.Add(gSendSaleTo(i))
                End If
            Next
        End If
        'Subject
        message.Subject = lSubject
        ' Body
        message.Body = lbody
        message.IsBodyHtml = True
        Try
            ' The result starts as True, and only the Catch changes it to False.
            Mail = True
            If Not lAttachments Is Nothing Then
                For Each lFileName As String In lAttachments
                    ' Each path is attached with a generic binary content type, whatever kind of
                    ' file it is.
                    Dim attach As New System.Net.Mail.Attachment(lFileName, "application/octet-stream") ' change as necessary
                    message.Attachments.Add(attach)
                Next
            End If
            Dim smtp As New System.Net.Mail.SmtpClient("smtp.gmail.com") ' change if you are using different smtp server
            ' Default credentials stay off (Mono's SmtpClient refuses to send with them), so the
            ' account set on the next lines signs in.
            smtp.UseDefaultCredentials = False
            smtp.EnableSsl = True
            smtp.Credentials = New System.Net.NetworkCredential(mSendFrom, mSendPwd)
            ' SSL on port 587 makes SmtpClient upgrade the connection with STARTTLS after
            ' connecting.
            smtp.Port = 587
            smtp.DeliveryMethod = SmtpDeliveryMethod.Network
            ' A delivery status report is requested only when delivery fails.
            message.DeliveryNotificationOptions = System.Net.Mail.DeliveryNotificationOptions.OnFailure
            message.ReplyTo = New System.Net.Mail.MailAddress(mSendFrom) ' change as necessary
            smtp.Send(message)
        Catch ex As Exception
            Mail = False
            CreateTextFile("ErrlogMail_" & Now.ToString("ddMMMyyyyHHmmssff") & ".txt", ex.Message)
        Finally
            ' Disposing in Finally releases the attachment file handles whether or not the send
            ' worked.
            message.Dispose()
            message = Nothing
        End Try
    End Function
    ''' <summary>
    ''' The legacy route sends one attachment, lFileName, to every recipient joined in a single To
    ''' line.
    ''' </summary>
    Private Function SMTPMail(ByVal lFileName As String, ByVal lSubject As String, Optional ByVal lbody As String = "Please find attachment...", Optional ByVal lDomain As String = "smtp.gmail.com") As Boolean
        Dim lEmailTo As String
        'Create a new instance of the System.Web.Mail.MailMessage class and create a reference to it called objmail
        Dim objMail As New System.Web.Mail.MailMessage
        lEmailTo = ""
        Try
            ' Each address is prefixed with a comma. For slots "a@x" and "b@x" this builds
            ' ",a@x,b@x", which Substring(1) below turns into "a@x,b@x".
            For i = 0 To gSendSaleTo.Length - 1
                If gSendSaleTo(i) = "" Then Exit For
                lEmailTo = lEmailTo & "," & gSendSaleTo(i)
            Next
            ' This drops the leading comma. With no recipients the string is empty and Substring
            ' throws, so the Catch logs it and returns False.
            lEmailTo = lEmailTo.Substring(1)
            ' This strips one leftover comma at the end or the start, for example when a slot
            ' itself ends in a comma.
            If lEmailTo.Substring(Len(lEmailTo) - 1) = "," Then
                lEmailTo = lEmailTo.Substring(0, Len(lEmailTo) - 1)
            ElseIf lEmailTo.Substring(0, 1) = "," Then
                lEmailTo = lEmailTo.Substring(1, Len(lEmailTo) - 1)
            End If
            ' When validation fails, the function returns False without writing a log file.
            If ValidateEmailAddress(lEmailTo) Then
                'ObjMail.Fields holds the CDO configuration used to connect to the SMTP server.
                objMail.Fields.Add("http://schemas.microsoft.com/cdo/configuration/smtpserver", lDomain)
                ' A sendusing value of 2 tells CDO to send over the network to the server named in
                ' smtpserver.
                objMail.Fields.Add("http://schemas.microsoft.com/cdo/configuration/sendusing", "2")
                objMail.Fields.Add("http://schemas.microsoft.com/cdo/configuration/smtpserverport", "25")
                objMail.Fields.Add("http://schemas.microsoft.com/cdo/configuration/smtpusessl", "true")
                objMail.Fields.Add("http://schemas.microsoft.com/cdo/configuration/smtpauthenticate", "1")
                objMail.Fields.Add("http://schemas.microsoft.com/cdo/configuration/sendusername", mSendFrom)
                objMail.Fields.Add("http://schemas.microsoft.com/cdo/configuration/sendpassword", mSendPwd)
                Dim lImageHTML As String
                objMail.From = mSendFrom
                objMail.To = lEmailTo
                objMail.Subject = lSubject
                objMail.BodyFormat = Web.Mail.MailFormat.Html
                'Create variable that will hold all html code
                lImageHTML = "<html>" & "<body >"
                'Add the body text
                lImageHTML = lImageHTML & "<h2>" & lbody & "</h2>"
                'Finish up html code
                lImageHTML = lImageHTML & "</body></html>"
                'Set body of message to equal lImageHTML 
                objMail.Body = lImageHTML
                'The attachment has to be added before .Send()
                Dim objAttach As New System.Web.Mail.MailAttachment(lFileName)
                objMail.Attachments.Add(objAttach)
                ' SmtpServer is a shared setting, so it also applies to any later System.Web.Mail
                ' send in the process.
                System.Web.Mail.SmtpMail.SmtpServer = lDomain
                System.Web.Mail.SmtpMail.Send(objMail)
                Return True
            Else
                Return False
            End If
        Catch ex As Exception
            ' The log records the attachment path and the joined recipient string as well as the
            ' error, to show what was being sent.
            CreateTextFile("ErrlogMail_" & Now.ToString("ddMMMyyyyHHmmssff") & ".txt", lFileName & vbCrLf & lEmailTo & vbCrLf & ex.Message)
            Return False
        Finally
            objMail = Nothing
        End Try
    End Function
#End Region

#Region " Button Event(s) "
    Private Sub btnCancel_Click(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles btnCancel.Click
        Me.Close()
    End Sub
    Private Sub btnMinimize_Click(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles btnMinimize.Click
        Me.WindowState = FormWindowState.Minimized
    End Sub
#End Region

End Class
