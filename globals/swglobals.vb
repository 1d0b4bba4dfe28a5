''' <summary>
''' The application's globals: the host program sets the connections, the status bar, the employee,
''' the visit and the settings; every screen reads them and shares these helpers.
''' </summary>
Public Class swglobals

    Public Enum AdditionalDetailsType
        None
        Notes
    End Enum

    ''' <summary>
    ''' MainWindow opens both connections from the same "clinic" connection string before any screen
    ''' exists; AuditInsert writes through gDBConnection1 and needs it open.
    ''' </summary>
    Public Shared gDBConnection1 As SqlConnection
    Public Shared gDBConnection2 As SqlConnection
    Public Shared gMdiStatusBar As StatusBar

    Public Shared gCheckedColor2 As Color
    Public Shared gColorScheme As Integer
    Public Shared gSystemDebugLevel As Integer
    Public Shared gTimeOffset As Integer
    ''' <summary>
    ''' Stored as employee_id in every row AuditInsert writes.
    ''' </summary>
    Public Shared gnEmployeeId As Integer
    Public Shared gnCurrentVisitId As Integer
    Public Shared gNotesScreenId As Integer
    Public Shared gNotesMiscKey As Integer
    Public Shared gnCurrentPatientName As String
    Public Shared gHelpFile As String
    Public Shared gSystemReadOnly As Boolean
    Public Shared gOnTreatmentScreen As Boolean
    Public Shared gHideTreatmentImageAP As Boolean
    Public Shared gHideTreatmentImageLat As Boolean
    Public Shared gRunningOnTabletPC As Boolean
    Public Shared gEnableAuditing As Boolean
    Public Shared gDebugWriteClassInfo As Boolean

    ''' <summary>
    ''' Appends the message as one line to ErrorLog.txt beside the program.
    ''' </summary>
    Public Shared Sub LogErrorToFile(ByVal Message As String)
        ' AppendAllText creates the file when it is missing and adds one newline, so a message
        ' that itself holds line breaks spans several lines; a failed write is thrown to the
        ' caller.
        IO.File.AppendAllText(IO.Path.Combine(AppDomain.CurrentDomain.BaseDirectory, "ErrorLog.txt"), Message & Environment.NewLine)
    End Sub

    ''' <summary>
    ''' Doubles each single quote, so O'Brien becomes O''Brien, for a value placed inside a quoted
    ''' SQL literal; no other character is changed.
    ''' </summary>
    Public Shared Function FixQuotesForSql(ByVal Text As String) As String
        Return Replace(Text, "'", "''")
    End Function

    ''' <summary>
    ''' Nothing and DBNull both give "", so a caller can't tell a null column from an empty one.
    ''' </summary>
    Public Shared Function sNullToEmpty(ByVal Value As Object) As String
        If Value Is Nothing OrElse IsDBNull(Value) Then
            Return ""
        End If
        Return Value.ToString
    End Function

    Public Shared Function intNullToEmpty(ByVal Value As Object) As Integer
        If Value Is Nothing OrElse IsDBNull(Value) Then
            Return 0
        End If
        ' CInt rounds a fractional number to even (2.5 gives 2) and throws InvalidCastException on
        ' text that is not a number.
        Return CInt(Value)
    End Function

    ''' <summary>
    ''' Writes one audit row: "C" for a new record, "M" for a modified column.
    ''' </summary>
    Public Shared Sub AuditInsert(ByVal ScreenId As Integer, ByVal PatientId As Integer, ByVal CaseId As Integer, ByVal VisitId As Integer, _
        ByVal BeforeValue As String, ByVal AfterValue As String, ByVal TableName As String, ByVal ColumnName As String, ByVal ChangeType As String)

        Dim cmd As New SqlCommand("insert into audit_log (screen_id, patient_id, case_id, visit_id, before_value, after_value, " & _
            "table_name, column_name, change_type, employee_id, audit_dt) values (@screen_id, @patient_id, @case_id, @visit_id, " & _
            "@before_value, @after_value, @table_name, @column_name, @change_type, @employee_id, @audit_dt)", gDBConnection1)

        cmd.Parameters.AddWithValue("@screen_id", ScreenId)
        cmd.Parameters.AddWithValue("@patient_id", PatientId)
        cmd.Parameters.AddWithValue("@case_id", CaseId)
        cmd.Parameters.AddWithValue("@visit_id", VisitId)
        ' The four text values pass through sNullToEmpty, so a Nothing argument is stored as an
        ' empty string rather than null.
        cmd.Parameters.AddWithValue("@before_value", sNullToEmpty(BeforeValue))
        cmd.Parameters.AddWithValue("@after_value", sNullToEmpty(AfterValue))
        cmd.Parameters.AddWithValue("@table_name", sNullToEmpty(TableName))
        cmd.Parameters.AddWithValue("@column_name", sNullToEmpty(ColumnName))
        cmd.Parameters.AddWithValue("@change_type", ChangeType)
        cmd.Parameters.AddWithValue("@employee_id", gnEmployeeId)
        ' The timestamp is this machine's local time, not the database server's.
        cmd.Parameters.AddWithValue("@audit_dt", Now)
        cmd.ExecuteNonQuery()
    End Sub

End Class
