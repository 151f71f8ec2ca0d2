' Part of the SQL Server stand-in: rewrites the T-SQL that DayEndMail sends into SQLite, and adds
' the functions that the rewrite calls. Dates are kept as text yyyy-MM-dd HH:mm:ss, so that they
' compare in order.
Imports System.Globalization
Imports System.Text.RegularExpressions
Imports Microsoft.Data.Sqlite

Public Module TSql
    Private Const IsoFormat As String = "yyyy-MM-dd HH:mm:ss"
    Private ReadOnly DateFormats As String() = {IsoFormat, "d-MMM-yy", "d-MMM-yyyy", "d-MMMM-yyyy", "dd/MM/yyyy", "yyyy-MM-dd"}
    Private Const Opts As RegexOptions = RegexOptions.IgnoreCase Or RegexOptions.Singleline

    Public Function Rewrite(lSql As String) As String
        Dim s = lSql.Trim().TrimEnd(";"c)
        ' IF NOT EXISTS (... sys.Objects ...) BEGIN CREATE TABLE ... END
        s = Regex.Replace(s, "^IF\s+NOT\s+EXISTS\s*\(.*?\)\s*BEGIN\s+CREATE\s+TABLE\s+(.*)\bEND$", "CREATE TABLE IF NOT EXISTS $1", Opts)
        ' N'..' loses its N, a date literal becomes ISO text, and + beside a text literal joins text.
        s = Regex.Replace(s, "(?<!\w)N?'((?:[^']|'')*)'|\s*\+\s*", Function(m)
                                                                          If m.Value.Trim() <> "+" Then
                                                                              Dim lDate As DateTime
                                                                              If DateTime.TryParseExact(m.Groups(1).Value, DateFormats, CultureInfo.InvariantCulture, DateTimeStyles.None, lDate) Then Return "'" & Iso(lDate) & "'"
                                                                              Return "'" & m.Groups(1).Value & "'"
                                                                          End If
                                                                          Dim lBefore = s.Substring(0, m.Index).TrimEnd()
                                                                          Dim lAfter = s.Substring(m.Index + m.Length)
                                                                          ' A + with no text literal beside it stays +, which
                                                                          ' SQLite treats as addition, so two text columns
                                                                          ' joined by + turn into a number, unlike T-SQL.
                                                                          Return If(lBefore.EndsWith("'") OrElse lAfter.StartsWith("'") OrElse lAfter.StartsWith("N'"), " || ", m.Value)
                                                                      End Function)
        s = Regex.Replace(s, "\bwith\s*\(\s*nolock\s*\)", " ", Opts)
        s = Regex.Replace(s, "\bisnull\s*\(", "ifnull(", Opts)
        s = Regex.Replace(s, "\bleft\s*\(", "tsql_left(", Opts)
        s = Regex.Replace(s, "\bright\s*\(", "tsql_right(", Opts)
        s = Regex.Replace(s, "\bconvert\s*\(\s*(\w+\s*(?:\(\s*\d+\s*(?:,\s*\d+\s*)?\))?)\s*,", "tsql_convert('$1',", Opts)
        s = Regex.Replace(s, "\[?dbo\]?\.", "", Opts)
        s = Regex.Replace(s, "\[(\w+)\]", "$1")
        ' select top n ...: limit n at the end of its own query.
        Dim lTop = Regex.Match(s, "\bselect\s+top\s+(\d+)\s+", Opts)
        Do While lTop.Success
            Dim lEnd = TopLevel(s, "", lTop.Index + lTop.Length)
            s = s.Substring(0, lTop.Index) & "select " & s.Substring(lTop.Index + lTop.Length, lEnd - lTop.Index - lTop.Length) & " limit " & lTop.Groups(1).Value & s.Substring(lEnd)
            lTop = Regex.Match(s, "\bselect\s+top\s+(\d+)\s+", Opts)
        Loop
        ' select ... into T from ...
        s = Regex.Replace(s, "^select\s+(.*?)\s+into\s+(\w+)\s+(from\s.*)$", "create table $2 as select $1 $3", Opts)
        ' insert into T (...) (select ...)
        s = Regex.Replace(s, "^(insert\s+into\s+\w+\s*\([^)]*\))\s*\((.*)\)$", "$1 $2", Opts)
        ' update z set z.c = ... from T z [inner join S on ...]
        Dim lUpdate = Regex.Match(s, "^update\s+(\w+)\s+set\s+", Opts)
        If lUpdate.Success Then
            Dim lFrom = TopLevel(s, "\sfrom\s", lUpdate.Length)
            If lFrom < s.Length Then
                Dim lSets = Regex.Replace(s.Substring(lUpdate.Length, lFrom - lUpdate.Length), "(^|,)\s*" & lUpdate.Groups(1).Value & "\.", "$1", Opts)
                Dim lTarget = Regex.Match(s.Substring(lFrom), "^\s+from\s+(\w+)\s+" & lUpdate.Groups(1).Value & "\b\s*(?:inner\s+join\s+)?", Opts)
                Dim lRest = s.Substring(lFrom + lTarget.Length)
                s = "update " & lTarget.Groups(1).Value & " as " & lUpdate.Groups(1).Value & " set " & lSets
                If lRest.Trim() <> "" Then
                    Dim lOn = TopLevel(lRest, "\son\s", 0)
                    s &= " from " & lRest.Substring(0, lOn) & " where " & lRest.Substring(lOn + 4)
                End If
            End If
        End If
        Return s
    End Function

    ' Where the pattern first matches outside brackets from lStart on, or where the bracket that
    ' holds lStart closes; the length when neither is found.
    Private Function TopLevel(s As String, lPattern As String, lStart As Integer) As Integer
        Dim lDepth = 0
        For i = lStart To s.Length - 1
            If s(i) = "("c Then lDepth += 1
            If s(i) = ")"c Then lDepth -= 1
            If lDepth < 0 OrElse (lDepth = 0 AndAlso lPattern <> "" AndAlso Regex.IsMatch(s.Substring(i), "^" & lPattern, Opts)) Then Return i
        Next
        Return s.Length
    End Function

    Public Function Iso(lDate As DateTime) As String
        Return lDate.ToString(IsoFormat, CultureInfo.InvariantCulture)
    End Function

    Public Function IsIso(lText As String) As Boolean
        Return Regex.IsMatch(lText, "^\d{4}-\d\d-\d\d \d\d:\d\d:\d\d$")
    End Function

    Public Function ParseDate(lText As String) As DateTime
        Return DateTime.ParseExact(lText.Trim(), DateFormats, CultureInfo.InvariantCulture, DateTimeStyles.None)
    End Function

    Public Sub AddFunctions(lCon As SqliteConnection)
        lCon.CreateFunction(Of String, Object, Object)("tsql_convert", Function(t, v) ConvertValue(t, v, Nothing))
        lCon.CreateFunction(Of String, Object, Object, Object)("tsql_convert", Function(t, v, style) ConvertValue(t, v, style))
        lCon.CreateFunction(Of String, Integer, String)("tsql_left", Function(v, n) If(v Is Nothing, Nothing, v.Substring(0, Math.Min(n, v.Length))))
        lCon.CreateFunction(Of String, Integer, String)("tsql_right", Function(v, n) If(v Is Nothing, Nothing, v.Substring(Math.Max(0, v.Length - n))))
    End Sub

    ' convert(type, value[, style]) for decimal(p,s), int, nvarchar and datetime; styles 106 and
    ' 103 turn a date into dd Mon yyyy and dd/mm/yyyy.
    Private Function ConvertValue(lType As String, v As Object, lStyle As Object) As Object
        If v Is Nothing OrElse IsDBNull(v) Then Return Nothing
        Dim lName = Regex.Match(lType, "^\w+").Value.ToLowerInvariant()
        Select Case lName
            Case "decimal", "numeric", "money", "float"
                Dim lScale = Regex.Match(lType, ",\s*(\d+)")
                Dim d = System.Convert.ToDouble(v, CultureInfo.InvariantCulture)
                Return If(lScale.Success, Math.Round(d, CInt(lScale.Groups(1).Value), MidpointRounding.AwayFromZero), d)
            Case "int", "bigint", "smallint", "tinyint"
                ' Text such as '2.7' gives 2 here, where SQL Server refuses to convert it to int.
                Return CLng(Math.Truncate(System.Convert.ToDouble(v, CultureInfo.InvariantCulture)))
            Case "datetime", "smalldatetime", "date"
                Return Iso(ParseDate(System.Convert.ToString(v, CultureInfo.InvariantCulture)))
            Case Else
                Dim lText = System.Convert.ToString(v, CultureInfo.InvariantCulture)
                If lStyle Is Nothing OrElse Not IsIso(lText) Then Return lText
                ' Any style other than 103 gives dd MMM yyyy, where SQL Server gives each style
                ' its own format. Text that is not an ISO date is returned unchanged whatever the
                ' style.
                Return ParseDate(lText).ToString(If(CLng(lStyle) = 103, "dd/MM/yyyy", "dd MMM yyyy"), CultureInfo.InvariantCulture)
        End Select
    End Function
End Module
