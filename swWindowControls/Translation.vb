''' <summary>
''' Captions stored per control and language in control_translations.
''' </summary>
Friend Module Translation

    ''' <summary>
    ''' The caption stored for the control in the language, or Caption when none is stored.
    ''' </summary>
    Friend Function TranslatedCaption(ByVal ControlId As Integer, ByVal LanguageId As Integer, ByVal Caption As String) As String
        Dim connection As SqlConnection = Melralin.Solutions.globals.swglobals.gDBConnection1
        If connection.State <> ConnectionState.Open Then
            connection.Open()
        End If
        Dim cmd As New SqlCommand("select caption from control_translations where control_id = @control_id and language_id = @language_id", connection)
        cmd.Parameters.AddWithValue("@control_id", ControlId)
        cmd.Parameters.AddWithValue("@language_id", LanguageId)
        Dim stored As Object = cmd.ExecuteScalar()
        If stored Is Nothing OrElse IsDBNull(stored) Then
            Return Caption
        End If
        Return stored.ToString
    End Function

End Module
