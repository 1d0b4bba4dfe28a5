''' <summary>
''' Saving a new row, a changed row, and the saves that are refused or skipped.
''' </summary>
<TestFixture>
Public Class SaveTests

    ''' <summary>
    ''' The read-only flag is cleared after each test so a failing test cannot leave every later
    ''' save skipped.
    ''' </summary>
    <TearDown>
    Public Sub ResetGlobals()
        swglobals.gSystemReadOnly = False
    End Sub

    <Test>
    Public Sub ANewRowIsInsertedWithVersionStampsAndACreateAudit()
        Dim screen = Harness.Open(Of DemoScreen)(103)
        ' This description becomes the before value of the create audit, so change type "C" plus
        ' the description gives "CVisit created".
        screen.AuditBeforeDescription = "Visit created"
        screen.txtPatientId.Text = "9"
        screen.txtName.Text = "Bob"
        Harness.Validate(screen.txtPatientId, screen.txtName)

        Assert.That(screen.Save(), [Is].True)

        ' A new row starts at version 1, and both employee ids are 3, taken from gnEmployeeId as
        ' set by Harness.
        Assert.That(Harness.Scalar("select name || '/' || row_version || '/' || create_employee_id || '/' || update_employee_id from demo_screen where visit_id = 103 and create_dt is not null and update_dt is not null"), [Is].EqualTo("Bob/1/3/3"))
        Assert.That(Harness.Scalar("select group_concat(change_type || before_value) from audit_log where visit_id = 103"), [Is].EqualTo("CVisit created"))
        ' GetNewKey runs between ValidateForm and SaveBegin, and it appears here because the row
        ' is new.
        Assert.That(screen.Calls, [Is].EqualTo({"LoadStart", "LoadComplete True", "ValidateForm", "GetNewKey", "SaveBegin", "SaveComplete"}))
        Assert.That(swglobals.gMdiStatusBar.Text, [Is].EqualTo("Information Saved!"))
        Assert.That(screen.bNew, [Is].False)
        screen.Close()
    End Sub

    <Test>
    Public Sub AChangedRowIsUpdatedAndEachChangedColumnAudited()
        ' The row starts at version 4, so the update is expected to leave 5.
        Harness.Exec("insert into demo_screen (visit_id, patient_id, name, flag, row_version) values (104, 9, 'Cy', 'A', 4)")
        Dim screen = Harness.Open(Of DemoScreen)(104, Sub(s) s.bLogVisitChanges = True)
        screen.txtName.Text = "Cyd"
        screen.cboFlag.SelectedValue = "I"
        Harness.Validate(screen.txtName, screen.cboFlag)

        Assert.That(screen.Save(), [Is].True)

        Assert.That(Harness.Scalar("select name || '/' || flag || '/' || row_version || '/' || update_employee_id from demo_screen where visit_id = 104"), [Is].EqualTo("Cyd/I/5/3"))
        ' The flag is audited by its display texts, Active and Inactive, not by the codes A and I.
        ' Each change is typed M.
        Assert.That(Harness.Scalar("select group_concat(column_name || ':' || before_value || '>' || after_value || ':' || change_type, ' ') from (select * from audit_log where visit_id = 104 order by column_name)"), _
            [Is].EqualTo("flag:Active>Inactive:M name:Cy>Cyd:M"))
        Assert.That(Harness.Scalar("select group_concat(column_name || ':' || old_value || '>' || new_value, ' ') from (select * from visit_changes where visit_id = 104 order by column_name)"), _
            [Is].EqualTo("flag:Active>Inactive name:Cy>Cyd"))
        screen.Close()
    End Sub

    <Test>
    Public Sub RefusedAndSkippedSavesWriteNothing()
        Harness.Exec("insert into demo_screen (visit_id, patient_id, name, row_version) values (105, 9, 'Di', 1)")
        Dim screen = Harness.Open(Of DemoScreen)(105)
        screen.txtName.Text = "Changed"
        Harness.Validate(screen.txtName)

        ' A failed ValidateForm makes Save return False.
        screen.ValidResult = False
        Assert.That(screen.Save(), [Is].False)
        screen.ValidResult = True
        ' A refusal from SaveBegin also makes Save return False.
        screen.SaveBeginResult = False
        Assert.That(screen.Save(), [Is].False)
        screen.SaveBeginResult = True
        ' In read-only mode, Save returns True but writes nothing.
        swglobals.gSystemReadOnly = True
        Assert.That(screen.Save(), [Is].True)
        swglobals.gSystemReadOnly = False
        ' With bManualSave set, only ValidateForm and SaveComplete run, and nothing is written.
        screen.bManualSave = True
        screen.Calls.Clear()
        Assert.That(screen.Save(), [Is].True)
        Assert.That(screen.Calls, [Is].EqualTo({"ValidateForm", "SaveComplete"}))

        ' Name "Di" and version 1 show that none of the four saves reached the database.
        Assert.That(Harness.Scalar("select name || row_version from demo_screen where visit_id = 105"), [Is].EqualTo("Di1"))
        ' The edit is still pending after these saves.
        Assert.That(screen.ScreenHasChanges(), [Is].True)
        screen.Close()
    End Sub

    <Test>
    Public Sub AMissingKeyRefusesTheNewRow()
        ' NewKeyResult = False makes GetNewKey fail, which stops the save before SaveBegin.
        Dim screen = Harness.Open(Of DemoScreen)(106, Sub(s) s.NewKeyResult = False)

        Assert.That(screen.Save(), [Is].False)

        Assert.That(screen.Calls, Does.Contain("GetNewKey").And.Not.Contain("SaveBegin"))
        Assert.That(Harness.Scalar("select count(*) from demo_screen where visit_id = 106"), [Is].EqualTo(0))
        screen.Close()
    End Sub

    <Test>
    Public Sub ErrorMessagesStopTheSaveAndAtMostTenAreShown()
        Dim screen = Harness.Open(Of DemoScreen)(107)
        ' Twelve errors are added so the test can check the limit of ten.
        For i As Integer = 1 To 12
            screen.Errors.Add("Problem " & i)
        Next

        Dim shown As Boolean
        Dim dialogs = Harness.Answering(Sub() shown = screen.Save())

        Assert.That(shown, [Is].False)
        Assert.That(dialogs.Count, [Is].EqualTo(1))
        ' Requiring the CrLf after "Problem 1" keeps it from being matched inside "Problem 10".
        Assert.That(dialogs(0), Does.Contain("Problem 1" & vbCrLf).And.Contain("Problem 10").And.Not.Contain("Problem 11"))
        Assert.That(Harness.Scalar("select count(*) from demo_screen where visit_id = 107"), [Is].EqualTo(0))
        screen.Close()
    End Sub

    <Test>
    Public Sub ADatabaseErrorIsShownAndTheChangesKept()
        Harness.Exec("insert into demo_screen (visit_id, patient_id, name, row_version) values (108, 9, 'Ed', 1)")
        Dim screen = Harness.Open(Of DemoScreen)(108)
        ' The assertions expect the table's CHECK constraint to reject the name "refused".
        screen.txtName.Text = "refused"
        Harness.Validate(screen.txtName)

        Dim saved As Boolean = True
        Dim dialogs = Harness.Answering(Sub() saved = screen.Save())

        Assert.That(saved, [Is].False)
        ' The database's error text reaches one of the dialogs.
        Assert.That(dialogs, Has.Some.Contains("CHECK constraint failed"))
        ' After the failure the edit is still pending, and the stored name stays "Ed".
        Assert.That(screen.ScreenHasChanges(), [Is].True)
        Assert.That(Harness.Scalar("select name from demo_screen where visit_id = 108"), [Is].EqualTo("Ed"))
        screen.Close()
    End Sub

    <Test>
    Public Sub UntouchedMasksEmptyCombosAndDisabledRadiosAreSavedAsNull()
        Harness.Exec("insert into demo_screen (visit_id, patient_id, answer, flag, phone, row_version) values (109, 9, 'Yes', 'A', '555-0100', 1)")
        Dim screen = Harness.Open(Of DemoScreen)(109)
        ' The untouched mask "___-____", an empty combo selection and the disabled rbYes must each
        ' be stored as null.
        screen.txtPhone.Text = "___-____"
        screen.cboFlag.SelectedIndex = -1
        screen.rbYes.Enabled = False
        ' rbYes is not validated; disabling it is enough for its stored 'Yes' to become null.
        Harness.Validate(screen.txtPhone, screen.cboFlag)

        Assert.That(screen.Save(), [Is].True)

        Assert.That(Harness.Scalar("select count(*) from demo_screen where visit_id = 109 and answer is null and flag is null and phone is null"), [Is].EqualTo(1))
        screen.Close()
    End Sub

End Class
