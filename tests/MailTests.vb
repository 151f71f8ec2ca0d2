Imports System.IO
Imports Xunit

' Jobs 15 to 17: the three ways a report is mailed, read back from the mailbox.
Public Class MailTests
    ''' <summary>
    ''' Callers must call Reset first; since Reset emptied the mailbox, the returned list holds only
    ''' this run's mails, oldest first.
    ''' </summary>
    Private Function Upload() As List(Of Mail)
        SeedDay()
        Dim lForm = NewForm()
        lForm.btnUpload.PerformClick()
        lForm.Close()
        Return Mails()
    End Function

    <Fact>
    Public Sub MailThroughGmailSignsInAndSendsToAndCc()
        Reset("ELNOREL", "")
        ' The first line is the To address and the rest are CC addresses, which the mail shows
        ' joined with ', '.
        File.WriteAllLines(Folder & "/Email_ZeroStockItems.txt", {"to@example.com", "cc1@example.com", "cc2@example.com"})
        Upload()
        Dim lMail = MailWith("ListofZeroStockItems.xlsx")
        Assert.Equal("sender@example.com", lMail.Header("From"))
        Assert.Equal("to@example.com", lMail.Header("To"))
        Assert.Equal("cc1@example.com, cc2@example.com", lMail.Header("Cc"))
        Assert.Equal("(Pune) SALE AS ON " & Now.ToString("dd-MMM-yy") & " = 1650", lMail.Header("Subject"))
        Assert.Equal("Please find the Attachment...", lMail.Body.Trim())
        Assert.Equal("Paracetamol", Sheet("ListofZeroStockItems.xlsx").Cell(8, 4).GetFormattedString())
        Assert.False(File.Exists(Folder & "/ErrLog/ListofZeroStockItems.xlsx"))
    End Sub

    <Fact>
    Public Sub MailThroughOutlookAndAnEmptyListIsLogged()
        Reset("ELNOREL", "outlook")
        ' With this list file empty, seven of the eight lists are mailed, and the skipped workbook
        ' is logged under ErrLog by name.
        File.WriteAllText(Folder & "/Email_NewItems.txt", "")
        File.WriteAllLines(Folder & "/Email_ZeroStockItems.txt", {"to@example.com", "cc1@example.com", "cc2@example.com"})
        Dim lMails = Upload()
        Dim lMail = MailWith("ListofZeroStockItems.xlsx")
        Assert.Equal("to@example.com", lMail.Header("To"))
        Assert.Equal("cc1@example.com, cc2@example.com", lMail.Header("Cc"))
        Assert.Equal("Paracetamol", Sheet("ListofZeroStockItems.xlsx").Cell(8, 4).GetFormattedString())
        Assert.Equal(7, lMails.Count)
        ' Exactly one outlook mail error log is expected, beside the log file named after the
        ' skipped workbook.
        Assert.Single(ErrLogs().Where(Function(f) f.StartsWith("ErrlogOutMail_")))
        Assert.Contains("ListofNewItems.xlsx", ErrLogs())
    End Sub

    <Fact>
    Public Sub MailThroughAnotherHostAndAnEmptyListIsLogged()
        Reset("ELNOREL", "127.0.0.1")
        ' Emptying the customer category list leaves seven mails, and the first line of the mail
        ' error log names that list's workbook.
        File.WriteAllText(Folder & "/Email_CustCat.txt", "")
        Upload()
        Dim lMail = MailWith("ListofSalewithDis.xlsx")
        Assert.Equal("<sender@example.com>", lMail.Header("From"))
        Assert.Equal("<to@example.com>, <cc@example.com>", lMail.Header("To"))
        Assert.StartsWith("<html><body ><h2><table><tr><td>BRIDAVIO</td><td> 1050.00</td></tr>", lMail.Body)
        Assert.Equal("G1", Sheet("ListofSalewithDis.xlsx").Cell(8, 2).GetFormattedString())
        Assert.Equal(7, Mails().Count)
        Dim lLog = Directory.GetFiles(Folder & "/ErrLog", "*ErrlogMail_*").Single()
        Assert.EndsWith("CustomerCategoryWiseSale.xlsx", File.ReadAllLines(lLog)(0))
    End Sub

    <Fact>
    Public Sub DroppingAMissingTableRaisesSqlException()
        Reset("ELNOREL")
        ' A failing statement reaches SqlClient as the stub's error token, which SqlClient raises
        ' as an SqlException.
        Assert.True(Connect())
        Assert.Throws(Of SqlClient.SqlException)(Sub() gda.InsertUpdateDeleteRecord("drop table zzNoSuchTable", 0))
    End Sub
End Class
