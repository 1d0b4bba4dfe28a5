''' <summary>
''' The window controls in load, save, reset, erase, translation, activation and help, through
''' the demo screen.
''' </summary>
<TestFixture>
Public Class ControlTests

    <Test>
    Public Sub EveryControlTypeRoundTripsThroughSaveAndReopen()
        ' No row is inserted for visit 130 beforehand, so the screen starts on a new row.
        Dim screen = Harness.Open(Of DemoScreen)(130)
        screen.txtPatientId.Text = "9"
        screen.txtAmount.Text = "3.25"
        screen.txtVisitDt.Text = New Date(2026, 5, 6).ToShortDateString
        screen.cboFlag.SelectedValue = "I"
        screen.chkSmoker.Checked = True
        screen.rbNo.Checked = True
        screen.dtpSeen.Value = New Date(2026, 7, 8)
        screen.dtpSeen.Checked = True
        ' The two clicks are expected to step the grade button to "Severe", which the assertions
        ' after reopening check both on the button and in the stored grade.
        screen.btnGrade.PerformClick()
        screen.btnGrade.PerformClick()
        ' Validating each control is what copies its value into the bound row. Without this call,
        ' Save would see no change.
        Harness.Validate(screen.txtPatientId, screen.txtAmount, screen.txtVisitDt, screen.cboFlag, screen.chkSmoker, screen.rbNo, screen.dtpSeen, screen.btnGrade)
        Assert.That(screen.Save(), [Is].True)
        screen.Close()

        screen = Harness.Open(Of DemoScreen)(130)
        ' The amount is shown with two decimals, so 3.25 reads back as "3.25" in the current
        ' culture's format.
        Assert.That(screen.txtAmount.Text, [Is].EqualTo(3.25D.ToString("0.00")))
        Assert.That(screen.txtVisitDt.Text, [Is].EqualTo(New Date(2026, 5, 6).ToShortDateString))
        ' The stored code "I" is shown as the combo's display text "Inactive".
        Assert.That(screen.cboFlag.Text, [Is].EqualTo("Inactive"))
        Assert.That(screen.chkSmoker.Checked And screen.rbNo.Checked And Not screen.rbYes.Checked, [Is].True)
        Assert.That(screen.dtpSeen.Checked, [Is].True)
        Assert.That(screen.dtpSeen.Value.Date, [Is].EqualTo(New Date(2026, 7, 8)))
        Assert.That(screen.btnGrade.Text, [Is].EqualTo("Severe"))
        ' The stored texts of the check box, the radio pair and the grade button are joined into
        ' one string for a single comparison.
        Assert.That(Harness.Scalar("select smoker || '/' || answer || '/' || grade from demo_screen where visit_id = 130"), [Is].EqualTo("Smoker/No/Severe"))

        ' Unchecking the picker and the check box and emptying the amount must store nulls, not
        ' False, zero or empty text.
        screen.dtpSeen.Checked = False
        screen.chkSmoker.Checked = False
        screen.txtAmount.Text = ""
        Harness.Validate(screen.dtpSeen, screen.chkSmoker, screen.txtAmount)
        Assert.That(screen.Save(), [Is].True)
        Assert.That(Harness.Scalar("select count(*) from demo_screen where visit_id = 130 and seen_dt is null and smoker is null and amount is null"), [Is].EqualTo(1))
        screen.Close()
    End Sub

    <Test>
    Public Sub ChangesAndDataAreSeenOnlyWhenThere()
        Dim screen = Harness.Open(Of DemoScreen)(131)
        ' Visit 131 has no row, so the screen reports no data.
        Assert.That(screen.ScreenHasData(screen), [Is].False)
        screen.Close()
        Harness.Exec("insert into demo_screen (visit_id, patient_id, name, row_version) values (132, 9, 'Flo', 1)")
        screen = Harness.Open(Of DemoScreen)(132)
        Assert.That(screen.ScreenHasData(screen), [Is].True)
        Assert.That(screen.ScreenHasChanges(), [Is].False)
        ' Right after loading, neither ScreenHasChanges nor AnyDiff finds an edit.
        Assert.That(screen.AnyDiff(screen.myDataset), [Is].False)

        screen.txtName.Text = "Flora"
        Harness.Validate(screen.txtName)

        Assert.That(screen.ScreenHasChanges(), [Is].True)
        Assert.That(screen.AnyDiff(screen.myDataset), [Is].True)
        ' With bSkipSave set, ScreenHasChanges reports False even though the name edit is still
        ' pending.
        screen.bSkipSave = True
        Assert.That(screen.ScreenHasChanges(), [Is].False)
        screen.Close()
    End Sub

    <Test>
    Public Sub ResetFormPutsBackTheLoadedValues()
        Harness.Exec("insert into demo_screen (visit_id, patient_id, name, smoker, answer, row_version) values (133, 9, 'Gus', 'Smoker', 'Yes', 1)")
        Dim screen = Harness.Open(Of DemoScreen)(133)
        screen.txtName.Text = "Other"
        screen.chkSmoker.Checked = False
        screen.rbNo.Checked = True
        Harness.Validate(screen.txtName, screen.chkSmoker, screen.rbNo)

        ' ResetForm must restore the text, the check box and the checked radio to the values
        ' loaded from the row.
        Assert.That(screen.ResetForm(), [Is].True)

        Assert.That(screen.txtName.Text, [Is].EqualTo("Gus"))
        Assert.That(screen.chkSmoker.Checked And screen.rbYes.Checked And Not screen.rbNo.Checked, [Is].True)
        Assert.That(screen.ScreenHasChanges(), [Is].False)
        Assert.That(screen.Calls, Does.Contain("FormReset"))
        screen.Close()
    End Sub

    <Test>
    Public Sub FormDataEraseClearsTheVisibleFieldsAndNotes()
        Harness.Exec("insert into demo_screen (visit_id, patient_id, name, amount, smoker, answer, flag, grade, row_version) values (134, 9, 'Hal', 2, 'Smoker', 'No', 'I', 'Mild', 1)")
        Harness.Exec("insert into phys_exam_additional_notes (visit_id, screen_id, note) values (134, 12, 'A note')")
        ' ShowDetails is set in Prepare, before Show runs Load, so the notes button is set up
        ' while the form loads.
        Dim screen = Harness.Open(Of DemoScreen)(134, Sub(s) s.ShowDetails = swglobals.AdditionalDetailsType.Notes)

        screen.FormDataErase()

        Assert.That(screen.txtName.Text & screen.txtAmount.Text & screen.cboFlag.Text, [Is].Empty)
        Assert.That(screen.chkSmoker.Checked Or screen.rbNo.Checked, [Is].False)
        Dim row As DataRow = screen.myDataset.Tables("demo_screen").Rows(0)
        ' The erased fields must become DBNull in the row, not just blank on screen.
        Assert.That({row("name"), row("amount"), row("smoker"), row("answer"), row("flag"), row("grade")}, [Is].All.EqualTo(DBNull.Value))
        ' The erase clears the notes behind the details button as well.
        Assert.That(CType(screen.Controls.Find("pbDetails", False)(0), Melralin.Solutions.swAdditionalDetails.swButtonDetails).Notes, [Is].Empty)
        Assert.That(screen.Calls, Does.Contain("EraseFormData"))
        screen.Close()
    End Sub

    <Test>
    Public Sub TranslationsSetStoredCaptionsOnly()
        ' Only language 2 has a stored caption, and only for control 41.
        Harness.Exec("insert into control_translations (control_id, language_id, caption) values (41, 2, 'Nombre')")
        Dim screen = Harness.Open(Of DemoScreen)(135)

        ' Language 3 has no stored caption, so the label keeps "Name".
        screen.UpdateControlTranslations(screen, 3)
        Assert.That(screen.lblName.Text, [Is].EqualTo("Name"))
        screen.UpdateControlTranslations(screen, 2)

        Assert.That(screen.lblName.Text, [Is].EqualTo("Nombre"))
        ' lblAmount has no stored caption in language 2, so it keeps its own text.
        Assert.That(screen.lblAmount.Text, [Is].EqualTo("Amount"))
        screen.Close()
    End Sub

    <Test>
    Public Sub RadioValuesTabPagesAndBindingsAreWalked()
        Dim screen = Harness.Open(Of DemoScreen)(136)
        Dim visited As New List(Of Integer)
        ' Each tab page selected during the walk is recorded in order.
        AddHandler screen.tabs.SelectedIndexChanged, Sub() visited.Add(screen.tabs.SelectedIndex)

        ' Index 1 holds "Yes", which is expected to check rbYes. "Maybe" at index 2 must leave
        ' rbNo unchecked.
        screen.RadioButtonValues(1) = "Yes"
        screen.RadioButtonValues(2) = "Maybe"
        screen.DisplayRadioButtons()
        screen.PassOverTabPages()
        screen.ClearBinds(screen)

        Assert.That(screen.rbYes.Checked And Not screen.rbNo.Checked, [Is].True)
        ' The walk selects page 1 and then returns to page 0, so the recorded indexes are {1, 0}.
        Assert.That(visited, [Is].EqualTo({1, 0}))
        ' After ClearBinds, none of these three controls keeps any data binding.
        Assert.That(screen.txtName.DataBindings.Count + screen.rbNo.DataBindings.Count + screen.txtAmount.DataBindings.Count, [Is].EqualTo(0))
        screen.Close()
    End Sub

    <Test>
    Public Sub ActivationSetsTheGlobalsAndClosingCleansUp()
        Dim screen = Harness.Open(Of DemoScreen)(137)
        ' Starting from 99 shows that activation itself rewrote gNotesScreenId to 12.
        swglobals.gNotesScreenId = 99
        ' Clearing the log leaves only the calls made by activation and closing.
        screen.Calls.Clear()

        ' OnActivated is protected, so it is invoked through reflection to raise activation
        ' without giving the form focus.
        GetType(Form).GetMethod("OnActivated", Reflection.BindingFlags.NonPublic Or Reflection.BindingFlags.Instance).Invoke(screen, {EventArgs.Empty})
        Assert.That(swglobals.gNotesScreenId, [Is].EqualTo(12))
        screen.Close()

        ' The exact list also fixes the order: activation first, then the cleanup on close.
        Assert.That(screen.Calls, [Is].EqualTo({"FormActivated", "FormClosingCleanup"}))
        ' Closing removes the bindings as well.
        Assert.That(screen.txtName.DataBindings.Count, [Is].EqualTo(0))
    End Sub

    <Test>
    Public Sub HelpOpensTheHelpFileAtTheScreensTopic()
        ' The temporary file receives whatever arguments the help viewer is started with.
        Dim shown As String = IO.Path.GetTempFileName()
        ' The script echoes its arguments into that file, so the test can read what help was asked
        ' to open.
        IO.File.WriteAllText(shown & ".sh", "#!/bin/sh" & vbLf & "echo ""$@"" > " & shown & vbLf)
        Process.Start("chmod", "+x " & shown & ".sh").WaitForExit()
        ' MONO_HELP_VIEWER makes the Mono runtime start this script as its help viewer.
        Environment.SetEnvironmentVariable("MONO_HELP_VIEWER", shown & ".sh")
        swglobals.gHelpFile = "clinic.chm"
        ' The help file "clinic.chm" and the topic "visits.htm" are expected to combine into
        ' "clinic.chm::/visits.htm".
        Dim screen = Harness.Open(Of DemoScreen)(138, Sub(s) s.ZHelpTopic = "visits.htm")

        GetType(Control).GetMethod("OnHelpRequested", Reflection.BindingFlags.NonPublic Or Reflection.BindingFlags.Instance).Invoke(screen, {New HelpEventArgs(Point.Empty)})

        ' The viewer runs as a separate process, so the test polls up to 5 seconds until the file
        ' has content.
        Dim waited = Stopwatch.StartNew()
        While New IO.FileInfo(shown).Length = 0 And waited.ElapsedMilliseconds < 5000
            Threading.Thread.Sleep(50)
        End While
        Assert.That(IO.File.ReadAllText(shown).Trim(), [Is].EqualTo("clinic.chm::/visits.htm"))
        screen.Close()
    End Sub

End Class
