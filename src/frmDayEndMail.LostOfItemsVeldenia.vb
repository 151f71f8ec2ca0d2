' Builds a "Lost of Items" Excel report of order lines whose received quantity fell short of the
' ordered quantity, for orders billed from yesterday onward. The routine first stages matching
' order numbers and then their short lines in two scratch tables, reads the second table into an
' array, and writes that array into a new Excel workbook with headings, borders and a totals row.
' The workbook is saved under mFileDir, and its path is stored in mFilename. Both scratch tables
' are dropped before and after each run, so a failed earlier run does not block the SELECT INTO
' statements.
Imports System.Data.SqlClient
Imports System.Math
Imports System.Net.Mail
Partial Public Class frmDayEndMail

    Private Sub ToExcelLostOfItem_VELDENIA()
        ' Untyped 200001 by 12 buffer; only columns 0 to 7 are filled, one row per record, so the
        ' sheet can be written in one call.
        Dim mitem(200000, 11)
        Dim mRowCnt As Long
        Dim mCnt As Integer
        Dim i As Long
        Dim mCol As String = ""
        Dim mFileName1 As String
        Dim d As Object

        Try
            ' Errors are swallowed because the table usually does not exist yet; SELECT INTO below
            ' fails if it does.
            gda.InsertUpdateDeleteRecord("drop table zzTmpLostOfOrd")
        Catch ex As Exception
        End Try

        Try
            gda.InsertUpdateDeleteRecord("drop table zzTmpLostOfItemOrd")
        Catch ex As Exception
        End Try

        Try

            ' Collects each distinct non-zero order number that appears on a sales bill (Vtyp
            ' 'SB') dated from yesterday onward and whose PorderCount tag is not 'N'.
            mStrsql = "select distinct po.OrdNo into zzTmpLostOfOrd from Salepurchase1 s1 with(nolock) " & _
                              " inner join PorderCount po with(nolock) on convert(nvarchar,s1.OrdNo)=po.OrdNo  " & _
                          " where s1.OrdNo<>0 and po.tag<>'N' and s1.Vtyp='SB' and s1.Vdt>='" & Now.AddDays(-1).ToString("dd-MMM-yyyy") & "'"
            gda.InsertUpdateDeleteRecord(mStrsql)


            ' Negative QtyRecd is clamped to 0 before LostQty is taken, so qty 10 with QtyRecd -2
            ' gives QtyRecd 0 and LostQty 10. Odt is stored as dd-Mon-yyyy text, and LastOrdDt
            ' holds 1900 until the update below.
            mStrsql = "select p.Ordno,replace(convert(nvarchar,p.odt,106),' ','-') as [Odt]," & _
                         "i.code as itemcode,i.barcode,i.name as itemname  ,isnull(i.Srate,0) as [Srate],c.name as [Compname]," & _
                         "isnull(p.qty,0) as OrdQty,case when isnull(p.QtyRecd,0)<0 then 0 else isnull(p.QtyRecd,0) end as [QtyRecd] " & _
                         " ,(p.qty-case when isnull(p.QtyRecd,0)<0 then 0 else isnull(p.QtyRecd,0) end) as [LostQty]," & _
                         "convert(datetime,'01-Jan-1900',103) as [LastOrdDt]  into zzTmpLostOfItemOrd from zzTmpLostOfOrd zz with(nolock)" & _
                         " inner join porder p with(nolock) on p.ordno=zz.ordno " & _
                         " inner join item i with (nolock) on (p.itemc = i.code)" & _
                         " inner join company c with (nolock) on (c.code=i.compcode) " & _
                         " where p.qty<>p.QtyRecd and p.tag<>'N' order by p.odt desc "
            gda.InsertUpdateDeleteRecord(mStrsql)
            ' Sets LastOrdDt to the latest 'D'-tagged order date for the same item, or NULL if
            ' there is none; the export below never reads this column.
            gda.InsertUpdateDeleteRecord(" update zz set zz.LastOrdDt=(select top 1 odt from porder p with (nolock) where tag = 'D' and itemc =zz.itemcode order by odt desc ) from zzTmpLostOfItemOrd zz")

            ' Odt is text, so it is converted back to datetime to sort newest first.
            mReader = gda.GetRecords("select * from zzTmpLostOfItemOrd order by convert(datetime,Odt) desc,Ordno ")

            mCol = "H"
            mFileName1 = "ListofLostofItems.xlsx"


            ' Rows 1 to 7 hold titles and headings; data starts at row 8, and mRowCnt ends at 8
            ' plus the record count, which is the totals row.
            mRowCnt = 8
            i = 0
            mCnt = 1
            Dim mHdg() As String = {"Item Code", "Manufacturer Name", "Item Name", "Order Qty.", "INV. Qty.", "Lost Qty", "Sale Rate", "Lost Value"}
            If mReader.HasRows = True Then

                d = CreateObject("Scripting.FileSystemObject")



                mexApp = CreateObject("Excel.Application")
                mwBook = mexApp.Workbooks.Add

                mwSheet = mexApp.Sheets(1)


                With mwSheet

                    While mReader.Read
                        ' The leading apostrophe makes Excel keep the code as text, preserving
                        ' leading zeros; a blank barcode falls back to the item code.
                        mitem(i, 0) = "'" & IIf(mReader("barcode").ToString.Trim = "", mReader("itemcode").ToString, mReader("barcode").ToString)
                        mitem(i, 1) = mReader("Compname").ToString
                        mitem(i, 2) = mReader("itemname").ToString
                        mitem(i, 3) = mReader("OrdQty").ToString
                        mitem(i, 4) = mReader("QtyRecd").ToString
                        mitem(i, 5) = mReader("LostQty").ToString
                        mitem(i, 6) = mReader("srate").ToString
                        ' Lost value is LostQty times sale rate, for example 4 * 12.5 = 50; Val
                        ' turns unparsable text into 0.
                        mitem(i, 7) = Val(mitem(i, 5)) * Val(mitem(i, 6))
                        mRowCnt = mRowCnt + 1
                        i = i + 1
                    End While


                    ' The resized range starts at row 8 and spans mRowCnt rows, so only the top of
                    ' the buffer is written; unfilled buffer cells land as empty cells.
                    .range("A8").Resize(mRowCnt, 10).Value = mitem

                    ' The border runs from the heading row through the totals row.
                    DrawBoxes(mwSheet, "A7:" & mCol & mRowCnt)


                    .range("A1:" & mCol & "1").merge()
                    .range("A2:" & mCol & "2").merge()
                    .range("A3:" & mCol & "3").merge()
                    .range("A4:" & mCol & "4").merge()
                    .range("A5:" & mCol & "5").merge()
                    .range("A6:" & mCol & "6").merge()

                    .range("A1:" & mCol & "1").value = "Lost of Items Report " & mBranch
                    .range("A2:" & mCol & "2").value = "Default Date  - " & WeekdayName(Weekday(Date.Now.Date), False, FirstDayOfWeek.Sunday) & " " & Format(Now, "dd-MMM-yy")
                    .range("A3:" & mCol & "3").value = "Generated Date  - " & WeekdayName(Weekday(Date.Now.Date), False, FirstDayOfWeek.Sunday) & " " & Now
                    .range("A4:" & mCol & "4").value = "Stockist Name  - " & mCompname
                    .range("A5:" & mCol & "5").value = "Phone - " & mCompPhn

                    .range("A1:" & mCol & "6").Font.Name = "Times New Roman"
                    .range("A1:" & mCol & "1").Font.Bold = True
                    .range("A4:" & mCol & "4").Font.Bold = True

                    .Range("A1:" & mCol & "1").Interior.Color = ColorTranslator.ToOle(Color.DarkOrange)
                    .Range("A1:" & mCol & "1").Font.Color = ColorTranslator.ToOle(Color.White)

                    .rows("1").rowheight = 30.5
                    .rows("6").rowheight = 8.5

                    .Range("A1:" & mCol & "1").Font.Size = 18
                    .Range("A2:" & mCol & "2").Font.Size = 12
                    .Range("A3:" & mCol & "3").Font.Size = 12
                    .Range("A4:" & mCol & "4").Font.Size = 12
                    .Range("A5:" & mCol & "5").Font.Size = 12
                    .Range("A6:" & mCol & "6").Font.Size = 12

                    .range("A7:" & mCol & "7").Value = mHdg
                    .Range("A7:" & mCol & "7").WrapText = True
                    .Range("A7:" & mCol & "7").HorizontalAlignment = -4108
                    .range("A7:" & mCol & mRowCnt).Font.Name = "Rockwell"

                    .Range("A7:" & mCol & "7").Interior.Color = ColorTranslator.ToOle(Color.Maroon)
                    .Range("A7:" & mCol & "7").Font.Color = ColorTranslator.ToOle(Color.White)
                    .Range("A7:" & mCol & "7").Font.Bold = True
                    .Range("A7:" & mCol & "7").Font.Size = 11

                    ' Selecting A8 before freezing keeps rows 1 to 7 in view while scrolling.
                    .Cells(8, 1).select()
                    mexApp.Activewindow.freezepanes = True

                    ' Autofit runs first, then the fixed widths below replace it for columns A to
                    ' H.
                    .Range("A:" & mCol).entirecolumn.autofit()

                    .Columns("A").ColumnWidth = 12.43
                    .Columns("B").ColumnWidth = 35.57
                    .Columns("C").ColumnWidth = 35.57
                    .Columns("D").ColumnWidth = 12.43
                    .Columns("E").ColumnWidth = 12.43
                    .Columns("F").ColumnWidth = 10
                    .Columns("G").ColumnWidth = 13
                    .Columns("H").ColumnWidth = 13

                    ' With 3 records, data fills rows 8 to 10, mRowCnt is 11, and H11 becomes
                    ' =SUM(H8:H10).
                    If mRowCnt > 8 Then

                        .range("C" & mRowCnt & ":" & "C" & mRowCnt).Value = "ToTal"
                        .range("H" & mRowCnt & ":" & "H" & mRowCnt).Formula = "=SUM(H8:H" & mRowCnt - 1 & ")"
                        .Range("B" & mRowCnt & ":" & mCol & mRowCnt).Font.Bold = True
                        .Range("B" & mRowCnt & ":" & mCol & mRowCnt).Font.Size = 14

                    End If

                End With

                Setting(mwSheet, mwBook, mexApp, 1)

                mFileName1 = mFileDir + "\" & mFileName1
                ' An existing report is deleted first, so SaveAs writes a fresh file at the same
                ' path.
                If d.FileExists(mFileName1) = True Then d.DeleteFile(mFileName1)
                mwBook.SaveAs(mFileName1)
                mwBook.Close(False)
                ' mFilename is set only after a successful save; when no rows are found, no file
                ' is created and mFilename keeps its earlier value.
                mFilename = mFileName1
                mexApp.quit()

            End If

            mReader.Close()

        Catch ex As Exception
            ' The error text goes to a timestamped log file, and any open workbook is closed
            ' unsaved so Excel can quit.
            Me.CreateTextFile("ErrlogExOFStck_" & Now.ToString("ddMMMyyyyHHmmssff") & ".txt", ex.Message)
            If mwBook IsNot Nothing Then mwBook.Close(False)
            If mexApp IsNot Nothing Then mexApp.quit()

        Finally
            ' Scratch tables are dropped whether or not the export succeeded.
            Try
                gda.InsertUpdateDeleteRecord("drop table zzTmpLostOfOrd")
            Catch ex As Exception
            End Try

            Try
                gda.InsertUpdateDeleteRecord("drop table zzTmpLostOfItemOrd")
            Catch ex As Exception
            End Try
            mReader.Close()


            ' Clearing the Excel and file-system references lets the objects be released after
            ' quit.
            d = Nothing

            mwBook = Nothing
            mexApp = Nothing
        End Try

    End Sub

End Class
