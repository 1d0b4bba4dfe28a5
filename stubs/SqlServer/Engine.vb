' Execution for the SQL Server stand-in (see Program.vb): runs each request's statements on one
' SQLite connection, one request at a time, and writes the TDS reply tokens.
Class Engine
    Private ReadOnly connection As SqliteConnection
    Private ReadOnly gate As New Object()

    Sub New(databaseFile As String, scripts As String())
        Dim isNew = Not File.Exists(databaseFile)
        connection = New SqliteConnection(New SqliteConnectionStringBuilder With {.DataSource = databaseFile}.ToString())
        connection.Open()
        ' dbo.offsetdate(n): the server's own function, now plus n hours
        connection.CreateFunction(Of Double, String)("offsetdate", Function(hours) DateTime.Now.AddHours(hours).ToString(TdsWriter.DateFormat, CultureInfo.InvariantCulture))
        If Not isNew Then Return
        Try
            For Each script In scripts
                Using command = connection.CreateCommand()
                    command.CommandText = File.ReadAllText(script)
                    command.ExecuteNonQuery()
                End Using
            Next
        Catch
            connection.Close()
            SqliteConnection.ClearAllPools()
            File.Delete(databaseFile) ' not left half made
            Throw
        End Try
    End Sub

    ' Runs a SQL batch (kind 1) or an sp_executesql call (kind 3). A failing statement ends the
    ' request with an ERROR token; what ran before it stays done.
    Sub Execute(kind As Byte, message As Byte(), reply As TdsWriter)
        Dim doneToken As Byte = If(kind = 3, &HFE, &HFD)
        ' All sessions share this one SQLite connection, and the lock runs their requests one at a
        ' time, unlike SQL Server, which runs the requests of different sessions concurrently.
        SyncLock gate
            Try
                Dim request As New Request(kind, message)
                Dim batch As New Batch(connection, request.Parameters, reply, If(kind = 3, &HFF, &HFD))
                For Each statement In SqlParser.Parse(request.Text)
                    batch.Execute(statement)
                Next
                reply.PutDone(doneToken, 0, 0)
            Catch ex As Exception
                reply.PutError(ex.Message)
                reply.PutDone(doneToken, 2, 0)
            End Try
        End SyncLock
    End Sub
End Class

' The state of one request: its variables (parameters included) and whether browse mode
' (SET NO_BROWSETABLE ON) is on.
Class Batch
    Private ReadOnly connection As SqliteConnection
    Private ReadOnly variables As Dictionary(Of String, Object)
    Private ReadOnly reply As TdsWriter
    Private ReadOnly doneToken As Byte
    Private browse As Boolean

    Sub New(connection As SqliteConnection, parameters As Dictionary(Of String, Object), reply As TdsWriter, doneToken As Byte)
        Me.connection = connection
        variables = New Dictionary(Of String, Object)(parameters, StringComparer.OrdinalIgnoreCase)
        Me.reply = reply
        Me.doneToken = doneToken
    End Sub

    Sub Execute(statement As Statement)
        Select Case statement.Kind
            Case "block"
                For Each inner In statement.Body
                    Execute(inner)
                Next
            Case "if"
                Dim sql = "select case when " & SqlParser.ToSql(statement.Tokens) & " then 1 else 0 end"
                Using command = CreateCommand(sql, statement.Tokens)
                    If CLng(command.ExecuteScalar()) = 1 Then
                        Execute(statement.ThenPart)
                    ElseIf statement.ElsePart IsNot Nothing Then
                        Execute(statement.ElsePart)
                    End If
                End Using
            Case "declare"
                For Each t In statement.Tokens.Where(Function(x) x.Kind = "v"c)
                    variables(t.Text) = DBNull.Value
                Next
            Case "assign"
                Assign(statement.Tokens)
            Case "option"
                Dim words = statement.Tokens
                For k = 1 To words.Count - 2
                    ' Any other SET option is accepted and ignored in this stub, unlike SQL
                    ' Server, which applies it; after SET NOCOUNT ON, for one, each DONE here
                    ' still carries its row count.
                    If words(k).Lower = "no_browsetable" Then browse = words(k + 1).Lower = "on"
                Next
            Case Else
                Run(statement.Tokens)
        End Select
    End Sub

    ' SELECT @a = x, @b = y [FROM ...] or SET @a = x: the first row's values, if there is a row.
    Private Sub Assign(tokens As List(Of Token))
        Dim names As New List(Of String)
        Dim expressions As New List(Of String)
        Dim i = 1
        Do
            names.Add(tokens(i).Text)
            i += 2
            Dim start = i
            Dim depth = 0
            While i < tokens.Count
                Dim t = tokens(i)
                If t.Text = "(" Then depth += 1
                If t.Text = ")" Then depth -= 1
                If depth = 0 AndAlso (t.Text = "," OrElse t.Lower = "from") Then Exit While
                i += 1
            End While
            expressions.Add(SqlParser.ToSql(tokens, start, i))
            If i >= tokens.Count OrElse tokens(i).Text <> "," Then Exit Do
            i += 1
        Loop
        Dim sql = "select " & String.Join(", ", expressions) & " " & SqlParser.ToSql(tokens, i)
        Using command = CreateCommand(sql, tokens), reader = command.ExecuteReader()
            If reader.Read() Then
                For k = 0 To names.Count - 1
                    variables(names(k)) = reader.GetValue(k)
                Next
            End If
        End Using
    End Sub

    ' A statement for SQLite; a query sends its result set, every statement its DONE.
    Private Sub Run(tokens As List(Of Token))
        Dim result As New TdsWriter()
        Dim count As Long = 0
        Dim status = &H1
        Dim current = 0 ' the DONE's current command: 0xC1 for a SELECT
        Using command = CreateCommand(SqlParser.ToSql(tokens), tokens), reader = command.ExecuteReader()
            If reader.FieldCount > 0 Then
                count = WriteResult(reader, result)
                status = status Or &H10
                current = &HC1
            ElseIf {"insert", "update", "delete"}.Contains(tokens(0).Lower) Then
                count = reader.RecordsAffected
                status = status Or &H10
            End If
        End Using
        reply.PutBytes(result.ToArray())
        reply.PutDone(doneToken, status, count, current)
    End Sub

    Private Function CreateCommand(sql As String, tokens As List(Of Token)) As SqliteCommand
        Dim command = connection.CreateCommand()
        command.CommandText = sql
        For Each t In tokens
            If t.Kind = "v"c AndAlso Not command.Parameters.Contains(t.Text) Then
                Dim value As Object = Nothing
                If Not variables.TryGetValue(t.Text, value) Then Throw New InvalidOperationException("Must declare the scalar variable """ & t.Text & """.")
                command.Parameters.AddWithValue(t.Text, If(value, DBNull.Value))
            End If
        Next
        Return command
    End Function

    ' COLMETADATA, in browse mode TABNAME and COLINFO, then the rows; returns the row count.
    Private Function WriteResult(reader As SqliteDataReader, result As TdsWriter) As Integer
        Dim schema = reader.GetSchemaTable()
        Dim columns As New List(Of ResultColumn)
        For i = 0 To reader.FieldCount - 1
            Dim info = schema.Rows(i)
            columns.Add(New ResultColumn With {
                .Name = reader.GetName(i),
                .Table = If(TryCast(info("BaseTableName"), String), ""),
                .BaseName = If(TryCast(info("BaseColumnName"), String), ""),
                .IsKey = True.Equals(info("IsKey")),
                .NotNull = True.Equals(info("IsKey")) OrElse False.Equals(info("AllowDBNull"))})
        Next
        Dim rows As New List(Of Object())
        While reader.Read()
            Dim values(reader.FieldCount - 1) As Object
            reader.GetValues(values)
            rows.Add(values)
        End While
        For i = 0 To columns.Count - 1
            Dim ordinal = i
            SetKind(columns(i), DeclaredType(columns(i)), rows.Select(Function(r) r(ordinal)).Where(Function(v) Not TypeOf v Is DBNull).ToList())
        Next
        result.PutColumns(columns)
        If browse Then result.PutBrowseInfo(columns)
        For Each row In rows
            result.PutRow(columns, row)
        Next
        Return rows.Count
    End Function

    ' The column's type as declared in CREATE TABLE, e.g. "decimal(10,2)"; "" for an expression.
    Private Function DeclaredType(column As ResultColumn) As String
        If column.Table = "" Then Return ""
        Using command = connection.CreateCommand()
            command.CommandText = "select type from pragma_table_info($table) where name = $column collate nocase"
            command.Parameters.AddWithValue("$table", column.Table)
            command.Parameters.AddWithValue("$column", column.BaseName)
            Return If(TryCast(command.ExecuteScalar(), String), "")
        End Using
    End Function

    ' The SQL Server type the client gets: from the declared type, else from the values.
    Private Shared Sub SetKind(column As ResultColumn, declared As String, values As List(Of Object))
        Dim name = declared.ToLowerInvariant()
        Dim size = ""
        Dim open = name.IndexOf("("c)
        If open >= 0 Then
            size = name.Substring(open + 1).TrimEnd(")"c, " "c)
            name = name.Substring(0, open)
        End If
        name = name.Trim()
        Select Case name
            Case "int", "integer" : column.Kind = "int"
            Case "bigint", "smallint", "tinyint", "bit", "float" : column.Kind = name
            Case "real", "double" : column.Kind = "float"
            ' date, smalldatetime and datetime2 columns all reach the client as datetime here,
            ' where SQL Server sends each as its own type.
            Case "datetime", "date", "smalldatetime", "datetime2" : column.Kind = "datetime"
            ' money and smallmoney go out as decimal(19,4) and decimal(10,4), so the client sees
            ' decimal where SQL Server would report money or smallmoney.
            Case "money" : column.Kind = "decimal" : column.Precision = 19 : column.Scale = 4
            Case "smallmoney" : column.Kind = "decimal" : column.Precision = 10 : column.Scale = 4
            Case "decimal", "numeric"
                column.Kind = "decimal"
                Dim parts = size.Split(","c)
                If size <> "" Then column.Precision = Integer.Parse(parts(0).Trim(), CultureInfo.InvariantCulture)
                If parts.Length > 1 Then column.Scale = Integer.Parse(parts(1).Trim(), CultureInfo.InvariantCulture)
            Case "image", "varbinary", "binary", "blob" : column.Kind = "binary"
            Case Else
                If name.Contains("char") OrElse name.Contains("text") Then
                    column.Kind = "string"
                ElseIf values.Count = 0 Then
                    column.Kind = "string"
                ElseIf TypeOf values(0) Is Long Then
                    column.Kind = If(values.All(Function(v) TypeOf v Is Long AndAlso v >= Integer.MinValue AndAlso v <= Integer.MaxValue), "int", "bigint")
                ElseIf TypeOf values(0) Is Double Then
                    column.Kind = "float"
                ElseIf TypeOf values(0) Is Byte() Then
                    column.Kind = "binary"
                Else
                    column.Kind = "string"
                End If
        End Select
    End Sub
End Class
