' Stand-in for Outlook automation (ProgId Outlook.Application): a mail item's Send delivers the
' message, attachments included, as an .eml file into the mailbox folder named by MAILBOX, the
' folder where the SMTP stand-in keeps what it receives.
Imports System.Runtime.InteropServices

Namespace Outlook

    <ProgId("Outlook.Application")>
    Public Class Application
        Public Function CreateItem(lType As Integer) As MailItem
            Return New MailItem
        End Function
    End Class

    Public Class MailItem
        Public Property [To] As String = ""
        Public Property CC As String = ""
        Public Property Subject As String = ""
        Public Property Body As String = ""
        Public ReadOnly Property Attachments As New Attachments

        ' As Outlook does, a message with no recipient is refused.
        Public Sub Send()
            If [To].Trim() = "" Then Throw New InvalidOperationException("There must be at least one name or contact group in the To, Cc, or Bcc box.")
            Using lMessage As New Net.Mail.MailMessage With {.From = New Net.Mail.MailAddress(Environment.UserName & "@localhost"), .Subject = Subject, .Body = Body}
                lMessage.To.Add([To].Replace(";", ","))
                ' CC is one string of addresses separated by semicolons; empty entries are skipped.
                For Each lCc In CC.Split(";"c).Where(Function(c) c.Trim() <> "")
                    lMessage.CC.Add(lCc)
                Next
                For Each lFile In Attachments.Files
                    lMessage.Attachments.Add(New Net.Mail.Attachment(lFile))
                Next
                Dim lClient As New Net.Mail.SmtpClient With {.DeliveryMethod = Net.Mail.SmtpDeliveryMethod.SpecifiedPickupDirectory,
                                                             .PickupDirectoryLocation = Environment.GetEnvironmentVariable("MAILBOX")}
                lClient.Send(lMessage)
            End Using
        End Sub
    End Class

    Public Class Attachments
        Friend ReadOnly Files As New List(Of String)

        Public Sub Add(lFile As String)
            Files.Add(lFile)
        End Sub
    End Class

End Namespace
