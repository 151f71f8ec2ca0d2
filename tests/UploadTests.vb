Imports System.IO
Imports Xunit

' Jobs 4 to 6, 14 and 18: the upload runs, the summary body, order history and error logs.
Public Class UploadTests
    ''' <summary>
    ''' Daily is the block a scheduled tick sends first; Attached is sent only once the interval has
    ''' passed. A full upload sends all eight, Daily first, in exactly these orders.
    ''' </summary>
    Private ReadOnly Daily As String() = {"CustomerCategoryWiseSale.xlsx", "ListofSalewithDis.xlsx", "ListofScmExpiry.xlsx"}
    Private ReadOnly Attached As String() = {"ListofNewItems.xlsx", "ListOutStockBeforePur.xlsx", "ListofZeroStockItems.xlsx", "ListofLostofItems.xlsx", "ListofOrdHistory.xlsx"}
    ''' <summary>
    ''' The marker name carries today's date in dd_MMM_yy, so it only counts for the current day.
    ''' </summary>
    Private ReadOnly Marker As String = Folder & "/DayEndSale_" & Now.ToString("dd_MMM_yy") & ".txt"

    Private Function Sent() As String()
        ' Single throws unless a mail has exactly one attachment, so each report must go in its
        ' own mail. The result lists attachment names in mail order.
        Return Mails().Select(Function(m) m.Files.Keys.Single()).ToArray()
    End Function

    <Fact>
    Public Sub ManualUploadMailsEveryReportAndLeavesTheMarker()
        Reset("ELNOREL")
        SeedDay()
        Dim lForm = NewForm()
        lForm.btnUpload.PerformClick()
        Assert.Equal(Daily.Concat(Attached), Sent())
        Assert.Empty(ErrLogs())
        ' Only a scheduled run leaves the marker; a manual upload does not.
        Assert.False(File.Exists(Marker))
        lForm.Close()
    End Sub

    <Fact>
    Public Sub ScheduledRunSendsTheDailyBlockOnceAndAttachmentsAfterTheInterval()
        Reset("ELNOREL")
        SeedDay()
        ' Interval of 2 hours and mail hour 0, so the clock hour never holds this run back.
        File.WriteAllLines(Folder & "/Interval.txt", {"2", "0"})
        ' DayEndSaleManual.txt holds the last attachment run. Setting it to now means the interval
        ' has not yet passed.
        File.WriteAllText(Folder & "/DayEndSaleManual.txt", Now.ToString("dd-MMM-yyyy HH:mm:ss"))
        Dim lForm = NewForm()
        Run(lForm, "Timer_Tick", lForm.Timer, EventArgs.Empty)
        Assert.Equal(Daily, Sent())
        Assert.True(File.Exists(Marker))
        ' The marker stops the daily block from repeating, and the interval still has not passed,
        ' so the count stays at 3.
        Run(lForm, "Timer_Tick", lForm.Timer, EventArgs.Empty)
        Assert.Equal(3, Mails().Count)
        ' 2 hours 1 minute ago is just past the 2-hour interval. The tick then sends the five
        ' attachments and rewrites the time file with the current time.
        File.WriteAllText(Folder & "/DayEndSaleManual.txt", Now.AddHours(-2).AddMinutes(-1).ToString("dd-MMM-yyyy HH:mm:ss"))
        Run(lForm, "Timer_Tick", lForm.Timer, EventArgs.Empty)
        Assert.Equal(Daily.Concat(Attached), Sent())
        Assert.True(CDate(File.ReadAllText(Folder & "/DayEndSaleManual.txt")) > Now.AddMinutes(-5))
        lForm.Close()
    End Sub

    <Fact>
    Public Sub ScheduledRunWaitsForTheMailHourAndAMissingTimeFileSendsAll()
        Reset("ELNOREL")
        SeedDay()
        ' Mail hour 24 is never reached by a clock hour of 0 to 23, so the first tick sends
        ' nothing.
        File.WriteAllLines(Folder & "/Interval.txt", {"2", "24"})
        File.WriteAllText(Folder & "/DayEndSaleManual.txt", Now.ToString("dd-MMM-yyyy HH:mm:ss"))
        Dim lForm = NewForm()
        Run(lForm, "Timer_Tick", lForm.Timer, EventArgs.Empty)
        Assert.Empty(Mails())
        ' Without the time file, the run counts as due and all eight go out even though the mail
        ' hour is not reached.
        File.Delete(Folder & "/DayEndSaleManual.txt")
        Run(lForm, "Timer_Tick", lForm.Timer, EventArgs.Empty)
        Assert.Equal(Daily.Concat(Attached), Sent())
        lForm.Close()
    End Sub

    <Fact>
    Public Sub SummaryBodyCarriesTheDaysFigures()
        ' The mail type chooses the body format: an HTML table for smtp.gmail.com, padded plain
        ' text for outlook.
        Reset("ELNOREL", "smtp.gmail.com")
        SeedDay()
        Dim lForm = NewForm()
        lForm.btnUpload.PerformClick()
        Dim lHtml = MailWith("CustomerCategoryWiseSale.xlsx").Body
        ' Worked total: 1050.00 + 200.00 + 400.00 = 1650.00 for TOTAL SALE. Each figure follows
        ' its label in a second cell, after a space.
        For Each lRow In {"BRIDAVIO</td><td> 1050.00", "INTER BRANCH</td><td> 200.00", "TRADE</td><td> 400.00", "TOTAL SALE</td><td> 1650.00",
                          "TOTAL ITEMS</td><td> 1", "TOTAL LOST OF ITEMS</td><td> 0", "TOTAL NO. OF INVOICES</td><td> 2"}
            Assert.Contains("<tr><td>" & lRow & "</td></tr>", lHtml)
        Next
        lForm.Close()
        Reset("ELNOREL", "outlook")
        SeedDay()
        ' One order line tagged 'D' for today, with 1 ordered and 0 received, lifts TOTAL LOST OF
        ' ITEMS from 0 to 1.
        Sql("insert into porder (ordno, odt, itemc, qty, QtyRecd, tag) values (9, @p0, 2, 1, 0, 'D')", Date.Today)
        lForm = NewForm()
        lForm.btnUpload.PerformClick()
        Dim lText = MailWith("CustomerCategoryWiseSale.xlsx").Body
        Assert.Contains("BRIDAVIO                                1050.00" & vbCrLf & "INTER BRANCH                         200.00" & vbCrLf &
                        "TRADE                              400.00" & vbCrLf & "TOTAL SALE                      1650.00", lText)
        Assert.Contains("TOTAL LOST OF ITEMS                    1", lText)
        ' The subject gives the total sale as a whole number, 1650, after the dd-MMM-yy date.
        Assert.Equal("(Pune) SALE AS ON " & Now.ToString("dd-MMM-yy") & " = 1650", MailWith("CustomerCategoryWiseSale.xlsx").Header("Subject"))
        lForm.Close()
    End Sub

    <Fact>
    Public Sub OrderHistorySendsAnOrderOnce()
        Reset("ELNOREL")
        SeedDay()
        ' Order 8 is tagged 'P'. PorderCount ties it to salesman code 4, whose master row supplies
        ' the altercode S2 shown in the sheet.
        Sql("insert into porder (ordno, odt, itemc, qty, QtyRecd, tag) values (8, @p0, 2, 3, 0, 'P')", Date.Today)
        Sql("insert into PorderCount (OrdNo, odt, sman, tag) values ('8', @p0, 4, 'P')", Date.Today)
        Sql("insert into master (code, slcd, name, altercode) values (4, 'SM', 'Zed', 'S2')")
        Dim lForm = NewForm()
        lForm.btnUpload.PerformClick()
        Dim lSheet = Sheet("ListofOrdHistory.xlsx")
        ' Every order takes one 10-column row followed by its own Total row. The seeded order 7
        ' comes first, at row 8.
        Assert.Equal({"S1", "7", Now.ToString("dd-MMM-yyyy"), "", "", "Paracetamol", "10", "4", "125", "Invoiced"}, Row(lSheet, 8, 10))
        ' Index 3 of each Total row is blanked before comparing, so that column is not checked.
        Assert.Equal({"Total", "1", "", "", "", "", "10", "4", "125", ""}, Row(lSheet, 9, 10).Select(Function(v, i) If(i = 3, "", v)).ToArray())
        ' Order 8 received nothing (3 ordered, 0 received) and shows DNP instead of Invoiced.
        Assert.Equal({"S2", "8", Now.ToString("dd-MMM-yyyy"), "", "", "Cetirizine", "3", "0", "54", "DNP"}, Row(lSheet, 10, 10))
        Assert.Equal({"Total", "1", "", "", "", "", "3", "0", "54", ""}, Row(lSheet, 11, 10).Select(Function(v, i) If(i = 3, "", v)).ToArray())
        ' Emptying the mailbox makes Sheet read the second upload's file, not the first.
        For Each lFile In Directory.GetFiles(Mailbox)
            File.Delete(lFile)
        Next
        ' Order 7 was already sent, so it is left out this time and order 8 moves up to row 8.
        lForm.btnUpload.PerformClick()
        lSheet = Sheet("ListofOrdHistory.xlsx")
        Assert.Equal("8", lSheet.Cell(8, 2).GetFormattedString())
        Assert.Equal("Total", lSheet.Cell(9, 1).GetFormattedString())
        lForm.Close()
    End Sub

    <Fact>
    Public Sub FailingReportIsLoggedAndTheRunGoesOn()
        Reset("ELNOREL")
        SeedDay()
        ' An unreadable expiry breaks only the scheme-expiry report. It is logged to its own file
        ' and the run carries on.
        Sql("update fifo set Expiry = 'xx'")
        Dim lForm = NewForm()
        lForm.btnUpload.PerformClick()
        Assert.Equal({"ErrlogScmExpiry.txt"}, ErrLogs())
        ' Take(2) drops ListofScmExpiry, the third daily report, which was never mailed.
        Assert.Equal(Daily.Take(2).Concat(Attached), Sent())
        lForm.Close()
    End Sub

    <Fact>
    Public Sub ReportsThatCannotBeSavedAreLoggedAndLeaveNoExcelRunning()
        Reset("ELNOREL")
        SeedDay()
        For Each lFile In Daily.Concat(Attached)
            ' A directory at each report's file name under ErrLog makes that report's save fail.
            Directory.CreateDirectory(Folder & "/ErrLog/" & lFile)
        Next
        ' Comparing the Excel count before and after shows that no failed report leaves an Excel
        ' instance running.
        Dim lRunning = Excel.Application.Running
        Dim lForm = NewForm()
        lForm.btnUpload.PerformClick()
        Assert.Empty(Mails())
        ' The customer-category report resumes past its failed save; the other seven log it.
        Assert.Equal(7, ErrLogs().Length)
        Assert.Equal(lRunning, Excel.Application.Running)
        lForm.Close()
        ' The recursive delete clears the blocking directories so later tests start clean.
        Directory.Delete(Folder & "/ErrLog", True)
    End Sub
End Class
