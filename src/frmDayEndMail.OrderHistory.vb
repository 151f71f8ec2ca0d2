' Builds an Excel workbook of today's order lines that are not yet recorded in OrdExportedDayEnd,
' saves it as ListofOrdHistory.xlsx in mFileDir, and then records today's invoiced orders there so
' later runs skip them. TodayOrdHistory first creates the tracking table if needed and reads the
' lines sorted by salesman and order. It fills an object array row by row, adding a totals row
' after each salesman's block, and writes the array to the sheet in one assignment before
' formatting and saving. The Excel objects mexApp, mwBook and mwSheet are form members that this
' method creates and releases.
Imports System.Data.SqlClient

Partial Public Class frmDayEndMail
    Inherits Form

#Region "Order History"
    Private Sub TodayOrdHistory()
        ' Holds up to 200001 sheet rows of 12 cells each. Index 0 maps to column A, so column
        ' index 9 (Status) lands in J.
        Dim mData(200000, 11) As Object
        Dim mRowCnt As Long
        Dim mclmCnt As Integer
        Dim VF As String, VT As Long, VTmpTC As Long
        Dim mCrdReader As SqlDataReader
        Dim mOrdNoLast As String = ""
        Dim mSmanLast As String = ""
        Dim mSMCode As String = ""
        Dim mOrderdt As String
        Dim mdtslno As Integer

        ' The same day string is used as a SQL date literal and in the sheet title.
        mOrderdt = Now.ToString("dd-MMM-yyyy")

        Dim Tmpsql As String
        Dim mTmpTableName As String = "zzTmpOrdHistory"
        Dim fs As Object
        Try
            ' Creates the tracking table on first use so that the left joins below and the later
            ' delete and insert have a table to use.
            Tmpsql = "IF NOT EXISTS(SELECT 1 FROM sys.Objects WHERE  Object_id = OBJECT_ID(N'dbo.OrdExportedDayEnd')  AND Type = N'U')   BEGIN  CREATE TABLE [dbo].[OrdExportedDayEnd] (  [OrdNo] [int] NULL, [Odt] [smalldatetime] NULL  ) END "
            gda.InsertUpdateDeleteRecord(Tmpsql)

            ' The left join to OrdExportedDayEnd with "oe.ordno is null" keeps only lines of
            ' orders not yet recorded. Negative received quantities show as 0, and a null bill
            ' number becomes 0.
            mStrsql = "select m.altercode as [SManCode],m.name as [SalesMan],pc.ordno,pc.odt," & _
                      "isnull(p.PurVno,0) as BillNo " & _
                      " ,p.PurVdt as BillDate,i.name as [ItemName],p.qty,case when p.QtyRecd<0 then 0 else p.QtyRecd End as [QtyRecd] " & _
                      " ,(p.qty*i.srate) as [OrdValue],case when p.tag='D' then 'Deleted' when p.Tag='Y' then 'Invoiced' when p.Tag='P' then 'DNP' else 'Pending' End  as [Status] " & _
                      " from porder p with(nolock)" & _
                      " left join OrdExportedDayEnd oe on p.Ordno=oe.ordno and p.odt=oe.Odt " & _
                      " left join pordercount Pc with(nolock) on p.Ordno=pC.OrdNo" & _
                      " left join master m with(nolock) on pc.sman=m.code and m.slcd='SM' " & _
                      " left join item i with(nolock) on i.code=p.itemc " & _
                      " where oe.ordno is null and p.odt='" & mOrderdt & "' order by SalesMan,pc.OrdNo "

            mCrdReader = gda.GetRecords(mStrsql)

            ' VF is the last data column. VT is the sheet row the next array row lands on,
            ' starting at 8 because data begins at A8. VTmpTC is the first sheet row of the
            ' current salesman's block.
            VF = "J"
            VT = 8
            VTmpTC = 8
            mRowCnt = 0

            Dim crc() As String = {"SManCode", "Order No.", _
                    "Order Date", "Inv. No.", "Inv. Date", "Item Name", "Ord. Qty.", "Inv. Qty.", "Order Value", "Status"}

            If mCrdReader.HasRows Then

                fs = CreateObject("Scripting.FileSystemObject")
                mexApp = CreateObject("Excel.Application")
                mwBook = mexApp.Workbooks.Add
                mwSheet = mexApp.Sheets(1)

                While mCrdReader.Read
                    ' A total row is written before the first line of a new salesman, closing
                    ' the previous block; the first line of the day has no block before it.
                    If mSmanLast <> mCrdReader("SManCode").ToString Then
                        ' mSMCode only changes when a salesman's second line is read. mRowCnt > 0
                        ' prevents a totals row before the first data row.
                        If mCrdReader("SManCode").ToString <> mSMCode And mRowCnt > 0 Then
                            mData(mRowCnt, 0) = "Total"
                            mwSheet.Range("A" & VT & ":" & VF & VT).Font.Bold = True
                            mwSheet.Range("A" & VT & ":" & VF & VT).Font.Size = 12
                            mwSheet.Range("A" & VT & ":" & VF & VT).Interior.Color = ColorTranslator.ToOle(Color.Goldenrod)
                            ' The formula range runs from the block's first row to the row just
                            ' above the totals row. For example, if salesman A fills rows 8 to 10,
                            ' VT is 11 and the formula is =COUNT(B8:B10). COUNT counts only
                            ' numeric cells, and an order number is written only on an order's
                            ' first line, so this counts orders.
                            mData(mRowCnt, 1) = "=COUNT(B" & VTmpTC & ":B" & VT - 1 & ")"
                            ' FREQUENCY of the invoice numbers against themselves is above zero
                            ' once for each distinct value, so summing the 1s gives the number of
                            ' distinct invoices.
                            mData(mRowCnt, 3) = "=SUM(IF(FREQUENCY(D" & VTmpTC & ":D" & VT - 1 & ",D" & VTmpTC & ":D" & VT - 1 & ")>0,1))"
                            mData(mRowCnt, 6) = "=SUM(G" & VTmpTC & ":G" & VT - 1 & ")"
                            mData(mRowCnt, 7) = "=SUM(H" & VTmpTC & ":H" & VT - 1 & ")"
                            mData(mRowCnt, 8) = "=SUM(I" & VTmpTC & ":I" & VT - 1 & ")"

                            ' Moves past the totals row and starts the next block at the new VT,
                            ' so the next totals row covers only the new salesman.
                            mRowCnt = mRowCnt + 1
                            VT = VT + 1
                            VTmpTC = VT
                        End If

                        ' The leading apostrophe makes Excel keep the code as text, so it is not
                        ' converted to a number.
                        mData(mRowCnt, 0) = "'" & mCrdReader("SManCode").ToString
                        mSmanLast = mCrdReader("SManCode").ToString
                    Else
                        ' On later lines of the same salesman, column A stays blank so the code
                        ' appears once per block.
                        mSMCode = mCrdReader("SManCode").ToString
                        mData(mRowCnt, 0) = ""
                    End If
                    ' The order number and date are shown only on an order's first line, which is
                    ' what the COUNT in the totals row relies on.
                    If mOrdNoLast <> mCrdReader("ordno").ToString Then
                        mData(mRowCnt, 1) = mCrdReader("ordno").ToString
                        mData(mRowCnt, 2) = If(IsDBNull(mCrdReader("odt")), "", "'" & CDate(mCrdReader("odt")).ToString("dd-MMM-yyyy"))
                        mOrdNoLast = mCrdReader("ordno").ToString
                    Else
                        mData(mRowCnt, 1) = ""
                        mData(mRowCnt, 2) = ""
                    End If
                    ' The query's isnull makes BillNo non-null, so CInt does not fail. A zero
                    ' means the line has no invoice and is left blank.
                    If CInt(mCrdReader("BillNo").ToString) > 0 Then
                        mData(mRowCnt, 3) = mCrdReader("BillNo").ToString
                    Else
                        mData(mRowCnt, 3) = ""
                    End If

                    If IsDBNull(mCrdReader("BillDate")) Then
                        mData(mRowCnt, 4) = ""
                    Else
                        mData(mRowCnt, 4) = "'" & CDate(mCrdReader("BillDate")).ToString("dd-MMM-yyyy")
                    End If

                    mData(mRowCnt, 5) = mCrdReader("ItemName").ToString
                    mData(mRowCnt, 6) = mCrdReader("qty").ToString
                    mData(mRowCnt, 7) = mCrdReader("QtyRecd").ToString
                    mData(mRowCnt, 8) = mCrdReader("OrdValue").ToString
                    mData(mRowCnt, 9) = mCrdReader("Status").ToString
                    mRowCnt = mRowCnt + 1
                    VT = VT + 1
                End While

                ' The last block has no following salesman to trigger its totals, so they are
                ' written here using the same formulas.
                mData(mRowCnt, 0) = "Total"

                mwSheet.Range("A" & VT & ":" & VF & VT).Font.Bold = True
                mwSheet.Range("A" & VT & ":" & VF & VT).Font.Size = 12
                mwSheet.Range("A" & VT & ":" & VF & VT).Interior.Color = ColorTranslator.ToOle(Color.Goldenrod)
                mData(mRowCnt, 1) = "=COUNT(B" & VTmpTC & ":B" & VT - 1 & ")"
                mData(mRowCnt, 3) = "=SUM(IF(FREQUENCY(D" & VTmpTC & ":D" & VT - 1 & ",D" & VTmpTC & ":D" & VT - 1 & ")>0,1))"
                mData(mRowCnt, 6) = "=SUM(G" & VTmpTC & ":G" & VT - 1 & ")"
                mData(mRowCnt, 7) = "=SUM(H" & VTmpTC & ":H" & VT - 1 & ")"
                mData(mRowCnt, 8) = "=SUM(I" & VTmpTC & ":I" & VT - 1 & ")"

                ' One array assignment fills the sheet from A8. Array slots that were never set
                ' leave their cells empty.
                mwSheet.range("A8").Resize(VT, 11).Value = mData
                DrawBoxes(mwSheet, "A7:" & VF & VT)

                ' Rows 1 to 6 are merged across A:J for the title and company details. Row 6 stays
                ' empty as a narrow spacer.
                mwSheet.range("A1:" & VF & "1").merge()
                mwSheet.range("A2:" & VF & "2").merge()
                mwSheet.range("A3:" & VF & "3").merge()
                mwSheet.range("A4:" & VF & "4").merge()
                mwSheet.range("A5:" & VF & "5").merge()
                mwSheet.range("A6:" & VF & "6").merge()

                mwSheet.range("A1:" & VF & "1").value = "Order History for the Day " & mOrderdt
                mwSheet.range("A2:" & VF & "2").value = "Default Date  - " & WeekdayName(Weekday(Date.Now.Date), False, FirstDayOfWeek.Sunday) & " " & Format(Now, "dd-MMM-yy")
                mwSheet.range("A3:" & VF & "3").value = "Generated Date  - " & WeekdayName(Weekday(Date.Now.Date), False, FirstDayOfWeek.Sunday) & " " & Now()
                mwSheet.range("A4:" & VF & "4").value = "Stockist Name  - " & mCompname
                mwSheet.range("A5:" & VF & "5").value = "Phone - " & mCompPhn

                mwSheet.range("A1:" & VF & "6").Font.Name = "Times New Roman"
                mwSheet.range("A1:" & VF & "1").Font.Bold = True
                mwSheet.range("A4:" & VF & "4").Font.Bold = True

                mwSheet.Range("A1:" & VF & "1").Interior.Color = ColorTranslator.ToOle(Color.DarkOrange)
                mwSheet.Range("A1:" & VF & "1").Font.Color = ColorTranslator.ToOle(Color.White)
                mwSheet.rows("1").rowheight = 35.5
                mwSheet.rows("6").rowheight = 8.5

                mwSheet.Range("A1:" & VF & "1").Font.Size = 18
                mwSheet.Range("A2:" & VF & "2").Font.Size = 12
                mwSheet.Range("A3:" & VF & "3").Font.Size = 12
                mwSheet.Range("A4:" & VF & "4").Font.Size = 12
                mwSheet.Range("A5:" & VF & "5").Font.Size = 12
                mwSheet.Range("A6:" & VF & "6").Font.Size = 12
                mwSheet.range("A7:" & VF & "7").Value = crc
                mwSheet.range("A7:" & VF & VT).Font.Name = "Rockwell"
                mwSheet.range("A7:" & VF & "7").Interior.Color = ColorTranslator.ToOle(Color.Maroon)
                mwSheet.range("A7:" & VF & "7").Font.Color = ColorTranslator.ToOle(Color.White)
                mwSheet.range("A7:" & VF & "7").Font.Bold = True
                mwSheet.range("A7:" & VF & "7").Font.Size = 11
                ' Selecting A8 before freezing panes keeps the title and header rows 1 to 7
                ' visible while scrolling.
                mwSheet.Cells(8, 1).select()
                mexApp.Activewindow.freezepanes = True

                mwSheet.Range("A:" & VF).entirecolumn.autofit()
                Setting(mwSheet, mwBook, mexApp, 1)
                Tmpsql = mFileDir & "\ListofOrdHistory.xlsx"
                ' Deleting the old file first means SaveAs does not find a file with the same name
                ' already there.
                If fs.FileExists(Tmpsql) = True Then fs.DeleteFile(Tmpsql)
                mFilename = Tmpsql

                mwBook.SaveAs(Tmpsql)
                mwBook.Close(False)
                mFilename = Tmpsql
                mexApp.quit()
            End If
            mCrdReader.Close()

            ' Removes entries older than today, so the table only holds today's exported orders.
            gda.InsertUpdateDeleteRecord("delete from OrdExportedDayEnd where odt<'" & mOrderdt & "' ")
            ' Runs whether or not any rows were exported. It records one row for each matching
            ' order line, and only for orders whose pordercount tag is 'Y'. Orders without that
            ' tag stay unrecorded and appear again on the next run today.
            Tmpsql = "insert into OrdExportedDayEnd (OrdNo,Odt) " & _
                     "(select pc.ordno,pc.odt from porder p with(nolock)  " & _
                     "left join OrdExportedDayEnd oe on p.Ordno=oe.ordno and p.odt=oe.Odt" & _
                     " left join pordercount Pc  with(nolock) on p.Ordno=pC.OrdNo" & _
                     " left join master m with(nolock) on pc.sman=m.code and m.slcd='SM'  " & _
                     "left join item i with(nolock) on i.code=p.itemc where oe.ordno is null and " & _
                     " p.odt='" & mOrderdt & "' and pc.tag='Y') "
            gda.InsertUpdateDeleteRecord(Tmpsql)
        Catch ex As Exception
            ' Errors are logged and Excel and the reader closed. If one happens before the
            ' insert, nothing is recorded and the same orders are exported again next run.
            CreateTextFile("ErrlogOrdHistory.txt", ex.Message)
            If mwBook IsNot Nothing Then mwBook.Close(False)
            If mexApp IsNot Nothing Then mexApp.quit()
            If mCrdReader IsNot Nothing Then mCrdReader.Close()
        Finally
            ' Releases the COM references whether the run succeeded or failed.
            fs = Nothing
            mwBook = Nothing
            mexApp = Nothing
        End Try
    End Sub
#End Region

End Class
