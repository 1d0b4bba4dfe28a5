''' <summary>
''' Keys of other types than numbers, and the audit of null dates.
''' </summary>
<TestFixture>
Public Class KeyAndAuditTests

    <Test>
    Public Sub AScreenKeyedByATextBoxOpensItsRow()
        Harness.Exec("insert into code_screen (code, name) values ('AB', 'Alpha')")

        ' Open writes "0" into txtVisitId, but Prepare runs afterwards and replaces it with "AB",
        ' so the text key is the one used to load.
        Dim screen = Harness.Open(Of CodeScreen)(0, Sub(s) s.txtVisitId.Text = "AB")

        Assert.That(screen.bNew, [Is].False)
        Assert.That(screen.txtName.Text, [Is].EqualTo("Alpha"))
        screen.Close()
    End Sub

    <Test>
    Public Sub ANullDateIsAuditedWithAnEmptyOldValue()
        Harness.Exec("insert into demo_screen (visit_id, patient_id, name, amount, row_version) values (140, 9, 'Ida', 7, 1)")
        Dim screen = Harness.Open(Of DemoScreen)(140)
        screen.txtVisitDt.Text = New Date(2026, 9, 10).ToShortDateString
        Harness.Validate(screen.txtVisitDt)

        Assert.That(screen.Save(), [Is].True)

        ' The null old date is audited as an empty before value, so the expected text is
        ' "visit_dt:" followed by ">" and the new date.
        Assert.That(Harness.Scalar("select group_concat(column_name || ':' || before_value || '>' || after_value) from audit_log where visit_id = 140"), _
            [Is].EqualTo("visit_dt:>" & New Date(2026, 9, 10).ToShortDateString))
        screen.Close()
    End Sub

End Class
