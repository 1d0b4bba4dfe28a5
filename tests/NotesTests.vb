''' <summary>
''' The screen's notes behind the details button, and learning combos.
''' </summary>
<TestFixture>
Public Class NotesTests

    ''' <summary>
    ''' The search passes False, so only the screen's direct child controls are searched for
    ''' pbDetails.
    ''' </summary>
    Private Shared Function Details(ByVal Screen As swfrmBase) As Melralin.Solutions.swAdditionalDetails.swButtonDetails
        Return CType(Screen.Controls.Find("pbDetails", False)(0), Melralin.Solutions.swAdditionalDetails.swButtonDetails)
    End Function

    <Test>
    Public Sub TheStoredNoteIsShownEditedAndSaved()
        Harness.Exec("insert into demo_screen (visit_id, patient_id, row_version) values (120, 9, 1)")
        Harness.Exec("insert into phys_exam_additional_notes (visit_id, screen_id, note) values (120, 12, 'Old note')")
        Dim screen = Harness.Open(Of DemoScreen)(120, Sub(s) s.ShowDetails = swglobals.AdditionalDetailsType.Notes)
        Dim button = Details(screen)
        Assert.That(button.Visible, [Is].True)
        Assert.That(button.Notes, [Is].EqualTo("Old note"))
        ' The button holds the screen id negated, so 12 becomes -12.
        Assert.That(button.ScreenId, [Is].EqualTo(-12))

        ' OnClick opens the notes dialog modally. The answer fills the dialog's first TextBox and
        ' clicks its first Button.
        Harness.Answering(Sub() button.GetType().GetMethod("OnClick", Reflection.BindingFlags.NonPublic Or Reflection.BindingFlags.Instance).Invoke(button, {EventArgs.Empty}), _
            Sub(dialog)
                ' The apostrophe checks that text containing a quote is saved and read back
                ' intact.
                dialog.Controls.OfType(Of TextBox).First().Text = "It's new"
                dialog.Controls.OfType(Of Button).First().PerformClick()
            End Sub)
        Assert.That(button.Notes, [Is].EqualTo("It's new"))
        screen.Save()

        ' Only "It's new" comes back, so the old note was replaced rather than joined by a second
        ' row.
        Assert.That(Harness.Scalar("select group_concat(note) from phys_exam_additional_notes where visit_id = 120"), [Is].EqualTo("It's new"))
        screen.Close()
    End Sub

    <Test>
    Public Sub ANoteSavedTwiceIsInsertedOnceThenUpdated()
        Harness.Exec("insert into demo_screen (visit_id, patient_id, row_version) values (121, 9, 1)")
        Dim screen = Harness.Open(Of DemoScreen)(121, Sub(s) s.ShowDetails = swglobals.AdditionalDetailsType.Notes)

        ' Notes is set directly, without the dialog.
        Details(screen).Notes = "First"
        Assert.That(screen.Save(), [Is].True)
        Details(screen).Notes = "Second"
        ' The first save inserts the note and the second updates it. A second row would make
        ' group_concat return two notes.
        Assert.That(screen.Save(), [Is].True)

        Assert.That(Harness.Scalar("select group_concat(note) from phys_exam_additional_notes where visit_id = 121"), [Is].EqualTo("Second"))
        screen.Close()
    End Sub

    <Test>
    Public Sub ALearningComboTextIsSavedLearnedAndDeleted()
        Harness.Exec("insert into demo_screen (visit_id, patient_id, row_version) values (122, 9, 1)")
        ' bLogVisitChanges makes the save record the combo text in visit_changes.
        Dim screen = Harness.Open(Of DemoScreen)(122, Sub(s) s.bLogVisitChanges = True)
        screen.cboLearn.Text = "Sharp ache"
        Assert.That(screen.Save(), [Is].True)
        screen.Close()

        screen = Harness.Open(Of DemoScreen)(122)
        Assert.That(screen.cboLearn.Text, [Is].EqualTo("Sharp ache"))
        Assert.That(screen.cboLearn.Items, Has.Member("Sharp ache"))
        ' Text typed into the combo is added as an option of dynamic combo 7.
        Assert.That(Harness.Scalar("select count(*) from dynamic_combos_options where dynamic_combo_id = 7 and description = 'Sharp ache'"), [Is].EqualTo(1))
        ' The combo had no earlier value, so the audit's before value is empty.
        Assert.That(Harness.Scalar("select before_value || '>' || after_value from audit_log where visit_id = 122 and table_name = 'phys_exam_dynamic_combos'"), [Is].EqualTo(">Sharp ache"))
        ' The combo is logged under the column name '7', the same number as the dynamic_combo_id
        ' checked above.
        Assert.That(Harness.Scalar("select new_value from visit_changes where visit_id = 122 and column_name = '7'"), [Is].EqualTo("Sharp ache"))

        ' Emptying the combo and saving must delete its stored row for the visit.
        screen.cboLearn.Text = ""
        Assert.That(screen.Save(), [Is].True)
        Assert.That(Harness.Scalar("select count(*) from phys_exam_dynamic_combos where visit_id = 122"), [Is].EqualTo(0))
        screen.Close()
    End Sub

    <Test>
    Public Sub NotesAndRowAreSavedWhenEveryCommandReconnects()
        Harness.Exec("insert into demo_screen (visit_id, patient_id, name, row_version) values (123, 9, 'Joe', 1)")
        ' With bAlwaysReconnect set, PrepareCommand closes and reopens the connection before every
        ' command.
        Melralin.Solutions.swdbhelper.dbHelper.bAlwaysReconnect = True
        Try
            Dim screen = Harness.Open(Of DemoScreen)(123, Sub(s) s.ShowDetails = swglobals.AdditionalDetailsType.Notes)
            Details(screen).Notes = "Reconnected"
            screen.txtName.Text = "Jon"
            Harness.Validate(screen.txtName)

            Assert.That(screen.Save(), [Is].True)
            screen.Close()
        Finally
            Melralin.Solutions.swdbhelper.dbHelper.bAlwaysReconnect = False
        End Try

        ' The join only yields "Jon/Reconnected" if both the row update and the note insert were
        ' written.
        Assert.That(Harness.Scalar("select name || '/' || note from demo_screen join phys_exam_additional_notes using (visit_id) where visit_id = 123"), [Is].EqualTo("Jon/Reconnected"))
    End Sub

End Class
