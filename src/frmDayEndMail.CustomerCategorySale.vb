' Builds the day-end "Customer Category Wise Sale" Excel workbook from the sales tables and saves
' it into mFileDir. ToExcelCustCat first stages today's and this month's sales into zzTemp work
' tables by customer category. It then reads one row per category into an object array, appends an
' INTER BRANCH row and writes the array to the sheet in one block. Title rows, headers, totals and
' formatting follow, and then the work tables are dropped and the file is saved. It shares the gda
' data access object and the form fields mReader, mReader1, mexApp, mwBook, mwSheet and mFilename
' with the rest of the form.
Partial Public Class frmDayEndMail
    Inherits System.Windows.Forms.Form

    Private Sub ToExcelCustCat()
        ' Errors 53 and 5 resume at the next statement. Any other error writes a log file, closes
        ' Excel and the readers and leaves the sub, so the table drops and the save further down
        ' are not reached; the next run drops the tables first.
        On Error GoTo ErrHand

        Dim i As Integer
        ' One row per sheet data row; columns 0 to 9 match the ten headers A to J, and columns 10
        ' and 11 fall outside the Resize width, so they are never written to the sheet.
        Dim arr(200000, 11) As Object
        ' Last sheet row in use, starting at 8, the first data row under the headers in row 7; it
        ' ends as the totals row.
        Dim dbngrec As Long
        Dim dDate As String
        Dim mCodeStr As String
        Dim mExcelCol As String, mFile As String
        Dim mRow As Long
        Dim fs As Object

        ' Month-to-date start: day 01 with the full month name and the four-digit year, used as
        ' the lower bound of the BETWEEN in the monthly query.
        dDate = "01-" & MonthName(Now.Month, False) & "-" & CStr(Now.Year)
        gda.InsertUpdateDeleteRecord("drop table zzTempDayEndMail_1", 0)
        gda.InsertUpdateDeleteRecord("drop table zzTempDayEndMail", 0)

        gda.InsertUpdateDeleteRecord("drop table zzTempDayEndMailThisMonth", 0)
        ' One row per today's voucher line: SB rows carry Amt01+disamtit as SaleVal and SR rows
        ' carry Amt01 as SaleRetVal. The GST columns start as decimal zeros so the three updates
        ' below have typed columns to fill.
        gda.InsertUpdateDeleteRecord("select s.vdt,s.vtyp,s.vno,m.name,s.trntype,m.code,case when trntype='SB' then (s.Amt01+s.disamtit) else 0 end as SaleVal, case when trntype='SR' then (s.Amt01) else 0 end as SaleRetVal,convert(decimal(18,2),0) as [CGSTAmt],convert(decimal(18,2),0) as [SGSTAmt],convert(decimal(18,2),0) as [IGSTAmt] into zzTempDayEndMail_1 from Salepurchase1 s with (nolock) inner join acm with(nolock) on s.acno = acm.code and s.slcd = acm.slcd left join AcmExtra a with(nolock) on acm.code = a.code and acm.slcd = a.slcd  left join master m with(nolock) on m.code = a.CustCat and m.slcd='CC' where s.vdt ='" & Format(Now, "dd-MMM-yy") & "' and (s.status is null or s.status <> 'C') and s.trntype in ('SB','SR')", 0)
        ' Each GST update sums the salepurchase2 lines matching the voucher by vno, vdt and type;
        ' isnull turns a voucher with no lines into 0 instead of NULL.
        gda.InsertUpdateDeleteRecord("update zz set zz.CGSTAmt = isnull((select SUM(CGSTAmt)  from salepurchase2 s2 where zz.vno=s2.vno and zz.vdt=s2.vdt and zz.Vtyp=s2.Vtype ),0) from zzTempDayEndMail_1 zz", 0)
        gda.InsertUpdateDeleteRecord("update zz set zz.SGSTAmt = isnull((select SUM(SGSTAmt)  from salepurchase2 s2 where zz.vno=s2.vno and zz.vdt=s2.vdt and zz.Vtyp=s2.Vtype ),0) from zzTempDayEndMail_1 zz", 0)
        gda.InsertUpdateDeleteRecord("update zz set zz.IGSTAmt = isnull((select SUM(IGSTAmt)  from salepurchase2 s2 where zz.vno=s2.vno and zz.vdt=s2.vdt and zz.Vtyp=s2.Vtype ),0) from zzTempDayEndMail_1 zz", 0)

        ' Grouping by trntype, name and code leaves a category with up to two rows, one SB and one
        ' SR; the read query below regroups by name and code to merge them.
        gda.InsertUpdateDeleteRecord("select name,trntype,code,sum(SaleVal) as SaleVal, sum(SaleRetVal) as SaleRetVal,sum(CGSTAmt) as [CGSTAmt],sum(SGSTAmt) as [SGSTAmt],sum(IGSTAmt) as [IGSTAmt] into zzTempDayEndMail from zzTempDayEndMail_1  with (nolock) where vdt ='" & Format(Now, "dd-MMM-yy") & "' group by trntype,name,code", 0)
        ' Month-to-date totals from the first of the month to today, again one row per trntype and
        ' category, with the CASE choosing which sum column gets the value.
        gda.InsertUpdateDeleteRecord("select m.name,s.trntype,m.code,case when trntype='SB' then sum(s.Amt01+s.disamtit) else 0 end as SaleValThisMonth, case when trntype='SR' then sum(s.Amt01) else 0 end as SaleRetVal into zzTempDayEndMailThisMonth from Salepurchase1 s with (nolock) inner join acm with(nolock) on s.acno = acm.code and s.slcd = acm.slcd left join AcmExtra a with(nolock) on acm.code = a.code and acm.slcd = a.slcd  left join master m with(nolock) on m.code = a.CustCat and m.slcd='CC' where s.vdt between '" & dDate & "' and '" & Format(Now, "dd-MMM-yy") & "' and (s.status is null or s.status <> 'C') and s.trntype in ('SB','SR') group by s.trntype,m.name,m.code", 0)

        ' Sales with no category have a NULL code and name, so they are reported under code 0 and
        ' the name '00 - DIRECT'.
        mStrsql = "select isnull(code,0) as code,isnull(name,'00 - DIRECT') as Catname,convert(decimal(15,2),sum(SaleVal)) as SaleVal,convert(decimal(15,2),sum(SaleRetVal)) as SaleRetVal,sum(CGSTAmt) as [CGSTAmt],sum(SGSTAmt) as [SGSTAmt] ,sum(IGSTAmt) as [IGSTAmt] from zzTempDayEndMail group by name,code"
        mReader = gda.GetRecords(mStrsql)

        mStrsql = "select isnull(code,0) as code,isnull(name,'00 - DIRECT') as Catname,convert(decimal(15,2),sum(SaleValThisMonth)) as SaleValThisMonth,convert(decimal(15,2),sum(SaleRetVal)) as SaleRetVal from zzTempDayEndMailThisMonth group by name,code"
        mReader1 = gda.GetRecords(mStrsql)

        fs = CreateObject("Scripting.FileSystemObject")

        mexApp = CreateObject("Excel.Application")
        mwBook = mexApp.Workbooks.Add
        mwSheet = mexApp.Sheets(1)

        mExcelCol = "J"

        dbngrec = 8
        mRow = 0
        mCodeStr = ""
        i = 1

        ' Each reader row fills one array row; the invoice and return counts run extra queries per
        ' category. The month figure comes from zzTempDayEndMailThisMonth, looked up by the same
        ' isnull(code,0) key.
        While mReader.Read
            arr(mRow, 0) = i
            arr(mRow, 1) = mReader.Item("Catname")
            arr(mRow, 2) = mReader.Item("SaleVal")
            mStrsql = "select sum(SaleValThisMonth) from zzTempDayEndMailThisMonth where isnull(code,0)= " & mReader.Item("code")
            arr(mRow, 3) = gda.GetRecordsCount(mStrsql)
            ' For code 0 the join uses slcd '00' instead of 'CC'. Only SB vouchers are counted
            ' here, and the next count query is the same with SR.
            arr(mRow, 4) = gda.GetRecordsCount("select Count(*) as SaleBills from Salepurchase1 s with (nolock) inner join acm with(nolock) on s.acno = acm.code and s.slcd = acm.slcd left join AcmExtra a with(nolock) on acm.code = a.code and acm.slcd = a.slcd  left join master m with(nolock) on m.code = a.CustCat and m.slcd=" & IIf(mReader.Item("code") = 0, "'00'", "'CC'") & " where s.vdt ='" & Format(Now, "dd-MMM-yy") & "' and m.code = " & mReader.Item("code") & " and (s.status is null or s.status <> 'C') and s.trntype in ('SB')")
            arr(mRow, 5) = mReader.Item("SaleRetVal")
            arr(mRow, 6) = gda.GetRecordsCount("select Count(*) as SaleBills from Salepurchase1 s with (nolock) inner join acm with(nolock) on s.acno = acm.code and s.slcd = acm.slcd left join AcmExtra a with(nolock) on acm.code = a.code and acm.slcd = a.slcd  left join master m with(nolock) on m.code = a.CustCat and m.slcd=" & IIf(mReader.Item("code") = 0, "'00'", "'CC'") & " where s.vdt ='" & Format(Now, "dd-MMM-yy") & "' and m.code = " & mReader.Item("code") & " and (s.status is null or s.status <> 'C') and s.trntype in ('SR')")
            arr(mRow, 7) = mReader.Item("CGSTAmt")
            arr(mRow, 8) = mReader.Item("SGSTAmt")
            arr(mRow, 9) = mReader.Item("IGSTAmt")
            i = i + 1
            mRow = mRow + 1
            dbngrec = dbngrec + 1
        End While
        mReader.Close()

        mReader1.Close()

        ' With 3 categories i is 4 after the loop and 5 here, so the INTER BRANCH row below gets
        ' serial 4; dbngrec goes from 11 to 12, leaving row 12 for totals.
        i = i + 1
        dbngrec = dbngrec + 1

        ' An aggregate with no GROUP BY returns exactly one row, so the loop below runs once and
        ' isnull gives 0 for a day with no BT vouchers.
        mStrsql = "select isnull(sum(amt),0) as Saleamt,Count(*) as Rec from salepurchase1 s where s.vdt = '" & Format(Date.Now, "dd-MMM-yy") & "' and s.vtyp = 'BT'"
        mReader = gda.GetRecords(mStrsql)

        arr(mRow, 0) = IIf(i > 1, (i - 1), i)
        arr(mRow, 1) = "INTER BRANCH"
        ' Defaults for the columns the BT query does not supply. The loop then overwrites the
        ' Sales column with the BT amount and the invoice count column with the BT voucher count.
        arr(mRow, 3) = "0"
        arr(mRow, 4) = "0"
        arr(mRow, 5) = "0"
        arr(mRow, 6) = "0"

        If mReader.HasRows = True Then
            While mReader.Read
                arr(mRow, 2) = mReader.Item("Saleamt")
                arr(mRow, 4) = mReader.Item("Rec")
            End While
        End If
        mReader.Close()

        ' Writes the whole array in one call, starting at A8. With 3 categories, Resize(12,10)
        ' covers A8:J19: sheet rows 8 to 10 hold the categories, row 11 holds INTER BRANCH, and
        ' the remaining rows receive empty array entries.
        mwSheet.range("A8").Resize(dbngrec, 10).Value = arr
        ' Passes DrawBoxes the block from the header row 7 down to the totals row.
        DrawBoxes(mwSheet, "A7:" & mExcelCol & CStr(dbngrec))
        ' Rows 1 to 6 are merged across A:J to hold the title lines; row 6 stays empty as a narrow
        ' spacer.
        mwSheet.range("A1:" & mExcelCol & "1").merge
        mwSheet.range("A2:" & mExcelCol & "2").merge
        mwSheet.range("A3:" & mExcelCol & "3").merge
        mwSheet.range("A4:" & mExcelCol & "4").merge
        mwSheet.range("A5:" & mExcelCol & "5").merge
        mwSheet.range("A6:" & mExcelCol & "6").merge

        mwSheet.range("A1:" & mExcelCol & "1").value = "Customer Category Wise Sale " & mBranch
        mwSheet.range("A2:" & mExcelCol & "2").value = ("Default Date  - " & WeekdayName(Weekday(Date.Now.Date), False, FirstDayOfWeek.Sunday) & " " & Format(Now, "dd-MMM-yy"))
        ' Unlike the date line above, this prints Now in full, so the time of generation is
        ' included.
        mwSheet.range("A3:" & mExcelCol & "3").value = ("Generated Date  - " & WeekdayName(Weekday(Date.Now.Date), False, FirstDayOfWeek.Sunday) & " " & Now)
        mwSheet.range("A4:" & mExcelCol & "4").value = ("Stockist Name  - " & mCompname)
        mwSheet.range("A5:" & mExcelCol & "5").value = ("Phone - " & mCompPhn)
        mwSheet.range("A1:" & mExcelCol & "6").Font.Name = "Times New Roman"
        mwSheet.range("A1:" & mExcelCol & "1").Font.Bold = True
        mwSheet.range("A4:" & mExcelCol & "4").Font.Bold = True
        mwSheet.Range("A1:" & mExcelCol & "1").Interior.Color = System.Drawing.ColorTranslator.ToOle(System.Drawing.Color.DarkOrange)
        mwSheet.Range("A1:" & mExcelCol & "1").Font.Color = System.Drawing.ColorTranslator.ToOle(System.Drawing.Color.White)
        mwSheet.rows("1").rowheight = 35.5
        mwSheet.rows("6").rowheight = 8.5
        mwSheet.Range("A1:" & mExcelCol & "1").Font.Size = 18
        mwSheet.Range("A2:" & mExcelCol & "2").Font.Size = 12
        mwSheet.Range("A3:" & mExcelCol & "3").Font.Size = 12
        mwSheet.Range("A4:" & mExcelCol & "4").Font.Size = 12
        mwSheet.Range("A5:" & mExcelCol & "5").Font.Size = 12
        mwSheet.Range("A6:" & mExcelCol & "6").Font.Size = 12

        Dim headr() As String
        headr = New String() {" SrNo.", "Category", "Sales", "This Month Sale", "No. of Invoices", "Sales Ret.", "No. of Sales Ret.", "CGST Amt.", "SGST Amt.", "IGST Amt."}
        mwSheet.range("A7:" & mExcelCol & "7").Value = headr
        mwSheet.Range("A7:" & mExcelCol & "7").WrapText = True
        ' -4108 is Excel's center alignment constant.
        mwSheet.Range("A7:" & mExcelCol & "7").HorizontalAlignment = -4108
        mwSheet.range("A7:" & mExcelCol & dbngrec).Font.Name = "Rockwell"
        mwSheet.Range("A7:" & mExcelCol & "7").Interior.Color = System.Drawing.ColorTranslator.ToOle(System.Drawing.Color.Maroon)
        mwSheet.Range("A7:" & mExcelCol & "7").Font.Color = System.Drawing.ColorTranslator.ToOle(System.Drawing.Color.White)
        mwSheet.Range("A7:" & mExcelCol & "7").Font.Bold = True
        mwSheet.Range("A7:" & mExcelCol & "7").Font.Size = 11

        ' Totals go in row dbngrec and sum rows 8 to dbngrec-1, which include the INTER BRANCH
        ' row; with 3 categories that is =SUM(C8:C11) in C12.
        If dbngrec > 8 Then
            mwSheet.Range("B" & CStr(dbngrec) & ":B" & CStr(dbngrec)).Value = "ToTal"
            mwSheet.Range("C" & CStr(dbngrec) & ":C" & CStr(dbngrec)).Formula = "=SUM(C8:C" & CStr(dbngrec - 1) & ")"
            mwSheet.Range("D" & CStr(dbngrec) & ":D" & CStr(dbngrec)).Formula = "=SUM(D8:D" & CStr(dbngrec - 1) & ")"
            mwSheet.Range("E" & CStr(dbngrec) & ":E" & CStr(dbngrec)).Formula = "=SUM(E8:E" & CStr(dbngrec - 1) & ")"
            mwSheet.Range("F" & CStr(dbngrec) & ":F" & CStr(dbngrec)).Formula = "=SUM(F8:F" & CStr(dbngrec - 1) & ")"
            mwSheet.Range("G" & CStr(dbngrec) & ":G" & CStr(dbngrec)).Formula = "=SUM(G8:G" & CStr(dbngrec - 1) & ")"
            mwSheet.Range("H" & CStr(dbngrec) & ":H" & CStr(dbngrec)).Formula = "=SUM(H8:H" & CStr(dbngrec - 1) & ")"
            mwSheet.Range("I" & CStr(dbngrec) & ":I" & CStr(dbngrec)).Formula = "=SUM(I8:I" & CStr(dbngrec - 1) & ")"
            mwSheet.Range("J" & CStr(dbngrec) & ":J" & CStr(dbngrec)).Formula = "=SUM(J8:J" & CStr(dbngrec - 1) & ")"
            mwSheet.Range("B" & CStr(dbngrec) & ":" & mExcelCol & CStr(dbngrec)).Font.Bold = True
            mwSheet.Range("B" & CStr(dbngrec) & ":" & mExcelCol & CStr(dbngrec)).Font.Size = 12

        End If

        ' Selecting A8 before freezing keeps rows 1 to 7, the titles and the headers, fixed while
        ' scrolling.
        mwSheet.Cells(8, 1).select
        mexApp.Activewindow.freezepanes = True

        mwSheet.Range("A:" & mExcelCol).entirecolumn.autofit

        Setting(mwSheet, mwBook, mexApp, 1)

        ' The work tables are dropped once all their data has been read, before the file is saved.
        gda.InsertUpdateDeleteRecord("drop table zzTempDayEndMail", 0)
        gda.InsertUpdateDeleteRecord("drop table zzTempDayEndMailThisMonth", 0)
        gda.InsertUpdateDeleteRecord("drop table zzTempDayEndMail_1", 0)

        mFile = mFileDir & "\CustomerCategoryWiseSale.xlsx"

        ' An existing file is removed first so SaveAs writes a fresh file instead of meeting one
        ' already at that path.
        If fs.FileExists(mFile) = True Then
            fs.DeleteFile(mFile)
        End If
        mFilename = mFile
        mwBook.SaveAs(mFile)

        ' Close(False) discards without prompting; the workbook was just saved, so nothing is
        ' lost.
        mwBook.Close(False)
        mFilename = mFile
        mexApp.quit()

        ' Clearing the references lets the late-bound COM objects be released after Excel has
        ' quit.
        fs = Nothing
        mwBook = Nothing
        mexApp = Nothing

        Exit Sub
ErrHand:
        Select Case Err.Number
            Case 53, 5
                Resume Next
        End Select
        ' The file name carries the time down to hundredths of a second, so repeated failures each
        ' leave their own log.
        CreateTextFile("ErrlogExCustCat_" + Now.ToString("ddMMMyyyyHHmmssff") + ".txt", Err.Description)
        If mwBook IsNot Nothing Then mwBook.Close(False)
        If mexApp IsNot Nothing Then mexApp.quit()
        If mReader1 IsNot Nothing Then mReader1.Close()
        ' Unlike mReader1 above, mReader is closed without a Nothing check.
        mReader.Close()
        mwBook = Nothing
        mexApp = Nothing
    End Sub

End Class
