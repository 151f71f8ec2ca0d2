' Lists today's items whose closing quantity is zero or below, with their company, code, pack and
' quantity, and saves them as a formatted Excel workbook. The query result is copied into a
' two-dimensional array. That array goes to a new sheet in one assignment, beneath a six-row title
' block and a header row. Excel and the file system are driven through late-bound COM objects,
' which is why Option Strict is off. The reader, query text, Excel objects and output file name
' are form-level fields shared with the rest of the form. Any failure is written to a timestamped
' text log instead of being raised.
Option Strict Off
Option Explicit On

Imports VB = Microsoft.VisualBasic
Imports System
Imports System.Data
Imports System.Data.SqlClient
Imports System.Drawing
Imports System.Windows.Forms

Partial Public Class frmDayEndMail
    Inherits System.Windows.Forms.Form

    Private Sub ToExcelZeroStockItem()
        ' Upper bounds are inclusive, so this holds 200001 rows by 12 columns, though only columns
        ' 0 to 5 are filled; more records than rows throw and end in the Catch block.
        Dim objdt(200000, 11) As Object
        Dim Srno As Long
        Dim TotItm As Integer
        ' This value is compared against Vdt, so its dd-MMM-yyyy text must match how Vdt is
        ' stored.
        Dim mDate As String = Now.ToString("dd-MMM-yyyy")
        Dim mLastExcelCol As String
        Dim fso As Object

        Try

            ' Keeps positive item codes with clqty at or below zero and skips items with status
            ' '*' or flag '#HIDE'; results are grouped by company group, then company, then item
            ' name.
            mStrsql = "select isnull(i.barcode,'') as [Barcode],i.name as ItemName,c.name as Company,isnull(i.Pic,'') as [Pic],convert(int,isnull(clqty,0)) as Qty,i.code as [ItmCode],c.code as compcode " & _
                      " from item i with (nolock) inner join company c with (nolock) on (c.code=i.compcode)" & _
                      " left join companygroup cg on (cg.code=c.compgroup) " & _
                      " where i.code > 0 and i.clqty <= 0 and i.status <> '*' and i.Flag <> '#HIDE' and Vdt='" & mDate & "'" & _
                      " order by cg.code,c.code,i.name "

            mReader = gda.GetRecords(mStrsql)
            ' F is the sixth column, matching the six headers and the six filled array columns.
            mLastExcelCol = "F"

            ' Srno starts at the first data row (8) and goes up once per record, so it ends one
            ' below the bottom row for the range addresses below.
            Srno = 8

            Dim CurrentRow As Long = 0
            TotItm = 1

            Dim Header(5) As String
            Header(0) = "Srno" : Header(1) = "Manufacturer Name" : Header(2) = "Item Code" : Header(3) = "Item Name"
            Header(4) = "Pack" : Header(5) = "Qty."

            ' When nothing matches, Excel is never started and no file is written, though the
            ' reader is still closed below.
            If mReader.HasRows Then
                fso = CreateObject("Scripting.FileSystemObject")
                mexApp = CreateObject("Excel.Application")
                mwBook = mexApp.Workbooks.Add
                mwSheet = mexApp.Sheets(1)

                With mwSheet
                    While mReader.Read
                        ' CurrentRow is zero-based, so the first record gets serial "1".
                        objdt(CurrentRow, 0) = (CurrentRow + 1).ToString
                        objdt(CurrentRow, 1) = mReader("Company")
                        ' The leading apostrophe makes Excel keep the code as text, preserving
                        ' leading zeros; a blank barcode falls back to the item code.
                        objdt(CurrentRow, 2) = "'" & IIf(mReader("Barcode").ToString.Trim = "", mReader("ItmCode").ToString, mReader("Barcode").ToString)
                        objdt(CurrentRow, 3) = mReader("ItemName")
                        objdt(CurrentRow, 4) = mReader("Pic")
                        objdt(CurrentRow, 5) = mReader("Qty")

                        CurrentRow += 1
                        Srno = Srno + 1
                    End While

                    ' Example: with 3 records Srno is 11, so rows 8 to 18 are filled; rows past 10
                    ' take empty array slots.
                    .range("A8").Resize(Srno, 6).Value = objdt

                    ' With 3 records this boxes A7:F10, the header row plus the three data rows.
                    DrawBoxes(mwSheet, "A7:" & mLastExcelCol & Srno - 1)
                    ' Row 6 is merged but never given text; its small row height set later makes
                    ' it a spacer.
                    .range("A1:" & mLastExcelCol & "1").merge() : .range("A2:" & mLastExcelCol & "2").merge() : .range("A3:" & mLastExcelCol & "3").merge() : .range("A4:" & mLastExcelCol & "4").merge()
                    .range("A5:" & mLastExcelCol & "5").merge() : .range("A6:" & mLastExcelCol & "6").merge()
                    .range("A1:" & mLastExcelCol & "1").value = "Zero Stock Items Report " & mBranch
                    ' Weekday and WeekdayName both use Sunday as day one, so the name matches
                    ' today.
                    .range("A2:" & mLastExcelCol & "2").value = "Default Date  - " & VB.WeekdayName(Weekday(Date.Now.Date), False, FirstDayOfWeek.Sunday) & " " & Format(VB.Now, "dd-MMM-yy")
                    .range("A3:" & mLastExcelCol & "3").value = "Generated Date  - " & VB.WeekdayName(Weekday(Date.Now.Date), False, FirstDayOfWeek.Sunday) & " " & Now
                    .range("A4:" & mLastExcelCol & "4").value = "Stockist Name  - " & mCompname
                    .range("A5:" & mLastExcelCol & "5").value = "Phone - " & mCompPhn
                    .range("A1:" & mLastExcelCol & "6").Font.Name = "Times New Roman"
                    .range("A1:" & mLastExcelCol & "1").Font.Bold = True
                    .range("A4:" & mLastExcelCol & "4").Font.Bold = True
                    .Range("A1:" & mLastExcelCol & "1").Interior.Color = ColorTranslator.ToOle(Color.DarkOrange)
                    .Range("A1:" & mLastExcelCol & "1").Font.Color = ColorTranslator.ToOle(Color.White)
                    .rows("1").rowheight = 35.5
                    .rows("6").rowheight = 8.5
                    .Range("A1:" & mLastExcelCol & "1").Font.Size = 18
                    .Range("A2:" & mLastExcelCol & "2").Font.Size = 12
                    .Range("A3:" & mLastExcelCol & "3").Font.Size = 12
                    .Range("A4:" & mLastExcelCol & "4").Font.Size = 12
                    .Range("A5:" & mLastExcelCol & "5").Font.Size = 12
                    .Range("A6:" & mLastExcelCol & "6").Font.Size = 12

                    .range("A7:" & mLastExcelCol & "7").Value = Header
                    .Range("A7:" & mLastExcelCol & "7").WrapText = True
                    ' -4108 is Excel's centre alignment constant.
                    .Range("A7:" & mLastExcelCol & "7").HorizontalAlignment = -4108
                    .range("A7:" & mLastExcelCol & Srno - 1).Font.Name = "Rockwell"
                    .Range("A7:" & mLastExcelCol & "7").Interior.Color = ColorTranslator.ToOle(Color.Maroon)
                    .Range("A7:" & mLastExcelCol & "7").Font.Color = ColorTranslator.ToOle(Color.White)
                    .Range("A7:" & mLastExcelCol & "7").Font.Bold = True
                    .Range("A7:" & mLastExcelCol & "7").Font.Size = 11

                    ' Selecting A8 before freezing keeps rows 1 to 7 fixed while scrolling.
                    .Cells(8, 1).select()
                    mexApp.Activewindow.freezepanes = True

                    .Columns("A").ColumnWidth = 5.43
                    .Columns("B").ColumnWidth = 40.57
                    .Columns("C").ColumnWidth = 13.14
                    .Columns("D").ColumnWidth = 35.57
                    .Columns("E").ColumnWidth = 8.43
                    .Columns("F").ColumnWidth = 5.43

                End With

                Call Setting(mwSheet, mwBook, mexApp, 1)
                mFilename = mFileDir & "\" & "ListofZeroStockItems" & ".xlsx"
                ' Removing an earlier copy lets SaveAs write a fresh file each run.
                If fso.FileExists(mFilename) = True Then fso.DeleteFile(mFilename)
                mwBook.SaveAs(mFilename)

                mwBook.Close(False)
                ' Quitting ends the Excel instance started above so it doesn't stay running.
                mexApp.quit()

            End If
            mReader.Close()
        Catch ex As Exception
            ' The hundredths-of-a-second timestamp keeps each error log's name distinct.
            CreateTextFile("ErrlogZeroStock_" & Now.ToString("ddMMMyyyyHHmmssff") & ".txt", ex.Message)
            ' Either object may still be Nothing if the failure came before it was created.
            If mwBook IsNot Nothing Then mwBook.Close(False)
            If mexApp IsNot Nothing Then mexApp.quit()
            mReader.Close()
        Finally
            ' Clearing the COM references here runs on both the success and error paths.
            fso = Nothing : mwBook = Nothing : mexApp = Nothing
        End Try
    End Sub

End Class
