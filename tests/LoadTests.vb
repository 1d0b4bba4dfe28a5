''' <summary>
''' A screen opened on an existing row and for a new row.
''' </summary>
<TestFixture>
Public Class LoadTests

    <Test>
    Public Sub AnExistingRowIsShownWithItsAuditIdsAndGlobals()
        ' create_dt carries a time of 10:00. GetCreateDt is expected to return only "01/02/2026",
        ' month first.
        Harness.Exec("insert into demo_screen (visit_id, patient_id, name, amount, visit_dt, flag, smoker, answer, grade, create_dt) " & _
            "values (101, 9, 'Ann', 12.5, '2026-03-04 00:00:00.000', 'I', 'Smoker', 'No', 'Severe', '2026-01-02 10:00:00.000')")

        Dim screen = Harness.Open(Of DemoScreen)(101)

        Assert.That(screen.bNew, [Is].False)
        Assert.That(screen.txtName.Text, [Is].EqualTo("Ann"))
        Assert.That(screen.txtAmount.Text, [Is].EqualTo(12.5D.ToString("0.00")))
        Assert.That(screen.txtVisitDt.Text, [Is].EqualTo(New Date(2026, 3, 4).ToShortDateString))
        Assert.That(screen.cboFlag.Text, [Is].EqualTo("Inactive"))
        Assert.That(screen.chkSmoker.Checked, [Is].True)
        Assert.That(screen.rbNo.Checked And Not screen.rbYes.Checked, [Is].True)
        Assert.That(screen.btnGrade.Text, [Is].EqualTo("Severe"))
        Assert.That(screen.dtpSeen.Checked, [Is].False)
        ' The select text lists real columns such as amount, and leaves not_a_column out.
        Assert.That(screen.sSelectSQL, Does.Contain("amount").And.Not.Contain("not_a_column"))
        Assert.That(screen.GetCreateDt(), [Is].EqualTo("01/02/2026"))
        Dim screenId, patientId, caseId, visitId, key1, key2 As Integer
        ' The keys come back through ByRef arguments: screen 12, patient 9 from the row, and visit
        ' 101.
        screen.GetAuditKeys(screenId, patientId, caseId, visitId, key1, key2)
        Assert.That({screenId, patientId, visitId}, [Is].EqualTo({12, 9, 101}))
        ' Loading also sets the notes globals, with the visit id serving as the misc key.
        Assert.That({swglobals.gNotesScreenId, swglobals.gNotesMiscKey}, [Is].EqualTo({12, 101}))
        Assert.That(screen.Calls, Does.Contain("LoadStart").And.Contain("LoadComplete False"))
        ' After an existing row is loaded, the status bar is expected to be AntiqueWhite.
        Assert.That(swglobals.gMdiStatusBar.BackColor, [Is].EqualTo(Color.AntiqueWhite))
        screen.Close()
    End Sub

    <Test>
    Public Sub ANewRowTakesTheKeyFromTheKeyControls()
        Dim screen = Harness.Open(Of DemoScreen)(102)

        Assert.That(screen.bNew, [Is].True)
        ' The new row's key column is filled from txtVisitId, so it holds 102.
        Assert.That(screen.myDataset.Tables("demo_screen").Rows(0)("visit_id"), [Is].EqualTo(102))
        Assert.That(screen.txtVisitId.Text, [Is].EqualTo("102"))
        Assert.That(screen.Calls, Does.Contain("LoadComplete True"))
        screen.Close()
    End Sub

End Class
