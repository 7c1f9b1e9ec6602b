' Part of the SQL Server stand-in: one client connection, answering TDS 7.4 messages. Pre-login
' (no encryption), LOGIN7 (any login is taken), SQL batches and RPC calls of sp_executesql run on
' SQLite; results come back as column metadata, rows, row counts and errors. Its server process
' ID (@@SPID) is its own number for each connection.
Imports System.Globalization
Imports System.IO
Imports System.Net.Sockets
Imports System.Text
Imports System.Text.RegularExpressions
Imports Mono.Data.Sqlite

Public Class TdsSession
    Private Const PacketSize As Integer = 4096
    Private Const DoneToken As Byte = &HFD, DoneProcToken As Byte = &HFE, DoneInProcToken As Byte = &HFF
    Private Const DoneMore As Short = &H1, DoneError As Short = &H2, DoneCount As Short = &H10, DoneAttention As Short = &H20
    ' SQL_Latin1_General_CP1_CI_AS
    Private Shared ReadOnly Collation As Byte() = {&H9, &H4, &HD0, &H0, &H34}
    Private Shared ReadOnly BaseDate As New Date(1900, 1, 1)

    Private ReadOnly client As TcpClient
    Private ReadOnly stream As NetworkStream
    Private ReadOnly db As SqliteConnection
    Private ReadOnly spid As Integer
    Private ReadOnly answer As New MemoryStream()
    Private ReadOnly w As New BinaryWriter(answer, Encoding.Unicode)

    Public Sub New(ByVal client As TcpClient, ByVal connectionString As String, ByVal spid As Integer)
        Me.client = client
        Me.stream = client.GetStream()
        Me.db = New SqliteConnection(connectionString)
        Me.spid = spid
    End Sub

    ''' <summary>
    ''' Drops what SQLite lacks: the [dbo]. prefix, @@SPID (this connection's number) and TOP n.
    ''' </summary>
    Public Shared Function Rewrite(ByVal sql As String, ByVal spid As Integer) As String
        sql = Regex.Replace(sql, "\[dbo\]\.|\bdbo\.", "", RegexOptions.IgnoreCase)
        sql = Regex.Replace(sql, "@@SPID\b", spid.ToString(CultureInfo.InvariantCulture), RegexOptions.IgnoreCase)
        ' Only a statement that itself begins SELECT TOP n becomes LIMIT; TOP in a subquery, with
        ' PERCENT, or in UPDATE or DELETE reaches SQLite unchanged, though SQL Server accepts it.
        Dim top As Match = Regex.Match(sql, "^\s*SELECT\s+TOP\s*\(?\s*(\d+)\s*\)?\s+(.*?)[;\s]*$", RegexOptions.IgnoreCase Or RegexOptions.Singleline)
        If top.Success Then sql = "SELECT " & top.Groups(2).Value & " LIMIT " & top.Groups(1).Value
        Return sql
    End Function

    Public Sub Run()
        Try
            db.Open()
            Do
                Dim messageType As Byte
                Dim message As Byte() = ReadMessage(messageType)
                If message Is Nothing Then Exit Do
                Select Case messageType
                    Case &H12 : PreLogin()
                    Case &H10 : Login(message)
                    Case &H1 : Execute(Encoding.Unicode.GetString(message, AllHeadersLength(message), message.Length - AllHeadersLength(message)), New Dictionary(Of String, Object), False)
                    Case &H3 : CallProcedure(message)
                    Case &H6 : Done(DoneToken, DoneAttention, 0)
                    Case Else
                        ' Other message types, such as the transaction manager requests that
                        ' SqlClient sends for SqlTransaction, get error 50000 here, where SQL
                        ' Server carries them out.
                        SendError(50000, "TDS message type " & messageType & " is not supported by this stand-in.")
                        Done(DoneToken, DoneError, 0)
                End Select
                Send(answer.ToArray())
                answer.SetLength(0)
            Loop
        Catch ex As IOException
        Finally
            db.Dispose()
            client.Close()
        End Try
    End Sub

    ''' <summary>
    ''' Reads packets up to the one marked end-of-message; Nothing when the client has gone. The
    ''' reset flag of a pooled connection's next request needs nothing here: a session keeps no state
    ''' but its number.
    ''' </summary>
    Private Function ReadMessage(ByRef messageType As Byte) As Byte()
        Dim payload As New MemoryStream()
        Dim header(7) As Byte
        Do
            If Not ReadExactly(header) Then Return Nothing
            messageType = header(0)
            Dim body(header(2) * 256 + header(3) - 9) As Byte
            If Not ReadExactly(body) Then Return Nothing
            payload.Write(body, 0, body.Length)
        Loop Until (header(1) And 1) = 1
        Return payload.ToArray()
    End Function

    Private Function ReadExactly(ByVal buffer As Byte()) As Boolean
        Dim done As Integer = 0
        While done < buffer.Length
            Dim count As Integer = stream.Read(buffer, done, buffer.Length - done)
            If count = 0 Then Return False
            done += count
        End While
        Return True
    End Function

    ''' <summary>
    ''' Sends an answer as tabular-result packets.
    ''' </summary>
    Private Sub Send(ByVal data As Byte())
        Dim offset As Integer = 0
        Dim packetId As Byte = 1
        Do
            Dim size As Integer = Math.Min(PacketSize - 8, data.Length - offset)
            Dim last As Boolean = offset + size = data.Length
            Dim packet As Byte() = {&H4, CByte(If(last, 1, 0)), CByte((size + 8) >> 8), CByte((size + 8) And &HFF), CByte(spid >> 8), CByte(spid And &HFF), packetId, 0}
            stream.Write(packet, 0, 8)
            stream.Write(data, offset, size)
            offset += size
            packetId = CByte((packetId + 1) And &HFF)
            If last Then Exit Do
        Loop
    End Sub

    Private Shared Function AllHeadersLength(ByVal message As Byte()) As Integer
        Return BitConverter.ToInt32(message, 0)
    End Function

    Private Sub PreLogin()
        ' Options VERSION, ENCRYPTION (2: not supported), INSTOPT, THREADID, MARS, then their data.
        Dim options As Byte() = {0, 0, 26, 0, 6, 1, 0, 32, 0, 1, 2, 0, 33, 0, 1, 3, 0, 34, 0, 0, 4, 0, 34, 0, 1, &HFF,
                                 16, 0, 0, 0, 0, 0, 2, 0, 0}
        w.Write(options)
    End Sub

    Private Sub Login(ByVal message As Byte())
        ' The database named in LOGIN7 is only echoed back; every connection uses the one SQLite
        ' file, whereas SQL Server switches to that database.
        Dim database As String = Encoding.Unicode.GetString(message, BitConverter.ToUInt16(message, 68), BitConverter.ToUInt16(message, 70) * 2)
        If database = "" Then database = "master"
        EnvChange(1, Encoding.Unicode.GetBytes(database), Encoding.Unicode.GetBytes("master"), True)
        EnvChange(7, Collation, {}, False)
        Token(&HAD, Sub(t)
                        t.Write(CByte(1))
                        t.Write(New Byte() {&H74, 0, 0, &H4})
                        BVarChar(t, "SQL Server stand-in")
                        t.Write(New Byte() {16, 0, 0, 0})
                    End Sub)
        ' The size reported here is always 4096 as both new and old value, whatever size LOGIN7
        ' asked for, while SQL Server answers with the size the client requested.
        Dim size As Byte() = Encoding.Unicode.GetBytes(PacketSize.ToString(CultureInfo.InvariantCulture))
        EnvChange(4, size, size, True)
        Done(DoneToken, 0, 0)
    End Sub

    ''' <summary>
    ''' Runs sp_executesql: @stmt, @params, then the parameters that @params declares. One that is
    ''' missing, or sent as "default" (as SqlClient sends a parameter whose Value is Nothing), is
    ''' refused with error 8178, as SQL Server does.
    ''' </summary>
    Private Sub CallProcedure(ByVal message As Byte())
        Dim pos As Integer = AllHeadersLength(message)
        Dim nameLength As Integer = BitConverter.ToUInt16(message, pos)
        Dim procedure As String
        If nameLength = &HFFFF Then
            procedure = If(BitConverter.ToUInt16(message, pos + 2) = 10, "sp_executesql", "#" & BitConverter.ToUInt16(message, pos + 2))
            pos += 6
        Else
            procedure = Encoding.Unicode.GetString(message, pos + 2, nameLength * 2)
            pos += 4 + nameLength * 2
        End If

        Dim values As New List(Of Object)
        Dim supplied As New Dictionary(Of String, Object)(StringComparer.OrdinalIgnoreCase)
        Try
            If Not procedure.EndsWith("sp_executesql", StringComparison.OrdinalIgnoreCase) Then
                Throw New NotSupportedException("Procedure " & procedure & " is not supported by this stand-in.")
            End If
            While pos < message.Length
                Dim name As String = Encoding.Unicode.GetString(message, pos + 1, message(pos) * 2)
                pos += 1 + message(pos) * 2
                Dim status As Byte = message(pos)
                pos += 1
                Dim value As Object = ReadValue(message, pos)
                If name = "" OrElse values.Count < 2 Then
                    values.Add(value)
                ElseIf (status And 2) = 0 Then
                    supplied(name) = value
                End If
            End While
        Catch ex As Exception
            SendError(50000, ex.Message)
            Done(DoneProcToken, DoneError, 0)
            Return
        End Try

        Dim statement As String = CStr(values(0))
        Dim declared As String = If(values.Count > 1, CStr(values(1)), "")
        For Each parameter As Match In Regex.Matches(declared, "@\w+")
            If Not supplied.ContainsKey(parameter.Value) Then
                SendError(8178, "The parameterized query '(" & declared & ")" & statement & "' expects the parameter '" & parameter.Value & "', which was not supplied.")
                Done(DoneProcToken, DoneError, 0)
                Return
            End If
        Next
        Execute(statement, supplied, True)
    End Sub

    ''' <summary>
    ''' Reads one RPC parameter's TYPE_INFO and value; Nothing for NULL.
    ''' </summary>
    Private Shared Function ReadValue(ByVal m As Byte(), ByRef pos As Integer) As Object
        Dim type As Byte = m(pos)
        pos += 1
        Select Case type
            Case &HE7, &HEF, &HA7, &HAF ' NVARCHAR, NCHAR, VARCHAR, CHAR
                Dim maxLength As Integer = BitConverter.ToUInt16(m, pos)
                pos += 7
                Dim data As Byte()
                If maxLength = &HFFFF Then
                    data = ReadPartLengthPrefixed(m, pos)
                Else
                    Dim length As Integer = BitConverter.ToUInt16(m, pos)
                    pos += 2
                    If length = &HFFFF Then Return Nothing
                    data = m.Skip(pos).Take(length).ToArray()
                    pos += length
                End If
                If data Is Nothing Then Return Nothing
                Return If(type = &HE7 OrElse type = &HEF, Encoding.Unicode.GetString(data), Encoding.GetEncoding(1252).GetString(data))
            Case &H26, &H68, &H6D, &H6F ' INTN, BITN, FLTN, DATETIMN
                Dim length As Integer = m(pos + 1)
                pos += 2 + length
                If length = 0 Then Return Nothing
                Dim at As Integer = pos - length
                Select Case type * 100 + length
                    Case &H26 * 100 + 1 : Return CInt(m(at))
                    Case &H26 * 100 + 2 : Return CInt(BitConverter.ToInt16(m, at))
                    Case &H26 * 100 + 4 : Return BitConverter.ToInt32(m, at)
                    Case &H26 * 100 + 8 : Return BitConverter.ToInt64(m, at)
                    Case &H68 * 100 + 1 : Return m(at) <> 0
                    Case &H6D * 100 + 4 : Return CDbl(BitConverter.ToSingle(m, at))
                    Case &H6D * 100 + 8 : Return BitConverter.ToDouble(m, at)
                    Case &H6F * 100 + 4 : Return BaseDate.AddDays(BitConverter.ToUInt16(m, at)).AddMinutes(BitConverter.ToUInt16(m, at + 2))
                    Case Else : Return BaseDate.AddDays(BitConverter.ToInt32(m, at)).AddMilliseconds(Math.Round(BitConverter.ToUInt32(m, at + 4) / 0.3))
                End Select
            Case &H6A, &H6C ' DECIMALN, NUMERICN
                Dim scale As Byte = m(pos + 2)
                Dim length As Integer = m(pos + 3)
                pos += 4 + length
                If length = 0 Then Return Nothing
                Dim magnitude(15) As Byte
                Array.Copy(m, pos - length + 1, magnitude, 0, length - 1)
                Return New Decimal(BitConverter.ToInt32(magnitude, 0), BitConverter.ToInt32(magnitude, 4), BitConverter.ToInt32(magnitude, 8), m(pos - length) = 0, scale)
            Case Else
                ' Parameter types not listed above, such as UNIQUEIDENTIFIER, VARBINARY, DATE or
                ' DATETIME2, fail the whole call with error 50000 in this stub, while SQL Server
                ' accepts them.
                Throw New NotSupportedException("TDS type 0x" & type.ToString("X2") & " is not supported by this stand-in.")
        End Select
    End Function

    Private Shared Function ReadPartLengthPrefixed(ByVal m As Byte(), ByRef pos As Integer) As Byte()
        Dim total As Long = BitConverter.ToInt64(m, pos)
        pos += 8
        If total = -1 Then Return Nothing
        Dim data As New MemoryStream()
        Do
            Dim chunk As Integer = BitConverter.ToInt32(m, pos)
            pos += 4
            If chunk = 0 Then Return data.ToArray()
            data.Write(m, pos, chunk)
            pos += chunk
        Loop
    End Function

    ''' <summary>
    ''' Runs a batch or sp_executesql's statement on SQLite and sends its results: column metadata
    ''' and rows for each result set, then the count of changed rows, or an error.
    ''' </summary>
    Private Sub Execute(ByVal sql As String, ByVal parameters As Dictionary(Of String, Object), ByVal inProcedure As Boolean)
        Try
            Using command As New SqliteCommand(Rewrite(sql, spid), db)
                For Each parameter As KeyValuePair(Of String, Object) In parameters
                    command.Parameters.AddWithValue(parameter.Key, If(parameter.Value, DBNull.Value))
                Next
                Using reader As SqliteDataReader = command.ExecuteReader()
                    Do
                        If reader.FieldCount > 0 Then SendResultSet(reader, inProcedure)
                    Loop While reader.NextResult()
                    Dim changed As Integer = reader.RecordsAffected
                    Done(If(inProcedure, DoneInProcToken, DoneToken), If(changed >= 0, DoneCount, 0S), Math.Max(changed, 0))
                End Using
            End Using
        Catch ex As Exception
            ' Every failure is reported as error 50000, state 1, severity 16, with SQLite's
            ' message, not with the number SQL Server would give.
            SendError(50000, ex.Message)
            Done(If(inProcedure, DoneProcToken, DoneToken), DoneError, 0)
            Return
        End Try
        If inProcedure Then
            w.Write(CByte(&H79))
            w.Write(0)
            Done(DoneProcToken, 0, 0)
        End If
    End Sub

    Private Enum Kind
        Text
        Int
        Number
        DateTime
    End Enum

    Private Sub SendResultSet(ByVal reader As SqliteDataReader, ByVal inProcedure As Boolean)
        Dim kinds(reader.FieldCount - 1) As Kind
        Dim scales(reader.FieldCount - 1) As Integer
        w.Write(CByte(&H81))
        w.Write(CShort(reader.FieldCount))
        For i As Integer = 0 To reader.FieldCount - 1
            Dim declared As Match = Regex.Match(reader.GetDataTypeName(i).ToUpperInvariant(), "^(\w*)\s*(?:\(\s*(\d+|MAX)\s*(?:,\s*(\d+))?\s*\))?")
            Dim typeName As String = declared.Groups(1).Value
            w.Write(0)
            w.Write(CShort(1)) ' nullable
            ' Types are judged from SQLite's declared type name: any name containing INT is sent
            ' as an 8-byte INTN, so an int column reaches the client as Int64, where SQL Server
            ' sends int in 4 bytes.
            If typeName.Contains("INT") Then
                kinds(i) = Kind.Int
                w.Write(New Byte() {&H26, 8})
            ElseIf typeName = "DECIMAL" OrElse typeName = "NUMERIC" OrElse typeName = "MONEY" Then
                kinds(i) = Kind.Number
                scales(i) = If(declared.Groups(3).Success, CInt(declared.Groups(3).Value), If(typeName = "MONEY", 4, 0))
                w.Write(New Byte() {&H6A, 17, CByte(If(declared.Groups(2).Success, CInt(declared.Groups(2).Value), 18)), CByte(scales(i))})
            ElseIf typeName.Contains("DATE") Then
                kinds(i) = Kind.DateTime
                w.Write(New Byte() {&H6F, 8})
            Else
                kinds(i) = Kind.Text
                ' Text is always NVARCHAR declared at most 4000 characters; a MAX, unsized or
                ' wider column is announced as NVARCHAR(4000), not as NVARCHAR(MAX) in the PLP
                ' form SQL Server uses.
                Dim length As Integer = If(declared.Groups(2).Success AndAlso declared.Groups(2).Value <> "MAX", CInt(declared.Groups(2).Value), 4000)
                w.Write(CByte(&HE7))
                w.Write(CUShort(Math.Min(length, 4000) * 2))
                w.Write(Collation)
            End If
            BVarChar(w, reader.GetName(i))
        Next

        Dim rows As Long = 0
        While reader.Read()
            w.Write(CByte(&HD1))
            For i As Integer = 0 To reader.FieldCount - 1
                Dim value As Object = reader.GetValue(i)
                Dim missing As Boolean = value Is DBNull.Value
                Select Case kinds(i)
                    Case Kind.Int
                        w.Write(CByte(If(missing, 0, 8)))
                        If Not missing Then w.Write(Convert.ToInt64(value, CultureInfo.InvariantCulture))
                    Case Kind.Number
                        w.Write(CByte(If(missing, 0, 17)))
                        If Not missing Then
                            Dim amount As Decimal = Convert.ToDecimal(value, CultureInfo.InvariantCulture)
                            ' Rounding to the column's scale is half to even: -12.345 at scale 2
                            ' becomes 12.34, sent as sign byte 0 and magnitude 1234, where SQL
                            ' Server rounds half away from zero to -12.35.
                            Dim bits As Integer() = Decimal.GetBits(Decimal.Truncate(Decimal.Round(Math.Abs(amount), scales(i)) * CDec(10 ^ scales(i))))
                            w.Write(CByte(If(amount < 0, 0, 1)))
                            w.Write(bits(0)) : w.Write(bits(1)) : w.Write(bits(2)) : w.Write(0)
                        End If
                    Case Kind.DateTime
                        w.Write(CByte(If(missing, 0, 8)))
                        If Not missing Then
                            Dim moment As Date = If(TypeOf value Is Date, CDate(value), Date.Parse(CStr(value), CultureInfo.InvariantCulture))
                            w.Write((moment.Date - BaseDate).Days)
                            w.Write(CUInt(Math.Round(moment.TimeOfDay.TotalMilliseconds * 0.3)))
                        End If
                    Case Else
                        If missing Then
                            w.Write(CUShort(&HFFFF))
                        Else
                            Dim text As Byte() = Encoding.Unicode.GetBytes(Convert.ToString(value, CultureInfo.InvariantCulture))
                            w.Write(CUShort(text.Length))
                            w.Write(text)
                        End If
                End Select
            Next
            rows += 1
        End While
        Done(If(inProcedure, DoneInProcToken, DoneToken), DoneMore Or DoneCount, rows)
    End Sub

    Private Sub Token(ByVal type As Byte, ByVal body As Action(Of BinaryWriter))
        Using content As New MemoryStream(), t As New BinaryWriter(content, Encoding.Unicode)
            body(t)
            t.Flush()
            w.Write(type)
            w.Write(CUShort(content.Length))
            w.Write(content.ToArray())
        End Using
    End Sub

    Private Sub EnvChange(ByVal type As Byte, ByVal newValue As Byte(), ByVal oldValue As Byte(), ByVal inCharacters As Boolean)
        Dim divisor As Integer = If(inCharacters, 2, 1)
        Token(&HE3, Sub(t)
                        t.Write(type)
                        t.Write(CByte(newValue.Length \ divisor))
                        t.Write(newValue)
                        t.Write(CByte(oldValue.Length \ divisor))
                        t.Write(oldValue)
                    End Sub)
    End Sub

    Private Sub SendError(ByVal number As Integer, ByVal message As String)
        Token(&HAA, Sub(t)
                        t.Write(number)
                        t.Write(CByte(1))
                        t.Write(CByte(16))
                        t.Write(CUShort(message.Length))
                        t.Write(Encoding.Unicode.GetBytes(message))
                        BVarChar(t, "SQL Server stand-in")
                        BVarChar(t, "")
                        t.Write(1)
                    End Sub)
    End Sub

    Private Sub Done(ByVal type As Byte, ByVal status As Short, ByVal count As Long)
        w.Write(type)
        w.Write(status)
        w.Write(CShort(0))
        w.Write(count)
    End Sub

    Private Shared Sub BVarChar(ByVal t As BinaryWriter, ByVal text As String)
        t.Write(CByte(text.Length))
        t.Write(Encoding.Unicode.GetBytes(text))
    End Sub
End Class
