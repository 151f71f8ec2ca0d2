' SQL Server stand-in: speaks as much TDS 7.4 as SqlClient needs (pre-login without encryption,
' login, SQL batches, sp_executesql calls) and runs each statement on SQLite after TSql has
' rewritten it. Results go back as column metadata, rows and done tokens; a failing statement
' answers with an error token.
Imports System.IO
Imports System.Net.Sockets
Imports System.Text
Imports Microsoft.Data.Sqlite

Public Class TdsServer
    Private Const PacketSize As Integer = 4096
    Private Shared ReadOnly Collation As Byte() = {&H9, &H4, &HD0, &H0, &H34}
    Private ReadOnly mConnection As String
    Private ReadOnly mLock As New Object

    Public Sub New(lDbFile As String, lScripts As IEnumerable(Of String))
        mConnection = "Data Source=" & lDbFile
        ' The scripts set up a new database only.
        If File.Exists(lDbFile) Then lScripts = {}
        Using lCon = Open()
            For Each lScript In lScripts
                For Each lStatement In File.ReadAllText(lScript).Split(";"c)
                    If lStatement.Trim() <> "" Then
                        Using lCmd As New SqliteCommand(TSql.Rewrite(lStatement), lCon)
                            lCmd.ExecuteNonQuery()
                        End Using
                    End If
                Next
            Next
        End Using
    End Sub

    Private Function Open() As SqliteConnection
        Dim lCon As New SqliteConnection(mConnection)
        lCon.Open()
        TSql.AddFunctions(lCon)
        Return lCon
    End Function

    Public Sub Serve(lClient As TcpClient)
        Dim lStream = lClient.GetStream()
        Using lCon = Open()
            Do
                Dim lType As Byte
                Dim lMessage = ReadMessage(lStream, lType)
                If lMessage Is Nothing Then Exit Do
                Dim lReply As New MemoryStream
                Select Case lType
                    Case &H12
                        PreLogin(lReply)
                    Case &H10
                        ' Login writes the same acknowledgement whatever the login packet holds,
                        ' so any user name, password or database is accepted, where SQL Server
                        ' checks them and answers a failed login with an error.
                        Login(lReply)
                    Case &H1
                        Dim lSkip = BitConverter.ToInt32(lMessage, 0)
                        Execute(lCon, Encoding.Unicode.GetString(lMessage, lSkip, lMessage.Length - lSkip), Nothing, lReply, False)
                    Case &H3
                        Rpc(lCon, lMessage, lReply)
                    Case Else
                        Done(lReply, &HFD, If(lType = &H6, &H20, 0), 0, 0)
                End Select
                Send(lStream, lReply.ToArray())
            Loop
        End Using
    End Sub

    ' Joins the packets of one message, up to the one marked end of message.
    Private Function ReadMessage(lStream As Stream, ByRef lType As Byte) As Byte()
        Dim lBody As New MemoryStream
        Do
            Dim lHeader(7) As Byte
            If Not ReadAll(lStream, lHeader) Then Return Nothing
            lType = lHeader(0)
            Dim lData((lHeader(2) * 256 + lHeader(3)) - 9) As Byte
            If Not ReadAll(lStream, lData) Then Return Nothing
            lBody.Write(lData, 0, lData.Length)
            If (lHeader(1) And 1) = 1 Then Return lBody.ToArray()
        Loop
    End Function

    Private Function ReadAll(lStream As Stream, lBuffer As Byte()) As Boolean
        Dim lRead = 0
        Do While lRead < lBuffer.Length
            Dim n = lStream.Read(lBuffer, lRead, lBuffer.Length - lRead)
            If n = 0 Then Return False
            lRead += n
        Loop
        Return True
    End Function

    Private Sub Send(lStream As Stream, lData As Byte())
        Dim lOffset = 0, lId As Byte = 1
        Do
            Dim lCount = Math.Min(PacketSize - 8, lData.Length - lOffset)
            Dim lLength = lCount + 8
            Dim lLast As Byte = If(lOffset + lCount >= lData.Length, CByte(1), CByte(0))
            lStream.Write({&H4, lLast, CByte(lLength >> 8), CByte(lLength And &HFF), 0, 0, lId, 0}, 0, 8)
            lStream.Write(lData, lOffset, lCount)
            lOffset += lCount
            lId = CByte((lId + 1) Mod 256)
            If lLast = 1 Then Exit Do
        Loop
    End Sub

    ' Options: version, encryption not supported, instance OK, thread id, no MARS.
    Private Sub PreLogin(w As MemoryStream)
        w.Write({&H0, 0, 26, 0, 6, &H1, 0, 32, 0, 1, &H2, 0, 33, 0, 1, &H3, 0, 34, 0, 0, &H4, 0, 34, 0, 1, &HFF}, 0, 26)
        w.Write({15, 0, 7, &HD0, 0, 0, 2, 0, 0}, 0, 9)
    End Sub

    Private Sub Login(w As MemoryStream)
        EnvChange(w, 1, BVarChar("DayEnd"), BVarChar("master"))
        EnvChange(w, 7, {5, &H9, &H4, &HD0, &H0, &H34}, {0})
        EnvChange(w, 4, BVarChar(PacketSize.ToString()), BVarChar(PacketSize.ToString()))
        Dim lAck As New MemoryStream
        lAck.Write({1, &H74, 0, 0, &H4}, 0, 5)
        Dim lName = BVarChar("Microsoft SQL Server")
        lAck.Write(lName, 0, lName.Length)
        lAck.Write({15, 0, 7, &HD0}, 0, 4)
        w.WriteByte(&HAD)
        WriteUShort(w, CInt(lAck.Length))
        lAck.WriteTo(w)
        Done(w, &HFD, 0, 0, 0)
    End Sub

    Private Sub EnvChange(w As MemoryStream, lType As Byte, lNew As Byte(), lOld As Byte())
        w.WriteByte(&HE3)
        WriteUShort(w, 1 + lNew.Length + lOld.Length)
        w.WriteByte(lType)
        w.Write(lNew, 0, lNew.Length)
        w.Write(lOld, 0, lOld.Length)
    End Sub

    ' sp_executesql: the statement, its declarations, then the values by name.
    Private Sub Rpc(lCon As SqliteConnection, m As Byte(), w As MemoryStream)
        Dim p = BitConverter.ToInt32(m, 0)
        Dim lNameLength = BitConverter.ToUInt16(m, p)
        ' The procedure name or id is skipped unread, so every RPC is run as sp_executesql with
        ' its first parameter as the statement, where SQL Server runs the procedure it names.
        p += If(lNameLength = &HFFFF, 4, 2 + lNameLength * 2) + 2
        Dim lValues As New List(Of KeyValuePair(Of String, Object))
        Do While p < m.Length
            Dim lName = Encoding.Unicode.GetString(m, p + 1, m(p) * 2)
            p += 1 + m(p) * 2 + 1
            lValues.Add(New KeyValuePair(Of String, Object)(lName, ReadValue(m, p)))
        Loop
        If lValues.Count > 0 Then Execute(lCon, CStr(lValues(0).Value), lValues.Skip(2), w, True)
        w.WriteByte(&H79)
        w.Write(BitConverter.GetBytes(0), 0, 4)
        Done(w, &HFE, 0, 0, 0)
    End Sub

    ' One parameter's TYPE_INFO and value, for the types SqlClient sends.
    Private Function ReadValue(m As Byte(), ByRef p As Integer) As Object
        Dim lType = m(p)
        p += 1
        Select Case lType
            Case &HE7, &HA7, &HEF, &HAF
                Dim lMax = BitConverter.ToUInt16(m, p)
                p += 7
                Dim lEncoding = If(lType = &HE7 OrElse lType = &HEF, Encoding.Unicode, Encoding.Latin1)
                If lMax <> &HFFFF Then
                    Dim lLength = BitConverter.ToUInt16(m, p)
                    p += 2
                    If lLength = &HFFFF Then Return DBNull.Value
                    p += lLength
                    Return lEncoding.GetString(m, p - lLength, lLength)
                End If
                If BitConverter.ToInt64(m, p) = -1 Then p += 8 : Return DBNull.Value
                p += 8
                Dim lText As New MemoryStream
                Do
                    Dim lChunk = BitConverter.ToInt32(m, p)
                    p += 4
                    If lChunk = 0 Then Exit Do
                    lText.Write(m, p, lChunk)
                    p += lChunk
                Loop
                Return lEncoding.GetString(lText.ToArray())
            Case &H6A, &H6C
                Dim lScale = m(p + 2)
                p += 3
                Dim lLength = m(p)
                p += 1 + lLength
                If lLength = 0 Then Return DBNull.Value
                Dim lValue As Decimal = 0
                For i = p - 1 To p - lLength + 1 Step -1
                    lValue = lValue * 256 + m(i)
                Next
                lValue /= CDec(Math.Pow(10, lScale))
                Return If(m(p - lLength) = 1, lValue, -lValue)
            Case &H26, &H68, &H6D, &H6E, &H6F
                p += 1
                Dim lLength = m(p)
                p += 1 + lLength
                Dim i = p - lLength
                Select Case If(lLength = 0, 0, lType)
                    Case 0 : Return DBNull.Value
                    Case &H26, &H68 : Return If(lLength = 8, BitConverter.ToInt64(m, i), If(lLength = 4, BitConverter.ToInt32(m, i), If(lLength = 2, BitConverter.ToInt16(m, i), CInt(m(i)))))
                    Case &H6D : Return If(lLength = 8, BitConverter.ToDouble(m, i), BitConverter.ToSingle(m, i))
                    Case &H6E : Return If(lLength = 8, (CLng(BitConverter.ToInt32(m, i)) << 32 Or BitConverter.ToUInt32(m, i + 4)) / 10000D, BitConverter.ToInt32(m, i) / 10000D)
                    Case Else
                        Return TSql.Iso(New DateTime(1900, 1, 1).AddDays(BitConverter.ToInt32(m, i)).AddMilliseconds(Math.Round(BitConverter.ToUInt32(m, i + 4) * 10 / 3.0)))
                End Select
            Case Else
                Throw New NotSupportedException("parameter type " & lType)
        End Select
    End Function

    ' Runs one statement and writes its result set or its count, or an error token.
    Private Sub Execute(lCon As SqliteConnection, lSql As String, lValues As IEnumerable(Of KeyValuePair(Of String, Object)), w As MemoryStream, lInProc As Boolean)
        Dim lDone As Byte = If(lInProc, CByte(&HFF), CByte(&HFD))
        Dim lMore = If(lInProc, 1, 0)
        Try
            SyncLock mLock
                Using lCmd As New SqliteCommand(TSql.Rewrite(lSql), lCon)
                    If lValues IsNot Nothing Then
                        For Each lValue In lValues
                            ' Decimal parameters are bound as Double, so they keep only double
                            ' precision here, where SQL Server keeps a decimal exact.
                            lCmd.Parameters.AddWithValue(lValue.Key, If(TypeOf lValue.Value Is Decimal, CDbl(lValue.Value), lValue.Value))
                        Next
                    End If
                    Using lReader = lCmd.ExecuteReader()
                        If lReader.FieldCount = 0 Then
                            Done(w, lDone, &H10 Or lMore, &HC3, Math.Max(lReader.RecordsAffected, 0))
                            Return
                        End If
                        Dim lRows As New List(Of Object())
                        Do While lReader.Read()
                            Dim lRow(lReader.FieldCount - 1) As Object
                            lReader.GetValues(lRow)
                            lRows.Add(lRow)
                        Loop
                        WriteResult(w, lReader, lRows)
                        Done(w, lDone, &H10 Or lMore, &HC1, lRows.Count)
                    End Using
                End Using
            End SyncLock
        Catch ex As Exception
            Dim lText = Encoding.Unicode.GetBytes(ex.Message)
            Dim lServer = BVarChar("localhost")
            w.WriteByte(&HAA)
            ' Every failure gets the same error number, class 16 and state 1, with SQLite's
            ' message as its text, where SQL Server sets the number, class and text per error.
            WriteUShort(w, 4 + 1 + 1 + 2 + lText.Length + lServer.Length + 1 + 4)
            w.Write(BitConverter.GetBytes(208), 0, 4)
            w.Write({1, 16}, 0, 2)
            WriteUShort(w, lText.Length \ 2)
            w.Write(lText, 0, lText.Length)
            w.Write(lServer, 0, lServer.Length)
            w.Write({0, 1, 0, 0, 0}, 0, 5)
            Done(w, lDone, 2 Or lMore, 0, 0)
        End Try
    End Sub

    ' Column types from the values: whole numbers as bigint, other numbers as float, text in
    ' the form that TSql gives dates as datetime, any other text as nvarchar.
    Private Sub WriteResult(w As MemoryStream, lReader As SqliteDataReader, lRows As List(Of Object()))
        Dim lTypes(lReader.FieldCount - 1) As Byte
        w.WriteByte(&H81)
        WriteUShort(w, lReader.FieldCount)
        For c = 0 To lReader.FieldCount - 1
            ' A column whose values are all null, or any column of an empty result, is sent as
            ' nvarchar whatever it holds, where SQL Server describes a column by its declared
            ' type.
            Dim lValues = lRows.Select(Function(r) r(c)).Where(Function(v) Not IsDBNull(v)).ToList()
            If lValues.Count > 0 AndAlso lValues.All(Function(v) TypeOf v Is Long) Then
                lTypes(c) = &H26
            ElseIf lValues.Count > 0 AndAlso lValues.All(Function(v) TypeOf v Is Long OrElse TypeOf v Is Double) Then
                lTypes(c) = &H6D
            ElseIf lValues.Count > 0 AndAlso lValues.All(Function(v) TypeOf v Is String AndAlso TSql.IsIso(CStr(v))) Then
                lTypes(c) = &H6F
            Else
                lTypes(c) = &HE7
            End If
            w.Write({0, 0, 0, 0, 1, 0, lTypes(c)}, 0, 7)
            If lTypes(c) = &HE7 Then
                WriteUShort(w, 8000)
                w.Write(Collation, 0, 5)
            Else
                w.WriteByte(8)
            End If
            Dim lName = BVarChar(lReader.GetName(c))
            w.Write(lName, 0, lName.Length)
        Next
        For Each lRow In lRows
            w.WriteByte(&HD1)
            For c = 0 To lRow.Length - 1
                Dim v = lRow(c)
                If lTypes(c) = &HE7 Then
                    If IsDBNull(v) Then
                        WriteUShort(w, &HFFFF)
                    Else
                        Dim lText = Encoding.Unicode.GetBytes(Convert.ToString(v, Globalization.CultureInfo.InvariantCulture))
                        ' Text longer than 4000 characters (8000 bytes) is cut short, where SQL
                        ' Server sends the whole value.
                        If lText.Length > 8000 Then Array.Resize(lText, 8000)
                        WriteUShort(w, lText.Length)
                        w.Write(lText, 0, lText.Length)
                    End If
                ElseIf IsDBNull(v) Then
                    w.WriteByte(0)
                Else
                    w.WriteByte(8)
                    Select Case lTypes(c)
                        Case &H26 : w.Write(BitConverter.GetBytes(CLng(v)), 0, 8)
                        Case &H6D : w.Write(BitConverter.GetBytes(CDbl(v)), 0, 8)
                        Case Else
                            Dim lDate = TSql.ParseDate(CStr(v))
                            w.Write(BitConverter.GetBytes(CInt((lDate.Date - New DateTime(1900, 1, 1)).TotalDays)), 0, 4)
                            w.Write(BitConverter.GetBytes(CUInt(Math.Round(lDate.TimeOfDay.TotalMilliseconds * 0.3))), 0, 4)
                    End Select
                End If
            Next
        Next
    End Sub

    Private Sub Done(w As MemoryStream, lToken As Byte, lStatus As Integer, lCommand As Integer, lCount As Long)
        w.WriteByte(lToken)
        WriteUShort(w, lStatus)
        WriteUShort(w, lCommand)
        w.Write(BitConverter.GetBytes(lCount), 0, 8)
    End Sub

    Private Sub WriteUShort(w As MemoryStream, lValue As Integer)
        w.Write(BitConverter.GetBytes(CUShort(lValue)), 0, 2)
    End Sub

    Private Function BVarChar(lText As String) As Byte()
        Return New Byte() {CByte(lText.Length)}.Concat(Encoding.Unicode.GetBytes(lText)).ToArray()
    End Function
End Class
