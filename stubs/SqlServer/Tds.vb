' TDS encoding for the SQL Server stand-in (see Program.vb): the tokens it writes back to
' System.Data.SqlClient and the decoding of the requests it receives (SQL batch, sp_executesql).

' A growing reply: little-endian values and TDS tokens.
Class TdsWriter
    ' LCID 0x0409, SQL_Latin1_General_CP1_CI_AS (sort id 52, code page 1252)
    Public Shared ReadOnly Collation As Byte() = {&H9, &H4, &HD0, &H0, &H34}
    Public Const DateFormat As String = "yyyy-MM-dd HH:mm:ss.fff"
    Private Shared ReadOnly Epoch As New DateTime(1900, 1, 1)
    Private ReadOnly buffer As New MemoryStream()

    Function ToArray() As Byte()
        Return buffer.ToArray()
    End Function

    Sub PutBytes(ParamArray values As Byte())
        buffer.Write(values, 0, values.Length)
    End Sub

    Sub PutShort(value As Integer)
        PutBytes(value And &HFF, (value >> 8) And &HFF)
    End Sub

    Sub PutInt(value As Integer)
        PutBytes(BitConverter.GetBytes(value))
    End Sub

    Sub PutLong(value As Long)
        PutBytes(BitConverter.GetBytes(value))
    End Sub

    Sub PutBVarChar(text As String)
        PutBytes(text.Length)
        PutBytes(Encoding.Unicode.GetBytes(text))
    End Sub

    Sub PutUsVarChar(text As String)
        PutShort(text.Length)
        PutBytes(Encoding.Unicode.GetBytes(text))
    End Sub

    ' A token with a 2-byte length, its body written beforehand.
    Sub PutToken(token As Byte, body As TdsWriter)
        Dim data = body.ToArray()
        PutBytes(token)
        PutShort(data.Length)
        PutBytes(data)
    End Sub

    ' DONE (0xFD), DONEPROC (0xFE) or DONEINPROC (0xFF); status 0x01 more, 0x02 error, 0x10 count;
    ' command 0xC1 marks a SELECT, whose count the client does not add to the rows affected.
    Sub PutDone(token As Byte, status As Integer, count As Long, Optional command As Integer = 0)
        PutBytes(token)
        PutShort(status)
        PutShort(command)
        PutLong(count)
    End Sub

    Sub PutError(message As String)
        Dim body As New TdsWriter()
        body.PutInt(50000)
        body.PutBytes(1, 16) ' state, class
        body.PutUsVarChar(message)
        body.PutBVarChar("SqlServerStandIn")
        body.PutBVarChar("")
        body.PutInt(1)
        PutToken(&HAA, body)
    End Sub

    ' Per fixed-size kind: nullable type, NOT NULL type (no length byte), size.
    Private Shared ReadOnly FixedTypes As New Dictionary(Of String, Byte()) From {
        {"int", New Byte() {&H26, &H38, 4}}, {"bigint", New Byte() {&H26, &H7F, 8}},
        {"smallint", New Byte() {&H26, &H34, 2}}, {"tinyint", New Byte() {&H26, &H30, 1}},
        {"bit", New Byte() {&H68, &H32, 1}}, {"float", New Byte() {&H6D, &H3E, 8}},
        {"datetime", New Byte() {&H6F, &H3D, 8}}}

    Sub PutColumns(columns As List(Of ResultColumn))
        PutBytes(&H81)
        PutShort(columns.Count)
        For Each column In columns
            PutInt(0) ' user type
            PutShort(If(column.NotNull, &H8, &H9)) ' updatable, nullable
            Dim fixed As Byte() = Nothing
            If FixedTypes.TryGetValue(column.Kind, fixed) Then
                If column.NotNull Then PutBytes(fixed(1)) Else PutBytes(fixed(0), fixed(2))
            ElseIf column.Kind = "decimal" Then
                PutBytes(&H6A, 17, column.Precision, column.Scale)
            ElseIf column.Kind = "string" Then
                ' Every string column is described as nvarchar of 8000 bytes (4000 characters)
                ' with this one collation, whatever the column's declared type or length.
                PutBytes(&HE7)
                PutShort(8000)
                PutBytes(Collation)
            Else ' binary, as image
                ' Binary columns are described as the image type whatever their declared type, so
                ' the client sees image rather than varbinary or binary.
                PutBytes(&H22)
                PutInt(&H7FFFFFFF)
                If column.Table = "" Then
                    PutBytes(0)
                Else
                    PutBytes(1)
                    PutUsVarChar(column.Table)
                End If
            End If
            PutBVarChar(column.Name)
        Next
    End Sub

    ' TABNAME and COLINFO: base tables, base columns and key columns, for browse mode.
    Sub PutBrowseInfo(columns As List(Of ResultColumn))
        Dim tables As New List(Of String)
        For Each column In columns
            If column.Table <> "" AndAlso Not tables.Contains(column.Table, StringComparer.OrdinalIgnoreCase) Then tables.Add(column.Table)
        Next
        Dim names As New TdsWriter()
        For Each table In tables
            names.PutBytes(1)
            names.PutUsVarChar(table)
        Next
        PutToken(&HA4, names)
        Dim info As New TdsWriter()
        For i = 0 To columns.Count - 1
            Dim column = columns(i)
            Dim tableNumber = tables.FindIndex(Function(t) String.Equals(t, column.Table, StringComparison.OrdinalIgnoreCase)) + 1
            Dim status = If(tableNumber = 0, &H4, 0) Or If(column.IsKey, &H8, 0)
            Dim renamed = tableNumber > 0 AndAlso Not String.Equals(column.BaseName, column.Name, StringComparison.OrdinalIgnoreCase)
            info.PutBytes(i + 1, tableNumber, status Or If(renamed, &H20, 0))
            If renamed Then info.PutBVarChar(column.BaseName)
        Next
        PutToken(&HA5, info)
    End Sub

    Sub PutRow(columns As List(Of ResultColumn), values As Object())
        PutBytes(&HD1)
        For i = 0 To columns.Count - 1
            Dim value = values(i)
            Dim isNull = value Is Nothing OrElse TypeOf value Is DBNull
            Select Case columns(i).Kind
                Case "int", "bigint", "smallint", "tinyint", "bit", "float", "datetime"
                    Dim data = FixedValue(columns(i).Kind, value)
                    If columns(i).NotNull Then
                        PutBytes(If(data, New Byte(FixedTypes(columns(i).Kind)(2) - 1) {}))
                    ElseIf data Is Nothing Then
                        PutBytes(0)
                    Else
                        PutBytes(data.Length)
                        PutBytes(data)
                    End If
                Case "decimal"
                    If isNull Then
                        PutBytes(0)
                    Else
                        Dim number = Convert.ToDecimal(value, CultureInfo.InvariantCulture)
                        ' Decimal.Round rounds half to even, so at scale 2 a value of 2.345 is
                        ' sent as 2.34, whereas SQL Server rounds half away from zero and gives
                        ' 2.35.
                        Dim scaled = Decimal.Truncate(Decimal.Round(number, columns(i).Scale) * CDec(10 ^ columns(i).Scale))
                        Dim bits = Decimal.GetBits(Math.Abs(scaled))
                        PutBytes(17, If(scaled < 0, 0, 1))
                        PutInt(bits(0)) : PutInt(bits(1)) : PutInt(bits(2)) : PutInt(0)
                    End If
                Case "string"
                    If isNull Then
                        PutShort(&HFFFF)
                    Else
                        Dim text = If(TypeOf value Is Byte(), Encoding.UTF8.GetString(DirectCast(value, Byte())), Convert.ToString(value, CultureInfo.InvariantCulture))
                        Dim bytes = Encoding.Unicode.GetBytes(text)
                        PutShort(bytes.Length)
                        PutBytes(bytes)
                    End If
                Case "binary"
                    If isNull Then
                        PutBytes(0)
                    Else
                        Dim data As Byte() = If(TypeOf value Is Byte(), value, Encoding.UTF8.GetBytes(Convert.ToString(value, CultureInfo.InvariantCulture)))
                        PutBytes(16)
                        PutBytes(New Byte(15) {}) ' text pointer
                        PutBytes(New Byte(7) {}) ' timestamp
                        PutInt(data.Length)
                        PutBytes(data)
                    End If
            End Select
        Next
    End Sub

    ' The bytes of a fixed-size value; Nothing for NULL (or a text that is no date).
    Private Shared Function FixedValue(kind As String, value As Object) As Byte()
        If value Is Nothing OrElse TypeOf value Is DBNull Then Return Nothing
        Select Case kind
            Case "int" : Return BitConverter.GetBytes(CInt(value))
            Case "bigint" : Return BitConverter.GetBytes(CLng(value))
            Case "smallint" : Return BitConverter.GetBytes(CShort(value))
            Case "tinyint" : Return New Byte() {CByte(value)}
            Case "bit" : Return New Byte() {If(CBool(value), 1, 0)}
            Case "float" : Return BitConverter.GetBytes(CDbl(value))
        End Select
        Dim moment As DateTime
        If Not DateTime.TryParse(Convert.ToString(value, CultureInfo.InvariantCulture), CultureInfo.InvariantCulture, DateTimeStyles.None, moment) Then Return Nothing
        Dim days = (moment.Date - Epoch).Days
        Dim ticks = CInt(Math.Round(moment.TimeOfDay.TotalMilliseconds * 0.3))
        If ticks >= 25920000 Then days += 1 : ticks = 0
        Return BitConverter.GetBytes(days).Concat(BitConverter.GetBytes(ticks)).ToArray()
    End Function

    Shared Function FromTdsDate(days As Integer, ticks As Integer) As DateTime
        Return Epoch.AddDays(days).AddMilliseconds(Math.Round(ticks / 0.3))
    End Function
End Class

' A column of a result set as the client will see it.
Class ResultColumn
    Public Name As String
    Public Kind As String ' int, bigint, smallint, tinyint, bit, float, datetime, decimal, string, binary
    Public Precision As Integer = 18
    Public Scale As Integer
    Public Table As String = ""
    Public BaseName As String = ""
    Public IsKey As Boolean
    Public NotNull As Boolean
End Class

' A request decoded: the statement text and, for sp_executesql, the named parameter values,
' already in the form SQLite gets them (datetime as text).
Class Request
    Public Text As String
    Public ReadOnly Parameters As New Dictionary(Of String, Object)(StringComparer.OrdinalIgnoreCase)
    Private ReadOnly data As Byte()
    Private pos As Integer

    Sub New(kind As Byte, data As Byte())
        Me.data = data
        pos = BitConverter.ToInt32(data, 0) ' skip ALL_HEADERS
        If kind = 1 Then
            Text = Encoding.Unicode.GetString(data, pos, data.Length - pos)
            Return
        End If
        ' Only RPC requests that name the procedure by id 10 (sp_executesql) are accepted; calls
        ' by procedure name or to other procedures, which SQL Server runs, are rejected.
        If UShortAt(pos) <> &HFFFF OrElse UShortAt(pos + 2) <> 10 Then
            Throw New NotSupportedException("Only sp_executesql is supported.")
        End If
        pos += 6 ' proc id switch, proc id, option flags
        While pos < data.Length
            Dim nameLength = data(pos)
            Dim name = Encoding.Unicode.GetString(data, pos + 1, nameLength * 2)
            pos += 1 + nameLength * 2 + 1 ' name, status flags
            Dim value = ReadValue()
            If Text Is Nothing Then
                Text = value
            ElseIf name <> "" Then
                Parameters(name) = value
            End If
        End While
    End Sub

    Private Function UShortAt(offset As Integer) As Integer
        Return BitConverter.ToUInt16(data, offset)
    End Function

    Private Function Take(count As Integer) As Byte()
        Dim part(count - 1) As Byte
        Array.Copy(data, pos, part, 0, count)
        pos += count
        Return part
    End Function

    ' TYPE_INFO and value of one parameter.
    Private Function ReadValue() As Object
        Dim type = data(pos)
        pos += 1
        Select Case type
            Case &H26, &H68, &H6D, &H6F ' INTN, BITN, FLTN, DATETIMN
                Dim size = data(pos + 1)
                pos += 2
                If size = 0 Then Return DBNull.Value
                Dim bytes = Take(size)
                Select Case type
                    Case &H68
                        Return bytes(0) <> 0
                    Case &H6D
                        Return If(size = 4, CDbl(BitConverter.ToSingle(bytes, 0)), BitConverter.ToDouble(bytes, 0))
                    Case &H6F
                        Dim moment = If(size = 4, New DateTime(1900, 1, 1).AddDays(BitConverter.ToUInt16(bytes, 0)).AddMinutes(BitConverter.ToUInt16(bytes, 2)),
                                        TdsWriter.FromTdsDate(BitConverter.ToInt32(bytes, 0), BitConverter.ToInt32(bytes, 4)))
                        Return moment.ToString(TdsWriter.DateFormat, CultureInfo.InvariantCulture)
                    Case Else
                        Select Case size
                            Case 1 : Return bytes(0)
                            Case 2 : Return BitConverter.ToInt16(bytes, 0)
                            Case 4 : Return BitConverter.ToInt32(bytes, 0)
                            Case Else : Return BitConverter.ToInt64(bytes, 0)
                        End Select
                End Select
            Case &H6A, &H6C ' DECIMALN, NUMERICN
                Dim scale = data(pos + 2)
                Dim size = data(pos + 3)
                pos += 4
                If size = 0 Then Return DBNull.Value
                Dim bytes = Take(size)
                Dim magnitude(15) As Byte
                Array.Copy(bytes, 1, magnitude, 0, size - 1)
                Return New Decimal(BitConverter.ToInt32(magnitude, 0), BitConverter.ToInt32(magnitude, 4), BitConverter.ToInt32(magnitude, 8), bytes(0) = 0, scale)
            Case &HE7, &HEF, &HA7, &HAF, &HA5, &HAD ' NVARCHAR, NCHAR, VARCHAR, CHAR, VARBINARY, BINARY
                Dim maxLength = UShortAt(pos)
                pos += If(type = &HA5 OrElse type = &HAD, 2, 7)
                Dim bytes As Byte()
                If maxLength = &HFFFF Then
                    bytes = ReadPlp()
                Else
                    Dim size = UShortAt(pos)
                    pos += 2
                    bytes = If(size = &HFFFF, Nothing, Take(size))
                End If
                If bytes Is Nothing Then Return DBNull.Value
                Select Case type
                    Case &HE7, &HEF : Return Encoding.Unicode.GetString(bytes)
                    Case &HA7, &HAF : Return Encoding.GetEncoding(1252).GetString(bytes)
                    Case Else : Return bytes
                End Select
            Case &H22 ' IMAGE: max length, length, data
                Dim size = BitConverter.ToInt32(data, pos + 4)
                pos += 8
                If size = -1 Then Return DBNull.Value
                Return Take(size)
            Case Else
                ' Parameter types that SQL Server accepts but this switch omits, such as
                ' uniqueidentifier (0x24) or datetime2 (0x2A), end up here and fail the whole
                ' request.
                Throw New NotSupportedException("Parameter type 0x" & type.ToString("X2") & " is not supported.")
        End Select
    End Function

    ' A partially length-prefixed value: total length, then chunks up to a zero-length one.
    Private Function ReadPlp() As Byte()
        Dim total = BitConverter.ToUInt64(data, pos)
        pos += 8
        If total = &HFFFFFFFFFFFFFFFFUL Then Return Nothing
        Dim result As New MemoryStream()
        Do
            Dim chunk = BitConverter.ToInt32(data, pos)
            pos += 4
            If chunk = 0 Then Exit Do
            result.Write(data, pos, chunk)
            pos += chunk
        Loop
        Return result.ToArray()
    End Function
End Class
