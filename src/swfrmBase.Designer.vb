Imports System.Windows.Forms.TextBox

<Global.Microsoft.VisualBasic.CompilerServices.DesignerGenerated()> Partial Public Class swfrmBase
    Inherits System.Windows.Forms.Form


    'Form overrides dispose to clean up the component list.
    Protected Overrides Sub Dispose(ByVal disposing As Boolean)

        If disposing Then
            inkForm = Nothing
            inkForm2 = Nothing
            swInkPicture = Nothing
            swInkPicture2 = Nothing
            ClearBindings(Me)


            If Not (components Is Nothing) Then
                components.Dispose()

            End If
        End If
        MyBase.Dispose(disposing)
    End Sub

    'Required by the Windows Form Designer
    Private components As System.ComponentModel.IContainer

    Friend WithEvents SwButtonClose1 As Melralin.Solutions.swWindowControls.swButtonClose
    Friend WithEvents txtRowVersion As swWindowControls.swTextBox
    Friend WithEvents pbDetails As swAdditionalDetails.swButtonDetails
    Friend WithEvents txtCreateDt As swWindowControls.swTextBox
    Friend WithEvents txtUpdateDt As swWindowControls.swTextBox
    Friend WithEvents txtCreateEmployeeId As swWindowControls.swTextBox
    Friend WithEvents txtUpdateEmployeeId As swWindowControls.swTextBox
    'NOTE: The following procedure is required by the Windows Form Designer
    'It can be modified using the Windows Form Designer.  
    'Do not modify it using the code editor.
    <System.Diagnostics.DebuggerStepThrough()> Private Sub InitializeComponent()
        Me.txtRowVersion = New Melralin.Solutions.swWindowControls.swTextBox()
        Me.pbDetails = New swAdditionalDetails.swButtonDetails()
        Me.txtCreateDt = New swWindowControls.swTextBox
        Me.txtUpdateDt = New swWindowControls.swTextBox
        Me.txtCreateEmployeeId = New swWindowControls.swTextBox
        Me.txtUpdateEmployeeId = New swWindowControls.swTextBox
        Me.SuspendLayout()
        '
        'txtRowVersion
        '
        Me.txtRowVersion.Location = New System.Drawing.Point(448, 304)
        Me.txtRowVersion.Name = "txtRowVersion"
        Me.txtRowVersion.Size = New System.Drawing.Size(48, 24)
        Me.txtRowVersion.TabIndex = 0
        Me.txtRowVersion.Text = ""
        Me.txtRowVersion.Visible = False
        Me.txtRowVersion.Z_Val_FieldReference = Nothing
        Me.txtRowVersion.Z_Val_MaskEdit = ""
        Me.txtRowVersion.Z_Val_RegExPattern = Melralin.Solutions.swWindowControls.swTextBox.RegularExpressionModes.None
        Me.txtRowVersion.Z_Val_Required = False
        Me.txtRowVersion.Z_Val_ShowErrorIcon = False
        Me.txtRowVersion.Z_Val_ValidationMode = Melralin.Solutions.swWindowControls.swTextBox.ValidationModes.NotValidated
        Me.txtRowVersion.Z_Val_ValidText = Nothing
        Me.txtRowVersion.ZColumnName = "row_version"
        Me.txtRowVersion.ZControlId = 0
        Me.txtRowVersion.ZDataType = "Smallint"
        Me.txtRowVersion.ZIsKey = False
        Me.txtRowVersion.ZNotesMiscKey = False
        Me.txtRowVersion.ZScreenPartId = 0
        Me.txtRowVersion.ZTableName = Nothing
        '
        'pbDetails
        '
        Me.pbDetails.Anchor = CType((System.Windows.Forms.AnchorStyles.Bottom Or System.Windows.Forms.AnchorStyles.Right), System.Windows.Forms.AnchorStyles)
        Me.pbDetails.BackColor = System.Drawing.Color.Transparent
        Me.pbDetails.Location = New System.Drawing.Point(456, 288)
        Me.pbDetails.Name = "pbDetails"
        Me.pbDetails.Size = New System.Drawing.Size(40, 40)
        Me.pbDetails.SizeMode = System.Windows.Forms.PictureBoxSizeMode.CenterImage
        Me.pbDetails.TabIndex = 1
        Me.pbDetails.TabStop = False
        Me.pbDetails.Visible = False
        Me.pbDetails.ZColumnControl = Nothing
        Me.pbDetails.ZDetailType = melralin.solutions.globals.swglobals.AdditionalDetailsType.Notes
        Me.pbDetails.ZLabelControl = Nothing
        '
        'txtCreateDt
        '
        Me.txtCreateDt.Location = New System.Drawing.Point(392, 304)
        Me.txtCreateDt.Name = "txtCreateDt"
        Me.txtCreateDt.Size = New System.Drawing.Size(48, 24)
        Me.txtCreateDt.TabIndex = 2
        Me.txtCreateDt.Text = ""
        Me.txtCreateDt.Visible = False
        Me.txtCreateDt.Z_Val_FieldReference = Nothing
        Me.txtCreateDt.Z_Val_MaskEdit = ""
        Me.txtCreateDt.Z_Val_RegExPattern = Melralin.Solutions.swWindowControls.swTextBox.RegularExpressionModes.None
        Me.txtCreateDt.Z_Val_Required = False
        Me.txtCreateDt.Z_Val_ShowErrorIcon = False
        Me.txtCreateDt.Z_Val_ValidationMode = Melralin.Solutions.swWindowControls.swTextBox.ValidationModes.NotValidated
        Me.txtCreateDt.Z_Val_ValidText = Nothing
        Me.txtCreateDt.ZColumnName = "create_dt"
        Me.txtCreateDt.ZControlId = 0
        Me.txtCreateDt.ZDataType = "Date"
        Me.txtCreateDt.ZIsKey = False
        Me.txtCreateDt.ZNotesMiscKey = False
        Me.txtCreateDt.ZScreenPartId = 0
        Me.txtCreateDt.ZTableName = Nothing
        '
        'txtUpdateDt
        '
        Me.txtUpdateDt.Location = New System.Drawing.Point(344, 304)
        Me.txtUpdateDt.Name = "txtUpdateDt"
        Me.txtUpdateDt.Size = New System.Drawing.Size(48, 24)
        Me.txtUpdateDt.TabIndex = 3
        Me.txtUpdateDt.Text = ""
        Me.txtUpdateDt.Visible = False
        Me.txtUpdateDt.Z_Val_FieldReference = Nothing
        Me.txtUpdateDt.Z_Val_MaskEdit = ""
        Me.txtUpdateDt.Z_Val_RegExPattern = Melralin.Solutions.swWindowControls.swTextBox.RegularExpressionModes.None
        Me.txtUpdateDt.Z_Val_Required = False
        Me.txtUpdateDt.Z_Val_ShowErrorIcon = False
        Me.txtUpdateDt.Z_Val_ValidationMode = Melralin.Solutions.swWindowControls.swTextBox.ValidationModes.NotValidated
        Me.txtUpdateDt.Z_Val_ValidText = Nothing
        Me.txtUpdateDt.ZColumnName = "update_dt"
        Me.txtUpdateDt.ZControlId = 0
        Me.txtUpdateDt.ZDataType = "Date"
        Me.txtUpdateDt.ZIsKey = False
        Me.txtUpdateDt.ZNotesMiscKey = False
        Me.txtUpdateDt.ZScreenPartId = 0
        Me.txtUpdateDt.ZTableName = Nothing
        '
        'txtCreateEmployeeId
        '
        Me.txtCreateEmployeeId.Location = New System.Drawing.Point(256, 304)
        Me.txtCreateEmployeeId.Name = "txtCreateEmployeeId"
        Me.txtCreateEmployeeId.Size = New System.Drawing.Size(48, 24)
        Me.txtCreateEmployeeId.TabIndex = 4
        Me.txtCreateEmployeeId.Text = ""
        Me.txtCreateEmployeeId.Visible = False
        Me.txtCreateEmployeeId.Z_Val_FieldReference = Nothing
        Me.txtCreateEmployeeId.Z_Val_MaskEdit = ""
        Me.txtCreateEmployeeId.Z_Val_RegExPattern = Melralin.Solutions.swWindowControls.swTextBox.RegularExpressionModes.None
        Me.txtCreateEmployeeId.Z_Val_Required = False
        Me.txtCreateEmployeeId.Z_Val_ShowErrorIcon = False
        Me.txtCreateEmployeeId.Z_Val_ValidationMode = Melralin.Solutions.swWindowControls.swTextBox.ValidationModes.NotValidated
        Me.txtCreateEmployeeId.Z_Val_ValidText = Nothing
        Me.txtCreateEmployeeId.ZColumnName = "create_employee_id"
        Me.txtCreateEmployeeId.ZControlId = 0
        Me.txtCreateEmployeeId.ZDataType = "Number"
        Me.txtCreateEmployeeId.ZIsKey = False
        Me.txtCreateEmployeeId.ZNotesMiscKey = False
        Me.txtCreateEmployeeId.ZScreenPartId = 0
        Me.txtCreateEmployeeId.ZTableName = Nothing
        '
        'txtUpdateEmployeeId
        '
        Me.txtUpdateEmployeeId.Location = New System.Drawing.Point(296, 304)
        Me.txtUpdateEmployeeId.Name = "txtUpdateEmployeeId"
        Me.txtUpdateEmployeeId.Size = New System.Drawing.Size(48, 24)
        Me.txtUpdateEmployeeId.TabIndex = 5
        Me.txtUpdateEmployeeId.Text = ""
        Me.txtUpdateEmployeeId.Visible = False
        Me.txtUpdateEmployeeId.Z_Val_FieldReference = Nothing
        Me.txtUpdateEmployeeId.Z_Val_MaskEdit = ""
        Me.txtUpdateEmployeeId.Z_Val_RegExPattern = Melralin.Solutions.swWindowControls.swTextBox.RegularExpressionModes.None
        Me.txtUpdateEmployeeId.Z_Val_Required = False
        Me.txtUpdateEmployeeId.Z_Val_ShowErrorIcon = False
        Me.txtUpdateEmployeeId.Z_Val_ValidationMode = Melralin.Solutions.swWindowControls.swTextBox.ValidationModes.NotValidated
        Me.txtUpdateEmployeeId.Z_Val_ValidText = Nothing
        Me.txtUpdateEmployeeId.ZColumnName = "update_employee_id"
        Me.txtUpdateEmployeeId.ZControlId = 0
        Me.txtUpdateEmployeeId.ZDataType = "Number"
        Me.txtUpdateEmployeeId.ZIsKey = False
        Me.txtUpdateEmployeeId.ZNotesMiscKey = False
        Me.txtUpdateEmployeeId.ZScreenPartId = 0
        Me.txtUpdateEmployeeId.ZTableName = Nothing
        '
        'swfrmBase
        '
        Me.AutoScaleBaseSize = New System.Drawing.Size(7, 17)
        Me.ClientSize = New System.Drawing.Size(512, 342)
        Me.Controls.Add(Me.txtUpdateEmployeeId)
        Me.Controls.Add(Me.txtCreateEmployeeId)
        Me.Controls.Add(Me.txtUpdateDt)
        Me.Controls.Add(Me.txtCreateDt)
        Me.Controls.Add(Me.pbDetails)
        Me.Controls.Add(Me.txtRowVersion)
        Me.Font = New System.Drawing.Font("Microsoft Sans Serif", 11.25!, System.Drawing.FontStyle.Regular, System.Drawing.GraphicsUnit.Point, CType(0, Byte))
        Me.FormBorderStyle = System.Windows.Forms.FormBorderStyle.FixedSingle
        Me.HelpButton = True
        Me.MaximizeBox = False
        Me.MinimizeBox = False
        Me.Name = "swfrmBase"
        Me.StartPosition = System.Windows.Forms.FormStartPosition.CenterParent
        Me.Text = "Standard"
        Me.ResumeLayout(False)

    End Sub


End Class
