' Builds an Excel report of stock batches whose periodic scheme ends two days from today and saves
' it as ListofScmExpiry.xlsx under mFileDir. Matching rows from the fifo and Item tables are
' copied into an in-memory array and pasted into the sheet as one block below a seven-row header
' area, then totalled on balance quantity. Excel is driven through late-bound COM using the form's
' shared fields mexApp, mwBook and mwSheet, which are cleared when the method ends. The saved path
' is left in mFilename; if nothing matches, no file is written and mFilename keeps its earlier
' value.
Imports System.Data.SqlClient
Imports System.Net.Mail
Imports System.Drawing.Color
Imports System.Drawing.ColorTranslator
Imports System.Math
Imports System.Runtime.InteropServices

Partial Public Class frmDayEndMail
    Inherits System.Windows.Forms.Form

#Region "Scheme Expiry"
    Private Sub SchemeExpiry()
        Dim mRow As Long
        Dim mCol As String
        Dim mdrECSHRead As SqlDataReader

        ' Has room for 200001 records, with ten of the eleven slots in each row used; a larger
        ' result set throws an index error, which the Catch logs.
        Dim mdata(200000, 10) As Object
        Dim m As Long
        Dim schExp As String
        Dim fso
        ' This is the target end date, two days ahead: a run on the 10th of a month selects
        ' schemes whose ScmTo equals the 12th. The same text goes into the SQL and into every
        ' row's last column.
        Dim mdate As String = Now.AddDays(2).ToString("dd-MMM-yyyy")
        Try

            ' Expiry is cut as MMYY into the text 01-MM-20YY, read day first whatever the culture. A
            ' blank or null expiry stays empty.
            mStrsql = "select f.Itemc,i.Barcode,i.name,f.Batch,case when isnull(f.Expiry,'')='' or f.Expiry is null then '' else '01-'+LEFT(f.Expiry,2) + '-20'+ RIGHT(f.Expiry,2) End as [Expiry] " & _
                        " ,case when f.scm1 >0 then convert(nvarchar,f.Scm1) + '+' + convert(nvarchar,f.Scm2) else '' End as [Scheme],convert(int,isnull(f.QScmPer,0)) as [QScmPer] " & _
                        " ,convert(int,isnull(f.QScmQty,0)) as [QScmQty],convert(int,isnull(f.BQty,0)) as [BQty] " & _
                        " from fifo f with(nolock) inner join Item i with(nolock) on f.Itemc=i.code " & _
                        " where f.PeriodicScm='Y' and f.ScmTo='" + mdate + "' "
            mdrECSHRead = gda.GetRecords(mStrsql)
            mCol = "J"
            ' mRow starts at the first data row, 8, and grows by one per record, so it ends one
            ' past the last data row; with 3 records it ends at 11.
            mRow = 8
            m = 0

            Dim mhead() As String = {"SrNo.", "ItemCode", "ItemName", "Batch", "Expiry", "Scheme", "QScmPer", "QScmQty", "Bal. Qty.", "Scheme Expiry"}
            With mdrECSHRead
                If .HasRows = True Then
                    ' FileSystemObject is used only to remove an older copy of the output before
                    ' saving.
                    fso = CreateObject("Scripting.FileSystemObject")
                    mexApp = CreateObject("Excel.Application")
                    mwBook = mexApp.Workbooks.Add()
                    mwSheet = mexApp.Sheets(1)
                    With mwSheet

                        Do While (mdrECSHRead.Read())
                            mdata(m, 0) = m + 1
                            ' Column 1 is filled with the barcode, shown under the "ItemCode"
                            ' heading.
                            mdata(m, 1) = mdrECSHRead.Item("Barcode").ToString()
                            mdata(m, 2) = mdrECSHRead.Item("name").ToString()
                            mdata(m, 3) = mdrECSHRead.Item("Batch").ToString()
                            ' The leading apostrophe makes Excel keep the value as text instead of
                            ' converting it to a date serial; column 9 gets the same treatment.
                            mdata(m, 4) = If(mdrECSHRead.Item("Expiry").ToString.Trim = "", "", "'" + DateTime.ParseExact(mdrECSHRead.Item("Expiry"), "dd-MM-yyyy", Globalization.CultureInfo.InvariantCulture).ToString("dd-MMM-yyyy"))
                            mdata(m, 5) = mdrECSHRead.Item("Scheme").ToString()
                            mdata(m, 6) = mdrECSHRead.Item("QScmPer").ToString()
                            mdata(m, 7) = mdrECSHRead.Item("QScmQty").ToString()
                            mdata(m, 8) = mdrECSHRead.Item("BQty").ToString()
                            mdata(m, 9) = "'" + mdate
                            m = m + 1
                            mRow = mRow + 1
                        Loop

                        ' Assigning the whole array at once avoids a COM call per cell. The block
                        ' is mRow rows tall, so array rows past the last record are written as
                        ' empty cells.
                        .range("A8").Resize(mRow, 10).Value = mdata
                        ' The borders cover everything from the header row 7 down to the total row
                        ' at mRow.
                        DrawBoxes(mwSheet, "A7:" & mCol & (mRow))
                        ' Rows 1 to 6 are merged across A:J for the title block; row 6 stays empty
                        ' as a thin spacer, with its height set below.
                        .range("A1:" & mCol & "1").merge()
                        .range("A2:" & mCol & "2").merge()
                        .range("A3:" & mCol & "3").merge()
                        .range("A4:" & mCol & "4").merge()
                        .range("A5:" & mCol & "5").merge()
                        .range("A6:" & mCol & "6").merge()
                        .range("A1:" & mCol & "1").value() = "Scheme Expiry for the Day " + mdate
                        .range("A2:" & mCol & "2").value() = "Default Date  - " + WeekdayName(Weekday(System.DateTime.Now.Date, FirstDayOfWeek.Sunday), False, FirstDayOfWeek.Sunday) + " " + Format(Now, "dd-MMM-yy")
                        .range("A3:" & mCol & "3").value() = "Generated Date  - " + WeekdayName(Weekday(System.DateTime.Now.Date, FirstDayOfWeek.Sunday), False, FirstDayOfWeek.Sunday) + " " + Now
                        .range("A4:" & mCol & "4").value() = "Stockist Name  - " & mCompname
                        .range("A5:" & mCol & "5").value() = "Phone - " & mCompPhn

                        .range("A1:" & mCol & "6").Font.Name = "Times New Roman"
                        .range("A1:" & mCol & "1").Font.Bold = True
                        .range("A4:" & mCol & "4").Font.Bold = True

                        .Range("A1:" & mCol & "1").Interior.Color = System.Drawing.ColorTranslator.ToOle(System.Drawing.Color.DarkOrange)
                        .Range("A1:" & mCol & "1").Font.Color = System.Drawing.ColorTranslator.ToOle(System.Drawing.Color.White)
                        .rows("1").rowheight() = 35.5
                        .rows("6").rowheight() = 8.5

                        .Range("A1:" & mCol & "1").Font.Size = 18
                        .Range("A2:" & mCol & "2").Font.Size = 12
                        .Range("A3:" & mCol & "3").Font.Size = 12
                        .Range("A4:" & mCol & "4").Font.Size = 12
                        .Range("A5:" & mCol & "5").Font.Size = 12
                        .Range("A6:" & mCol & "6").Font.Size = 12
                        .range("A7:" & mCol & "7").Value = mhead
                        .range("A7:" & mCol & mRow).Font.Name = "Rockwell"
                        .Range("A7:" & mCol & "7").Interior.Color = System.Drawing.ColorTranslator.ToOle(System.Drawing.Color.Maroon)
                        .Range("A7:" & mCol & "7").Font.Color = System.Drawing.ColorTranslator.ToOle(System.Drawing.Color.White)
                        .Range("A7:" & mCol & "7").Font.Bold = True
                        .Range("A7:" & mCol & "7").Font.Size = 11
                        ' The total row needs at least one record. With 3 records, row 11 gets
                        ' "ToTal" in E and =SUM(I8:I10) in I, which adds up the Bal. Qty. column.
                        If mRow > 8 Then
                            .range("E" & mRow & ":E" & mRow).Value = "ToTal"
                            .range("I" & mRow & ":I" & mRow).Formula = "=SUM(I8:I" & mRow - 1 & ")"
                            .Range("E" & mRow & ":" & mCol & mRow).Font.Bold = True
                            .Range("E" & mRow & ":" & mCol & mRow).Font.Size = 12
                        End If
                        ' Selecting A8 before freezing keeps rows 1 to 7 in view while scrolling.
                        .Cells(8, 1).select()
                        mexApp.Activewindow.freezepanes = True
                        .Range("A:" & mCol).entirecolumn.autofit()
                    End With
                    Setting(mwSheet, mwBook, mexApp, 1)
                    schExp = mFileDir & "\ListofScmExpiry.xlsx"
                    ' Saving over an existing file would make Excel ask before overwriting, so the
                    ' old file is deleted first and the save runs without a prompt.
                    If (fso.FileExists(schExp) = True) Then
                        fso.DeleteFile(schExp)
                    End If
                    mFilename = schExp
                    mwBook.SaveAs(schExp)
                    mwBook.Close(False)
                    mFilename = schExp
                    mexApp.quit()
                End If
            End With
            ' The reader is closed whether or not any rows were found.
            mdrECSHRead.Close()
        Catch ex As Exception
            ' Errors are logged, Excel and the reader are closed, and the method returns normally.
            CreateTextFile("ErrlogScmExpiry.txt", ex.Message)
            If mwBook IsNot Nothing Then mwBook.Close(False)
            If mexApp IsNot Nothing Then mexApp.quit()
            If mdrECSHRead IsNot Nothing Then mdrECSHRead.Close()
        Finally
            ' Clearing the shared fields means a later run's Catch cannot close objects left over
            ' from this run.
            fso = Nothing
            mwBook = Nothing
            mexApp = Nothing
        End Try
    End Sub

#End Region

End Class
