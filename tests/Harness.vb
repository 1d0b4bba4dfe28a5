''' <summary>
''' Sets the globals as the host program does, against the SQL Server stand-in that tests/run
''' starts (its connection string comes in SWFRMBASE_CONNECTION), and gives the tests their helpers.
''' </summary>
<SetUpFixture>
Public Class Harness

    Public Shared ConnectionString As String = Environment.GetEnvironmentVariable("SWFRMBASE_CONNECTION")

    <OneTimeSetUp>
    Public Sub StartHost()
        swglobals.gDBConnection1 = New SqlConnection(ConnectionString)
        swglobals.gDBConnection2 = New SqlConnection(ConnectionString)
        swglobals.gDBConnection2.Open()
        swglobals.gMdiStatusBar = New StatusBar
        swglobals.gnEmployeeId = 3
        swglobals.gEnableAuditing = True
        Exec(DemoScreen.TableDdl)
        Exec(InkScreen.TableDdl)
        Exec("create table code_screen (code varchar(10) not null primary key, name varchar(50), row_version smallint, create_dt datetime, update_dt datetime, create_employee_id int, update_employee_id int)")
    End Sub

    Public Shared Sub Exec(ByVal Sql As String)
        Using connection As New SqlConnection(ConnectionString)
            connection.Open()
            Call New SqlCommand(Sql, connection).ExecuteNonQuery()
        End Using
    End Sub

    Public Shared Function Scalar(ByVal Sql As String) As Object
        Using connection As New SqlConnection(ConnectionString)
            connection.Open()
            Return New SqlCommand(Sql, connection).ExecuteScalar()
        End Using
    End Function

    ''' <summary>
    ''' Opens a screen as the host does: key values first, then Show, which runs its Load.
    ''' </summary>
    Public Shared Function Open(Of T As {swfrmBase, New})(ByVal VisitId As Integer, Optional ByVal Prepare As Action(Of T) = Nothing) As T
        Dim screen As New T
        swglobals.gnCurrentVisitId = VisitId
        CType(screen.Controls.Find("txtVisitId", True)(0), TextBox).Text = VisitId.ToString
        If Not Prepare Is Nothing Then
            Prepare(screen)
        End If
        screen.Show()
        Application.DoEvents()
        Return screen
    End Function

    ''' <summary>
    ''' Validates the controls as focus leaving each does, which brings their values into the row.
    ''' </summary>
    Public Shared Sub Validate(ByVal ParamArray Controls As Control())
        For Each c As Control In Controls
            GetType(Control).GetMethod("OnValidating", Reflection.BindingFlags.NonPublic Or Reflection.BindingFlags.Instance) _
                .Invoke(c, {New ComponentModel.CancelEventArgs})
        Next
    End Sub

    ''' <summary>
    ''' Runs Action while modal dialogs are answered: Answer gets each dialog as it opens and
    ''' closes it (by default with OK). Returns the texts each dialog showed.
    ''' </summary>
    Public Shared Function Answering(ByVal Action As Action, Optional ByVal Answer As Action(Of Form) = Nothing) As List(Of String)
        Dim texts As New List(Of String)
        Dim timer As New Timer With {.Interval = 50}
        AddHandler timer.Tick, Sub()
                                   For Each dialog As Form In Application.OpenForms.Cast(Of Form).ToList()
                                       If dialog.Modal Then
                                           texts.Add(DialogText(dialog))
                                           If Answer Is Nothing Then
                                               dialog.DialogResult = DialogResult.OK
                                           Else
                                               Answer(dialog)
                                           End If
                                       End If
                                   Next
                               End Sub
        timer.Start()
        Try
            Action()
        Finally
            timer.Stop()
        End Try
        Return texts
    End Function

    ''' <summary>
    ''' What a dialog shows: its controls' text, and the text a message box paints itself.
    ''' </summary>
    Private Shared Function DialogText(ByVal Dialog As Form) As String
        Dim text As String = ""
        For Each c As Control In Dialog.Controls
            text &= c.Text & vbLf
        Next
        For Each field In Dialog.GetType().GetFields(Reflection.BindingFlags.NonPublic Or Reflection.BindingFlags.Instance)
            If field.FieldType Is GetType(String) Then
                text &= CStr(field.GetValue(Dialog)) & vbLf
            End If
        Next
        Return text
    End Function

End Class
