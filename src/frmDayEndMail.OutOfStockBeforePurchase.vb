' Lists the items that were at zero stock before today's 'PB' vouchers and mails-ready exports
' them to Excel. A scratch table gathers the distinct item codes on today's 'PB' rows. Each item's
' balance is then computed as its opening quantity plus all stock movements dated before today.
' Only items whose balance is exactly zero are read back and written into a formatted workbook
' through Excel COM automation. The workbook is saved under mFileDir and its path is stored in
' mFilename, and the scratch table is dropped both before and after the run.
Imports System.Data.SqlClient
Imports System.Math
Imports System.Net.Mail

Partial Public Class frmDayEndMail
    Inherits System.Windows.Forms.Form

    Private Sub OutOfStockBeforePur()
        Dim mRow As Long, arr(200000, 10)
        Dim mDr As SqlDataReader
        Dim i As Integer
        ' The same string is compared for equality against SalePurchase2.Vdt and with a strict
        ' less-than against StockMST.vdt, so both queries split on the same day.
        Dim mVdt As String = Now.ToString("dd-MMM-yyyy")
        Dim mLastCol As String, mFileSaveAs As String
        Dim objFSO As Object
        Dim mRowHdr As Long
        Dim mVHd() As String
        ' Removes any table left by an earlier run so the SELECT INTO below can create it. The
        ' error raised when the table does not exist is ignored.
        Try
            gda.InsertUpdateDeleteRecord("drop table zzTmpZeroStockItems", 0)
        Catch ex As Exception

        End Try
        Try
            ' SELECT INTO creates the table with a single Itemc column, holding one row per item
            ' code on today's 'PB' rows whose item status is not '*'.
            mStrsql = "select distinct Itemc into zzTmpZeroStockItems from SalePurchase2 s2 with(nolock) inner join Item i with(nolock) on (s2.Itemc=i.code and i.status<>'*') " & _
        " where s2.Vtype='PB' and s2.Vdt='" & mVdt & "' order by s2.Itemc"
            gda.InsertUpdateDeleteRecord(mStrsql, 0)

            gda.InsertUpdateDeleteRecord("Alter Table zzTmpZeroStockItems Add ClosingStock decimal(18,2)", 0)
            ' Seeds each balance with the item's opening quantity.
            gda.InsertUpdateDeleteRecord("Update zz set zz.ClosingStock=i.Opqty from zzTmpZeroStockItems zz  with(nolock)" & _
                " inner join Item i with(nolock) on zz.Itemc=i.code ", 0)

            ' Adds the summed StockMST quantity dated before today, with a null opening quantity
            ' counted as 0. For example, an opening quantity of 10 with earlier movements of +5
            ' and -15 gives 0. Items with no earlier movement keep their opening quantity.
            mStrsql = "Update zz set zz.ClosingStock=isnull(zz.ClosingStock,0)+St.[Clqty] from zzTmpZeroStockItems zz  with(nolock)" & _
                    " inner join ( Select SUM(Qty) as [Clqty],itemc from StockMST  with(nolock) where vdt<'" & mVdt & "' " & _
                    " group by itemc  ) St  on zz.itemc=St.itemc"
            gda.InsertUpdateDeleteRecord(mStrsql, 0)

            ' Only balances of exactly zero are returned. The aliases are the column names the
            ' reader loop uses.
            mStrsql = "select i.Barcode,i.name,i.Compname,zz.ClosingStock as [BallQty],i.Pic as [Pack],i.Clqty as [PurQty] from zzTmpZeroStockItems zz" & _
                " with(nolock) inner join Item i with(nolock) on zz.Itemc=i.code where zz.ClosingStock=0"
            mDr = gda.GetRecords(mStrsql)
            ' G is the seventh column, matching the seven headings. Rows 1 to 6 hold the title
            ' block, row 7 holds the headings and data starts at row 8.
            mLastCol = "G"
            mRowHdr = 8
            mRow = 0
            mVHd = New String() {"Srno", "Item Code", "Item Name", "Company", "Quantity", "Pack", "Pur. Qty."}
            ' When no item qualifies, no workbook is created and mFilename is left unchanged.
            If mDr.HasRows() Then

                objFSO = CreateObject("Scripting.FileSystemObject")
                mexApp = CreateObject("Excel.Application")
                mwBook = mexApp.Workbooks.Add
                mwSheet = mexApp.Sheets(1)
                With mwSheet

                    While mDr.Read
                        arr(mRow, 0) = mRow + 1
                        ' The leading apostrophe makes Excel store the barcode as text, so leading
                        ' zeros are kept.
                        arr(mRow, 1) = "'" & mDr("Barcode")
                        arr(mRow, 2) = mDr("name")
                        arr(mRow, 3) = mDr("Compname")
                        arr(mRow, 4) = mDr("BallQty")
                        arr(mRow, 5) = mDr("Pack")
                        arr(mRow, 6) = mDr("PurQty")

                        mRow = mRow + 1
                        mRowHdr = mRowHdr + 1
                    End While

                    ' Writes the whole array in one range assignment instead of cell by cell.
                    .range("A8").Resize(mRowHdr, 11).Value = arr

                    ' mRowHdr ends one past the last data row. For example, 3 items give mRowHdr
                    ' 11, so the box covers A7:G10.
                    DrawBoxes(mwSheet, "A7:" & mLastCol & mRowHdr - 1)
                    .range("A1:" & mLastCol & "1").merge()
                    .range("A2:" & mLastCol & "2").merge()
                    .range("A3:" & mLastCol & "3").merge()
                    .range("A4:" & mLastCol & "4").merge()
                    .range("A5:" & mLastCol & "5").merge()
                    .range("A6:" & mLastCol & "6").merge()

                    .range("A1:" & mLastCol & "1").value = "Out of Stock Items Before Purchase of the Day " & mBranch
                    .range("A2:" & mLastCol & "2").value = "Default Date  - " & WeekdayName(Weekday(Date.Now.Date), False, FirstDayOfWeek.Sunday) & " " & Format(Now, "dd-MMM-yy")
                    .range("A3:" & mLastCol & "3").value = "Generated Date  - " & WeekdayName(Weekday(Date.Now.Date), False, FirstDayOfWeek.Sunday) & " " & Now
                    .range("A4:" & mLastCol & "4").value = "Stockist Name  - " & mCompname
                    .range("A5:" & mLastCol & "5").value = "Phone - " & mCompPhn
                    .range("A1:" & mLastCol & "6").Font.Name = "Times New Roman"

                    .range("A1:" & mLastCol & "1").Font.Bold = True
                    .range("A4:" & mLastCol & "4").Font.Bold = True

                    .Range("A1:" & mLastCol & "1").Interior.Color = System.Drawing.ColorTranslator.ToOle(System.Drawing.Color.DarkOrange)
                    .Range("A1:" & mLastCol & "1").Font.Color = System.Drawing.ColorTranslator.ToOle(Color.White)
                    .rows("1").rowheight = 35.5
                    .rows("6").rowheight = 8.5
                    .Range("A1:" & mLastCol & "1").Font.Size = 18
                    .Range("A2:" & mLastCol & "2").Font.Size = 12
                    .Range("A3:" & mLastCol & "3").Font.Size = 12
                    .Range("A4:" & mLastCol & "4").Font.Size = 12
                    .Range("A5:" & mLastCol & "5").Font.Size = 12
                    .Range("A6:" & mLastCol & "6").Font.Size = 12

                    .range("A7:" & mLastCol & "7").Value = mVHd
                    .range("A7:" & mLastCol & mRowHdr - 1).Font.Name = "Rockwell"
                    .Range("A7:" & mLastCol & "7").Interior.Color = System.Drawing.ColorTranslator.ToOle(Color.Maroon)
                    .Range("A7:" & mLastCol & "7").Font.Color = System.Drawing.ColorTranslator.ToOle(Color.White)
                    .Range("A7:" & mLastCol & "7").Font.Bold = True
                    .Range("A7:" & mLastCol & "7").Font.Size = 11
                    ' A8 is selected before freezing panes, so rows 1 to 7 stay visible while
                    ' scrolling.
                    .Cells(8, 1).select()
                    mexApp.Activewindow.freezepanes = True
                    .Range("A:" & mLastCol).entirecolumn.autofit()
                End With
                Setting(mwSheet, mwBook, mexApp, 1)
                mFileSaveAs = mFileDir & "\" & "ListOutStockBeforePur.xlsx"

                ' Deletes any earlier file with this name so that SaveAs writes a fresh copy.
                If objFSO.FileExists(mFileSaveAs) = True Then
                    objFSO.DeleteFile(mFileSaveAs)
                End If

                mFilename = mFileSaveAs
                mwBook.SaveAs(mFileSaveAs)
                mwBook.Close(False)
                mFilename = mFileSaveAs
                mexApp.quit()
            End If
            mDr.Close()
        Catch ex As Exception
            ' Logs the message, then closes the workbook unsaved, quits Excel and closes the
            ' reader, each only if it was opened.
            CreateTextFile("ErrlogOutStockItmBeforePur.txt", ex.Message)
            If mwBook IsNot Nothing Then mwBook.Close(False)
            If mexApp IsNot Nothing Then mexApp.quit()
            If mDr IsNot Nothing Then mDr.Close()
        Finally
            ' Runs on both success and failure, so the scratch table is always dropped. A failed
            ' drop is ignored.
            Try
                gda.InsertUpdateDeleteRecord("drop table zzTmpZeroStockItems", 0)
            Catch ex As Exception

            End Try
            ' Clears the COM references to Excel, the workbook and the file-system object.
            objFSO = Nothing
            mwBook = Nothing
            mexApp = Nothing
        End Try

    End Sub

End Class
