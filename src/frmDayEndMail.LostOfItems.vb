' Builds a spreadsheet of order lines whose ordered quantity differs from the received quantity,
' limited to orders quoted on sales bills from the start of the previous day onward. Each
' shortfall is valued at the item's sale rate. SQL stages the data in two fixed-name scratch
' tables, which are dropped before and after each run, so two runs against the same database must
' not overlap. The rows go into an in-memory array, which is pasted into Excel in one write under
' a title block, with a total row below. The code shares the form-level fields gDA, mReader,
' mexApp, mwBook, mwSheet, mStrSql, mFileDir and mFilename, and leaves the saved path in
' mFilename.
Imports System.Data.SqlClient
Imports System.Data
Partial Public Class frmDayEndMail
    Inherits System.Windows.Forms.Form

    Private Sub ToExcelLostOfItem()
        ' Rows 0 to 200000 hold one report line each, and only columns 0 to 9 are used. A run with
        ' more lines raises an index error, which is handled by the Catch.
        Dim strData(200000, 11) As Object
        Dim SNo As Integer, DataCnt As Long
        Dim LastOrd As String = ""
        Dim Row As Integer
        Dim eR, LastRowNo As Long
        Dim StrLastCol As String
        Dim FSO As Object
        ' The scratch tables are dropped first so the SELECT INTO statements below can create them
        ' again. An error when a table does not exist yet is ignored.
        Try
            gDA.InsertUpdateDeleteRecord("drop table zzTmpLostOfOrd", 0)
        Catch ex As Exception

        End Try
        Try
            gDA.InsertUpdateDeleteRecord("drop table zzTmpLostOfItemOrd", 0)
        Catch ex As Exception

        End Try
        Try
            ' Collects each distinct order number quoted on a sales bill (Vtyp 'SB') dated from
            ' the start of yesterday, whose PorderCount entry is not tagged 'N'. s1.OrdNo is
            ' turned into text so it can be matched against po.OrdNo.
            mStrSql = "select distinct po.OrdNo into zzTmpLostOfOrd from Salepurchase1 s1 with(nolock)  " & _
                        "inner join PorderCount po with(nolock) on convert(nvarchar,s1.OrdNo)=po.OrdNo   " & _
                        "where s1.OrdNo<>0 and po.tag<>'N' and s1.Vtyp='SB' and s1.Vdt>='" & Now.AddDays(-1).ToString("dd-MMM-yyyy") & "'"
            gDA.InsertUpdateDeleteRecord(mStrSql, 0)
            ' A negative QtyRecd counts as 0. For example, qty 10 with QtyRecd -2 gives QtyRecd 0
            ' and LostQty 10. Odt is stored as dd-Mon-yyyy text. LastOrdDt is filled with a
            ' placeholder date here so that the column exists for the update that follows.
            mStrSql = "select p.Ordno,replace(convert(nvarchar,p.odt,106),' ','-') as [Odt],i.code as itemcode,i.barcode,i.name as itemname " & _
                        " ,isnull(i.Srate,0) as [Srate],c.name as [Compname],isnull(p.qty,0) as OrdQty," & _
                        "case when isnull(p.QtyRecd,0)<0 then 0 else isnull(p.QtyRecd,0) end as [QtyRecd]  ,(p.qty-case when isnull(p.QtyRecd,0)<0 then 0 else isnull(p.QtyRecd,0) end) as [LostQty]," & _
                        "convert(datetime,'01-Jan-1900',103) as [LastOrdDt]  into zzTmpLostOfItemOrd from zzTmpLostOfOrd zz with(nolock)" & _
                        " inner join porder p with(nolock) on p.ordno=zz.ordno " & _
                        " inner join item i with (nolock) on (p.itemc = i.code)" & _
                        " inner join company c with (nolock) on (c.code=i.compcode) " & _
                        " where p.qty<>p.QtyRecd and p.tag<>'N' order by p.odt desc "
            gDA.InsertUpdateDeleteRecord(mStrSql, 0)
            ' Sets LastOrdDt to the most recent odt of any 'D'-tagged order line for the same
            ' item. When no such line exists, the subquery returns NULL, and that cell is left
            ' blank below.
            gDA.InsertUpdateDeleteRecord(" update zz set " & _
                                            "zz.LastOrdDt=(select top 1 odt from porder p with (nolock) " & _
                                            "where tag = 'D' and itemc =zz.itemcode order by odt desc ) from zzTmpLostOfItemOrd zz", 0)
            ' The loop prints an order's number only where it changes, so all lines of one order
            ' need to come out next to each other. Odt is text, so it is sorted as a date.
            mReader = gDA.GetRecords("select * from zzTmpLostOfItemOrd order by convert(datetime,Odt) desc,Ordno ")
            ' eR tracks the sheet row after the last line written. It starts at 8 because rows 1
            ' to 6 hold the title block and row 7 holds the column headings.
            StrLastCol = "J"
            eR = 8
            LastRowNo = 0
            SNo = 1
            Dim Columns() As String = {"Order No.", "Order Date", "Item Code", "Item Name", "Manufacturer Name", "Order Qty.", "INV. Qty.", "Lost Qty", "Lost Value", "Last Order Dt"}
            If mReader.HasRows Then
                FSO = CreateObject("Scripting.FileSystemObject")
                mexApp = CreateObject("Excel.Application")
                mwBook = mexApp.Workbooks.Add()
                mwSheet = mexApp.Sheets(1)

                With mwSheet

                While mReader.Read
                    ' Order number and date are written only on the first line of each order. The
                    ' following lines of the same order leave them blank.
                    If LastOrd <> mReader("Ordno").ToString.Trim Then
                        strData(LastRowNo, 0) = mReader("Ordno").ToString
                        ' The leading apostrophe makes Excel keep the value as text rather than
                        ' converting it.
                        strData(LastRowNo, 1) = "'" & mReader("Odt").ToString
                        LastOrd = mReader("Ordno").ToString.Trim
                    Else
                        strData(LastRowNo, 0) = ""
                        strData(LastRowNo, 1) = ""
                    End If
                    ' The barcode is shown when it is not blank; otherwise the item code is used.
                    strData(LastRowNo, 2) = "'" & IIf(mReader("barcode").ToString.Trim = "", mReader("itemcode").ToString, mReader("barcode").ToString)
                    strData(LastRowNo, 3) = mReader("itemname").ToString
                    strData(LastRowNo, 4) = mReader("Compname").ToString
                    strData(LastRowNo, 5) = mReader("OrdQty").ToString
                    strData(LastRowNo, 6) = mReader("QtyRecd").ToString
                    strData(LastRowNo, 7) = mReader("LostQty").ToString
                    ' Lost value is the sale rate times the lost quantity, for example 12.5 × 4 =
                    ' 50. Val yields 0 for text that does not start with a number.
                    strData(LastRowNo, 8) = Val(mReader("srate")) * Val(strData(LastRowNo, 7))
                    If Not IsDBNull(mReader("LastOrdDt")) Then
                        strData(LastRowNo, 9) = "'" & CDate(mReader("LastOrdDt")).ToString("dd-MMM-yyyy")
                    Else
                        strData(LastRowNo, 9) = ""
                    End If
                    eR = eR + 1
                    LastRowNo = LastRowNo + 1
                End While


                ' One block write of the array starting at A8 is much faster than setting cells
                ' one at a time. Only the first 10 array columns fall inside the range.
                .range("A8").Resize(eR, 10).Value = strData
                ' With 3 lines, data fills rows 8 to 10 and eR is 11, so the range A7:J11 covers
                ' the headings, the data and the total row.
                Call DrawBoxes(mwSheet, "A7:" & StrLastCol & eR)
                ' Each title row is merged across columns A to J. Row 6 is left empty and made
                ' thin, so it serves as a spacer.
                .range("A1:" & StrLastCol & "1").merge()
                .range("A2:" & StrLastCol & "2").merge()
                .range("A3:" & StrLastCol & "3").merge()
                .range("A4:" & StrLastCol & "4").merge()
                .range("A5:" & StrLastCol & "5").merge()
                .range("A6:" & StrLastCol & "6").merge()
                .range("A1:" & StrLastCol & "1").value = "Lost of Items Report " & mBranch
                .range("A2:" & StrLastCol & "2").value = "Default Date  - " & (WeekdayName(Weekday(System.DateTime.Now.Date), False, FirstDayOfWeek.Sunday) & " " & Format(Now, "dd-MMM-yy"))
                .range("A3:" & StrLastCol & "3").value = "Generated Date  - " & (WeekdayName(Weekday(System.DateTime.Now.Date), False, FirstDayOfWeek.Sunday) & " " & Now)
                .range("A4:" & StrLastCol & "4").value = "Stockist Name  - " & mCompname
                .range("A5:" & StrLastCol & "5").value = "Phone - " & mCompPhn

                .range("A1:" & StrLastCol & "6").Font.Name = "Times New Roman"
                .range("A1:" & StrLastCol & "1").Font.Bold = True
                .range("A4:" & StrLastCol & "4").Font.Bold = True
                .range("A1:" & StrLastCol & "1").Interior.Color = ColorTranslator.ToOle(Color.DarkOrange)
                .range("A1:" & StrLastCol & "1").Font.Color = ColorTranslator.ToOle(Color.White)

                .rows("1").rowheight = 30.5
                .rows("6").rowheight = 8.5

                .Range("A1:" & StrLastCol & "1").Font.Size = 18
                .Range("A2:" & StrLastCol & "2").Font.Size = 12
                .Range("A3:" & StrLastCol & "3").Font.Size = 12
                .Range("A4:" & StrLastCol & "4").Font.Size = 12
                .Range("A5:" & StrLastCol & "5").Font.Size = 12
                .Range("A6:" & StrLastCol & "6").Font.Size = 12
                .range("A7:" & StrLastCol & "7").Value = Columns
                .Range("A7:" & StrLastCol & "7").WrapText = True
                ' -4108 is Excel's centre alignment constant.
                .Range("A7:" & StrLastCol & "7").HorizontalAlignment = -4108
                .range("A7:" & StrLastCol & eR).Font.Name = "Rockwell"
                .range("A7:" & StrLastCol & "7").Interior.Color = ColorTranslator.ToOle(Color.Maroon)
                .range("A7:" & StrLastCol & "7").Font.Color = ColorTranslator.ToOle(Color.White)
                .range("A7:" & StrLastCol & "7").Font.Bold = True
                .range("A7:" & StrLastCol & "7").Font.Size = 11
                ' Selecting A8 before freezing panes keeps rows 1 to 7 in view while scrolling.
                .Cells(8, 1).select()
                mexApp.Activewindow.freezepanes = True

                ' Autofit runs first, and the fixed widths set next then override it for every
                ' report column.
                .Range("A:" & StrLastCol).entirecolumn.autofit()

                .Columns("A").ColumnWidth = 12.43
                .Columns("B").ColumnWidth = 12.43
                .Columns("C").ColumnWidth = 12.43
                .Columns("D").ColumnWidth = 35.57
                .Columns("E").ColumnWidth = 35.57
                .Columns("F").ColumnWidth = 10
                .Columns("G").ColumnWidth = 5.86
                .Columns("H").ColumnWidth = 6.71
                .Columns("I").ColumnWidth = 14.43
                .Columns("J").ColumnWidth = 12.43


                ' A total row is added only when at least one line was written. It goes in row eR,
                ' just below the data, and sums Lost Value from row 8 to eR-1.
                If eR <= 8 Then
                Else
                    .range("E" & eR & ":E" & eR).Value = "ToTal"
                    .range("I" & eR & ":I" & eR).Formula = "=SUM(I8:I" & eR - 1 & ")"
                    .Range("B" & eR & ":" & StrLastCol & eR & "").Font.Bold = True
                    .Range("B" & eR & ":" & StrLastCol & eR & "").Font.Size = 12
                End If
                End With

                Call Setting(mwSheet, mwBook, mexApp, 1)

                Dim FILE_NAME As String = mFileDir & "\ListofLostofItems.xlsx"
                ' Any earlier file with the same name is deleted so SaveAs does not run into it.
                If FSO.FileExists(FILE_NAME) = True Then
                    FSO.DeleteFile(FILE_NAME)
                End If
                mwBook.SaveAs(FILE_NAME)
                mwBook.Close(False)
                ' Only a successful save sets mFilename. On failure, the Catch leaves it
                ' unchanged.
                mFilename = FILE_NAME
                mexApp.quit()

            End If
            mReader.Close()
        Catch ex As Exception
            ' Failures are logged to a time-stamped text file and Excel is closed; the caller gets
            ' no exception.
            CreateTextFile("ErrlogExOFStck_" & Now.ToString("ddMMMyyyyHHmmssff") & ".txt", ex.Message)
            If mwBook IsNot Nothing Then mwBook.Close(False)
            If mexApp IsNot Nothing Then mexApp.quit()
        Finally
            ' The scratch tables are dropped in every outcome. An error from a table that was
            ' never created is ignored.
            Try
                gDA.InsertUpdateDeleteRecord("drop table zzTmpLostOfOrd", 0)
            Catch ex As Exception

            End Try
            Try
                gDA.InsertUpdateDeleteRecord("drop table zzTmpLostOfItemOrd", 0)
            Catch ex As Exception

            End Try

            mReader.Close()
            ' Clearing the Excel and FileSystemObject references lets the COM objects be released
            ' after Quit.
            FSO = Nothing
            mwBook = Nothing
            mexApp = Nothing
        End Try

    End Sub

End Class
