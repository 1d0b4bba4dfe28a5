''' <summary>
''' The example's data screen: a few bound controls on swfrmBase.
''' </summary>
Public Class VisitScreen
    Inherits swfrmBase

    Public txtVisitId As New swTextBox With {.ZColumnName = "visit_id", .ZIsKey = True, .ZDataType = "Number", .Visible = False}
    Private ReadOnly txtComplaint As New swTextBox With {.ZColumnName = "complaint"}
    Private ReadOnly txtVisitDt As New swTextBox With {.ZColumnName = "visit_dt", .ZDataType = "Date"}
    Private ReadOnly cboStatus As New swComboBox With {.ZColumnName = "status", .DropDownStyle = ComboBoxStyle.DropDownList}
    Private ReadOnly chkFollowUp As New swCheckBox With {.ZColumnName = "follow_up", .Text = "Follow-up"}
    Private ReadOnly rbNew As New swRadioButton With {.Name = "rbNewPatient", .ZColumnName = "visit_type", .ZFamily = 1, .Text = "New"}
    Private ReadOnly rbReturning As New swRadioButton With {.Name = "rbReturning", .ZColumnName = "visit_type", .ZFamily = 2, .Text = "Returning"}

    Public Sub New()
        Text = "Visit"
        ZTableName = "visit_screen"
        ZScreenId = 1
        ShowDetails = swglobals.AdditionalDetailsType.Notes
        Dim statuses As New DataTable
        statuses.Columns.Add("code")
        statuses.Columns.Add("description")
        statuses.Rows.Add("O", "Open")
        statuses.Rows.Add("C", "Closed")
        cboStatus.DataSource = statuses
        cboStatus.DisplayMember = "description"
        cboStatus.ValueMember = "code"
        Dim top As Integer = 12
        Dim captions As String() = {"Complaint", "Date", "Status"}
        Dim fields As Control() = {txtComplaint, txtVisitDt, cboStatus}
        For i As Integer = 0 To 2
            Controls.Add(New Label With {.Text = captions(i), .Bounds = New Rectangle(12, top + 3, 90, 24)})
            fields(i).SetBounds(110, top, 220, 24)
            Controls.Add(fields(i))
            top += 34
        Next
        chkFollowUp.SetBounds(110, top, 120, 24)
        rbNew.SetBounds(110, top + 34, 80, 24)
        rbReturning.SetBounds(200, top + 34, 110, 24)
        Controls.AddRange(New Control() {txtVisitId, chkFollowUp, rbNew, rbReturning})
    End Sub

    ''' <summary>
    ''' Mono's Form calls this before it closes, where .NET validates only the active control, as
    ''' the main window does (ScreenClosing). Validating every control would write the nulls of
    ''' untouched radio buttons and text boxes back as empty strings, so that closing an untouched
    ''' visit would ask to save changes nobody made.
    ''' </summary>
    Public Overrides Function ValidateChildren() As Boolean
        Return True
    End Function

End Class
