' Lists the items whose vdt matches yesterday's date in an Excel workbook. It also adds a
' formatted title block and heading row, then saves the workbook as ListofNewItems.xlsx in
' mFileDir. Rows are read from mReader into an object array, and the array is written to the sheet
' in a single range assignment. The routine shares the form-level fields mStrsql, mReader, mexApp,
' mwBook, mwSheet and mFilename. Excel and the file system are driven through late-bound COM
' objects.
Imports Microsoft.Win32
Imports System.Data.SqlClient
Imports System.Drawing.Color

Partial Public Class frmDayEndMail
    Inherits System.Windows.Forms.Form

    Private Sub ToExcelNewItems()

        On Error GoTo ErrorMsg
        ' Holds up to 200001 item rows, indexed 0 to 200000. A larger result raises an index
        ' error, which goes to the handler.
        Dim pobj1(200000, 7) As Object

        ' Matches vdt against yesterday formatted as dd-MMM-yy text, and the nolock hints read
        ' without taking shared locks.
        mStrsql = "select c.name as Compname,i.barcode,i.name as itemname," & _
        "i.Pic,i.userid,isnull(i.mrp,0) as mrp " & _
        "from item i with (nolock) inner join company c with (nolock) on (c.code=i.compcode) " & _
        "where i.vdt ='" & Format(Now.AddDays(-1), "dd-MMM-yy") & "' order by i.name"

        mReader = gda.GetRecords(mStrsql)

        Dim mfso As Object
        ' The FileSystemObject is used only to remove an earlier copy of the output file.
        mfso = CreateObject("Scripting.FileSystemObject")

        mexApp = CreateObject("Excel.Application")
        mwBook = mexApp.Workbooks.Add
        mwSheet = mexApp.Sheets(1)

        Dim colL As String = "G"
        Dim Row As Long = 8

        Dim i As Long = 0
        Dim slno As Integer = 1
        With mwSheet
            ' i indexes the array from 0, slno numbers rows from 1, and Row tracks the sheet row
            ' beginning at 8.
            While mReader.Read = True
                pobj1(i, 0) = slno
                pobj1(i, 1) = mReader("Compname")
                ' The leading apostrophe makes Excel store the barcode as text, so leading zeros
                ' are kept.
                pobj1(i, 2) = "'" & mReader("barcode")
                pobj1(i, 3) = mReader("itemname")
                pobj1(i, 4) = mReader("Pic")
                pobj1(i, 5) = mReader("Mrp")
                pobj1(i, 6) = mReader("userid")

                slno += 1
                i += 1
                Row += 1
            End While
            mReader.Close()
            ' Resize takes only the top-left Row by 7 block of the array, so the eighth array
            ' column is never written.
            .range("A8").Resize(Row, 7).Value = pobj1

            ' Row ends as 8 plus the item count, so three items give Row 11 and boxes over A7:G10.
            DrawBoxes(mwSheet, "A7:" & colL & Row - 1)

            ' Each of the six header rows is merged across columns A to G, so its text spans the
            ' report width.
            .range("A1:" & colL & "1").merge()
            .range("A2:" & colL & "2").merge()
            .range("A3:" & colL & "3").merge()
            .range("A4:" & colL & "4").merge()
            .range("A5:" & colL & "5").merge()
            .range("A6:" & colL & "6").merge()

            .range("A1:" & colL & "1").value = "New Items Created for the Day " & mBranch
            ' Using Sunday as the first day in both Weekday and WeekdayName makes the pair give
            ' the full name of today's weekday.
            .range("A2:" & colL & "2").value = "Default Date  - " & WeekdayName(Weekday(Now.Date, _
                                                FirstDayOfWeek.Sunday), False, FirstDayOfWeek.Sunday) & " " & Format(Now, "dd-MMM-yy")
            ' Concatenating Now includes both date and time in the current culture's format.
            .range("A3:" & colL & "3").value = "Generated Date  - " & WeekdayName(Weekday(Now.Date, _
                                                FirstDayOfWeek.Sunday), False, FirstDayOfWeek.Sunday) & " " & Now
            .range("A4:" & colL & "4").value = "Stockist Name  - " & mCompname
            .range("A5:" & colL & "5").value = "Phone - " & mCompPhn

            .range("A1:" & colL & "6").Font.Name = "Times New Roman"
            .range("A1:" & colL & "1").Font.Bold = True
            .range("A4:" & colL & "4").Font.Bold = True
            .Range("A1:" & colL & "1").Interior.Color = System.Drawing.ColorTranslator.ToOle(System.Drawing.Color.DarkOrange)
            .Range("A1:" & colL & "1").Font.Color = System.Drawing.ColorTranslator.ToOle(System.Drawing.Color.White)

            .rows("1").rowheight = 35.5

            .rows("6").rowheight = 8.5

            .Range("A1:" & colL & "1").Font.Size = 18
            .Range("A2:" & colL & "2").Font.Size = 12
            .Range("A3:" & colL & "3").Font.Size = 12
            .Range("A4:" & colL & "4").Font.Size = 12
            .Range("A5:" & colL & "5").Font.Size = 12
            .Range("A6:" & colL & "6").Font.Size = 12

            Dim Headings() As String = New String() {"Srno", "Manufacturer Name", "Item Code", "Item Name", "Pack", "Mrp", "User"}

            ' The seven headings fill A7 through G7, one per cell.
            .range("A7:" & colL & "7").Value = Headings

            ' The Rockwell font covers the heading row and every data row down to Row - 1.
            .range("A7:" & colL & Row - 1).Font.Name = "Rockwell"

            .Range("A7:" & colL & "7").Interior.Color = System.Drawing.ColorTranslator.ToOle(System.Drawing.Color.Maroon)
            .Range("A7:" & colL & "7").Font.Color = System.Drawing.ColorTranslator.ToOle(System.Drawing.Color.White)
            .Range("A7:" & colL & "7").Font.Bold = True
            .Range("A7:" & colL & "7").Font.Size = 11

            ' Selecting A8 before freezing panes puts the split above row 8, so the title block
            ' and headings stay visible while scrolling.
            .Cells(8, 1).select()
            mexApp.Activewindow.freezepanes = True
            .Range("A:" & colL).entirecolumn.autofit


        End With

        Setting(mwSheet, mwBook, mexApp, 1)

        Dim tmpfile As String = mFileDir & "\ListofNewItems.xlsx"
        ' Removing any existing file lets SaveAs write a fresh copy at the same path.
        If mfso.FileExists(tmpfile) = True Then mfso.DeleteFile(tmpfile)
        mFilename = tmpfile

        mwBook.SaveAs(tmpfile)
        ' Close(False) shuts the workbook without asking to save again.
        mwBook.Close(False)
        mFilename = tmpfile

        ' Excel is quit and the COM references are cleared, so no Excel process stays attached to
        ' the form.
        mexApp.quit()
        mfso = Nothing
        mwBook = Nothing
        mexApp = Nothing


        Exit Sub
ErrorMsg:
        ' Error 53 (file not found) resumes at the next statement. Any other error is logged to a
        ' timestamped text file, Excel and the reader are closed and the routine ends.
        Select Case Err.Number
            Case 53
                Resume Next
        End Select
        CreateTextFile("ErrlogExNewItems_" & Now.ToString("ddMMMyyyyHHmmssff") & ".txt", Err.Description)
        ' Each object is checked before closing, because an error can occur before Excel or the
        ' workbook exists.
        If mwBook IsNot Nothing Then mwBook.Close(False)
        If mexApp IsNot Nothing Then mexApp.quit()
        mReader.Close()
        mwBook = Nothing
        mexApp = Nothing

    End Sub
End Class
