''' <summary>
''' The host program's part, and no more: sets the globals, owns the status bar, opens the visit
''' screen as an MDI child, and its menu saves, resets and erases the active screen.
''' </summary>
Public Class MainWindow
    Inherits Form

    Private ReadOnly statusBar As New StatusBar

    Public Shared Sub Main()
        Application.Run(New MainWindow)
    End Sub

    Public Sub New()
        Dim connectionString As String = Configuration.ConfigurationManager.ConnectionStrings("clinic").ConnectionString
        swglobals.gDBConnection1 = New SqlConnection(connectionString)
        swglobals.gDBConnection2 = New SqlConnection(connectionString)
        swglobals.gDBConnection1.Open()
        swglobals.gDBConnection2.Open()
        swglobals.gMdiStatusBar = statusBar
        swglobals.gnEmployeeId = 1
        swglobals.gnCurrentVisitId = 1001
        swglobals.gHelpFile = "clinic.chm"
        swglobals.gEnableAuditing = True
        swglobals.gCheckedColor2 = Color.PaleGreen

        Text = "Clinic"
        IsMdiContainer = True
        ClientSize = New Size(760, 560)
        Dim menu As New MenuStrip
        Dim screenMenu As New ToolStripMenuItem("&Screen")
        screenMenu.DropDownItems.Add("&Open visit", Nothing, AddressOf OpenVisit)
        screenMenu.DropDownItems.Add("&Save", Nothing, Sub() ActiveScreen(Sub(s) s.Save()))
        screenMenu.DropDownItems.Add("&Reset", Nothing, Sub() ActiveScreen(Sub(s) s.ResetForm()))
        screenMenu.DropDownItems.Add("&Erase", Nothing, Sub() ActiveScreen(Sub(s) s.FormDataErase()))
        screenMenu.DropDownItems.Add("&Close", Nothing, Sub() ActiveScreen(Sub(s) s.Close()))
        menu.Items.Add(screenMenu)
        MainMenuStrip = menu
        Controls.Add(statusBar)
        Controls.Add(menu)
        AddHandler Shown, AddressOf OpenVisit
    End Sub

    Private Sub OpenVisit(ByVal sender As Object, ByVal e As EventArgs)
        Dim screen As New VisitScreen
        screen.txtVisitId.Text = swglobals.gnCurrentVisitId.ToString
        screen.Text &= " " & screen.txtVisitId.Text
        screen.MdiParent = Me
        AddHandler screen.FormClosing, AddressOf ScreenClosing
        screen.Show()
    End Sub

    ''' <summary>
    ''' Validates the screen's active control (ValidateActiveControl), which brings what was typed
    ''' there into its row as focus leaving it would, then runs the action on the screen.
    ''' </summary>
    Private Sub ActiveScreen(ByVal Action As Action(Of swfrmBase))
        Dim screen As swfrmBase = TryCast(ActiveMdiChild, swfrmBase)
        If Not screen Is Nothing Then
            ValidateActiveControl(screen)
            Action(screen)
        End If
    End Sub

    ''' <summary>
    ''' What Validate does, which Mono does not carry out: the active control's bindings write its
    ''' value into the row. ValidateChildren would write every control's, and so turn the nulls of
    ''' untouched radio buttons and text boxes into empty strings.
    ''' </summary>
    Private Shared Sub ValidateActiveControl(ByVal Screen As swfrmBase)
        If Not Screen.ActiveControl Is Nothing Then
            For Each bind As Binding In Screen.ActiveControl.DataBindings
                bind.WriteValue()
            Next
        End If
    End Sub

    Private Sub ScreenClosing(ByVal sender As Object, ByVal e As FormClosingEventArgs)
        Dim screen As swfrmBase = CType(sender, swfrmBase)
        ValidateActiveControl(screen)
        If screen.ScreenHasChanges() Then
            Select Case MessageBox.Show("Save the changes?", screen.Text, MessageBoxButtons.YesNoCancel)
                Case DialogResult.Yes
                    e.Cancel = Not screen.Save()
                Case DialogResult.Cancel
                    e.Cancel = True
            End Select
        End If
    End Sub

End Class
