Imports System.IO
Imports Xunit

' One manual ELNOREL run over a day with some rows that each report must leave out.
Public Class ReportRun
    ''' <summary>
    ''' Runs once for all of ReportTests through the class fixture; the extra rows add a sales
    ''' return, a bill with status C, a customer with no category, scheme rows for item 2, a hidden
    ''' item and a negative received quantity.
    ''' </summary>
    Public Sub New()
        Reset("ELNOREL")
        SeedDay()
        Dim lToday = Date.Today
        Sql("insert into salepurchase1 (vdt, vtyp, vno, trntype, acno, slcd, Amt01, disamtit, taxamt, OrdNo, GSTVno) values (@p0, 'SR', 4, 'SR', 10, 'CL', 100, 0, 0, 0, 'R4')", lToday)
        Sql("insert into salepurchase1 (vdt, vtyp, vno, trntype, status, acno, slcd, Amt01, disamtit, taxamt, OrdNo, GSTVno) values (@p0, 'SB', 5, 'SB', 'C', 10, 'CL', 999, 0, 0, 0, 'G5')", lToday)
        ' Only bill 1 gets GST summary figures, so the discount sheet's bill, tax and round-off
        ' totals equal that row's.
        Sql("insert into sp1gstsumm (Vdt, Vtype, vno, Billamt, rndamt, cgsttax, Sgsttax, Igsttax) values (@p0, 'SB', 1, 1170, 0.5, 30, 30, 0)", lToday)
        ' C1 is periodic, with a quantity scheme and no expiry; C2 is not periodic, and the expiry
        ' sheet expects only C1.
        Sql("insert into fifo (Itemc, Batch, Expiry, Scm1, Scm2, QScmPer, QScmQty, BQty, PeriodicScm, ScmTo) values (2, 'C1', '', 0, 0, 10, 2, 15, 'Y', @p0), (2, 'C2', '0128', 1, 1, 0, 0, 9, 'N', @p0)", lToday.AddDays(2))
        Sql("insert into salepurchase2 (vdt, Vtype, vno, trntype, itemc) values (@p0, 'PB', 9, 'PB', 2)", lToday)
        Sql("insert into StockMST (vdt, itemc, Qty) values (@p0, 2, 3), (@p1, 1, 10)", lToday.AddDays(-1), lToday)
        ' This item has zero stock, like Paracetamol, but is flagged #HIDE, and the zero-stock
        ' sheet still expects one row only.
        Sql("insert into item (code, barcode, name, compcode, Pic, Clqty, status, Flag, vdt) values (3, '0003', 'Hidden', 1, '1s', 0, 'A', '#HIDE', @p0)", lToday)
        Sql("insert into porder (ordno, odt, itemc, qty, QtyRecd, tag) values (7, @p0, 2, 5, -2, 'Y')", lToday)
        Sql("insert into acm (code, slcd, name, Altercode) values (11, 'CL', 'Walk-in', 'C11')")
        ' Customer 11 has no AcmExtra row; its 300 is expected under 00 - DIRECT on the category
        ' sheet.
        Sql("insert into salepurchase1 (vdt, vtyp, vno, trntype, status, acno, slcd, Amt01, disamtit, OrdNo, GSTVno) values (@p0, 'SB', 6, 'SB', 'A', 11, 'CL', 300, 0, 0, 'G6')", lToday)
        Dim lForm = NewForm()
        lForm.btnUpload.PerformClick()
        lForm.Close()
    End Sub
End Class

' Jobs 7 to 13: each workbook as mailed.
Public Class ReportTests
    Implements IClassFixture(Of ReportRun)

    ''' <summary>
    ''' Dates in the sheets are compared in dd-MMM-yyyy form, taken when the class is built.
    ''' </summary>
    Private ReadOnly Today As String = Now.ToString("dd-MMM-yyyy")

    ''' <summary>
    ''' Taking the fixture makes xUnit build ReportRun, and so run the upload once, before any test
    ''' here.
    ''' </summary>
    Public Sub New(lRun As ReportRun)
    End Sub

    <Fact>
    Public Sub CustomerCategorySaleWithInterBranchAndTotalRows()
        Dim lSheet = Sheet("CustomerCategoryWiseSale.xlsx")
        Assert.Equal("Customer Category Wise Sale (Pune)", lSheet.Cell(1, 1).GetFormattedString())
        Assert.Equal({"1", "00 - DIRECT", "300", "300", "0", "0", "0", "0", "0", "0"}, Row(lSheet, 8, 10))
        Assert.Equal({"2", "Retail", "1450", "1450", "2", "100", "1", "30", "30", "0"}, Row(lSheet, 9, 10))
        Assert.Equal({"3", "INTER BRANCH", "200", "0", "1", "0", "0", "", "", ""}, Row(lSheet, 10, 10))
        ' ToTal sums the rows above: 300 + 1450 + 200 = 1950, 300 + 1450 + 0 = 1750, and 0 + 2 + 1
        ' = 3 in the fifth column.
        Assert.Equal({"", "ToTal", "1950", "1750", "3", "100", "1", "30", "30", "0"}, Row(lSheet, 11, 10))
    End Sub

    <Fact>
    Public Sub SaleWithDiscount()
        Dim lSheet = Sheet("ListofSalewithDis.xlsx")
        ' The last column is 1120, which is the bill of 1170 less the discount of 50.
        Assert.Equal({"1", "G1", Today, "C10", "Shah Medicals", "R", "Retail", "S1", "Ravi", "1170", "50", "30", "30", "0", "0.5", "1120"}, Row(lSheet, 8, 16))
        ' The return R4 and the status-C bill G5 are each expected as a row of their own.
        Assert.Equal({"R4", "G5"}, {lSheet.Cell(10, 2).GetFormattedString(), lSheet.Cell(11, 2).GetFormattedString()})
        Assert.Equal({"ToTal", "1170", "50", "30", "30", "0", "0.5", "2667"}, Row(lSheet, 12, 16).Skip(8))
    End Sub

    <Fact>
    Public Sub SchemeExpiryOfPeriodicSchemesEndingInTwoDays()
        Dim lSheet = Sheet("ListofScmExpiry.xlsx")
        Dim lEnds = Now.AddDays(2).ToString("dd-MMM-yyyy")
        ' Expiry '1227' shows as 01-Dec-2027, and schemes 5 and 1 show as 5+1.
        Assert.Equal({"1", "1", "Paracetamol", "B7", "01-Dec-2027", "5+1", "0", "0", "40", lEnds}, Row(lSheet, 8, 10))
        Assert.Equal({"2", "2", "Cetirizine", "C1", "", "", "10", "2", "15", lEnds}, Row(lSheet, 9, 10))
        ' 55 = 40 + 15, the quantities of B7 and C1; C2 is left out.
        Assert.Equal({"ToTal", "55"}, {lSheet.Cell(10, 5).GetFormattedString(), lSheet.Cell(10, 9).GetFormattedString()})
        Assert.Equal("(Pune) Scheme Expiry As On " & Now.AddDays(2).ToString("dd-MMM-yy"), MailWith("ListofScmExpiry.xlsx").Header("Subject"))
    End Sub

    <Fact>
    Public Sub NewItemsOfYesterday()
        Dim lSheet = Sheet("ListofNewItems.xlsx")
        ' Only item 2 is dated yesterday, so row 9 stays empty.
        Assert.Equal({"1", "Cipla", "0002", "Cetirizine", "15s", "30", "u2"}, Row(lSheet, 8, 7))
        Assert.Equal("", lSheet.Cell(9, 1).GetFormattedString())
    End Sub

    <Fact>
    Public Sub OutOfStockBeforeTodaysPurchase()
        Dim lSheet = Sheet("ListOutStockBeforePur.xlsx")
        Assert.Equal({"1", "0001", "Paracetamol", "Cipla", "0", "10s", "0"}, Row(lSheet, 8, 7))
        Assert.Equal("", lSheet.Cell(9, 1).GetFormattedString())
    End Sub

    <Fact>
    Public Sub ZeroStockItems()
        Dim lSheet = Sheet("ListofZeroStockItems.xlsx")
        ' Paracetamol has closing stock 0, Cetirizine has 9 and the hidden item is flagged, so no
        ' row follows.
        Assert.Equal({"1", "Cipla", "0001", "Paracetamol", "10s", "0"}, Row(lSheet, 8, 6))
        Assert.Equal("", lSheet.Cell(9, 1).GetFormattedString())
    End Sub

    <Fact>
    Public Sub LostOfItemsInTenColumns()
        Dim lSheet = Sheet("ListofLostofItems.xlsx")
        Assert.Equal("Last Order Dt", lSheet.Cell(7, 10).GetFormattedString())
        ' The lost quantity is 6, the 10 ordered less the 4 received, and it is valued at 6 × 12.5
        ' = 75.
        Assert.Equal({"7", Today, "0001", "Paracetamol", "Cipla", "10", "4", "6", "75", ""}, Row(lSheet, 8, 10))
        ' The received quantity of -2 shows as 0, and the lost quantity of 5 at rate 18 gives 90;
        ' the order number and date appear only on the order's first line.
        Assert.Equal({"", "", "0002", "Cetirizine", "Cipla", "5", "0", "5", "90", ""}, Row(lSheet, 9, 10))
        ' 165 = 75 + 90.
        Assert.Equal({"ToTal", "165"}, {lSheet.Cell(10, 5).GetFormattedString(), lSheet.Cell(10, 9).GetFormattedString()})
    End Sub
End Class

Public Class VeldeniaTests
    ''' <summary>
    ''' The marker's name carries today's date as dd_MMM_yy; Reset deletes it along with the other
    ''' .txt files.
    ''' </summary>
    Private ReadOnly Marker As String = Folder & "/DayEndSale_" & Now.ToString("dd_MMM_yy") & ".txt"

    <Fact>
    Public Sub LostOfItemsInEightColumnsThenNewItems()
        Reset("VELDENIA")
        SeedDay()
        Dim lForm = NewForm()
        lForm.btnUpload.PerformClick()
        ' A VELDENIA upload mails only these two reports, in this order.
        Assert.Equal({"(Pune) Lost of Items ON " & Now.ToString("dd-MMM-yy") & " = 1650", "(Pune) New Items ON " & Now.ToString("dd-MMM-yy") & " = 1650"},
                     Mails().Select(Function(m) m.Header("Subject")))
        Dim lSheet = Sheet("ListofLostofItems.xlsx")
        Assert.Equal({"Item Code", "Manufacturer Name", "Item Name", "Order Qty.", "INV. Qty.", "Lost Qty", "Sale Rate", "Lost Value", ""}, Row(lSheet, 7, 9))
        ' The sheet has eight columns with no order number or date, and its value is 6 × 12.5 =
        ' 75.
        Assert.Equal({"0001", "Cipla", "Paracetamol", "10", "4", "6", "12.5", "75"}, Row(lSheet, 8, 8))
        Assert.Equal({"ToTal", "75"}, {lSheet.Cell(9, 3).GetFormattedString(), lSheet.Cell(9, 8).GetFormattedString()})
        Assert.Equal({"1", "Cipla", "0002", "Cetirizine", "15s", "30", "u2"}, Row(Sheet("ListofNewItems.xlsx"), 8, 7))
        ' A manual upload leaves no marker.
        Assert.False(File.Exists(Marker))
        lForm.Close()
    End Sub

    <Fact>
    Public Sub ScheduledRunWritesTheMarkerOnlyFromTheMailHour()
        Reset("VELDENIA")
        SeedDay()
        ' Reset removed both files, so this test writes its own timing, and it records a manual
        ' run made just now.
        File.WriteAllLines(Folder & "/Interval.txt", {"2", "24"})
        File.WriteAllText(Folder & "/DayEndSaleManual.txt", Now.ToString("dd-MMM-yyyy HH:mm:ss"))
        Dim lForm = NewForm()
        ' Timer_Tick is called through reflection with the form's timer as sender; the first tick
        ' is expected to send nothing and to write no marker.
        Run(lForm, "Timer_Tick", lForm.Timer, EventArgs.Empty)
        Assert.Empty(Mails())
        Assert.False(File.Exists(Marker))
        ' Setting the private mMailTime to 0 is what the test relies on for the next tick to send
        ' both mails and write the marker.
        SetField(lForm, "mMailTime", 0)
        Run(lForm, "Timer_Tick", lForm.Timer, EventArgs.Empty)
        Assert.Equal(2, Mails().Count)
        Assert.True(File.Exists(Marker))
        lForm.Close()
    End Sub
End Class

' Expiry text is day first; a month-first culture must not swap it.
Public Class SchemeExpiryCultureTests
    <Fact>
    Public Sub ExpiryIsReadDayFirstInAMonthFirstCulture()
        Reset("ELNOREL")
        SeedDay()
        Dim lCulture = Threading.Thread.CurrentThread.CurrentCulture
        ' Under en-US, which reads dates month first, the expiry cell must still show the same
        ' date as under the runner's culture.
        Threading.Thread.CurrentThread.CurrentCulture = New Globalization.CultureInfo("en-US")
        Try
            Dim lForm = NewForm()
            lForm.btnUpload.PerformClick()
            lForm.Close()
        Finally
            ' The culture is restored in Finally, so later tests keep the runner's culture even if
            ' the upload throws.
            Threading.Thread.CurrentThread.CurrentCulture = lCulture
        End Try
        Assert.Equal("01-Dec-2027", Sheet("ListofScmExpiry.xlsx").Cell(8, 5).GetFormattedString())
    End Sub
End Class
