''' <summary>
''' A data screen made as the application's screens are: bound controls on swfrmBase, some inside
''' a tab page, a panel and a group box, and one on a SkipMe tab page. Its hooks record their
''' calls and answer as the test sets them.
''' </summary>
Public Class DemoScreen
    Inherits swfrmBase

    ''' <summary>
    ''' The columns match the controls' ZColumnName values, plus row_version, create/update dates
    ''' and employee ids that no control binds. There is no not_a_column, which is the column of the
    ''' text box on the SkipMe page. The check constraint rejects a row whose name is 'refused', so
    ''' a test can make the database refuse a save.
    ''' </summary>
    Public Const TableDdl As String = "create table demo_screen (visit_id int not null primary key, patient_id int, name varchar(50) check (name <> 'refused'), " & _
        "amount decimal(10,2), visit_dt datetime, flag varchar(10), smoker varchar(20), answer varchar(10), seen_dt datetime, " & _
        "grade varchar(10), phone varchar(20), row_version smallint, create_dt datetime, update_dt datetime, create_employee_id int, update_employee_id int)"

    ''' <summary>
    ''' Each hook appends its name here in call order, so a test can check the sequence;
    ''' LoadComplete also appends its argument, e.g. "LoadComplete True".
    ''' </summary>
    Public Calls As New List(Of String)
    ''' <summary>
    ''' ValidateForm passes each string to AddErrorMessage before it returns ValidResult.
    ''' </summary>
    Public Errors As New List(Of String)
    ''' <summary>
    ''' The ValidateForm, GetNewKey and SaveBegin hooks return ValidResult, NewKeyResult and
    ''' SaveBeginResult as they stand when called; all three start True.
    ''' </summary>
    Public ValidResult As Boolean = True
    Public NewKeyResult As Boolean = True
    Public SaveBeginResult As Boolean = True

    ''' <summary>
    ''' The key control is hidden, and its Name is set explicitly, unlike most of the other
    ''' controls.
    ''' </summary>
    Public txtVisitId As New swTextBox With {.Name = "txtVisitId", .ZColumnName = "visit_id", .ZIsKey = True, .ZDataType = "Number", .Visible = False}
    Public txtPatientId As New swTextBox With {.ZColumnName = "patient_id", .ZDataType = "Number"}
    Public txtName As New swTextBox With {.ZColumnName = "name"}
    Public txtAmount As New swTextBox With {.ZColumnName = "amount", .ZDataType = "Decimal"}
    Public txtVisitDt As New swTextBox With {.ZColumnName = "visit_dt", .ZDataType = "Date"}
    Public txtPhone As New swTextBox With {.ZColumnName = "phone", .Z_Val_MaskEdit = "___-____"}
    Public cboFlag As New swComboBox With {.ZColumnName = "flag", .DropDownStyle = ComboBoxStyle.DropDownList}
    Public chkSmoker As New swCheckBox With {.ZColumnName = "smoker", .Text = "Smoker"}
    ''' <summary>
    ''' Both radio buttons bind the one column "answer" and differ only by ZFamily, 1 for Yes and 2
    ''' for No.
    ''' </summary>
    Public rbYes As New swRadioButton With {.Name = "rbYes", .ZColumnName = "answer", .ZFamily = 1, .Text = "Yes"}
    Public rbNo As New swRadioButton With {.Name = "rbNo", .ZColumnName = "answer", .ZFamily = 2, .Text = "No"}
    Public dtpSeen As New swDateTimePicker With {.ZColumnName = "seen_dt"}
    Public btnGrade As New Melralin.Solutions.CycleButton.swCycleButton With {.ZColumnName = "grade", .ZCycleValues = {"Mild", "Severe"}}
    ''' <summary>
    ''' This combo has no ZColumnName, only a ZDynamicId of 7.
    ''' </summary>
    Public cboLearn As New swLearningComboBox With {.ZDynamicId = 7}
    ''' <summary>
    ''' Only this label has a ZControlId (41); lblAmount has none.
    ''' </summary>
    Public lblName As New swLabel With {.ZControlId = 41, .Text = "Name"}
    Public lblAmount As New swLabel With {.Text = "Amount"}
    Public tabs As New swTabControl
    Public tpMain As New TabPage With {.Name = "tpMainPage"}
    ''' <summary>
    ''' The page name starts with "SkipMe", and the only control on it is bound to a column that the
    ''' table does not have.
    ''' </summary>
    Public tpSkip As New TabPage With {.Name = "SkipMeLater"}
    Public txtSkipped As New swTextBox With {.ZColumnName = "not_a_column"}
    Public grpSmoker As New swGroupBox
    Public pnlFlag As New Panel

    Public Sub New()
        ZTableName = "demo_screen"
        ZScreenId = 12
        ' The combo shows "Active" or "Inactive" while its value is the code "A" or "I".
        Dim flags As New DataTable
        flags.Columns.Add("code")
        flags.Columns.Add("description")
        flags.Rows.Add("A", "Active")
        flags.Rows.Add("I", "Inactive")
        cboFlag.DataSource = flags
        cboFlag.DisplayMember = "description"
        cboFlag.ValueMember = "code"
        ' The loop stacks the controls 28 pixels apart, so the eight tops run 4, 32 … 200. The
        ' last control ends at 224, just above pnlFlag at 228.
        Dim top As Integer = 4
        For Each c As Control In New Control() {txtVisitId, txtPatientId, lblName, txtName, txtVisitDt, txtPhone, btnGrade, cboLearn}
            c.SetBounds(4, top, 200, 24)
            top += 28
        Next
        rbYes.SetBounds(210, 4, 80, 24)
        rbNo.SetBounds(300, 4, 80, 24)
        chkSmoker.SetBounds(4, 16, 120, 24)
        grpSmoker.Controls.Add(chkSmoker)
        grpSmoker.SetBounds(210, 30, 180, 48)
        cboFlag.SetBounds(2, 2, 200, 24)
        pnlFlag.Controls.Add(cboFlag)
        pnlFlag.SetBounds(4, 228, 206, 30)
        txtAmount.SetBounds(4, 4, 100, 24)
        dtpSeen.SetBounds(4, 32, 160, 24)
        lblAmount.SetBounds(110, 4, 60, 24)
        tpMain.Controls.AddRange(New Control() {txtAmount, dtpSeen, lblAmount})
        tpSkip.Controls.Add(txtSkipped)
        tabs.TabPages.AddRange(New TabPage() {tpMain, tpSkip})
        tabs.SetBounds(210, 92, 200, 110)
        ' Only these controls are direct children of the form. chkSmoker, cboFlag, txtAmount,
        ' dtpSeen, lblAmount and txtSkipped can be reached only through their group box, panel or
        ' tab page.
        Controls.AddRange(New Control() {txtVisitId, txtPatientId, lblName, txtName, txtVisitDt, txtPhone, btnGrade, cboLearn, rbYes, rbNo, grpSmoker, pnlFlag, tabs})
    End Sub

    Public Overrides Function LoadStart(ByVal NewForm As Boolean) As Boolean
        Calls.Add("LoadStart")
        Return True
    End Function

    Public Overrides Function LoadComplete(ByVal NewForm As Boolean) As Boolean
        Calls.Add("LoadComplete " & NewForm)
        Return True
    End Function

    Public Overrides Function ValidateForm() As Boolean
        Calls.Add("ValidateForm")
        Errors.ForEach(AddressOf AddErrorMessage)
        Return ValidResult
    End Function

    Public Overrides Function GetNewKey() As Boolean
        Calls.Add("GetNewKey")
        Return NewKeyResult
    End Function

    Public Overrides Function SaveBegin() As Boolean
        Calls.Add("SaveBegin")
        Return SaveBeginResult
    End Function

    Public Overrides Function SaveComplete() As Boolean
        Calls.Add("SaveComplete")
        Return True
    End Function

    Public Overrides Function FormReset() As Boolean
        Calls.Add("FormReset")
        Return True
    End Function

    Public Overrides Function EraseFormData() As Boolean
        Calls.Add("EraseFormData")
        Return True
    End Function

    Public Overrides Function FormActivated() As Boolean
        Calls.Add("FormActivated")
        Return True
    End Function

    Public Overrides Function FormClosingCleanup() As Boolean
        Calls.Add("FormClosingCleanup")
        Return True
    End Function

End Class

''' <summary>
''' A screen with an ink picture on an image column and an ink edit for a number.
''' </summary>
Public Class InkScreen
    Inherits swfrmBase

    ''' <summary>
    ''' The drawing column is an image type, and pain is a smallint to match the ink edit's
    ''' ZDataType.
    ''' </summary>
    Public Const TableDdl As String = "create table ink_screen (visit_id int not null primary key, drawing image, pain smallint, " & _
        "row_version smallint, create_dt datetime, update_dt datetime, create_employee_id int, update_employee_id int)"

    Public txtVisitId As New swTextBox With {.Name = "txtVisitId", .ZColumnName = "visit_id", .ZIsKey = True, .ZDataType = "Number", .Visible = False}
    Public picDrawing As Melralin.Solutions.inkcontrols.swInkPicture
    Public txtPain As New Melralin.Solutions.inkcontrols.swInkEditNumbers With {.ZColumnName = "pain", .ZDataType = "Smallint"}

    Public Sub New()
        ZTableName = "ink_screen"
        ZScreenId = 14
        picDrawing = New Melralin.Solutions.inkcontrols.swInkPicture With {.ZColumnName = "drawing"}
        txtVisitId.SetBounds(4, 4, 100, 24)
        txtPain.SetBounds(4, 32, 100, 24)
        picDrawing.SetBounds(110, 4, 200, 150)
        Controls.AddRange(New Control() {txtVisitId, txtPain, picDrawing})
    End Sub

    ''' <summary>
    ''' Draws one stroke across the picture with the mouse.
    ''' </summary>
    Public Sub DrawStroke()
        ' The handlers run in down, move, up order, with x set to 20 plus the handler name's
        ' length. That makes x 31 for down, 31 for move and 29 for up, all at y 30.
        For Each step_ In {"OnMouseDown", "OnMouseMove", "OnMouseUp"}
            ' OnMouseDown, OnMouseMove and OnMouseUp are protected members of Control, so they are
            ' found with non-public instance binding. Invoke dispatches virtually, so any override
            ' in swInkPicture runs with a left-button event.
            GetType(Control).GetMethod(step_, Reflection.BindingFlags.NonPublic Or Reflection.BindingFlags.Instance) _
                .Invoke(picDrawing, {New MouseEventArgs(MouseButtons.Left, 1, 20 + step_.Length, 30, 0)})
        Next
    End Sub

End Class

''' <summary>
''' A screen keyed by a text box.
''' </summary>
Public Class CodeScreen
    Inherits swfrmBase

    ''' <summary>
    ''' The key here is a Text column named "code", though the control keeps the name txtVisitId.
    ''' This screen sets no ZScreenId.
    ''' </summary>
    Public txtVisitId As New swTextBox With {.Name = "txtVisitId", .ZColumnName = "code", .ZIsKey = True, .ZDataType = "Text"}
    Public txtName As New swTextBox With {.ZColumnName = "name"}

    Public Sub New()
        ZTableName = "code_screen"
        ' The key box stays at the default top of 0, so moving txtName to 30 keeps the two from
        ' overlapping.
        txtName.Top = 30
        Controls.AddRange(New Control() {txtVisitId, txtName})
    End Sub

End Class
