' Produces a spreadsheet of the day's sale bills with their discount, GST split, round-off and
' total, and saves it as ListofSalewithDis.xlsx in mFileDir. The bills are first copied into the
' work table zzTmpSalewithDis by a SELECT INTO, then read back into a two-dimensional array that
' is written to the sheet in one block. Header rows, column titles and a totals row are then added
' and the workbook is saved. The Excel objects live in the shared fields mexApp, mwBook and
' mwSheet, which are cleared at the end. The work table is dropped both before and after the run.
Imports System.Data.SqlClient
Imports System.Math
Imports System.Web.Mail
Imports DayEndMail.Module1
Partial Public Class frmDayEndMail
    Inherits System.Windows.Forms.Form

    Private Sub SaleWithDiscount()
        ' Untyped grid with row indices 0 to 200000 and column indices 0 to 20; row r holds bill
        ' r+1 in columns 0 to 15, and columns 16 to 20 stay Nothing. A 200002nd bill would raise
        ' an index error, which ends up in the Catch block.
        Dim arrGrid(200000, 20)
        'Open Excell
        Dim rsmaster As SqlDataReader
        Dim sheet As Integer
        Dim xlAppRowCount, rwCount As Long
        Dim xlRowCount As Long
        ' Today's date as text, used as a string literal in the WHERE clause, so only bills dated
        ' today are selected.
        Dim DtToDay As String = Now.ToString("dd-MMM-yyyy")
        Dim tp As String
        Dim fso As Object
        Dim MyArr() As String

        Try
            ' SELECT INTO fails if the table already exists, so any table left from an earlier run
            ' is dropped first; the error raised when there is none is ignored.
            gda.InsertUpdateDeleteRecord("drop table zzTmpSalewithDis", Nothing)
        Catch ex As Exception

        End Try

        Try
            ' The GST summary is left-joined, so a bill with no summary row still appears with
            ' zero amounts through isnull. The acmextra join is an inner join on slcd 'CL', so
            ' only accounts having that row are kept. Style 106 gives day, month name and year
            ' separated by spaces, which replace turns into dashes.
            mStrsql = "select  s.GSTVno as [BillNo]," & _
                        "replace(convert(nvarchar,s.vdt,106),' ','-') as [BillDate]," & _
                        "isnull(a.Altercode,'') as [AlterCode],isnull(a.Name,'') as [Name] , " & _
                        "isnull(m1.altercode,'') as [CatCode], isnull(m1.name,'') as [CatName], " & _
                        "isnull(sm.altercode,'') as [SManCode], isnull(sm.name,'') as [SManName]," & _
                        "convert(decimal(18,2),isnull(sg.Billamt,0.00)) as [BiiAmt],convert(decimal(18,2),isnull(sg.rndamt,0.00)) as [RndAmt] ," & _
                        "convert(decimal(18,2),isnull(s.disamt,0.00)) as [DisAmt],convert(decimal(18,2),isnull(sg.cgsttax,0.00)) as [CGST],convert(decimal(18,2),isnull(sg.Sgsttax,0.00)) as [SGST] ," & _
                        "convert(decimal(18,2),isnull(sg.Igsttax,0.00)) as [IGST],convert(decimal(18,2),(isnull(s.amt01,0.00)+isnull(s.taxamt,0.00))) as [TotalAmt] " & _
                        " into zzTmpSalewithDis " & _
                        "from salepurchase1 s with(nolock)" & _
                        " left join sp1gstsumm sg  with(nolock) on sg.Vdt=s.Vdt " & _
                        " and sg.Vtype =s.vtyp and sg.vno=s.vno " & _
                        " inner join acm a with(nolock) on s.acno = a.code and s.slcd = a.slcd" & _
                        " inner join acmextra ae with(nolock) on a.code = ae.code and ae.slcd='CL' " & _
                        " left join master sm with(nolock) on s.sman=sm.code and sm.slcd='SM'" & _
                        " left join master m1 with(nolock) on ae.custcat=m1.code and m1.slcd='CC' " & _
                        " where s.vdt='" & DtToDay & "' and s.vno > 0 " & _
                        " and s.trntype in ('SB','SR','CN','DN') " & _
                        " and (s.localcent<> 'E' or s.localcent is null)  " & _
                        " and (s.vtyp<>'BE' or (s.RnCn = 'C' and s.Pbillno='X')) and s.vtyp not in ('SC','RC') "
            gda.InsertUpdateDeleteRecord(mStrsql, Nothing)
            ' The aliases read below, including the spelling BiiAmt, must match the aliases in the
            ' query.
            rsmaster = gda.GetRecords("select * from zzTmpSalewithDis")

            ' Last column letter: 16 columns, A to P, one per title in MyArr and per filled grid
            ' column.
            tp = "P"
            ' The row starts at 8, the first data row, and after the loop it points one past the
            ' last bill, where the totals go. With 3 bills it ends at 11: data is in rows 8 to 10
            ' and totals are in row 11.
            xlRowCount = 8
            rwCount = 0
            ' The order of the titles matches grid columns 0 to 15, so GrossAmt shows BiiAmt and
            ' CustomerCode shows AlterCode.
            MyArr = {"SrNo.", "BillNo", "BillDate", "CustomerCode", "CustomerName", "CategoryCode", _
                     "CategoryName", "SmanCode", "SmanName", "GrossAmt", "Disamt", "CGST", "SGST", "IGST", "RndAmt", "TotalAmt"}
            ' Excel is started only when at least one bill exists; otherwise no file is written
            ' and any earlier file of that name is left unchanged.
            If rsmaster.HasRows = True Then
                ' Both objects are late-bound through COM, so their members are resolved only at
                ' run time.
                fso = CreateObject("Scripting.FileSystemObject")
                mexApp = CreateObject("Excel.Application")
                mwBook = mexApp.Workbooks.Add
                mwSheet = mexApp.Sheets(1)
                With mwSheet
                    Do While rsmaster.Read
                        ' One-based serial number for the SrNo. column.
                        arrGrid(rwCount, 0) = rwCount + 1
                        arrGrid(rwCount, 1) = rsmaster("BillNo").ToString()
                        ' The leading apostrophe makes Excel keep the date as text instead of
                        ' converting it.
                        arrGrid(rwCount, 2) = "'" + rsmaster("BillDate").ToString()
                        arrGrid(rwCount, 3) = rsmaster("AlterCode").ToString()
                        arrGrid(rwCount, 4) = rsmaster("Name").ToString()
                        arrGrid(rwCount, 5) = rsmaster("CatCode").ToString()
                        arrGrid(rwCount, 6) = rsmaster("CatName").ToString()
                        arrGrid(rwCount, 7) = rsmaster("SManCode").ToString()
                        arrGrid(rwCount, 8) = rsmaster("SManName").ToString()
                        arrGrid(rwCount, 9) = rsmaster("BiiAmt").ToString()
                        arrGrid(rwCount, 10) = rsmaster("DisAmt").ToString()
                        arrGrid(rwCount, 11) = rsmaster("CGST").ToString()
                        arrGrid(rwCount, 12) = rsmaster("SGST").ToString()
                        arrGrid(rwCount, 13) = rsmaster("IGST").ToString()
                        arrGrid(rwCount, 14) = rsmaster("RndAmt").ToString()
                        arrGrid(rwCount, 15) = rsmaster("TotalAmt").ToString()
                        rwCount = rwCount + 1
                        xlRowCount = xlRowCount + 1
                    Loop
                    ' The block is xlRowCount rows tall, which is more than the data, so the extra
                    ' cells get empty array slots. The totals are written after this so they are
                    ' not cleared.
                    .range("A8").Resize(xlRowCount, 20).Value = arrGrid
                    ' The range runs from the title row 7 down to row xlRowCount, which receives
                    ' the totals.
                    DrawBoxes(mwSheet, "A7:" & tp & xlRowCount)
                    ' Rows 1 to 6 are merged across A to P so the heading text spans the report
                    ' width; row 6 stays empty and is narrowed below as a spacer.
                    .range("A1:" & tp & "1").merge()
                    .range("A2:" & tp & "2").merge()
                    .range("A3:" & tp & "3").merge()
                    .range("A4:" & tp & "4").merge()
                    .range("A5:" & tp & "5").merge()
                    .range("A6:" & tp & "6").merge()
                    .range("A1:" & tp & "1").value = "Sale With Discount for the Day " + mBranch
                    .range("A2:" & tp & "2").value = "Default Date  - " + WeekdayName(Weekday(Date.Now.Date), False, FirstDayOfWeek.Sunday) + " " + Format(Now, "dd-MMM-yy")
                    .range("A3:" & tp & "3").value = "Generated Date  - " + WeekdayName(Weekday(Date.Now.Date), False, FirstDayOfWeek.Sunday) + " " & Now
                    .range("A4:" & tp & "4").value = "Stockist Name  - " & mCompname
                    .range("A5:" & tp & "5").value = "Phone - " & mCompPhn
                    .range("A1:" & tp & "6").Font.Name = "Times New Roman"
                    .range("A1:" & tp & "1").Font.Bold = True
                    .range("A4:" & tp & "4").Font.Bold = True
                    .Range("A1:" & tp & "1").Interior.Color = ColorTranslator.ToOle(Color.DarkOrange)
                    .Range("A1:" & tp & "1").Font.Color = ColorTranslator.ToOle(Color.White)
                    .rows("1").rowheight = 35.5
                    .rows("6").rowheight = 8.5
                    .Range("A1:" & tp & "1").Font.Size = 18
                    .Range("A2:" & tp & "2").Font.Size = 12
                    .Range("A3:" & tp & "3").Font.Size = 12
                    .Range("A4:" & tp & "4").Font.Size = 12
                    .Range("A5:" & tp & "5").Font.Size = 12
                    .Range("A6:" & tp & "6").Font.Size = 12
                    .range("A7:" & tp & "7").Value = MyArr
                    .range("A7:" & tp & xlRowCount).Font.Name = "Rockwell"
                    .Range("A7:" & tp & "7").Interior.Color = ColorTranslator.ToOle(Color.Maroon)
                    .Range("A7:" & tp & "7").Font.Color = ColorTranslator.ToOle(Color.White)
                    .Range("A7:" & tp & "7").Font.Bold = True
                    .Range("A7:" & tp & "7").Font.Size = 11
                    If xlRowCount > 8 Then
                        .range("I" + xlRowCount.ToString() + ":I" + xlRowCount.ToString()).Value = "ToTal"
                        .range("J" + xlRowCount.ToString() + ":J" + xlRowCount.ToString()).Formula = "=SUM(J8:J" + (xlRowCount - 1).ToString() + ")"
                        .range("K" + xlRowCount.ToString() + ":K" + xlRowCount.ToString()).Formula = "=SUM(K8:K" + (xlRowCount - 1).ToString() + ")"
                        .range("L" + xlRowCount.ToString() + ":L" + xlRowCount.ToString()).Formula = "=SUM(L8:L" + (xlRowCount - 1).ToString() + ")"
                        .range("M" + xlRowCount.ToString() + ":M" + xlRowCount.ToString()).Formula = "=SUM(M8:M" + (xlRowCount - 1).ToString() + ")"
                        .range("N" + xlRowCount.ToString() + ":N" + xlRowCount.ToString()).Formula = "=SUM(N8:N" + (xlRowCount - 1).ToString() + ")"
                        .range("O" + xlRowCount.ToString() + ":O" + xlRowCount.ToString()).Formula = "=SUM(O8:O" + (xlRowCount - 1).ToString() + ")"
                        .range("P" + xlRowCount.ToString() + ":P" + xlRowCount.ToString()).Formula = "=SUM(P8:P" + (xlRowCount - 1).ToString() + ")"
                        .Range("I" + xlRowCount.ToString() + ":" + tp + xlRowCount.ToString()).Font.Bold = True
                        .Range("I" + xlRowCount.ToString() + ":" + tp + xlRowCount.ToString()).Font.Size = 12
                    End If
                    ' Selecting A8 before setting freezepanes freezes rows 1 to 7 and no columns,
                    ' so the headings stay visible while scrolling.
                    .Cells(8, 1).select()
                    mexApp.Activewindow.freezepanes = True
                    ' Autofit runs after all values and totals are written, so the widths account
                    ' for them.
                    .Range("A:" + tp).entirecolumn.autofit()
                End With
                Setting(mwSheet, mwBook, mexApp, 1)
                ' Any existing file is deleted first, so SaveAs writes to a free name.
                mFilename = mFileDir & "\" & "ListofSalewithDis.xlsx"
                If fso.FileExists(mFilename) = True Then
                    fso.DeleteFile(mFilename)
                End If
                mwBook.SaveAs(mFilename)
                ' The workbook is already saved, so it is closed without saving again, and the
                ' Excel process is then ended.
                mwBook.Close(False)
                mexApp.quit()
            End If
            ' Reached both when rows were written and when there were none.
            rsmaster.Close()
        Catch ex As Exception
            ' Failures from the database or from Excel are logged to a file instead of being
            ' shown, so the report is simply not produced; Excel and the reader are closed.
            CreateTextFile("ErrlogSalewithDis.txt", ex.Message)
            If mwBook IsNot Nothing Then mwBook.Close(False)
            If mexApp IsNot Nothing Then mexApp.quit()
            If rsmaster IsNot Nothing Then rsmaster.Close()
        Finally
            Try
                ' Runs on success and on failure, so the work table never outlives the call; a
                ' failed drop is ignored.
                gda.InsertUpdateDeleteRecord("drop table zzTmpSalewithDis", Nothing)
            Catch ex As Exception

            End Try
            ' These are shared fields, so they are reset here; otherwise the IsNot Nothing checks
            ' in a later call's Catch block would act on objects that this run already closed.
            fso = Nothing
            mwBook = Nothing
            mexApp = Nothing
        End Try
    End Sub

End Class
