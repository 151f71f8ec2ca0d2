Imports System.IO
Imports System.Reflection
Imports System.Text
Imports System.Text.RegularExpressions
Imports ClosedXML.Excel

<Assembly: Xunit.CollectionBehavior(DisableTestParallelization:=True)>

' The program's folder is the runner's (out/app), beside the stand-ins that stubs/up.sh starts.
Public Module Helpers
    ''' <summary>
    ''' The trailing slash is trimmed because every path below is built as Folder &amp; "/name";
    ''' without the trim those paths would carry a double separator.
    ''' </summary>
    Public ReadOnly Folder As String = AppDomain.CurrentDomain.BaseDirectory.TrimEnd("/"c)
    ''' <summary>
    ''' Read from the MAILBOX environment variable; Reset and Mails list this folder, so it must be
    ''' set and must exist before any test runs.
    ''' </summary>
    Public ReadOnly Mailbox As String = Environment.GetEnvironmentVariable("MAILBOX")
    ''' <summary>
    ''' Reset turns each name into an Email_&lt;name&gt;.txt recipient file; tests overwrite single
    ''' files after Reset to change one list.
    ''' </summary>
    Public ReadOnly Lists As String() = {"CustCat", "SaleWithDiscount", "ScmExpiry", "NewItems", "OutStockItems", "ZeroStockItems", "LostOfItem", "OrdHistory"}
    ''' <summary>
    ''' Reset empties these tables so that rows seeded by an earlier test never reach the next one;
    ''' OrdExportedDayEnd is dropped instead of emptied.
    ''' </summary>
    Private ReadOnly Tables As String() = {"control", "ModuleName", "salepurchase1", "salepurchase2", "sp1gstsumm", "porder", "PorderCount", "FtpDataUPD",
        "SALELOSSOFITEM", "acm", "AcmExtra", "master", "item", "company", "companygroup", "StockMST", "fifo"}

    ' A first start: the config files, every list with a To and a CC line, an empty mailbox and
    ' logs, and a database holding only the trade name and the company.
    Public Sub Reset(lTradeName As String, Optional lMailType As String = "outlook")
        ' Every .txt in the program folder is deleted, not only the files written below, so files
        ' a test adds, such as Interval.txt or the DayEndSale marker, do not survive into the next
        ' test; every file in the mailbox is deleted too.
        For Each lFile In Directory.GetFiles(Folder, "*.txt").Concat(Directory.GetFiles(Mailbox))
            File.Delete(lFile)
        Next
        ' Removing the whole log folder lets ErrLogs and the tests' Single checks see only this
        ' test's logs.
        If Directory.Exists(Folder & "/ErrLog") Then Directory.Delete(Folder & "/ErrLog", True)
        For Each lList In Lists
            File.WriteAllLines(Folder & "/Email_" & lList & ".txt", {"to@example.com", "cc@example.com"})
        Next
        ' Server, database, user and password are the same values that the connection string in
        ' Sql uses.
        File.WriteAllLines(Folder & "/ServerDetail.txt", {"127.0.0.1", "DayEnd", "sa", "sa"})
        ' Sender address, password and the mail type that each test picks through lMailType, which
        ' is outlook when the test gives none.
        File.WriteAllLines(Folder & "/Sender.txt", {"sender@example.com", "secret", lMailType})
        For Each lTable In Tables
            Sql("delete from " & lTable)
        Next
        ' The drop fails when the table does not exist, and the server reports that as an
        ' SqlException; catching only that exception lets Reset run whether or not an earlier run
        ' created the table.
        Try
            Sql("drop table OrdExportedDayEnd")
        Catch ex As SqlClient.SqlException
        End Try
        ' Values go through Sql's positional parameters, so @p0 takes lTradeName.
        Sql("insert into ModuleName (mCaption, mValue) values ('TRADENAME', @p0)", lTradeName)
        Sql("insert into control (branch, compname1, Tel, branchcode) values (@p0, @p1, @p2, @p3)", "Pune", "Dorre Traders", "020-555", "B1")
    End Sub

    Public Sub Sql(lSql As String, ParamArray lValues As Object())
        Using lCon As New SqlClient.SqlConnection("Data Source=127.0.0.1;Initial Catalog=DayEnd;User ID=sa;Password=sa")
            lCon.Open()
            Dim lCmd As New SqlClient.SqlCommand(lSql, lCon)
            For i = 0 To lValues.Length - 1
                lCmd.Parameters.AddWithValue("@p" & i, lValues(i))
            Next
            lCmd.ExecuteNonQuery()
        End Using
    End Sub

    ' A day's data on which every report of both trade names has a row.
    Public Sub SeedDay()
        ' Dates are relative to today: most rows fall today, item 2 falls yesterday, the StockMST
        ' row three days back and the scheme end two days ahead, so a run on any day sees the same
        ' report rows.
        Dim lToday = Date.Today
        Sql("insert into salepurchase1 (vdt, vtyp, vno, trntype, status, acno, slcd, Amt01, disamtit, amt, disamt, taxamt, OrdNo, GSTVno, sman) values (@p0, 'SB', 1, 'SB', 'A', 10, 'CL', 1000, 50, 0, 50, 120, 7, 'G1', 3)", lToday)
        Sql("insert into salepurchase1 (vdt, vtyp, vno, trntype, acno, slcd, Amt01, disamtit, amt, disamt, taxamt, OrdNo, GSTVno, sman) values (@p0, 'SB', 2, 'SB', 10, 'CL', 400, 0, 0, 0, 48, 0, 'G2', 3)", lToday)
        Sql("insert into salepurchase1 (vdt, vtyp, vno, trntype, amt) values (@p0, 'BT', 3, 'BT', 200)", lToday)
        Sql("insert into salepurchase2 (vdt, Vtype, vno, trntype, itemc, CGSTAmt, SGSTAmt, IGSTAmt) values (@p0, 'SB', 1, 'SB', 1, 30, 30, 0)", lToday)
        Sql("insert into salepurchase2 (vdt, Vtype, vno, trntype, itemc, CGSTAmt, SGSTAmt, IGSTAmt) values (@p0, 'PB', 9, 'PB', 1, 0, 0, 0)", lToday)
        Sql("insert into acm (code, slcd, name, Altercode) values (10, 'CL', 'Shah Medicals', 'C10')")
        Sql("insert into AcmExtra (code, slcd, CustCat) values (10, 'CL', 5)")
        Sql("insert into master (code, slcd, name, altercode) values (5, 'CC', 'Retail', 'R'), (3, 'SM', 'Ravi', 'S1')")
        Sql("insert into company (code, name, compgroup) values (1, 'Cipla', 1)")
        Sql("insert into companygroup (code, name) values (1, 'Pharma')")
        Sql("insert into item (code, barcode, name, compcode, Compname, Pic, userid, mrp, Srate, Opqty, Clqty, status, Flag, vdt) values (1, '0001', 'Paracetamol', 1, 'Cipla', '10s', 'u1', 20, 12.5, 5, 0, 'A', '', @p0)", lToday)
        Sql("insert into item (code, barcode, name, compcode, Compname, Pic, userid, mrp, Srate, Opqty, Clqty, status, Flag, vdt) values (2, '0002', 'Cetirizine', 1, 'Cipla', '15s', 'u2', 30, 18, 0, 9, 'A', '', @p0)", lToday.AddDays(-1))
        Sql("insert into StockMST (vdt, itemc, Qty) values (@p0, 1, -5)", lToday.AddDays(-3))
        Sql("insert into porder (ordno, odt, itemc, qty, QtyRecd, tag) values (7, @p0, 1, 10, 4, 'Y')", lToday)
        Sql("insert into PorderCount (OrdNo, odt, sman, tag) values ('7', @p0, 3, 'Y')", lToday)
        Sql("insert into fifo (Itemc, Batch, Expiry, Scm1, Scm2, QScmPer, QScmQty, BQty, PeriodicScm, ScmTo) values (1, 'B7', '1227', 5, 1, 0, 0, 40, 'Y', @p0)", lToday.AddDays(2))
    End Sub

    ' The main form as the program starts it: shown, so Load runs.
    Public Function NewForm() As frmDayEndMail
        ' Showing the form is what raises Load; the form comes back still open, so callers close
        ' it themselves.
        Dim lForm As New frmDayEndMail
        lForm.Show()
        Settle()
        Return lForm
    End Function

    ' Lets the window system answer what the form asked of it.
    Public Sub Settle()
        ' Ten rounds of DoEvents with 30 ms sleeps, about 300 ms in all, give queued window
        ' messages time to run before the test goes on.
        For i = 1 To 10
            Application.DoEvents()
            Threading.Thread.Sleep(30)
        Next
    End Sub

    ''' <summary>
    ''' Reads a private instance field by name; GetField returns Nothing for an unknown name, so a
    ''' wrong name fails with a NullReferenceException.
    ''' </summary>
    Public Function GetField(lObject As Object, lName As String) As Object
        Return lObject.GetType().GetField(lName, BindingFlags.NonPublic Or BindingFlags.Instance).GetValue(lObject)
    End Function

    Public Sub SetField(lObject As Object, lName As String, lValue As Object)
        lObject.GetType().GetField(lName, BindingFlags.NonPublic Or BindingFlags.Instance).SetValue(lObject, lValue)
    End Sub

    ''' <summary>
    ''' Calls an instance method, public or private, such as an event handler, with lArgs as its
    ''' parameters; an exception thrown inside it comes back wrapped in a TargetInvocationException.
    ''' </summary>
    Public Function Run(lObject As Object, lName As String, ParamArray lArgs As Object()) As Object
        Return lObject.GetType().GetMethod(lName, BindingFlags.NonPublic Or BindingFlags.Public Or BindingFlags.Instance).Invoke(lObject, lArgs)
    End Function

    Public Function ErrLogs() As String()
        ' Returns only file names, each cut after its last backslash, so a file named 'a\b.xlsx'
        ' is reported as 'b.xlsx'; with no ErrLog folder the result is an empty array.
        Return If(Directory.Exists(Folder & "/ErrLog"), Directory.GetFiles(Folder & "/ErrLog").Select(Function(f) Path.GetFileName(f).Split("\"c).Last()).ToArray(), {})
    End Function

    ' The mailbox's messages, oldest first.
    Public Function Mails() As List(Of Mail)
        ' Ordered by last write time, so the list follows the order in which the files were
        ' written, as far as their times tell them apart.
        Return Directory.GetFiles(Mailbox, "*.eml").OrderBy(Function(f) File.GetLastWriteTimeUtc(f)).Select(Function(f) New Mail(File.ReadAllText(f))).ToList()
    End Function

    Public Function MailWith(lAttachment As String) As Mail
        ' Single throws when no mail, or more than one mail, has an attachment whose name ends
        ' with lAttachment, so each call also checks that the report was mailed exactly once.
        Return Mails().Single(Function(m) m.Files.Keys.Any(Function(k) k.EndsWith(lAttachment)))
    End Function

    Public Function Sheet(lAttachment As String) As IXLWorksheet
        Dim lMail = MailWith(lAttachment)
        ' Reads the attachment's bytes as a workbook and returns its first sheet; Worksheet takes
        ' a 1-based position.
        Return New XLWorkbook(New MemoryStream(lMail.Files.First(Function(f) f.Key.EndsWith(lAttachment)).Value)).Worksheet(1)
    End Function

    Public Function Row(lSheet As IXLWorksheet, lRow As Integer, lColumns As Integer) As String()
        ' Columns 1 to lColumns of one row as displayed text, so numbers and dates compare in the
        ' sheet's own format, and an empty cell gives an empty string.
        Return Enumerable.Range(1, lColumns).Select(Function(c) lSheet.Cell(lRow, c).GetFormattedString()).ToArray()
    End Function
End Module

' One .eml: its headers decoded, its text body and its attachments.
Public Class Mail
    ''' <summary>
    ''' Header lines with folded continuations joined and encoded words decoded, so that Header can
    ''' match one line per field.
    ''' </summary>
    Public ReadOnly Headers As String
    Public ReadOnly Body As String = ""
    Public ReadOnly Files As New Dictionary(Of String, Byte())

    Public Sub New(lText As String)
        ' The headers end at the first blank line; the same split is used again for each part
        ' below.
        Dim lSplit = lText.IndexOf(vbCrLf & vbCrLf)
        ' Folded lines are first joined with one space, then each =?charset?B|Q?text?= word is
        ' decoded in its own charset, as base64 or as quoted-printable with _ read as a space; the
        ' trailing \s* swallows the gap between adjacent encoded words so they join, e.g.
        ' '=?utf-8?Q?a_b?=' becomes 'a b'.
        Headers = Regex.Replace(Regex.Replace(lText.Substring(0, lSplit), "\r\n[ \t]+", " "), "=\?([^?]+)\?([BbQq])\?([^?]*)\?=\s*",
                                Function(m) Encoding.GetEncoding(m.Groups(1).Value).GetString(If(m.Groups(2).Value.ToUpper() = "B", Convert.FromBase64String(m.Groups(3).Value), QuotedPrintable(m.Groups(3).Value.Replace("_", " ")))))
        ' Takes the first boundary parameter in the headers; an empty result means the message is
        ' not multipart.
        Dim lBoundary = Regex.Match(Headers, "boundary=""?([^"";\r\n]+)").Groups(1).Value
        ' Without a boundary, the whole message is one part whose head is the message header; with
        ' a boundary, the preamble before the first delimiter is dropped, and the closing '--'
        ' remnant has no blank line, so it is skipped below.
        Dim lParts = If(lBoundary = "", {lText}, lText.Split({"--" & lBoundary}, StringSplitOptions.None).Skip(1).ToArray())
        For Each lPart In lParts
            Dim i = lPart.IndexOf(vbCrLf & vbCrLf)
            If i < 0 Then Continue For
            Dim lHead = lPart.Substring(0, i), lData = lPart.Substring(i + 4)
            ' The transfer encoding is found by a substring search of the part's head; any other
            ' part is taken as plain text and turned back into UTF-8 bytes.
            Dim lBytes = If(lHead.ToLower().Contains("base64"), Convert.FromBase64String(lData.Trim()), If(lHead.ToLower().Contains("quoted-printable"), QuotedPrintable(lData), Encoding.UTF8.GetBytes(lData)))
            ' Matches filename= as well as name=, whichever comes first in the head.
            Dim lName = Regex.Match(lHead, "name=""?([^"";\r\n]+)").Groups(1).Value
            If lName <> "" Then
                ' A later part with the same name replaces the earlier one.
                Files(lName) = lBytes
            ElseIf Body = "" Then
                Body = Encoding.UTF8.GetString(lBytes)
            End If
        Next
    End Sub

    Public Function Header(lName As String) As String
        ' Case-insensitive match at the start of a line; the first matching line wins, and a
        ' missing header gives an empty string.
        Return Regex.Match(Headers, "^" & lName & ": *(.*)$", RegexOptions.Multiline Or RegexOptions.IgnoreCase).Groups(1).Value.Trim()
    End Function

    Private Shared Function QuotedPrintable(lText As String) As Byte()
        ' Soft line breaks (= at a line end) are removed first, then each =XX becomes the
        ' character with that hex code, e.g. '=3D' gives '='; the result is returned as UTF-8
        ' bytes.
        Dim lDecoded = Regex.Replace(lText.Replace("=" & vbCrLf, ""), "=([0-9A-Fa-f]{2})", Function(m) ChrW(Convert.ToInt32(m.Groups(1).Value, 16)))
        Return Encoding.UTF8.GetBytes(lDecoded)
    End Function
End Class
