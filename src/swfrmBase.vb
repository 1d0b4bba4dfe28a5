' A base Windows form that builds its own data access from the controls placed on it. On load it
' walks the control tree, collects each bound control's column into select, update and insert
' statements, fills a dataset table named by ZTableName, and binds the controls to that table.
' Key-flagged controls supply where-clause parameters and the default values for a new row, and an
' empty select result makes the form start a new row. Save validates, stamps row_version and the
' audit columns, pushes ink strokes into image parameters, writes the changed rows through the
' adapter, then records audit entries and per-screen notes. Derived screens plug in through
' overridable hook functions that load, Save, reset and erase call at fixed points, and state is
' shared through globals such as the connection, current visit and employee id.
Option Explicit On 

#Region " Imports "
Imports System.Windows.Forms
Imports Melralin.Solutions.swWindowControls
Imports System.Data
Imports System.Data.SqlClient
Imports System.Drawing.Text
Imports melralin.solutions
Imports melralin.solutions.globals.swglobals
Imports melralin.solutions.inkcontrols
Imports melralin.solutions.swdbhelper
Imports Melralin.Solutions.CycleButton
Imports Microsoft.Ink
Imports Microsoft.VisualBasic
Imports System.ComponentModel
#End Region

''' <summary>
''' Keeps the generated SQL text, adapter, dataset and ink objects in public fields declared after
''' the methods, so derived screens can read or adjust them between the hook calls.
''' </summary>
Public Class swfrmBase
    Inherits System.Windows.Forms.Form

    ''' <summary>
    ''' Centers the form over its parent and sets the global notes key to 0, so a value left by
    ''' another form is cleared until SetGlobalVariables assigns this form's key on load or
    ''' activation.
    ''' </summary>
    Public Sub New()
        MyBase.New()

        'This call is required by the Windows Form Designer.
        InitializeComponent()

        'Add any initialization after the InitializeComponent() call.
        StartPosition = Windows.Forms.FormStartPosition.CenterParent
        gNotesMiscKey = 0


    End Sub

    ''' <summary>
    ''' Setting the screen id also gives the details picture box the negated id, e.g. screen 12 sets
    ''' pbDetails.ScreenId to -12; load repeats the same assignment before reading the notes.
    ''' </summary>
    <DesignerSerializationVisibility(DesignerSerializationVisibility.Visible)> _
    Public Property ZScreenId() As Integer
        Get
            Return pintScreenId
        End Get

        Set(ByVal Value As Integer)
            pintScreenId = Value
            pbDetails.ScreenId = Value * -1
        End Set
    End Property
    ''' <summary>
    ''' Names both the dataset table and the database table used in the generated SQL; an empty name
    ''' makes load skip all database work and makes Save return True without writing anything.
    ''' </summary>
    <DesignerSerializationVisibility(DesignerSerializationVisibility.Visible)> _
    Public Property ZTableName() As String
        Get
            Return sTableName

        End Get
        Set(ByVal Value As String)
            sTableName = Value
        End Set
    End Property


    <DesignerSerializationVisibility(DesignerSerializationVisibility.Visible)> _
    Public Property ZHelpId() As Integer
        Get
            Return pintHelpId
        End Get
        Set(ByVal Value As Integer)
            pintHelpId = Value
        End Set
    End Property

    ''' <summary>
    ''' Nothing or an empty string makes the help handler open the help file's table of contents
    ''' instead of a topic.
    ''' </summary>
    <DesignerSerializationVisibility(DesignerSerializationVisibility.Visible)> _
    Public Property ZHelpTopic() As String
        Get
            Return sHelpTopic
        End Get
        Set(ByVal Value As String)
            sHelpTopic = Value
        End Set
    End Property

    ''' <summary>
    ''' Reformats the create-date text box with a two-digit month and day and a four-digit year
    ''' separated by slashes; empty text returns an empty string, and text that CDate cannot parse
    ''' throws to the caller.
    ''' </summary>
    Public Function GetCreateDt() As String
        If txtCreateDt.Text = "" Then
            Return ""
        Else
            Return CDate(txtCreateDt.Text).ToString("MM/dd/yyyy")
        End If

    End Function

    ''' <summary>
    ''' Delegates to the overridable FormClosingCleanup hook; the hook's return value is ignored and
    ''' this handler does not set e.Cancel, so the close proceeds regardless of what the hook
    ''' returns.
    ''' </summary>
    Private Sub swfrmBase_FormClosing(ByVal sender As Object, ByVal e As System.Windows.Forms.FormClosingEventArgs) Handles MyBase.FormClosing
        ' FormClosing event handles the formClosing event for every form.
        FormClosingCleanup()
    End Sub

    ''' <summary>
    ''' Runs the whole load sequence: LoadStart hook, SQL generation from the controls, dataset
    ''' fill, command creation, then either a new row with key defaults or audit keys from the
    ''' fetched row, then bindings, ink, the details box and the LoadComplete hook. The order
    ''' matters because CreateBinds reads the current row and adds parameters to the insert and
    ''' update commands that LoadAdapterStatements must already have created.
    ''' </summary>
    Public Sub swfrmStandard_Load(ByVal sender As Object, ByVal e As System.EventArgs) Handles MyBase.Load
        'Gets information about the form and its controls from the database and creates
        'the data aware controls.
        Dim sSQL As String = ""

        ' Resets the key-default count and the notes key; -1 means no notes-key text box supplied
        ' a value, which SetGlobalVariables replaces with the current visit id.
        nDefaults = 0
        nNotesMiscKey = -1

        'Create a dataset and fill it from the database table.
        'If there are no rows to fetch, then add a row to the dataset.
        bInkPicturePresent = False

        ' Timing trace written to the log file only while class debugging is switched on; the same
        ' pattern repeats after each load step below.
        If gDebugWriteClassInfo Then
            LogErrorToFile("Start classes load" & Now.ToString)
        End If

        ' On a fresh form bNew is still False here, because whether the record is new is decided
        ' only after the fill below.
        LoadStart(bNew)

        ' Design mode and table-less forms skip all database work; the ink, details box and
        ' LoadComplete steps after this block still run for them.
        If Not Me.DesignMode And Not Me.sTableName = "" Then
            ' With bAlwaysReconnect set, the shared connection is closed first so the Open below
            ' starts a fresh connection.
            If dbHelper.bAlwaysReconnect Then
                gDBConnection1.Close()
            End If

            If gDBConnection1.State <> ConnectionState.Open Then
                gDBConnection1.Open()
            End If

            ' The adapter starts with placeholder select text; GetSQL adds key parameters to this
            ' SelectCommand while collecting columns, and the real statement text is assigned only
            ' afterwards.
            myDataAdapter = New SqlDataAdapter("x", gDBConnection1)
            ' Walks every control from the form down, accumulating sSelectSQL, sUpdateSQL, the
            ' insert column and bind lists and sWhereSQL, and sets bInkPicturePresent when an ink
            ' picture is found. This call sits outside the Try below, so a key value that fails to
            ' convert throws out of the load handler.
            GetSQL(sSQL, Me, True)
            If gDebugWriteClassInfo Then
                LogErrorToFile("Classes: after get SQL" & Now.ToString)
            End If

            Try
                ' AddWithKey brings the primary key into the table schema along with the columns.
                myDataAdapter.SelectCommand.CommandText = sSelectSQL
                myDataAdapter.MissingSchemaAction = MissingSchemaAction.AddWithKey

                ' intRows is the number of rows returned by the key-filtered select; zero means no
                ' saved record exists for the key values the controls held.
                intRows = myDataAdapter.Fill(myDataset, sTableName)
                If gDebugWriteClassInfo Then
                    LogErrorToFile("Classes: after get SQL" & Now.ToString)
                End If

                ' Must run before CreateBinds, because CreateBinds calls LoadAdapterBinds, which
                ' adds parameters to the insert and update commands created here.
                LoadAdapterStatements()
                If gDebugWriteClassInfo Then
                    LogErrorToFile("Classes: after load adapter" & Now.ToString)
                End If

                ' Zero rows switches the form to new-record mode; any other count is treated as an
                ' existing record bound through the currency manager's current row.
                If intRows = 0 Then
                    'The form is opened for input of a new data set.
                    bNew = True
                    ' Key values recorded by BuildSQLParts become column defaults, so the row
                    ' added next starts with its keys already filled in.
                    LoadDefaultValues()
                    ' AddNew on the currency manager appends the blank row that the bindings
                    ' created in CreateBinds will edit.
                    BindingContext(myDataset, sTableName).AddNew()
                    bFetchedFromDatabase = False
                Else
                    bFetchedFromDatabase = True
                    bNew = False
                    ' Copies patient, case and visit ids from the fetched row into the audit
                    ' fields used by SaveAuditData and UpdateDynamicCombo.
                    SetAuditVariables()
                End If

                ' Binding happens after the row exists because several branches of CreateBinds
                ' read the current row to set initial checked states and load stored ink.
                CreateBinds(Me)

                If gDebugWriteClassInfo Then
                    LogErrorToFile("Classes: after create binds" & Now.ToString)
                End If

                ' Commits the added or current row so it is stored in the table; an exception from
                ' the commit is swallowed so load continues.
                Try
                    BindingContext(myDataset, sTableName).EndCurrentEdit()
                Catch ex As Exception

                End Try

                If gDebugWriteClassInfo Then
                    LogErrorToFile("Classes: after end current edit" & Now.ToString)
                End If


            Catch ex As Exception
                ' Any failure from the fill through binding is shown to the user as a message box,
                ' and load carries on with whatever had been bound.
                MessageBox.Show(ex.Message)
            End Try


            ' Clears the MDI status bar text and colour, e.g. the "Information Saved!" message
            ' that Save leaves in light sky blue.
            gMdiStatusBar.Text = ""
            gMdiStatusBar.BackColor = Color.AntiqueWhite
        End If

        ' The form background turns white when ink is present, and the stroke count after the
        ' stored ink is loaded is kept so ScreenHasChanges can detect drawing by comparing counts.
        If bInkPicturePresent Then
            Me.BackColor = Color.White
            nInkPictureOriginalStrokes = swInkPicture.Ink.Strokes.Count

            If gDebugWriteClassInfo Then
                LogErrorToFile("Classes: after bInkPicturePresent" & Now.ToString)
            End If

        End If

        ' Publishes this screen's id and notes key to the globals; the Activated handler repeats
        ' this each time the form is brought forward.
        Me.SetGlobalVariables()

        ' When the derived screen asked for additional details, the details box is shown with its
        ' top-left corner 40 pixels in from the right and bottom of the display area and loaded
        ' with the stored note for the current visit and this screen.
        If ShowDetails <> AdditionalDetailsType.None Then

            pbDetails.Visible = True
            pbDetails.SizeMode = PictureBoxSizeMode.CenterImage
            pbDetails.BringToFront()
            pbDetails.Location = New Point(Me.DisplayRectangle.Right - 40, Me.DisplayRectangle.Bottom - 40)
            pbDetails.ScreenId = ZScreenId * -1
            pbDetails.Notes = GetScreenNotes()

            ' A non-blank stored note gives the box the checked colour so the user sees that a
            ' note exists.
            If Not pbDetails.Notes.Trim = "" Then
                pbDetails.BackColor = gCheckedColor2
            End If
        End If


        If gDebugWriteClassInfo Then
            LogErrorToFile("Classes: before load complete" & Now.ToString)
        End If

        ' bNew now reflects the fill result: True when the select returned no row and a new one
        ' was added.
        LoadComplete(bNew)


        If gDebugWriteClassInfo Then
            LogErrorToFile("Classes: after load completet" & Now.ToString)
        End If

    End Sub

    ''' <summary>
    ''' Returns True when nothing needs writing or the write succeeded, and False when validation,
    ''' key generation, SaveBegin or the database update failed. With bManualSave the base only
    ''' validates and calls SaveComplete, leaving the write to the derived form.
    ''' </summary>
    Public Function Save() As Boolean

        ' Read-only mode and bDontSaveChanges both report success without touching the database,
        ' so a caller cannot tell them apart from a real save.
        If bDontSaveChanges Or gSystemReadOnly Then
            Save = True
            Exit Function
        End If

        ' A form with no table has nothing to write and reports success.
        If Me.ZTableName = "" Then
            Return True
        End If

        ' The manual path runs the same validation as the normal path but skips keys, stamping,
        ' the adapter update, auditing and notes.
        If bManualSave Then

            ' sErrorMessages is a fixed array; clearing it through IList resets every slot to
            ' Nothing before validation refills it via AddErrorMessage.
            CType(sErrorMessages, IList).Clear()
            bFormHasErrors = False
            nErrorCount = 0

            'Validate the form to see if any information entered is valid according
            'to the table definition.
            If Not ValidateForm() Then

                ' A False from ValidateForm stops the save without showing any collected messages;
                ' displaying them is left to the override.
                Return False
            Else ' validate
                ' ValidateForm can return True while still having added messages; any message
                ' blocks the save and all collected messages are shown in one box.
                If nErrorCount > 0 Then
                    DisplayErrorMessages(nErrorCount)
                    Return False

                Else
                    ' validate
                    SaveComplete()
                    Save = True
                End If
            End If
        Else

            ' Same reset of the message array, error flag and count as the manual path, so
            ' messages from an earlier failed save do not carry over.
            CType(sErrorMessages, IList).Clear()
            bFormHasErrors = False
            nErrorCount = 0

            'Validate the form to see if any information entered is valid according
            'to the table definition.
            If Not ValidateForm() Then

                Return False
            Else ' validate
                If nErrorCount > 0 Then
                    DisplayErrorMessages(nErrorCount)
                    Return False

                Else


                    'if this form is used to add a new record, get a new key for that record.
                    If bNew Then
                        ' GetNewKey lets a derived form assign the new record's key before any
                        ' column values are stamped; False aborts the save.
                        If Not GetNewKey() Then
                            Return False
                        End If
                    End If

                    ' SaveBegin can veto the save after keys exist but before control values are
                    ' pushed into the row.
                    If Not SaveBegin() Then
                        Return False
                    End If

                    ' Pushes control state into the current row: disabled radio buttons clear
                    ' their column, empty or -1 combos and mask-only text boxes become DBNull, and
                    ' learning combos are written to their own table.
                    UpdateScreenSaveValues(Me)

                    'A new record or a record without a row version starts at 1,
                    'otherwise the row_version column is incremented before it is saved to the database.
                    If bNew Or (CType(Me.BindingContext(myDataset, ZTableName), CurrencyManager).Current("row_version") Is Convert.DBNull) Then
                        ' New rows and rows whose row_version is DBNull start at version 1; the
                        ' table must have a row_version column or this indexer throws.
                        CType(Me.BindingContext(myDataset, ZTableName), CurrencyManager).Current("row_version") = 1
                    Else
                        ' An existing row read with row_version 4 is saved with 5; nRowVersion is
                        ' a Short, so incrementing 32767 overflows and throws.
                        nRowVersion = CType(Me.BindingContext(myDataset, ZTableName), CurrencyManager).Current("row_version")
                        nRowVersion = CShort(nRowVersion + 1)
                        CType(Me.BindingContext(myDataset, ZTableName), CurrencyManager).Current("row_version") = nRowVersion
                    End If

                    ' Audit columns are stamped only when the table has them: update_dt and
                    ' update_employee_id on every save, create_dt and create_employee_id only for
                    ' a new row.
                    If myDataset.Tables(ZTableName).Columns.Contains("update_dt") Then
                        CType(Me.BindingContext(myDataset, ZTableName), CurrencyManager).Current("update_dt") = Now

                    End If

                    If myDataset.Tables(ZTableName).Columns.Contains("update_employee_id") Then
                        CType(Me.BindingContext(myDataset, ZTableName), CurrencyManager).Current("update_employee_id") = gnEmployeeId
                    End If

                    If bNew Then
                        If myDataset.Tables(ZTableName).Columns.Contains("create_dt") Then
                            CType(Me.BindingContext(myDataset, ZTableName), CurrencyManager).Current("create_dt") = Now
                        End If

                        If myDataset.Tables(ZTableName).Columns.Contains("create_employee_id") Then
                            CType(Me.BindingContext(myDataset, ZTableName), CurrencyManager).Current("create_employee_id") = gnEmployeeId
                        End If
                        ' After a first save the audit ids are refreshed from the newly filled
                        ' row.
                        SetAuditVariables()

                    End If


                    ' Commits the edits made through the currency manager so GetChanges below sees
                    ' them as modified or added rows.
                    CType(BindingContext(myDataset, sTableName), CurrencyManager).EndCurrentEdit()
                    'If the ink picture column is present add a new paramater to the adapter.
                    'This sets the value of the image column for the table to the image stored 
                    'in the ink picture control.

                    Try
                        ' The ink image parameters are set only when the treatment screen is not
                        ' hiding an image. The first save adds the parameters to both commands and
                        ' later saves only refresh their values, which bAlreadySetPictureBind
                        ' tracks.
                        If Not (gOnTreatmentScreen And (gHideTreatmentImageAP Or gHideTreatmentImageLat)) Then
                            If bInkPicturePresent Then
                                If Not bAlreadySetPictureBind Then

                                    ' On a tablet the strokes live in the ink picture's own Ink,
                                    ' otherwise in its overlay, matching where CreateBinds
                                    ' attached inkForm.
                                    If gRunningOnTabletPC Then

                                        ' The serialized strokes are given directly as the
                                        ' parameter value rather than through a source column, so
                                        ' the image column is written from the control even though
                                        ' no data binding exists for it.
                                        myDataAdapter.InsertCommand.Parameters.Add(New SqlParameter("@" & sInkColumn, SqlDbType.Image)).Value = swInkPicture.Ink.Save()
                                        myDataAdapter.UpdateCommand.Parameters.Add(New SqlParameter("@" & sInkColumn, SqlDbType.Image)).Value = swInkPicture.Ink.Save()

                                        ' An empty sInkColumn2 means only one ink picture on the
                                        ' form carries a column.
                                        If Not sInkColumn2 = "" Then

                                            myDataAdapter.InsertCommand.Parameters.Add(New SqlParameter("@" & sInkColumn2, SqlDbType.Image)).Value = swInkPicture2.Ink.Save()
                                            myDataAdapter.UpdateCommand.Parameters.Add(New SqlParameter("@" & sInkColumn2, SqlDbType.Image)).Value = swInkPicture2.Ink.Save()


                                        End If
                                    Else

                                        ' Off a tablet the same parameters are filled from the
                                        ' overlay's Ink of each picture.
                                        myDataAdapter.InsertCommand.Parameters.Add(New SqlParameter("@" & sInkColumn, SqlDbType.Image)).Value = swInkPicture._inkOverlay.Ink.Save()
                                        myDataAdapter.UpdateCommand.Parameters.Add(New SqlParameter("@" & sInkColumn, SqlDbType.Image)).Value = swInkPicture._inkOverlay.Ink.Save()

                                        If Not sInkColumn2 = "" Then

                                            myDataAdapter.InsertCommand.Parameters.Add(New SqlParameter("@" & sInkColumn2, SqlDbType.Image)).Value = swInkPicture2._inkOverlay.Ink.Save()
                                            myDataAdapter.UpdateCommand.Parameters.Add(New SqlParameter("@" & sInkColumn2, SqlDbType.Image)).Value = swInkPicture2._inkOverlay.Ink.Save()

                                        End If


                                    End If


                                    ' Marks the image parameters as present so later saves look
                                    ' them up by name instead of adding them a second time.
                                    bAlreadySetPictureBind = True
                                Else

                                    ' Later saves overwrite the values of the existing image
                                    ' parameters with the current strokes.
                                    If gRunningOnTabletPC Then


                                        myDataAdapter.InsertCommand.Parameters.Item("@" & sInkColumn).Value = swInkPicture.Ink.Save()
                                        myDataAdapter.UpdateCommand.Parameters.Item("@" & sInkColumn).Value = swInkPicture.Ink.Save()

                                        If Not sInkColumn2 = "" Then
                                            myDataAdapter.InsertCommand.Parameters.Item("@" & sInkColumn2).Value = swInkPicture2.Ink.Save()
                                            myDataAdapter.UpdateCommand.Parameters.Item("@" & sInkColumn2).Value = swInkPicture2.Ink.Save()
                                        End If

                                    Else


                                        myDataAdapter.InsertCommand.Parameters.Item("@" & sInkColumn).Value = swInkPicture._inkOverlay.Ink.Save()
                                        myDataAdapter.UpdateCommand.Parameters.Item("@" & sInkColumn).Value = swInkPicture._inkOverlay.Ink.Save()

                                        If Not sInkColumn2 = "" Then
                                            myDataAdapter.InsertCommand.Parameters.Item("@" & sInkColumn2).Value = swInkPicture2._inkOverlay.Ink.Save()
                                            myDataAdapter.UpdateCommand.Parameters.Item("@" & sInkColumn2).Value = swInkPicture2._inkOverlay.Ink.Save()

                                        End If


                                    End If
                                End If
                            End If
                        ElseIf bInkPicturePresent And Not bAlreadySetPictureBind Then
                            ' While the treatment image is hidden, the ink columns keep the row's
                            ' stored value.
                            LoadAdapterBinds(myDataAdapter, sInkColumn, SqlDbType.Image)
                            If Not sInkColumn2 = "" Then
                                LoadAdapterBinds(myDataAdapter, sInkColumn2, SqlDbType.Image)
                            End If
                            ' Marks the image parameters as added so this branch does not bind
                            ' them a second time on the next save.
                            bAlreadySetPictureBind = True
                        End If 'gontreatmentscreen


                        ' The connection is handled the same way as on load: closed when
                        ' reconnecting is forced, then opened if not open.
                        If dbHelper.bAlwaysReconnect Then
                            gDBConnection1.Close()

                        End If

                        If gDBConnection1.State <> ConnectionState.Open Then
                            gDBConnection1.Open()
                        End If

                        'If the form represents and old record use the modified component of the dataset to for the update.
                        'If the form represents a completely new record just use the added component of the dataset.
                        Dim dtDiff As DataSet
                        ' For an existing record only modified rows are passed to the adapter;
                        ' when none are modified and ink is present, the unchanged rows are passed
                        ' as well, since drawing strokes does not modify the dataset.
                        If Not bNew Then
                            dtDiff = myDataset.GetChanges(DataRowState.Modified)
                            If Not dtDiff Is Nothing Then
                                myDataAdapter.Update(dtDiff, sTableName)
                            Else
                                If bInkPicturePresent Then
                                    dtDiff = myDataset.GetChanges(DataRowState.Unchanged)
                                    If Not dtDiff Is Nothing Then
                                        myDataAdapter.Update(dtDiff, sTableName)

                                    End If
                                End If
                            End If

                        Else
                            ' A new record is written from the added rows only, through the
                            ' generated insert command.
                            Dim dtAdded As DataSet = myDataset.GetChanges(DataRowState.Added)
                            If Not dtAdded Is Nothing Then
                                myDataAdapter.Update(dtAdded, sTableName)

                            End If
                        End If

                        'If we would normally be auditing, then do the next line.  If we aren't auditing, then skip.
                        If gEnableAuditing Then
                            ' Auditing runs before AcceptChanges because it compares each column's
                            ' Original and Current versions, which AcceptChanges would make equal.
                            SaveAuditData()
                        End If

                    Catch ex As Exception
                        MessageBox.Show(ex.Message)
                        Return False
                    End Try

                    'Accept the changes made to the table.
                    myDataset.AcceptChanges()
                    ' Screen notes are saved after the record, against the current visit and this
                    ' screen, only when the details box is enabled.
                    If ShowDetails <> AdditionalDetailsType.None Then
                        If gSystemDebugLevel > 1 Then
                            LogErrorToFile("********** START SAVE SCREEN NOTES: " & gnCurrentPatientName & " **************")
                            LogErrorToFile("Visit id: " & gnCurrentVisitId.ToString & " **************")
                        End If

                        SaveScreenNotes()
                        If gSystemDebugLevel > 1 Then
                            LogErrorToFile("********** END SAVE SCREEN NOTES: " & gnCurrentPatientName & " **************")
                            LogErrorToFile("Visit id: " & gnCurrentVisitId.ToString & " **************")
                        End If
                    End If


                    ' Once saved, the row counts as existing, so the next Save sends the modified
                    ' rows through the update command and increments row_version.
                    bNew = False
                    SaveComplete()

                    ' The success message stays in light sky blue on the status bar until the next
                    ' load clears it.
                    gMdiStatusBar.BackColor = Color.LightSkyBlue
                    gMdiStatusBar.Text = "Information Saved!"

                    Save = True

                End If
            End If
        End If
    End Function

    ''' <summary>
    ''' For an existing record, discards unsaved edits and restores check boxes, radio buttons and
    ''' ink from the row; a new record is left untouched and reports success.
    ''' </summary>
    Public Function ResetForm() As Boolean
        'This method is used to reset the form after a record has been saved or to clear a form
        'of a record when a user wishes to input another record.

        'Since this is a new record, do not reject the changes.
        If bNew Then
            ' A new record has no stored values to roll back to.
            Return True
        End If

        'This is an existing record, reject the update.
        myDataset.RejectChanges()
        ' After RejectChanges restores original values, AcceptChanges marks the rows unchanged so
        ' ScreenHasChanges finds nothing afterwards.
        myDataset.AcceptChanges()

        'This function resets radio buttons and check boxes, so that they will appear
        'unchecked after the update.


        ResetCheckAndRadioFields(Me)

        ' Runs the FormReset hook only after bindings and controls reflect the rolled-back row.
        FormReset()

        Return True

    End Function

    ''' <summary>
    ''' Blanks every visible bound control and its column in the current row, then calls the
    ''' EraseFormData hook; the row is not written until a later Save.
    ''' </summary>
    Public Function FormDataErase() As Boolean
        ClearAllData(Me)

        EraseFormData()

    End Function

    ''' <summary>
    ''' Return False to abort Save silently, or add messages with AddErrorMessage and return True to
    ''' abort with a message box.
    ''' </summary>
    Public Overridable Function ValidateForm() As Boolean
        Return True
    End Function
    ''' <summary>
    ''' Called by Save only for a new record, after validation and before audit columns are stamped;
    ''' False aborts the save.
    ''' </summary>
    Public Overridable Function GetNewKey() As Boolean
        Return True
    End Function
    ''' <summary>
    ''' Called after validation and key generation but before control values are pushed into the
    ''' row; False aborts the save.
    ''' </summary>
    Public Overridable Function SaveBegin() As Boolean
        Return True
    End Function
    ''' <summary>
    ''' Called after a successful write and notes save, and on the manual-save path right after
    ''' validation passes.
    ''' </summary>
    Public Overridable Function SaveComplete() As Boolean
        Return True
    End Function
    ''' <summary>
    ''' Called first in load, before any SQL is built; NewForm is bNew as it stands at that moment.
    ''' </summary>
    Public Overridable Function LoadStart(ByVal NewForm As Boolean) As Boolean
        Return True
    End Function
    ''' <summary>
    ''' Called last in load, after bindings, ink, globals and the details box are ready; NewForm
    ''' tells whether the select found no row.
    ''' </summary>
    Public Overridable Function LoadComplete(ByVal NewForm As Boolean) As Boolean
        Return True
    End Function
    ''' <summary>
    ''' Called by ResetForm after the row is rolled back and check, radio and ink controls are
    ''' restored.
    ''' </summary>
    Public Overridable Function FormReset() As Boolean
        Return True
    End Function
    ''' <summary>
    ''' Called by FormDataErase after ClearAllData has blanked the controls and their columns.
    ''' </summary>
    Public Overridable Function EraseFormData() As Boolean

        Return True

    End Function

    ''' <summary>
    ''' Consulted by ScreenHasData only after no control and no note showed data; the base reports
    ''' none.
    ''' </summary>
    Public Overridable Function ScreenHasDataCustom() As Boolean
        Return False
    End Function

    Public Overridable Function MaintainLinkedScreens() As Boolean
        Return False
    End Function

    ''' <summary>
    ''' Run from the FormClosing handler.
    ''' </summary>
    Public Overridable Function FormClosingCleanup() As Boolean
        Return True
    End Function


    ''' <summary>
    ''' Called from the Activated handler after the globals are republished.
    ''' </summary>
    Public Overridable Function FormActivated() As Boolean
        'This seems to work better than an activate event.
        'The activate event fired before the previous form was closed.
        Return True
    End Function

    ''' <summary>
    ''' Reports True for any added or deleted row, any column whose Original and Current values
    ''' differ, or an ink stroke count different from the one taken on load. bSkipSave makes it
    ''' report False without checking.
    ''' </summary>
    Public Function ScreenHasChanges() As Boolean
        'This function checks all tables for added or deleted rows and any 
        'modified rows.  If none of these cases exist, then the user
        'hasn't changed any important fields (not counting buttons for example that toggle visibility)
        'and we wouldn't need to bother checking them for changes.
        Dim dataTab As DataTable
        Dim dataRow As DataRow
        Dim dataCol As DataColumn

        If bSkipSave Then
            ScreenHasChanges = False
            Exit Function
        End If


        Try
            ' We have to end the current edit so that the current row gets stored in the table.
            Me.BindingContext(Me.myDataset, sTableName).EndCurrentEdit()

            'Loop thru each table.
            For Each dataTab In myDataset.Tables
                'Loop thru each row of table.
                For Each dataRow In dataTab.Rows
                    ' Added rows have no Original version and deleted rows no Current one, so both
                    ' are answered before the column loop reads the two versions.
                    If dataRow.RowState = DataRowState.Added Or dataRow.RowState = DataRowState.Deleted Then
                        Return True
                    End If

                    'Loop thru each column of the row.
                    For Each dataCol In dataTab.Columns
                        ' Equals on the boxed values compares by value, so 5 against 5 matches,
                        ' but DBNull against an empty string counts as a change.
                        If Not dataRow(dataCol.ColumnName, DataRowVersion.Original).Equals _
                            (dataRow(dataCol.ColumnName, DataRowVersion.Current)) Then
                            'If the original version of the column holds a different value than the current 
                            'version, there has been a modification in this column.

                            Return True

                        End If
                    Next
                Next

            Next
        Catch ex As Exception

            ' Any exception during the scan reports no changes.
            ScreenHasChanges = False
            Exit Function

        End Try

        ' Strokes do not touch the dataset, so ink edits are detected only through the count taken
        ' on load; erasing one stroke and drawing another leaves the count equal and reports no
        ' change.
        If bInkPicturePresent Then
            If nInkPictureOriginalStrokes <> swInkPicture.Ink.Strokes.Count Then
                Return True
            End If
        End If


        Return False
    End Function

    ''' <summary>
    ''' Same row and column comparison as ScreenHasChanges, applied to a caller-supplied dataset
    ''' without ending edits, checking ink or catching exceptions.
    ''' </summary>
    Public Function AnyDiff(ByVal p_dtDiff As DataSet) As Boolean
        Dim dataTab As DataTable
        Dim dataRow As DataRow
        Dim dataCol As DataColumn


        'Loop thru each table.
        For Each dataTab In p_dtDiff.Tables
            'Loop thru each row of table.
            For Each dataRow In dataTab.Rows
                If dataRow.RowState = DataRowState.Added Or dataRow.RowState = DataRowState.Deleted Then
                    Return True
                End If

                'Loop thru each column of the row.
                For Each dataCol In dataTab.Columns
                    If Not dataRow(dataCol.ColumnName, DataRowVersion.Original).Equals _
                    (dataRow(dataCol.ColumnName, DataRowVersion.Current)) Then
                        'If the original version of the column holds a different value than the current 
                        'version, there has been a modification in this column.

                        Return True

                    End If
                Next
            Next

        Next
        Return False

    End Function


    ''' <summary>
    ''' Keeps at most 10 messages at indexes 0 to 9; once nErrorCount reaches 10, further messages
    ''' are dropped and the count stays at 10.
    ''' </summary>
    Public Sub AddErrorMessage(ByVal Message As String)
        If nErrorCount = 10 Then
            Exit Sub

        End If

        sErrorMessages(nErrorCount) = Message
        nErrorCount += 1

    End Sub

    ''' <summary>
    ''' Joins the first ErrorCount messages, one per line, into a single message box; Save passes
    ''' nErrorCount, which AddErrorMessage caps at 10.
    ''' </summary>
    Public Sub DisplayErrorMessages(ByVal ErrorCount As Integer)
        Dim i As Integer
        Dim sErrorText As String = ""

        i = 0
        Do While i < ErrorCount

            sErrorText += sErrorMessages(i) + vbCrLf

            i += 1
        Loop

        MessageBox.Show(sErrorText)

    End Sub

    Private Sub BuildSQLParts(ByRef sSQL As String, ByVal sColumn As String, _
    ByVal sValue As String, ByVal nDataType As Integer, ByVal bIsKey As Boolean)

        ' Controls without a column name are left out of all statements.
        If sColumn = "" Then
            Exit Sub
        End If

        ' Each part starts bare and is comma-joined afterwards; GetSQL adds the keywords only at
        ' the top-level call.
        If sSelectSQL = "" Then
            sSelectSQL = sColumn
        Else
            sSelectSQL += ", " & sColumn
        End If
        If sUpdateSQL = "" Then
            sUpdateSQL = sColumn & " = @" & sColumn
        Else
            sUpdateSQL += ", " & sColumn & " = @" & sColumn
        End If
        If sInsertColumnsSQL = "" Then
            sInsertColumnsSQL = sColumn
            sInsertBindsSQL = "@" & sColumn
        Else
            sInsertColumnsSQL += ", " & sColumn
            sInsertBindsSQL += ", @" & sColumn
        End If
        ' Several key columns are joined with "and" in the where clause.
        If bIsKey Then
            If sWhereSQL = "" Then
                sWhereSQL = sColumn & " = @" & sColumn
            Else
                sWhereSQL += " and " & sColumn & " = @" & sColumn
            End If
            'Setup the paramaters for bind columns with sValue for the bind value.

            If sValue = "" Then
                ' An empty key value is bound as an empty VarChar and records no default value for
                ' new rows.
                myDataAdapter.SelectCommand.Parameters.Add(New SqlParameter("@" & sColumn, SqlDbType.VarChar)).Value = ""
            Else
                ' Type code 2 binds as Int and 3 as DateTime, anything else as VarChar; the text
                ' must convert, otherwise the Convert call throws.
                If nDataType = 2 Then
                    myDataAdapter.SelectCommand.Parameters.Add(New SqlParameter("@" & sColumn, SqlDbType.Int)).Value = Convert.ToInt32(sValue)
                ElseIf nDataType = 3 Then
                    myDataAdapter.SelectCommand.Parameters.Add(New SqlParameter("@" & sColumn, SqlDbType.DateTime)).Value = Convert.ToDateTime(sValue)
                Else
                    myDataAdapter.SelectCommand.Parameters.Add(New SqlParameter("@" & sColumn, SqlDbType.VarChar)).Value = sValue
                End If

                ' The default arrays have six slots, indexes 0 to 5, so a seventh non-empty key on
                ' one form throws an index error here.
                sDefaultColumns(nDefaults) = sColumn
                sDefaultValues(nDefaults) = sValue
                nDefaults += 1
            End If

        End If
    End Sub

    ''' <summary>
    ''' Recursively scans the control tree and feeds each bound control's column and current value
    ''' to BuildSQLParts with a type code: 1 text, 2 number, 3 date. Only the top-level call, with
    ''' bMainCaller True, wraps the collected parts into full select, update and insert statements,
    ''' so nested containers only add parts.
    ''' </summary>
    Private Sub GetSQL(ByRef sSQL As String, ByVal ctl As Control, ByVal bMainCaller As Boolean)

        Dim ctrl As Control
        Dim nDataType As Integer

        For Each ctrl In ctl.Controls
            'Do not add controls from the TabPage called SkipMe to the SQL statement
            If TypeOf ctrl.Parent Is TabPage Then
                ' The first control found on a tab page whose name starts with SkipMe ends the
                ' scan of that whole page, so none of its controls reach the SQL; each TabPage
                ' holding controls needs a name of at least six characters for this Substring.
                If ctrl.Parent.Name.Substring(0, 6) = "SkipMe" Then
                    Exit Sub
                End If
            End If


            ' Containers recurse before their own type checks, and each bound-type test below is a
            ' separate If rather than an ElseIf.
            If TypeOf ctrl Is TabPage Then
                GetSQL(sSQL, ctrl, False)
            ElseIf TypeOf ctrl Is Panel Then
                GetSQL(sSQL, ctrl, False)
            ElseIf TypeOf ctrl Is TabControl Then
                GetSQL(sSQL, ctrl, False)
            ElseIf TypeOf ctrl Is swGroupBox Then
                GetSQL(sSQL, ctrl, False)
            End If


            If TypeOf ctrl Is swRadioButton Then
                ' Only family-1 radio buttons contribute a column, and the value passed is the
                ' button's ZDatabaseValue.
                If CType(ctrl, swRadioButton).ZFamily = 1 Then
                    BuildSQLParts(sSQL, CType(ctrl, swRadioButton).ZColumnName, CType(ctrl, swRadioButton).ZDatabaseValue, 1, CType(ctrl, swRadioButton).ZIsKey)
                End If

            End If

            If TypeOf ctrl Is swCheckBox Then
                ' Check boxes pass "Y" as their value, so a key check box filters the select on
                ' "Y".
                BuildSQLParts(sSQL, CType(ctrl, swCheckBox).ZColumnName, "Y", 1, CType(ctrl, swCheckBox).ZIsKey)

            End If
            If TypeOf ctrl Is swTextBox Then


                ' Text boxes map ZDataType Number to 2 and Date to 3; every other type, BigInt and
                ' Decimal included, goes in as text.
                If CType(ctrl, swTextBox).ZDataType = "Number" Then
                    nDataType = 2
                Else
                    If CType(ctrl, swTextBox).ZDataType = "Date" Then
                        nDataType = 3
                    Else
                        nDataType = 1
                    End If
                End If


                'If the column is a primary key and the value is empty add something for sValue; i.e. something. This will make
                'the primary key value part of the where clause in the select statement

                If CType(ctrl, swTextBox).Name = "txtFileNameFromEditComment" Then
                    ' Text boxes pass the nDataType worked out above. txtFileNameFromEditComment
                    ' is always bound as VarChar.
                    BuildSQLParts(sSQL, CType(ctrl, swTextBox).ZColumnName, CType(ctrl, swTextBox).Text, 1, CType(ctrl, swTextBox).ZIsKey)
                Else
                    ' Other text boxes pass the type code worked out above.
                    BuildSQLParts(sSQL, CType(ctrl, swTextBox).ZColumnName, CType(ctrl, swTextBox).Text, nDataType, CType(ctrl, swTextBox).ZIsKey)
                End If
            End If

            If TypeOf ctrl Is swDateTimePicker Then

                ' The picker's value is passed as a short date string and bound as DateTime when
                ' the picker is a key.
                BuildSQLParts(sSQL, CType(ctrl, swDateTimePicker).ZColumnName, _
                CType(ctrl, swDateTimePicker).Value.ToShortDateString, 3, CType(ctrl, swDateTimePicker).ZIsKey)

            End If

            ' Combo and rich text boxes pass their display text as a VarChar value.
            If TypeOf ctrl Is swComboBox Then
                BuildSQLParts(sSQL, CType(ctrl, swComboBox).ZColumnName, _
                CType(ctrl, swComboBox).Text, 1, CType(ctrl, swComboBox).ZIsKey)
            End If
            If TypeOf ctrl Is swRichTextBox Then
                BuildSQLParts(sSQL, CType(ctrl, swRichTextBox).ZColumnName, _
                CType(ctrl, swRichTextBox).Text, 1, CType(ctrl, swRichTextBox).ZIsKey)

            End If
            ' Ink edits use the same Number and Date mapping as text boxes.
            If TypeOf ctrl Is swInkEdit Then

                If CType(ctrl, swInkEdit).ZDataType = "Number" Then
                    nDataType = 2
                Else
                    If CType(ctrl, swInkEdit).ZDataType = "Date" Then
                        nDataType = 3
                    Else
                        nDataType = 1
                    End If
                End If

                BuildSQLParts(sSQL, CType(ctrl, swInkEdit).ZColumnName, _
                CType(ctrl, swInkEdit).Text, nDataType, CType(ctrl, swInkEdit).ZIsKey)

            End If
            ' Number-entry ink edits have no Date case; any ZDataType other than Number is treated
            ' as text.
            If TypeOf ctrl Is swInkEditNumbers Then
                If CType(ctrl, swInkEditNumbers).ZDataType = "Number" Then
                    nDataType = 2
                Else
                    nDataType = 1
                End If


                BuildSQLParts(sSQL, CType(ctrl, swInkEditNumbers).ZColumnName, _
                CType(ctrl, swInkEditNumbers).Text, nDataType, CType(ctrl, swInkEditNumbers).ZIsKey)

            End If


            ' Ink pictures are never keys; finding one here is what turns on the image handling in
            ' load, Save and ScreenHasChanges.
            If TypeOf ctrl Is swInkPicture Then
                BuildSQLParts(sSQL, CType(ctrl, swInkPicture).ZColumnName, _
               CType(ctrl, swInkPicture).Text, 2, False)


                bInkPicturePresent = True
            End If

            ' Cycle buttons add their column with their caption as the value and are never keys.
            If TypeOf ctrl Is swCycleButton Then
                BuildSQLParts(sSQL, CType(ctrl, swCycleButton).ZColumnName, CType(ctrl, swCycleButton).Text, 1, False)
            End If

        Next


        ' Example: table visits with key visit_id and column note yields "select visit_id, note
        ' from visits where visit_id = @visit_id", an update setting both columns where visit_id =
        ' @visit_id, and "insert into visits( visit_id, note) values ( @visit_id, @note )".
        If bMainCaller Then

            ' The select gets a where clause only when some key column was collected.
            sSelectSQL = "select " & sSelectSQL & " from " & sTableName
            If Not sWhereSQL = "" Then
                sSelectSQL += " where " & sWhereSQL
            End If
            sUpdateSQL = "update " & sTableName & " set " & sUpdateSQL & " where " & sWhereSQL
            ' With bCreateDt the insert also fills create_dt through the database function
            ' offsetdate with the global time offset, not through a parameter.
            If bCreateDt Then
                sInsertSQL = "insert into " & sTableName & "( " & sInsertColumnsSQL & ",create_dt) values ( " _
                    & sInsertBindsSQL & ",dbo.offsetdate(" & gTimeOffset.ToString & ") )"
            Else
                sInsertSQL = "insert into " & sTableName & "( " & sInsertColumnsSQL & ") values ( " _
                    & sInsertBindsSQL & " )"
            End If


        End If
    End Sub

    ''' <summary>
    ''' Second recursive pass over the same control tree: binds each control to its column, adds the
    ''' matching insert and update parameter through LoadAdapterBinds, sets initial checked states
    ''' from the current row, loads stored ink and records combo columns for auditing. It must
    ''' follow the fill and row creation because several branches read the current row.
    ''' </summary>
    Private Sub CreateBinds(ByVal ctl As Control)
        'CreateBinds gets the information for each control on the form from the bind
        'table and creates the control. CreateBinds is called recursively for Tab controls.
        Dim nValueColumn As Integer
        Dim sValueColumn As String
        Dim ctrl As Control
        Dim bind As Binding
        Dim byImage As Byte()
        Dim nBigIntValueColumn As Long

        For Each ctrl In ctl.Controls
            'Do not add controls from the TabPage called SkipMe to the SQL statement
            If TypeOf ctrl.Parent Is TabPage Then
                ' The SkipMe rule matches GetSQL, so controls that were left out of the SQL are
                ' not bound either.
                If ctrl.Parent.Name.Substring(0, 6) = "SkipMe" Then
                    Exit Sub
                End If
            End If

            ' TabControlFound is set whenever a tab page is reached during binding.
            If TypeOf ctrl Is TabPage Then
                CreateBinds(ctrl)
                TabControlFound = True
            ElseIf TypeOf ctrl Is Panel Then
                CreateBinds(ctrl)
            ElseIf TypeOf ctrl Is TabControl Then
                CreateBinds(ctrl)
                ' Tab controls of the custom type receive the dataset and table name.
                If TypeOf ctrl Is swTabControl Then
                    CType(ctrl, swTabControl).myDataset = myDataset
                    CType(ctrl, swTabControl).myTableName = ZTableName
                End If

                'If not a logon screen, then color tabs.
                If gColorScheme > 0 Then
                    ' With a colour scheme set, every page of the tab control gets a WhiteSmoke
                    ' background.
                    Dim tp As TabPage
                    For Each tp In CType(ctrl, TabControl).TabPages
                        tp.BackColor = Color.WhiteSmoke

                    Next
                End If


            ElseIf TypeOf ctrl Is swGroupBox Then
                CreateBinds(ctrl)

            End If

            ' Reset for each control; these hold a key control's pre-binding text so it can be
            ' restored once binding has replaced it.
            sValueColumn = ""
            nValueColumn = 0
            If TypeOf ctrl Is swRadioButton Then

                ' Radio buttons without a checked colour take colour 2 when ColorCheckedControls
                ' is on.
                If ColorCheckedControls Then
                    If CType(ctrl, swRadioButton).ZCheckedColor = 0 Then
                        CType(ctrl, swRadioButton).ZCheckedColor = 2
                    End If

                End If


                ' Without an explicit save value, the button's caption is what gets compared and
                ' stored for this option.
                If CType(ctrl, swRadioButton).ZSaveValue = "" Then
                    CType(ctrl, swRadioButton).ZSaveValue = CType(ctrl, swRadioButton).Text
                End If
                'Only add the event handler if the radio button has a corresponding bind table
                'entry
                If Not CType(ctrl, swRadioButton).ZColumnName = "" Then


                    ' ZDatabaseValue is bound rather than Checked, so the checked state is derived
                    ' below from the row.
                    ctrl.DataBindings.Add("ZDatabaseValue", myDataset, sTableName + "." & _
                        CType(ctrl, swRadioButton).ZColumnName)

                    'If the value of the row is same as the Radio button value set check mark for the 
                    'radio button.

                    CType(ctrl, swRadioButton).myDataset = myDataset
                    ' The button also keeps a reference to the dataset and table name.
                    CType(ctrl, swRadioButton).ZTableName = ZTableName


                    ' A button is checked when its bound value or the row's column equals its save
                    ' value, e.g. save value "Left" and a row holding "Left"; a DBNull column
                    ' leaves it unchecked.
                    If Not CType(BindingContext(myDataset, sTableName), CurrencyManager).Current(CType(ctrl, swRadioButton).ZColumnName) Is Convert.DBNull Then
                        If (CType(ctrl, swRadioButton).ZSaveValue = CType(ctrl, swRadioButton).ZDatabaseValue) Or _
                        (CType(BindingContext(myDataset, sTableName), CurrencyManager).Current(CType(ctrl, swRadioButton).ZColumnName) = CType(ctrl, swRadioButton).ZSaveValue) Then
                            CType(ctrl, RadioButton).Checked = True
                        End If
                    End If

                    ' Only family-1 buttons get insert and update parameters, matching the
                    ' family-1 rule in GetSQL.
                    If CType(ctrl, swRadioButton).ZFamily = 1 Then
                        LoadAdapterBinds(myDataAdapter, CType(ctrl, swRadioButton).ZColumnName, SqlDbType.VarChar)
                    End If

                End If


                ' bInitialized is set only after the checked state has been restored;
                ' ResetCheckAndRadioFields clears it and sets it again around the same work.
                CType(ctrl, swRadioButton).bInitialized = True

            End If
            If TypeOf ctrl Is swCheckBox Then
                ' Check boxes use checked colour 1 whenever ColorCheckedControls is on.
                If ColorCheckedControls Then
                    CType(ctrl, swCheckBox).ZCheckedColor = 1
                End If


                ' As with radio buttons, the caption becomes the save value when none is set.
                If CType(ctrl, swCheckBox).ZSaveValue = "" Then
                    CType(ctrl, swCheckBox).ZSaveValue = CType(ctrl, swCheckBox).Text
                End If

                'Only add the event handler if the check box has a corresponding bind table
                'entry
                If Not CType(ctrl, swCheckBox).ZColumnName = "" Then
                    ctrl.DataBindings.Add("ZDatabaseValue", myDataset, sTableName + "." & _
                    CType(ctrl, swCheckBox).ZColumnName)

                    ' Check box columns are sent to the database as Char parameters.
                    LoadAdapterBinds(myDataAdapter, CType(ctrl, swCheckBox).ZColumnName, SqlDbType.Char)
                    ' DBNull unchecks; otherwise any non-empty bound or row value checks the box,
                    ' so a stored "N" also shows as checked.
                    If CType(BindingContext(myDataset, sTableName), CurrencyManager).Current(CType(ctrl, swCheckBox).ZColumnName) Is Convert.DBNull Then
                        CType(ctrl, CheckBox).CheckState = CheckState.Unchecked

                    ElseIf (Not CType(ctrl, swCheckBox).ZDatabaseValue = Nothing) Or ((Not CType(BindingContext(myDataset, sTableName), CurrencyManager).Current(CType(ctrl, swCheckBox).ZColumnName) = Nothing)) Then
                        CType(ctrl, CheckBox).CheckState = CheckState.Checked
                    Else
                        CType(ctrl, CheckBox).CheckState = CheckState.Unchecked

                    End If
                End If

            End If

            If TypeOf ctrl Is swTextBox Then
                If Not CType(ctrl, swTextBox).ZColumnName = "" Then

                    ' Non-key text boxes are emptied before binding, while key boxes keep their
                    ' text so it can be restored after the binding is added.
                    If CType(ctrl, swTextBox).TextLength > 0 And Not CType(ctrl, swTextBox).ZIsKey Then
                        CType(ctrl, swTextBox).Text = ""
                    End If

                    ' Format and Parse handlers added below convert between the column type and
                    ' the displayed text according to ZDataType.
                    bind = New Binding("Text", myDataset, sTableName + "." & CType(ctrl, swTextBox).ZColumnName)
                    If CType(ctrl, swTextBox).ZDataType = "Number" Then
                        If CType(ctrl, swTextBox).Text <> "" Then
                            nValueColumn = Convert.ToInt32(CType(ctrl, swTextBox).Text)
                        End If

                        ' Number text boxes send Int parameters and convert with the integer
                        ' handlers.
                        LoadAdapterBinds(myDataAdapter, CType(ctrl, swTextBox).ZColumnName, SqlDbType.Int)
                        AddHandler bind.Format, AddressOf CType(ctrl, swTextBox).IntToString
                        AddHandler bind.Parse, AddressOf CType(ctrl, swTextBox).StringToInt

                    ElseIf CType(ctrl, swTextBox).ZDataType = "BigInt" Then
                        If Not CType(ctrl, swTextBox).Text = "" Then
                            nBigIntValueColumn = Convert.ToInt64(CType(ctrl, swTextBox).Text)
                        End If

                        LoadAdapterBinds(myDataAdapter, CType(ctrl, swTextBox).ZColumnName, SqlDbType.Int)

                        AddHandler bind.Format, AddressOf CType(ctrl, swTextBox).BigIntToString
                        AddHandler bind.Parse, AddressOf CType(ctrl, swTextBox).StringToBigInt


                    ElseIf CType(ctrl, swTextBox).ZDataType = "Smallint" Then
                        If Not CType(ctrl, swTextBox).Text = "" Then
                            nValueColumn = Convert.ToInt32(CType(ctrl, swTextBox).Text)
                        End If

                        ' Smallint text boxes send SmallInt parameters and get no conversion
                        ' handlers.
                        LoadAdapterBinds(myDataAdapter, CType(ctrl, swTextBox).ZColumnName, SqlDbType.SmallInt)
                    ElseIf CType(ctrl, swTextBox).ZDataType = "Date" Then
                        ' Date text boxes send SmallDateTime parameters, while date pickers use
                        ' DateTime.
                        LoadAdapterBinds(myDataAdapter, CType(ctrl, swTextBox).ZColumnName, SqlDbType.SmallDateTime)
                        AddHandler bind.Format, AddressOf CType(ctrl, swTextBox).DateToString
                        AddHandler bind.Parse, AddressOf CType(ctrl, swTextBox).StringToDate

                    ElseIf CType(ctrl, swTextBox).ZDataType = "Decimal" Then
                        ' Decimal text is parsed by StringToDecimal for the row but sent to the
                        ' database as a VarChar parameter.
                        LoadAdapterBinds(myDataAdapter, CType(ctrl, swTextBox).ZColumnName, SqlDbType.VarChar)

                        AddHandler bind.Format, AddressOf CType(ctrl, swTextBox).DecimalToString
                        AddHandler bind.Parse, AddressOf CType(ctrl, swTextBox).StringToDecimal


                    ElseIf CType(ctrl, swTextBox).ZDataType = "Text" Then
                        ' Text-type boxes send Text parameters; any other ZDataType falls to the
                        ' VarChar branch below.
                        LoadAdapterBinds(myDataAdapter, CType(ctrl, swTextBox).ZColumnName, SqlDbType.Text)

                    Else
                        If Not CType(ctrl, swTextBox).Text = "" Then
                            sValueColumn = CType(ctrl, swTextBox).Text
                        End If
                        LoadAdapterBinds(myDataAdapter, CType(ctrl, swTextBox).ZColumnName, SqlDbType.VarChar)

                    End If

                    ' A failure to add the binding is shown in a message box and the remaining
                    ' controls still bind.
                    Try

                        CType(ctrl, swTextBox).DataBindings.Add(bind)

                    Catch ei As Exception

                        MessageBox.Show(ei.Message)
                    End Try

                    ' A text box flagged as notes key supplies nNotesMiscKey; its text must
                    ' convert to an Integer.
                    If CType(ctrl, swTextBox).bNotesMiscKey And (Not CType(ctrl, swTextBox).Text = "") Then
                        nNotesMiscKey = CType(CType(ctrl, swTextBox).Text, Integer)
                    End If

                    ' Text boxes tied to a screen part id are tinted PapayaWhip.
                    If CType(ctrl, swTextBox).intScreenPartId > 0 Then
                        CType(ctrl, swTextBox).BackColor = Color.PapayaWhip
                    End If

                    ' A key box gets its pre-binding text back: a Number key shows the captured
                    ' integer, other keys the captured string.
                    If CType(ctrl, swTextBox).ZIsKey Then
                        If CType(ctrl, swTextBox).ZDataType = "Number" And nValueColumn <> Nothing Then
                            CType(ctrl, swTextBox).Text = nValueColumn.ToString
                        Else
                            CType(ctrl, swTextBox).Text = sValueColumn
                        End If



                    End If

                End If

            End If

            ' Date pickers bind Value with their own formatter and parser and send DateTime
            ' parameters.
            If TypeOf ctrl Is swDateTimePicker Then
                If Not CType(ctrl, swDateTimePicker).ZColumnName = "" Then

                    bind = New Binding("value", myDataset, sTableName + "." & CType(ctrl, swDateTimePicker).ZColumnName)
                    AddHandler bind.Format, AddressOf CType(ctrl, swDateTimePicker).DTFormatter
                    AddHandler bind.Parse, AddressOf CType(ctrl, swDateTimePicker).DTParser

                    Try

                        CType(ctrl, swDateTimePicker).DataBindings.Add(bind)

                    Catch ei As Exception

                        MessageBox.Show(ei.Message)
                    End Try
                    LoadAdapterBinds(myDataAdapter, CType(ctrl, swDateTimePicker).ZColumnName, SqlDbType.DateTime)
                End If

            End If

            If TypeOf ctrl Is swComboBox Then
                If Not CType(ctrl, swComboBox).ZColumnName = "" Then
                    ' Combos bind SelectedValue, while OriginalValue keeps the display text from
                    ' load so audits can log descriptions instead of stored ids.
                    ctrl.DataBindings.Add("SelectedValue", myDataset, sTableName + "." & CType(ctrl, swComboBox).ZColumnName)
                    If Not CType(BindingContext(myDataset, sTableName), CurrencyManager).Current(CType(ctrl, swComboBox).ZColumnName) Is Convert.DBNull Then
                        CType(ctrl, swComboBox).OriginalValue = CType(ctrl, swComboBox).Text
                    End If

                    ' Number combos send Int parameters, every other combo VarChar.
                    If CType(ctrl, swComboBox).ZDataType = "Number" Then
                        LoadAdapterBinds(myDataAdapter, CType(ctrl, swComboBox).ZColumnName, SqlDbType.Int)
                    Else
                        LoadAdapterBinds(myDataAdapter, CType(ctrl, swComboBox).ZColumnName, SqlDbType.VarChar)
                    End If

                    ' The two lists stay index-aligned; IsComboBoxColumn finds a column in one and
                    ' reads the control at the same index in the other.
                    ComboBoxColumns.Add(CType(ctrl, swComboBox).ZColumnName)
                    ComboBoxControls.Add(ctrl)

                End If
            End If


            If TypeOf ctrl Is swRichTextBox Then
                If Not CType(ctrl, swRichTextBox).ZColumnName = "" Then
                    ' Rich text boxes bind Text directly and send VarChar parameters, with no
                    ' conversion handlers.
                    ctrl.DataBindings.Add("Text", myDataset, sTableName + "." & _
                        CType(ctrl, swRichTextBox).ZColumnName)
                    LoadAdapterBinds(myDataAdapter, CType(ctrl, swRichTextBox).ZColumnName, SqlDbType.VarChar)


                End If
            End If
            If TypeOf ctrl Is swInkEdit Then

                If Not CType(ctrl, swInkEdit).ZColumnName = "" Then

                    ' Ink edits pick the parameter type from ZDataType: Number gives Int, Smallint
                    ' gives SmallInt, anything else VarChar.
                    If CType(ctrl, swInkEdit).ZDataType = "Number" Then
                        If CType(ctrl, swInkEdit).Text <> "" Then
                            nValueColumn = Convert.ToInt32(CType(ctrl, swInkEdit).Text)
                        End If
                        LoadAdapterBinds(myDataAdapter, CType(ctrl, swInkEdit).ZColumnName, SqlDbType.Int)
                    ElseIf CType(ctrl, swInkEdit).ZDataType = "Smallint" Then
                        If Not CType(ctrl, swInkEdit).Text = "" Then
                            nValueColumn = Convert.ToInt32(CType(ctrl, swInkEdit).Text)
                        End If
                        LoadAdapterBinds(myDataAdapter, CType(ctrl, swInkEdit).ZColumnName, SqlDbType.SmallInt)

                    Else
                        If CType(ctrl, swInkEdit).Text <> "" Then
                            sValueColumn = CType(ctrl, swInkEdit).Text
                        End If
                        LoadAdapterBinds(myDataAdapter, CType(ctrl, swInkEdit).ZColumnName, SqlDbType.VarChar)
                    End If


                    bind = New Binding("Text", myDataset, sTableName + "." & _
                        CType(ctrl, swInkEdit).ZColumnName)


                    ' For the binding, Decimal gets decimal converters, Varchar none, and every
                    ' other type, Number included, the smallint converters.
                    If CType(ctrl, swInkEdit).ZDataType = "Decimal" Then

                        AddHandler bind.Format, AddressOf CType(ctrl, swInkEdit).DecimalToString
                        AddHandler bind.Parse, AddressOf CType(ctrl, swInkEdit).StringToDecimal

                    ElseIf CType(ctrl, swInkEdit).ZDataType = "Varchar" Then


                    Else


                        AddHandler bind.Format, AddressOf CType(ctrl, swInkEdit).SmallintToString
                        AddHandler bind.Parse, AddressOf CType(ctrl, swInkEdit).StringToSmallint

                    End If

                    CType(ctrl, swInkEdit).DataBindings.Add(bind)

                End If

            End If

            If TypeOf ctrl Is swInkEditNumbers Then

                If Not CType(ctrl, swInkEditNumbers).ZColumnName = "" Then


                    ' Number-entry ink edits follow the same parameter and converter choice as ink
                    ' edits.
                    If CType(ctrl, swInkEditNumbers).ZDataType = "Number" Then
                        If CType(ctrl, swInkEditNumbers).Text <> "" Then
                            nValueColumn = Convert.ToInt32(CType(ctrl, swInkEditNumbers).Text)
                        End If
                        LoadAdapterBinds(myDataAdapter, CType(ctrl, swInkEditNumbers).ZColumnName, SqlDbType.Int)
                    ElseIf CType(ctrl, swInkEditNumbers).ZDataType = "Smallint" Then
                        If CType(ctrl, swInkEditNumbers).Text <> "" Then
                            nValueColumn = Convert.ToInt32(CType(ctrl, swInkEditNumbers).Text)
                        End If
                        LoadAdapterBinds(myDataAdapter, CType(ctrl, swInkEditNumbers).ZColumnName, SqlDbType.SmallInt)

                    Else
                        If CType(ctrl, swInkEditNumbers).Text <> "" Then
                            sValueColumn = CType(ctrl, swInkEditNumbers).Text
                        End If
                        LoadAdapterBinds(myDataAdapter, CType(ctrl, swInkEditNumbers).ZColumnName, SqlDbType.VarChar)
                    End If


                    bind = New Binding("Text", myDataset, sTableName + "." & CType(ctrl, swInkEditNumbers).ZColumnName)


                    If CType(ctrl, swInkEditNumbers).ZDataType = "Decimal" Then

                        AddHandler bind.Format, AddressOf CType(ctrl, swInkEditNumbers).DecimalToString
                        AddHandler bind.Parse, AddressOf CType(ctrl, swInkEditNumbers).StringToDecimal

                    ElseIf CType(ctrl, swInkEditNumbers).ZDataType = "Varchar" Then


                    Else


                        AddHandler bind.Format, AddressOf CType(ctrl, swInkEditNumbers).SmallintToString
                        AddHandler bind.Parse, AddressOf CType(ctrl, swInkEditNumbers).StringToSmallint

                    End If


                    CType(ctrl, swInkEditNumbers).DataBindings.Add(bind)

                End If

            End If

            ' The first ink picture found becomes swInkPicture with inkForm, and any later one
            ' becomes swInkPicture2 with inkForm2, so a third picture replaces the second in these
            ' fields.
            If TypeOf ctrl Is swInkPicture Then

                If swInkPicture Is Nothing Then


                    swInkPicture = CType(ctrl, swInkPicture)

                    If Not CType(ctrl, swInkPicture).ZColumnName = "" Then
                        If Not bNew Then
                            ' For an existing record the stored image bytes from row 0 are loaded
                            ' into inkForm; new records and null columns start with empty ink.
                            If Not myDataset.Tables(sTableName).Rows(0).Item(CType(ctrl, swInkPicture).ZColumnName) Is Convert.DBNull Then
                                If Not myDataset.Tables(sTableName).Rows(0).Item(CType(ctrl, swInkPicture).ZColumnName) Is Nothing Then
                                    byImage = myDataset.Tables(sTableName).Rows(0).Item(CType(ctrl, swInkPicture).ZColumnName)
                                    inkForm.Load(byImage)
                                End If
                            End If
                        End If
                        ' sInkColumn names the parameter Save fills with the serialized strokes of
                        ' this picture.
                        sInkColumn = CType(ctrl, swInkPicture).ZColumnName
                        ' On a tablet the picture's Ink is swapped while ink collection is
                        ' disabled, then re-enabled and repainted; elsewhere the overlay gets the
                        ' same treatment.
                        If gRunningOnTabletPC = True Then

                            CType(ctrl, swInkPicture).InkEnabled = False

                            CType(ctrl, swInkPicture).Ink = inkForm
                            CType(ctrl, swInkPicture).InkEnabled = True
                            CType(ctrl, swInkPicture).Invalidate()
                        Else
                            ' While a treatment-screen image is hidden, the overlay keeps its own
                            ' Ink and is not tied to inkForm. Save checks the same flags and then
                            ' keeps the stored ink.
                            If Not (gOnTreatmentScreen And (gHideTreatmentImageAP Or gHideTreatmentImageLat)) Then
                                CType(ctrl, swInkPicture)._inkOverlay.Enabled = False


                                CType(ctrl, swInkPicture)._inkOverlay.Ink = inkForm
                            End If

                            ' When bInkOverlayEnable is False the overlay stays disabled;
                            ' exceptions while enabling it are swallowed.
                            If bInkOverlayEnable Then
                                Try
                                    CType(ctrl, swInkPicture)._inkOverlay.Enabled = True
                                Catch ex As Exception
                                End Try
                            End If

                            CType(ctrl, swInkPicture).Invalidate()
                        End If
                    End If

                Else

                    ' The second ink picture mirrors the first branch, using inkForm2 and
                    ' sInkColumn2.
                    swInkPicture2 = CType(ctrl, swInkPicture)
                    If Not CType(ctrl, swInkPicture).ZColumnName = "" Then
                        If Not bNew Then
                            If Not myDataset.Tables(sTableName).Rows(0).Item(CType(ctrl, swInkPicture).ZColumnName) Is Convert.DBNull Then
                                If Not myDataset.Tables(sTableName).Rows(0).Item(CType(ctrl, swInkPicture).ZColumnName) Is Nothing Then
                                    byImage = myDataset.Tables(sTableName).Rows(0).Item(CType(ctrl, swInkPicture).ZColumnName)
                                    inkForm2.Load(byImage)
                                End If
                            End If
                        End If
                        sInkColumn2 = CType(ctrl, swInkPicture).ZColumnName
                        If gRunningOnTabletPC = True Then

                            CType(ctrl, swInkPicture).InkEnabled = False

                            CType(ctrl, swInkPicture).Ink = inkForm2
                            CType(ctrl, swInkPicture).InkEnabled = True
                            CType(ctrl, swInkPicture).Invalidate()
                        Else
                            If Not (gOnTreatmentScreen And (gHideTreatmentImageAP Or gHideTreatmentImageLat)) Then
                                CType(ctrl, swInkPicture)._inkOverlay.Enabled = False


                                CType(ctrl, swInkPicture)._inkOverlay.Ink = inkForm2
                            End If

                            If bInkOverlayEnable Then
                                Try
                                    CType(ctrl, swInkPicture)._inkOverlay.Enabled = True
                                Catch ex As Exception
                                End Try
                            End If

                            CType(ctrl, swInkPicture).Invalidate()
                        End If
                    End If

                End If

            End If

            If TypeOf ctrl Is swCycleButton Then
                If Not CType(ctrl, swCycleButton).ZColumnName = "" Then
                    ' Cycle buttons bind ZDatabaseValue, send Char parameters, and turn light
                    ' yellow when the row already holds a non-empty value.
                    ctrl.DataBindings.Add("ZDatabaseValue", myDataset, sTableName + "." & _
                    CType(ctrl, swCycleButton).ZColumnName)

                    LoadAdapterBinds(myDataAdapter, CType(ctrl, swCycleButton).ZColumnName, SqlDbType.Char)
                    If Not CType(BindingContext(myDataset, sTableName), CurrencyManager).Current(CType(ctrl, swCycleButton).ZColumnName) Is Convert.DBNull Then
                        If CType(BindingContext(myDataset, sTableName), CurrencyManager).Current(CType(ctrl, swCycleButton).ZColumnName) <> "" Then
                            CType(ctrl, swCycleButton).BackColor = System.Drawing.Color.FromArgb(255, 255, 128)
                        End If
                    End If
                End If
            End If

            ' Learning combos are not data bound; their text is read from the dynamic combos table
            ' for the row's visit.
            If TypeOf ctrl Is swLearningComboBox Then
                SelectDynamicCombo(CType(ctrl, swLearningComboBox).ZDynamicId, ctrl)
            End If

        Next

    End Sub

    ''' <summary>
    ''' For each family from 1 upward, checks the first radio button directly on the form whose save
    ''' value matches RadioButtonValues for that family. It stops at the first family whose value is
    ''' empty or Nothing and does not go past family 9.
    ''' </summary>
    Public Sub DisplayRadioButtons()

        Dim ctrl As Object
        Dim rb As swRadioButton
        Dim iFamily As Integer = 1

        While RadioButtonValues(iFamily) <> "" And iFamily < 10
            For Each ctrl In Me.Controls
                If TypeOf ctrl Is swRadioButton Then
                    rb = CType(ctrl, swRadioButton)
                    If rb.ZFamily = iFamily Then
                        If rb.ZSaveValue = RadioButtonValues(iFamily) Then
                            rb.Checked = True
                            Exit For
                        End If
                    End If
                End If
            Next
            iFamily += 1
        End While


    End Sub

    ''' <summary>
    ''' Recursively asks each radio button, check box, label and button with a positive control id
    ''' to translate itself into languageId, using the same container and SkipMe rules as the other
    ''' walks.
    ''' </summary>
    Public Sub UpdateControlTranslations(ByVal ctl As Control, ByVal languageId As Integer)
        Dim ctrl As Object
        For Each ctrl In ctl.Controls
            'Skip the controls on the TabPage called SkipMe
            If TypeOf ctrl.Parent Is TabPage Then
                ' The SkipMe rule ends this call at the first control of such a page, leaving that
                ' page untranslated.
                If ctrl.Parent.Name.Substring(0, 6) = "SkipMe" Then
                    Exit Sub
                End If
            End If


            If TypeOf ctrl Is TabPage Then
                UpdateControlTranslations(ctrl, languageId)

            ElseIf TypeOf ctrl Is Panel Then
                UpdateControlTranslations(ctrl, languageId)
            ElseIf TypeOf ctrl Is TabControl Then
                UpdateControlTranslations(ctrl, languageId)
            ElseIf TypeOf ctrl Is swGroupBox Then
                UpdateControlTranslations(ctrl, languageId)

            End If

            If TypeOf ctrl Is swRadioButton Then
                Dim rb As swRadioButton = ctrl

                If rb.ZControlId > 0 Then
                    rb.LanguageTranslation(languageId)
                End If


            End If

            If TypeOf ctrl Is swCheckBox Then
                Dim chk As swCheckBox = ctrl

                If chk.ZControlId > 0 Then
                    chk.LanguageTranslation(languageId)
                End If


            End If


            If TypeOf ctrl Is swLabel Then
                Dim lbl As swLabel = ctrl
                If lbl.ZControlId > 0 Then
                    lbl.LanguageTranslation(languageId)
                End If

            End If


            If TypeOf ctrl Is swButton Then
                Dim btn As swButton = ctrl
                If btn.ZControlId > 0 Then
                    btn.LanguageTranslation(languageId)
                End If

            End If


        Next
    End Sub


    ''' <summary>
    ''' Called by Save before audit columns are stamped; moves control state into the current row
    ''' where the bindings alone do not, and writes learning combos to their own table.
    ''' </summary>
    Public Sub UpdateScreenSaveValues(ByVal ctl As Control)

        Dim ctrl As Object

        For Each ctrl In ctl.Controls

            'Skip the controls on the TabPage called SkipMe
            If TypeOf ctrl.Parent Is TabPage Then

                ' Controls on SkipMe pages are not adjusted, matching the SQL and binding passes.
                If ctrl.Parent.Name.Substring(0, 6) = "SkipMe" Then

                    Exit Sub

                End If
            End If


            If TypeOf ctrl Is TabPage Then
                UpdateScreenSaveValues(ctrl)

            ElseIf TypeOf ctrl Is Panel Then
                UpdateScreenSaveValues(ctrl)

            ElseIf TypeOf ctrl Is TabControl Then
                UpdateScreenSaveValues(ctrl)

            ElseIf TypeOf ctrl Is swGroupBox Then
                UpdateScreenSaveValues(ctrl)

            End If

            If TypeOf ctrl Is swRadioButton Then
                Dim rb As swRadioButton = ctrl
                If Not rb.ZColumnName = "" Then
                    ' A disabled radio button is unchecked, loses its bound value and sets its
                    ' column to DBNull.
                    If rb.Enabled = False Then
                        rb.Checked = False
                        rb.ZDatabaseValue = Nothing
                        CType(BindingContext(myDataset, sTableName), CurrencyManager).Current(rb.ZColumnName) = Convert.DBNull
                    ElseIf rb.Checked = False Then

                        ' For a new record, an unchecked button drops its bindings so it no longer
                        ' writes its ZDatabaseValue into the row.
                        If bNew Then
                            rb.DataBindings.Clear()
                        End If
                    End If
                End If
            End If

            If TypeOf ctrl Is swComboBox Then
                Dim cbo As swComboBox = ctrl

                If Not cbo.ZColumnName = "" Then
                    ' A combo with no selection or the selected value "-1" stores DBNull in its
                    ' column.
                    If CType(cbo.SelectedValue, String) = "" Or CType(cbo.SelectedValue, String) = "-1" Then
                        CType(BindingContext(myDataset, sTableName), CurrencyManager).Current(cbo.ZColumnName) = Convert.DBNull

                    End If
                End If

            End If
            If TypeOf ctrl Is swTextBox Then
                Dim txt As swTextBox = ctrl

                ' The notes key from a flagged text box is republished to the global before the
                ' save.
                If txt.bNotesMiscKey And (Not txt.Text = "") Then
                    nNotesMiscKey = CType(txt.Text, Integer)
                    gNotesMiscKey = nNotesMiscKey
                End If


                ' A text box still showing only its mask template counts as empty: its text is
                ' cleared and its column set to DBNull.
                If Not txt.Z_Val_MaskEdit Is Nothing Then
                    If Not txt.Z_Val_MaskEdit = "" Then
                        If txt.Text = txt.Z_Val_MaskEdit Then
                            txt.Text = Nothing
                            CType(BindingContext(myDataset, sTableName), CurrencyManager).Current(txt.ZColumnName) = Convert.DBNull
                        End If
                    End If
                End If

            End If

            If TypeOf ctrl Is swLearningComboBox Then
                ' Learning combos are saved straight to their own table here, before the main row
                ' is written.
                UpdateDynamicCombo(CType(ctrl, swLearningComboBox).ZDynamicId, CType(ctrl, ComboBox).Text.Trim, CType(ctrl, swLearningComboBox).OriginalValue)
            End If

        Next

    End Sub

    ''' <summary>
    ''' Creates the insert and update commands from the SQL GetSQL built and records all three
    ''' statements as extended properties of the table; a second call for the same table throws
    ''' because those property keys already exist.
    ''' </summary>
    Public Sub LoadAdapterStatements()
        'Create the insert and update commands for the data adapter from the generated SQL.
        cmdInsert = New SqlCommand(sInsertSQL, gDBConnection1)
        myDataAdapter.InsertCommand = cmdInsert
        cmdUpdate = New SqlCommand(sUpdateSQL, gDBConnection1)
        myDataAdapter.UpdateCommand = cmdUpdate

        myDataset.Tables(sTableName).ExtendedProperties.Add("SelectCmd", sSelectSQL)
        myDataset.Tables(sTableName).ExtendedProperties.Add("UpdateCmd", sUpdateSQL)
        myDataset.Tables(sTableName).ExtendedProperties.Add("InsertCmd", sInsertSQL)
    End Sub

    ''' <summary>
    ''' Adds a parameter named after the column to both the insert and update commands, filled from
    ''' the Current version of the same-named column when the adapter writes a row.
    ''' </summary>
    Public Sub LoadAdapterBinds(ByVal da As SqlDataAdapter, ByVal sColumn As String, ByVal SqlType As Integer)
        'Add a parameter for the column to the insert and update commands.
        da.InsertCommand.Parameters.Add(New SqlParameter("@" & sColumn, SqlType))
        da.InsertCommand.Parameters("@" & sColumn).SourceVersion = DataRowVersion.Current
        da.InsertCommand.Parameters("@" & sColumn).SourceColumn = sColumn

        da.UpdateCommand.Parameters.Add(New SqlParameter("@" & sColumn, SqlType))
        da.UpdateCommand.Parameters("@" & sColumn).SourceVersion = DataRowVersion.Current
        da.UpdateCommand.Parameters("@" & sColumn).SourceColumn = sColumn
    End Sub

    ''' <summary>
    ''' Applies the key values gathered by BuildSQLParts as column defaults for the row AddNew
    ''' creates; the values are stored as strings.
    ''' </summary>
    Public Sub LoadDefaultValues()
        'Set the default values of the key columns for a new record.
        Dim i As Integer

        For i = 0 To nDefaults - 1
            myDataset.Tables(sTableName).Columns(sDefaultColumns(i)).DefaultValue = sDefaultValues(i)
        Next
    End Sub

    ''' <summary>
    ''' Publishes the screen id and notes key to the globals: the key from a notes-key text box when
    ''' one held a value, otherwise the current visit id. Skipped entirely when bSkipSettingGlobals
    ''' is set.
    ''' </summary>
    Public Sub SetGlobalVariables()
        If bSkipSettingGlobals Then
            Exit Sub
        End If

        gNotesScreenId = ZScreenId

        If nNotesMiscKey = -1 Then
            gNotesMiscKey = gnCurrentVisitId
        Else
            gNotesMiscKey = nNotesMiscKey
        End If
    End Sub

    Private cmdInsert As SqlCommand
    Private cmdUpdate As SqlCommand
    Public sTableName As String
    Public AlternateTableName As String

    Public pintScreenId As Integer
    Public pintHelpId As Integer
    Public sHelpTopic As String
    Dim bFoundAdditionalNote As Boolean

    ''' <summary>
    ''' True while the bound row has not yet been inserted; load sets it from the fill result and
    ''' Save clears it after a successful write.
    ''' </summary>
    Public bNew As Boolean
    ''' <summary>
    ''' Makes Save validate and call SaveComplete without writing anything itself.
    ''' </summary>
    Public bManualSave As Boolean
    Public bSkipSettingGlobals As Boolean = False
    Public bInkPicturePresent As Boolean
    ''' <summary>
    ''' Tells Save the image parameters already exist on the insert and update commands.
    ''' </summary>
    Public bAlreadySetPictureBind As Boolean = False
    Public InsertPictureParam As SqlParameter
    Public UpdatePictureParam As SqlParameter

    ''' <summary>
    ''' Adds a create_dt column filled by the database to the generated insert.
    ''' </summary>
    Public bCreateDt As Boolean
    Public intRows As Integer
    Public bFetchedFromDatabase As Boolean
    ''' <summary>
    ''' Hold comma-joined column and assignment lists while GetSQL runs, and the finished statements
    ''' afterwards.
    ''' </summary>
    Public sSelectSQL As String
    Public sUpdateSQL As String
    Public sInsertSQL As String
    Public sInsertColumnsSQL As String
    Public sInsertBindsSQL As String
    Public sWhereSQL As String
    ''' <summary>
    ''' Key columns and their values for new-row defaults; nDefaults counts the used slots, at most
    ''' six.
    ''' </summary>
    Public sDefaultColumns(5) As String
    Public sDefaultValues(5) As String
    Public nDefaults As Integer
    ''' <summary>
    ''' Per-family save values for DisplayRadioButtons, indexed from 1.
    ''' </summary>
    Public RadioButtonValues(10) As String
    Public RadioButtonMasters(10) As swRadioButton
    Public myDataAdapter As SqlDataAdapter
    Public myDataset As New DataSet
    Public myAlternateDataset As DataSet
    Public swInkPicture As swInkPicture
    Public swInkPicture2 As swInkPicture
    ''' <summary>
    ''' Ink objects attached to the first and second ink pictures; CreateBinds loads the stored
    ''' strokes into them.
    ''' </summary>
    Public inkForm As New Ink
    Public inkForm2 As New Ink
    Public sInkColumn As String
    Public sInkColumn2 As String
    Public nRowVersion As Short

    ''' <summary>
    ''' Validation messages filled from index 0 by AddErrorMessage, at most 10.
    ''' </summary>
    Public sErrorMessages(10) As String
    Public bFormHasErrors As Boolean
    Public bInkOverlayEnable As Boolean = True
    Public nErrorCount As Integer
    ''' <summary>
    ''' -1 until a notes-key text box supplies a value during binding.
    ''' </summary>
    Public nNotesMiscKey As Integer
    Public nInkPictureOriginalStrokes As Integer 'Used to see if there are any strokes on the ink picture before a save
    ''' <summary>
    ''' Any value other than None shows the details box on load and saves its note with the record.
    ''' </summary>
    Public ShowDetails As AdditionalDetailsType = AdditionalDetailsType.None
    Public ColorCheckedControls As Boolean
    Public TabControlFound As Boolean
    ''' <summary>
    ''' Makes ScreenHasChanges report no changes.
    ''' </summary>
    Public bSkipSave As Boolean

    ''' <summary>
    ''' Stops SetAuditVariables from overwriting the audit id fields.
    ''' </summary>
    Public bSkipAuditSetting As Boolean = False
    ''' <summary>
    ''' Fallback ids for audit records and dynamic combos when the table lacks the patient, case or
    ''' visit column; used only when positive.
    ''' </summary>
    Public AuditPatientId As Integer
    Public AuditCaseId As Integer
    Public AuditVisitId As Integer
    Public AuditKey1 As Integer
    Public AuditKey2 As Integer


    ''' <summary>
    ''' Parallel lists filled by CreateBinds: column names and the combo controls bound to them.
    ''' </summary>
    Private ComboBoxColumns As New ArrayList
    Private ComboBoxControls As New ArrayList

    ''' <summary>
    ''' Used only for the single insert audit entry of a new record; an empty before-description
    ''' makes a new record audited column by column instead.
    ''' </summary>
    Public AuditBeforeDescription As String
    Public AuditAfterDescription As String
    ''' <summary>
    ''' Also records each audited column change in visit_changes.
    ''' </summary>
    Public bLogVisitChanges As Boolean = False


    Public bScreenHasData As Boolean = False
    Public bDontSaveChanges As Boolean = False 'Set this to true to not save changes.
    Public bAllowAutoClose As Boolean = True

    ''' <summary>
    ''' Republishes the globals on every activation so the notes key and screen id follow the form
    ''' being activated, then runs the FormActivated hook.
    ''' </summary>
    Private Sub swfrmBase_Activated(ByVal sender As Object, ByVal e As System.EventArgs) Handles MyBase.Activated
        SetGlobalVariables()

        FormActivated()

    End Sub

    ''' <summary>
    ''' Opens gHelpFile at ZHelpTopic; Nothing and empty both open the table of contents.
    ''' </summary>
    Private Sub swfrmBase_HelpRequested(ByVal sender As Object, ByVal hlpevent As System.Windows.Forms.HelpEventArgs) Handles MyBase.HelpRequested
        If ZHelpTopic Is Nothing Then
            Help.ShowHelp(Me, gHelpFile, HelpNavigator.TableOfContents)
            Exit Sub
        End If

        If ZHelpTopic = "" Then
            Help.ShowHelp(Me, gHelpFile, HelpNavigator.TableOfContents)
        Else
            Help.ShowHelp(Me, gHelpFile, ZHelpTopic)
        End If

    End Sub


    ''' <summary>
    ''' Restores check boxes, radio buttons and ink pictures from the rolled-back row, walking
    ''' containers and SkipMe pages as CreateBinds does.
    ''' </summary>
    Private Sub ResetCheckAndRadioFields(ByVal ctl As Control)
        Dim ctrl As Control
        For Each ctrl In ctl.Controls

            If TypeOf ctrl.Parent Is TabPage Then
                If ctrl.Parent.Name.Substring(0, 6) = "SkipMe" Then
                    Exit Sub
                End If
            End If

            If TypeOf ctrl Is TabPage Then
                ResetCheckAndRadioFields(ctrl)
            ElseIf TypeOf ctrl Is Panel Then
                ResetCheckAndRadioFields(ctrl)
            ElseIf TypeOf ctrl Is TabControl Then
                ResetCheckAndRadioFields(ctrl)
            ElseIf TypeOf ctrl Is swGroupBox Then
                ResetCheckAndRadioFields(ctrl)

            End If

            If TypeOf ctrl Is swRadioButton Then
                ' bInitialized is False while the checked state is recomputed and set True again
                ' once it is done.
                CType(ctrl, swRadioButton).bInitialized = False
                CType(ctrl, RadioButton).Checked = False
                If Not CType(ctrl, swRadioButton).ZColumnName = "" Then
                    ' Buttons whose names start with rbOh or rbOp keep their back colour; every
                    ' bound radio button name needs at least four characters for this Substring.
                    If Not CType(ctrl, RadioButton).Name.Substring(0, 4) = "rbOh" And Not CType(ctrl, RadioButton).Name.Substring(0, 4) = "rbOp" Then
                        CType(ctrl, RadioButton).BackColor = Color.Transparent
                    End If
                    ' Same checked test as in CreateBinds: bound value or row column equal to the
                    ' save value.
                    If Not CType(BindingContext(myDataset, sTableName), CurrencyManager).Current(CType(ctrl, swRadioButton).ZColumnName) Is Convert.DBNull Then
                        If (CType(ctrl, swRadioButton).ZSaveValue = CType(ctrl, swRadioButton).ZDatabaseValue) Or _
                        (CType(BindingContext(myDataset, sTableName), CurrencyManager).Current(CType(ctrl, swRadioButton).ZColumnName) = CType(ctrl, swRadioButton).ZSaveValue) Then
                            CType(ctrl, RadioButton).Checked = True
                        End If
                    End If
                End If
                CType(ctrl, swRadioButton).bInitialized = True
            End If
            If TypeOf ctrl Is swCheckBox Then
                If Not CType(ctrl, swCheckBox).ZColumnName = "" Then
                    ' Same check box rule as in CreateBinds: DBNull unchecks, any non-empty value
                    ' checks.
                    If CType(BindingContext(myDataset, sTableName), CurrencyManager).Current(CType(ctrl, swCheckBox).ZColumnName) Is Convert.DBNull Then
                        CType(ctrl, CheckBox).CheckState = CheckState.Unchecked
                    ElseIf (Not CType(ctrl, swCheckBox).ZDatabaseValue = Nothing) Or ((Not CType(BindingContext(myDataset, sTableName), CurrencyManager).Current(CType(ctrl, swCheckBox).ZColumnName) = Nothing)) Then
                        CType(ctrl, CheckBox).CheckState = CheckState.Checked
                    Else
                        CType(ctrl, CheckBox).CheckState = CheckState.Unchecked
                    End If
                End If

            End If
            If TypeOf ctrl Is swInkPicture Then
                Dim byImage As Byte()
                ' A new local Ink is loaded from the stored bytes of row 0 and attached to the
                ' picture, so the inkForm and inkForm2 fields keep their earlier objects.
                Dim inkForm As New Ink

                If Not CType(ctrl, swInkPicture).ZColumnName = "" Then
                    If Not bNew Then
                        If Not myDataset.Tables(sTableName).Rows(0).Item(CType(ctrl, swInkPicture).ZColumnName) Is Nothing _
                        AndAlso Not myDataset.Tables(sTableName).Rows(0).Item(CType(ctrl, swInkPicture).ZColumnName) Is Convert.DBNull Then
                            byImage = myDataset.Tables(sTableName).Rows(0).Item(CType(ctrl, swInkPicture).ZColumnName)
                            inkForm.Load(byImage)
                        End If
                    End If

                    If gRunningOnTabletPC = True Then
                        CType(ctrl, swInkPicture).InkEnabled = False


                        CType(ctrl, swInkPicture).Ink = inkForm
                        CType(ctrl, swInkPicture).InkEnabled = True

                        CType(ctrl, swInkPicture).Invalidate()
                    Else
                        CType(ctrl, swInkPicture)._inkOverlay.Enabled = False


                        CType(ctrl, swInkPicture)._inkOverlay.Ink = inkForm
                        If bInkOverlayEnable Then
                            Try
                                CType(ctrl, swInkPicture)._inkOverlay.Enabled = True
                            Catch ex As Exception
                            End Try
                        End If

                        CType(ctrl, swInkPicture).Invalidate()
                    End If

                End If
            End If
        Next
    End Sub


    ''' <summary>
    ''' Reads the note for the current visit and this screen and remembers whether a row exists,
    ''' which decides between update and insert in SaveScreenNotes; a missing row returns an empty
    ''' string.
    ''' </summary>
    Private Function GetScreenNotes() As String
        Dim sSQL As String = ""
        GetScreenNotes = ""
        Dim dr As SqlDataReader

        sSQL = "select note from phys_exam_additional_notes where visit_id = " & _
        gnCurrentVisitId.ToString
        sSQL += " and screen_id = " & ZScreenId.ToString

        dr = dbHelper.ExecuteReader(gDBConnection1, CommandType.Text, sSQL)
        If dr.Read() Then
            GetScreenNotes = sNullToEmpty(dr.Item("note"))
            bFoundAdditionalNote = True

        End If
        dr.Close()
    End Function


    ''' <summary>
    ''' Updates the existing note row even when the note is now empty, and inserts only a non-empty
    ''' note, then marks the row as existing so the next save updates it. Note text passes through
    ''' FixQuotesForSql before being placed inside quotes.
    ''' </summary>
    Private Sub SaveScreenNotes()
        Dim sSQL As String

        If bFoundAdditionalNote Then
            If gSystemDebugLevel > 1 Then
                LogErrorToFile("update NOTE: " & pbDetails.Notes & " **************")
                LogErrorToFile("ZScreenId id: " & ZScreenId.ToString & " **************")

            End If


            sSQL = "update phys_exam_additional_notes set " & _
                "note = '" & FixQuotesForSql(pbDetails.Notes) & "'"
            sSQL += " where visit_id = " & gnCurrentVisitId.ToString & " and screen_id = " & ZScreenId.ToString


            dbHelper.ExecuteNonQuery(gDBConnection1, CommandType.Text, sSQL)
        Else

            If gSystemDebugLevel > 1 Then
                LogErrorToFile("insert NOTE: " & pbDetails.Notes & " **************")
                LogErrorToFile("ZScreenId id: " & ZScreenId.ToString & " **************")
            End If

            If pbDetails.Notes <> Nothing And pbDetails.Notes <> "" Then
                sSQL = "insert into phys_exam_additional_notes (" & _
                "visit_id, screen_id, note) " & _
                "values (" & gnCurrentVisitId.ToString & "," & ZScreenId.ToString & ",'" & FixQuotesForSql(pbDetails.Notes) & "')"
                dbHelper.ExecuteNonQuery(gDBConnection1, CommandType.Text, sSQL)
                bFoundAdditionalNote = True

            End If
        End If
    End Sub
    ''' <summary>
    ''' Selects each page of every tab control sitting directly on the form in turn, with layout
    ''' suspended, so every page has been shown once, then returns to the first page.
    ''' </summary>
    Public Sub PassOverTabPages()
        Dim ctrl As Control
        Dim nPageIndex As Integer = 0


        For Each ctrl In Me.Controls
            If TypeOf ctrl Is TabControl Then
                With CType(ctrl, TabControl)
                    nPageIndex = 0


                    .SuspendLayout()

                    While nPageIndex < .TabCount
                        .SelectedIndex = nPageIndex
                        nPageIndex += 1


                    End While
                    .SelectedIndex = 0
                    .ResumeLayout()
                End With

            End If

        Next

    End Sub
    ''' <summary>
    ''' Removes the data bindings from every bound control and clears the strokes of bound ink
    ''' pictures, walking containers as CreateBinds does; tab controls receive the dataset and table
    ''' name again.
    ''' </summary>
    Public Sub ClearBinds(ByVal ctl As Control)
        Dim ctrl As Control
        For Each ctrl In ctl.Controls

            'Skip the controls on the TabPage called SkipMe
            If TypeOf ctrl.Parent Is TabPage Then
                If ctrl.Parent.Name.Substring(0, 6) = "SkipMe" Then
                    Exit Sub
                End If
            End If

            If TypeOf ctrl Is TabPage Then
                ClearBinds(ctrl)
                TabControlFound = True
            ElseIf TypeOf ctrl Is Panel Then
                ClearBinds(ctrl)
            ElseIf TypeOf ctrl Is TabControl Then
                ClearBinds(ctrl)
                If TypeOf ctrl Is swTabControl Then
                    CType(ctrl, swTabControl).myDataset = myDataset
                    CType(ctrl, swTabControl).myTableName = ZTableName
                End If
            ElseIf TypeOf ctrl Is swGroupBox Then
                ClearBinds(ctrl)
            End If


            If TypeOf ctrl Is swRadioButton Then

                If Not CType(ctrl, swRadioButton).ZColumnName = "" Then
                    ctrl.DataBindings.Clear()
                End If
            End If

            If TypeOf ctrl Is swCheckBox Then

                If Not CType(ctrl, swCheckBox).ZColumnName = "" Then
                    ctrl.DataBindings.Clear()
                End If
            End If

            If TypeOf ctrl Is swTextBox Then
                If Not CType(ctrl, swTextBox).ZColumnName = "" Then
                    ctrl.DataBindings.Clear()
                End If
            End If
            If TypeOf ctrl Is swDateTimePicker Then

                If Not CType(ctrl, swDateTimePicker).ZColumnName = "" Then
                    ctrl.DataBindings.Clear()
                End If
            End If
            If TypeOf ctrl Is swComboBox Then

                If Not CType(ctrl, swComboBox).ZColumnName = "" Then
                    ctrl.DataBindings.Clear()
                End If
            End If
            If TypeOf ctrl Is swRichTextBox Then
                If Not CType(ctrl, swRichTextBox).ZColumnName = "" Then
                    ctrl.DataBindings.Clear()
                End If
            End If
            If TypeOf ctrl Is swInkEdit Then

                If Not CType(ctrl, swInkEdit).ZColumnName = "" Then

                    ctrl.DataBindings.Clear()
                End If
            End If
            If TypeOf ctrl Is swInkEditNumbers Then

                If Not CType(ctrl, swInkEditNumbers).ZColumnName = "" Then

                    ctrl.DataBindings.Clear()
                End If
            End If


            If TypeOf ctrl Is swInkPicture Then

                If Not CType(ctrl, swInkPicture).ZColumnName = "" Then

                    ' Strokes are cleared from the picture's Ink on a tablet and from the
                    ' overlay's Ink elsewhere, matching where CreateBinds attached them.
                    If gRunningOnTabletPC Then
                        CType(ctrl, swInkPicture).Ink.Strokes.Clear()


                    Else
                        CType(ctrl, swInkPicture)._inkOverlay.Ink.Strokes.Clear()
                    End If


                End If
            End If


        Next
    End Sub

    ''' <summary>
    ''' Writes audit entries for the saved row: one "C" entry for a new record with a
    ''' before-description, otherwise one "M" entry per changed column of row 0, skipping
    ''' row_version, the audit stamps and the patient, case and visit ids. Must run before
    ''' AcceptChanges.
    ''' </summary>
    Private Sub SaveAuditData()
        Dim nPatientId As Integer
        Dim nCaseId As Integer
        Dim nVisitId As Integer
        Dim oOrig As Object = Nothing
        Dim oCurr As Object
        Dim sOrigDescription As String = ""
        Dim sCurrDescription As String = ""
        Dim col As DataColumn
        Dim dtOrig As DateTime
        Dim dtCurr As DateTime
        Dim row As DataRow


        ' Each id comes from the row when the table has the column, otherwise from the matching
        ' Audit field when positive, otherwise it stays 0.
        If myDataset.Tables(ZTableName).Columns.Contains("patient_id") Then
            nPatientId = CType(Me.BindingContext(myDataset, ZTableName).Current("patient_id"), Integer)
        Else
            If AuditPatientId > 0 Then
                nPatientId = AuditPatientId
            End If
        End If

        If myDataset.Tables(ZTableName).Columns.Contains("case_id") Then
            If Not Me.BindingContext(myDataset, ZTableName).Current("case_id") Is DBNull.Value Then
                nCaseId = CType(Me.BindingContext(myDataset, ZTableName).Current("case_id"), Integer)
            End If
        Else
            If AuditCaseId > 0 Then
                nCaseId = AuditCaseId
            End If
        End If

        If myDataset.Tables(ZTableName).Columns.Contains("visit_id") Then
            nVisitId = CType(Me.BindingContext(myDataset, ZTableName).Current("visit_id"), Integer)
        Else
            If AuditVisitId > 0 Then
                nVisitId = AuditVisitId
            End If
        End If

        ' A new record with a before-description is logged as a single creation entry using the
        ' caller-set descriptions.
        If (bNew) And (Not AuditBeforeDescription = "") Then
            'log that a new record was inserted
            AuditInsert(ZScreenId, nPatientId, nCaseId, nVisitId, AuditBeforeDescription, AuditAfterDescription, ZTableName, "", "C")
        Else

            'log each change we made.
            row = myDataset.Tables(ZTableName).Rows(0)

            For Each col In row.Table.Columns
                ' Dates are compared as short date strings, so a change only in the time of day is
                ' not audited; a missing Original version counts as empty.
                If col.DataType Is GetType(DateTime) Then
                    Try
                        If Not row.Item(col.ColumnName, DataRowVersion.Original) Is System.DBNull.Value Then
                            dtOrig = CType(row.Item(col.ColumnName, DataRowVersion.Original), DateTime)
                            oOrig = dtOrig.ToShortDateString
                        Else
                            oOrig = ""
                        End If
                    Catch ex As Exception
                        oOrig = ""
                    End Try
                    If Not row.Item(col.ColumnName, DataRowVersion.Current) Is System.DBNull.Value Then
                        dtCurr = CType(row.Item(col.ColumnName, DataRowVersion.Current), DateTime)
                        oCurr = dtCurr.ToShortDateString
                    Else
                        oCurr = ""
                    End If
                Else
                    Try
                        ' Reading the Original version throws for an added row; the catch turns it
                        ' into an empty string so new values are logged against empty.
                        oOrig = row.Item(col.ColumnName, DataRowVersion.Original)
                    Catch ex As Exception
                        oOrig = ""

                    End Try
                    oCurr = row.Item(col.ColumnName, DataRowVersion.Current)
                End If

                Try

                    ' Object.Equals compares boxed values, so Integer 3 against Integer 3 is
                    ' equal, but an empty-string original against a DBNull current counts as a
                    ' change.
                    If (Not Object.Equals(oOrig, oCurr)) And _
                    (Not col.ColumnName.ToLower = "row_version") And _
                    (Not col.ColumnName.ToLower = "update_dt") And _
                    (Not col.ColumnName.ToLower = "update_employee_id") And _
                    (Not col.ColumnName.ToLower = "create_dt") And _
                    (Not col.ColumnName.ToLower = "create_employee_id") And _
                    (Not col.ColumnName.ToLower = "patient_id") And _
                    (Not col.ColumnName.ToLower = "case_id") And _
                    (Not col.ColumnName.ToLower = "visit_id") Then
                        ' Combo columns are logged with their load-time and current display texts
                        ' instead of the stored ids.
                        If IsComboBoxColumn(col.ColumnName, sOrigDescription, sCurrDescription) Then
                            AuditInsert(ZScreenId, nPatientId, nCaseId, nVisitId, sOrigDescription, sCurrDescription, ZTableName, col.ColumnName, "M")
                            If bLogVisitChanges Then
                                LogVisitChanges(nVisitId, ZTableName, col.ColumnName, sCurrDescription, sOrigDescription)
                            End If
                        Else

                            AuditInsert(ZScreenId, nPatientId, nCaseId, nVisitId, oOrig.ToString, oCurr.ToString, ZTableName, col.ColumnName, "M")

                            If bLogVisitChanges Then
                                LogVisitChanges(nVisitId, ZTableName, col.ColumnName, oCurr.ToString, oOrig.ToString)
                            End If
                        End If
                    End If
                Catch ex As Exception
                End Try
            Next
        End If
    End Sub


    ''' <summary>
    ''' Keeps one visit_changes row per visit, table and column: the first change inserts the new
    ''' and old values with employee and offset date, later changes update only new_value, so
    ''' old_value keeps the value from before the first logged change. Runs on the second
    ''' connection.
    ''' </summary>
    Public Function LogVisitChanges(ByRef VisitId As Integer, ByRef TableName As String, ByRef ColumnName As String, ByRef NewValue As String, ByRef OldValue As String) As Boolean
        Dim sSQL As String

        ' Nothing is recorded when both values are blank after trimming.
        If NewValue.Trim = "" And OldValue.Trim = "" Then
            Return True
        End If

        sSQL = "if not exists (select * from visit_changes where visit_id = " & VisitId.ToString & " and table_name = '" & _
            FixQuotesForSql(TableName) & "' and column_name = '" & FixQuotesForSql(ColumnName.ToString) & "')"
        sSQL = sSQL + " begin "
        sSQL = sSQL + " insert into visit_changes(" & _
                            "visit_id," & _
                            "table_name, " & _
                            "column_name, " & _
                            "new_value, " & _
                            "old_value, " & _
                            "create_employee_id, " & _
                            "create_dt) " & _
                            "values ("
        sSQL = sSQL + VisitId.ToString + ","
        sSQL = sSQL + "'" + FixQuotesForSql(TableName) + "',"
        sSQL = sSQL + "'" + FixQuotesForSql(ColumnName) + "',"
        sSQL = sSQL + "'" + FixQuotesForSql(NewValue) + "',"
        sSQL = sSQL + "'" + FixQuotesForSql(OldValue) + "',"
        sSQL = sSQL + gnEmployeeId.ToString + ","
        sSQL = sSQL + "dbo.offsetdate(" & gTimeOffset.ToString & "))"
        sSQL = sSQL + " end"

        'found, so we need to update it.
        sSQL = sSQL + " else "
        sSQL = sSQL + " begin "
        sSQL = sSQL + " update visit_changes set new_value = '" & FixQuotesForSql(NewValue) & "' where visit_id = " & VisitId.ToString & _
        " and table_name = '" & FixQuotesForSql(TableName) & "' and column_name = '" & FixQuotesForSql(ColumnName.ToString) & "'"
        sSQL = sSQL + " end "

        dbHelper.ExecuteNonQuery(gDBConnection2, CommandType.Text, sSQL)

    End Function

    ''' <summary>
    ''' Linear search of the parallel combo lists; on a match it returns the combo's load-time text
    ''' and current text through the ByRef arguments and reports True.
    ''' </summary>
    Private Function IsComboBoxColumn(ByVal Column As String, ByRef OrigVersion As String, ByRef CurrVersion As String) As Boolean
        Dim i As Integer

        While i < ComboBoxColumns.Count
            If ComboBoxColumns.Item(i).ToString = Column Then
                OrigVersion = CType(ComboBoxControls.Item(i), swComboBox).OriginalValue
                CurrVersion = CType(ComboBoxControls.Item(i), swComboBox).Text
                Return True
            End If
            i += 1
        End While
        Return False
    End Function

    ''' <summary>
    ''' Hands the screen id and the audit ids to a caller through ByRef arguments; Key1 and Key2 are
    ''' whatever values have been assigned to AuditKey1 and AuditKey2.
    ''' </summary>
    Public Sub GetAuditKeys(ByRef ScreenId As Integer, ByRef PatientId As Integer, ByRef CaseId As Integer, ByRef VisitId As Integer, ByRef Key1 As Integer, ByRef Key2 As Integer)
        ScreenId = pintScreenId
        PatientId = AuditPatientId
        CaseId = AuditCaseId
        VisitId = AuditVisitId
        Key1 = AuditKey1
        Key2 = AuditKey2
    End Sub

    ''' <summary>
    ''' Copies patient, case and visit ids from the current row into the audit fields when the table
    ''' has those columns; case and visit pass through intNullToEmpty, patient is cast directly.
    ''' </summary>
    Public Sub SetAuditVariables()
        If Not bSkipAuditSetting Then


            If myDataset.Tables(ZTableName).Columns.Contains("patient_id") Then
                AuditPatientId = CType(Me.BindingContext(myDataset, ZTableName).Current("patient_id"), Integer)
            End If

            If myDataset.Tables(ZTableName).Columns.Contains("case_id") Then
                AuditCaseId = intNullToEmpty(Me.BindingContext(myDataset, ZTableName).Current("case_id"))
            End If

            If myDataset.Tables(ZTableName).Columns.Contains("visit_id") Then
                AuditVisitId = intNullToEmpty(Me.BindingContext(myDataset, ZTableName).Current("visit_id"))
            End If
        End If
    End Sub

    ''' <summary>
    ''' Blanks each visible bound control and sets its column in the current row to DBNull, then
    ''' clears the details note; controls that are not visible keep their values.
    ''' </summary>
    Private Sub ClearAllData(ByVal ctl As Control)
        Dim ctrl As Control
        For Each ctrl In ctl.Controls


            If TypeOf ctrl.Parent Is TabPage Then
                If ctrl.Parent.Name.Substring(0, 6) = "SkipMe" Then
                    Exit Sub
                End If
            End If

            If TypeOf ctrl Is TabPage Then
                ' Every tab page except tpNewCondition2 is selected before it is cleared; that
                ' page is not cleared at all.
                If CType(ctrl, TabPage).Name <> "tpNewCondition2" Then
                    Dim tcParent As TabControl = ctrl.Parent
                    ' Controls on an unselected tab page report Visible as False, so selecting the
                    ' page first lets the Visible test below include them.
                    tcParent.SelectedTab = ctrl
                    ClearAllData(ctrl)
                End If
            ElseIf TypeOf ctrl Is Panel Then
                ClearAllData(ctrl)
            ElseIf TypeOf ctrl Is TabControl Then
                ClearAllData(ctrl)
            ElseIf TypeOf ctrl Is swGroupBox Then
                ClearAllData(ctrl)
            End If
            If ctrl.Visible Then

                If TypeOf ctrl Is swRadioButton Then
                    If Not CType(ctrl, swRadioButton).ZColumnName = "" Then
                        CType(ctrl, RadioButton).Checked = False
                        CType(ctrl, swRadioButton).ZDatabaseValue = Nothing
                        CType(BindingContext(myDataset, sTableName), CurrencyManager).Current(CType(ctrl, swRadioButton).ZColumnName) = DBNull.Value
                    End If
                End If
                If TypeOf ctrl Is swCheckBox Then

                    If Not CType(ctrl, swCheckBox).ZColumnName = "" Then
                        CType(ctrl, CheckBox).Checked = False
                        CType(BindingContext(myDataset, sTableName), CurrencyManager).Current(CType(ctrl, swCheckBox).ZColumnName) = DBNull.Value
                    End If
                End If
                If TypeOf ctrl Is swTextBox Then

                    If Not CType(ctrl, swTextBox).ZColumnName = "" Then
                        CType(ctrl, swTextBox).Text = ""
                        CType(BindingContext(myDataset, sTableName), CurrencyManager).Current(CType(ctrl, swTextBox).ZColumnName) = DBNull.Value
                    End If
                End If

                If TypeOf ctrl Is swComboBox Then

                    If Not CType(ctrl, swComboBox).ZColumnName = "" Then
                        CType(ctrl, swComboBox).SelectedIndex = -1
                        CType(ctrl, swComboBox).Text = ""
                        CType(BindingContext(myDataset, sTableName), CurrencyManager).Current(CType(ctrl, swComboBox).ZColumnName) = DBNull.Value
                    End If
                End If

                If TypeOf ctrl Is swInkEditNumbers Then

                    If Not CType(ctrl, swInkEditNumbers).ZColumnName = "" Then
                        CType(ctrl, swInkEditNumbers).Text = ""
                        CType(BindingContext(myDataset, sTableName), CurrencyManager).Current(CType(ctrl, swInkEditNumbers).ZColumnName) = DBNull.Value
                    End If
                End If

                If TypeOf ctrl Is swCycleButton Then
                    If Not CType(ctrl, swCycleButton).ZColumnName = "" Then
                        ' The value is set to "None" before PerformClick runs the button's click
                        ' handling; the back colour is reset and the column nulled afterwards.
                        CType(ctrl, swCycleButton).ZDatabaseValue = "None"
                        CType(ctrl, swCycleButton).PerformClick()
                        CType(ctrl, swCycleButton).BackColor = Color.Transparent
                        CType(BindingContext(myDataset, sTableName), CurrencyManager).Current(CType(ctrl, swCycleButton).ZColumnName) = DBNull.Value
                    End If
                End If
                ' Custom check boxes are unchecked and their MyPhrase reverts to MyAdminPhrase;
                ' they are handled even without a column name.
                If TypeOf ctrl Is swCheckBoxCustom Then
                    CType(ctrl, swCheckBoxCustom).Checked = False
                    CType(ctrl, swCheckBoxCustom).MyPhrase = CType(ctrl, swCheckBoxCustom).MyAdminPhrase
                End If

                If TypeOf ctrl Is swLearningComboBox Then
                    CType(ctrl, swLearningComboBox).Text = ""
                End If


            End If


        Next

        ' An existing note is blanked and the box loses its highlight; the stored note row changes
        ' only at the next save.
        If Not pbDetails.Notes = Nothing And Not pbDetails.Notes = "" Then
            pbDetails.Notes = ""
            pbDetails.BackColor = Color.Transparent
        End If
    End Sub

    ''' <summary>
    ''' Removes the bindings from a control and all its descendants, refreshing the type descriptor
    ''' of each former data source; any exception ends the walk without a message.
    ''' </summary>
    Private Sub ClearBindings(ByVal c As Control)

        Dim bindings(), bind As Binding

        Try
            ' VB sizes the array Count plus one, so the last slot stays Nothing and the null check
            ' below skips it.
            bindings = New Binding(c.DataBindings.Count) {}
            c.DataBindings.CopyTo(bindings, 0)
            c.DataBindings.Clear()

            For Each bind In bindings

                If Not bind Is Nothing Then
                    TypeDescriptor.Refresh(bind.DataSource)
                End If

            Next

            For Each ctrl As Control In c.Controls
                ClearBindings(ctrl)
            Next

        Catch ex As Exception

        End Try


    End Sub


    ''' <summary>
    ''' Saves a learning combo's text for the visit in phys_exam_dynamic_combos: empty text deletes
    ''' the row, other text inserts or updates it and, when the text is new for that combo, appends
    ''' it to dynamic_combos_options. A change from OriginalValue is audited and optionally logged
    ''' to visit_changes.
    ''' </summary>
    Private Sub UpdateDynamicCombo(ByVal DynamicId As Integer, ByVal sText As String, ByVal OriginalValue As String)
        Dim nPatientId As Integer
        Dim nCaseId As Integer
        Dim nVisit As Integer
        Dim sSQL As String

        ' Patient, case and visit ids are resolved as in SaveAuditData: from the row when the
        ' column exists, else from the positive Audit fields.
        If myDataset.Tables(ZTableName).Columns.Contains("patient_id") Then
            nPatientId = CType(Me.BindingContext(myDataset, ZTableName).Current("patient_id"), Integer)
        Else
            If AuditPatientId > 0 Then
                nPatientId = AuditPatientId
            End If
        End If

        If myDataset.Tables(ZTableName).Columns.Contains("case_id") Then
            If Not Me.BindingContext(myDataset, ZTableName).Current("case_id") Is DBNull.Value Then
                nCaseId = CType(Me.BindingContext(myDataset, ZTableName).Current("case_id"), Integer)
            End If
        Else
            If AuditCaseId > 0 Then
                nCaseId = AuditCaseId
            End If
        End If

        If myDataset.Tables(ZTableName).Columns.Contains("visit_id") Then
            nVisit = CType(Me.BindingContext(myDataset, ZTableName).Current("visit_id"), Integer)
        Else
            If AuditVisitId > 0 Then
                nVisit = AuditVisitId
            End If
        End If


        If sText = "" Then
            'delete entry in phys dynamics combos

            sSQL = "delete from phys_exam_dynamic_combos where visit_id = " & nVisit.ToString & " and dynamic_combo_id = " & DynamicId.ToString
        Else

            ' The declares, existence checks and writes are sent as one batch so the variables are
            ' shared by all of them.
            sSQL = "declare @nSequenceNo int, @nDynamicComboOptionId int "

            'do an insert if visit--dynamic combo is not in the table
            sSQL = sSQL + "if not exists (select * from phys_exam_dynamic_combos where visit_id = " & nVisit.ToString & _
            " and dynamic_combo_id = " & DynamicId.ToString & ") "
            sSQL = sSQL + " begin "
            sSQL = sSQL + "insert into phys_exam_dynamic_combos (visit_id, dynamic_combo_id, description, row_version) values (" & _
                                nVisit.ToString & "," & DynamicId.ToString & ",'" & FixQuotesForSql(sText) & "',1) "
            sSQL = sSQL + " end "

            'found, so we need to update it.
            sSQL = sSQL + "else "
            sSQL = sSQL + "begin "
            sSQL = sSQL + "update phys_exam_dynamic_combos set " & _
                 "description = '" & FixQuotesForSql(sText) & "'" & _
                " where visit_id = " & nVisit.ToString & " and dynamic_combo_id = " & DynamicId.ToString
            sSQL = sSQL + " end "

            'add another option if we need to.
            sSQL = sSQL + "if not exists (select * from dynamic_combos_options where dynamic_combo_id = " + DynamicId.ToString + " and description = '" + FixQuotesForSql(sText) + "') "
            sSQL = sSQL + " begin "
            ' The new option id is the highest id over all combos plus 1, and the sequence is the
            ' highest sequence within this combo plus 1; e.g. ids up to 40 and this combo's
            ' sequences up to 3 give option 41 at sequence 4, and empty tables start both at 1.
            sSQL = sSQL + " select @nDynamicComboOptionId = max(dynamic_combo_option_id) from dynamic_combos_options "
            sSQL = sSQL + " select @nSequenceNo = max(sequence_no) from dynamic_combos_options where dynamic_combo_id = " + DynamicId.ToString

            sSQL = sSQL + " if @nDynamicComboOptionId is null select @nDynamicComboOptionId = 0 "
            sSQL = sSQL + " if @nSequenceNo is null select @nSequenceNo = 0 "
            sSQL = sSQL + " select @nDynamicComboOptionId = @nDynamicComboOptionId + 1 "
            sSQL = sSQL + " select @nSequenceNo = @nSequenceNo + 1 "
            sSQL = sSQL + " insert into dynamic_combos_options(dynamic_combo_id,dynamic_combo_option_id,row_version,sequence_no,description) values (" + DynamicId.ToString + _
                                     ",@nDynamicComboOptionId,1,@nSequenceNo,'" + FixQuotesForSql(sText) + "')"
            sSQL = sSQL + " end "

        End If

        dbHelper.ExecuteNonQuery(gDBConnection1, CommandType.Text, sSQL)

        ' Only a real change is audited; unchanged text still rewrites the stored row above.
        If sText <> OriginalValue Then
            AuditInsert(ZScreenId, nPatientId, nCaseId, nVisit, OriginalValue, sText, "phys_exam_dynamic_combos", DynamicId.ToString, "M")


            If bLogVisitChanges Then
                LogVisitChanges(nVisit, "phys_exam_dynamic_combos", DynamicId.ToString, sText, OriginalValue)
            End If

        End If

    End Sub

    ''' <summary>
    ''' Fills a learning combo from the visit's stored description and records it as OriginalValue
    ''' so UpdateDynamicCombo can tell whether it changed; a missing row leaves the combo text as it
    ''' was. The table must have a visit_id column.
    ''' </summary>
    Private Sub SelectDynamicCombo(ByVal DynamicId As Integer, ByVal cbo As swLearningComboBox)
        Dim nVisitId As Integer
        Dim sSQL As String
        Dim dr As SqlDataReader

        nVisitId = intNullToEmpty(Me.BindingContext(myDataset, ZTableName).Current("visit_id"))

        sSQL = "select description from phys_exam_dynamic_combos where visit_id = " & nVisitId.ToString & " and dynamic_combo_id = " & DynamicId.ToString

        dr = dbHelper.ExecuteReader(gDBConnection1, CommandType.Text, sSQL)
        If dr.Read() Then
            cbo.Text = sNullToEmpty(dr.Item("description"))
            cbo.OriginalValue = cbo.Text
        End If
        dr.Close()

    End Sub


    ''' <summary>
    ''' Returns True as soon as any bound control's column in the first row of the table's default
    ''' view holds a non-empty value, or the control itself shows data. After the control walk, a
    ''' details note or ScreenHasDataCustom can still return True; unlike the other walks, SkipMe
    ''' pages are examined too.
    ''' </summary>
    Public Function ScreenHasData(ByVal ctl As Control) As Boolean
        Dim ctrl As Control
        For Each ctrl In ctl.Controls
            If TypeOf ctrl Is TabPage Then

                If ScreenHasData(ctrl) Then
                    Return True
                End If

                TabControlFound = True

            ElseIf TypeOf ctrl Is Panel Then

                If ScreenHasData(ctrl) Then
                    Return True
                End If
            ElseIf TypeOf ctrl Is TabControl Then
                If ScreenHasData(ctrl) Then
                    Return True
                End If

            ElseIf TypeOf ctrl Is swGroupBox Then

                If ScreenHasData(ctrl) Then
                    Return True
                End If

            End If

            If TypeOf ctrl Is swRadioButton Then

                ' Radio buttons flagged bDoNotIncludeAsScreenData are ignored.
                If Not CType(ctrl, swRadioButton).bDoNotIncludeAsScreenData Then

                    If Not CType(ctrl, swRadioButton).ZColumnName = "" Then

                        If myDataset.Tables(ZTableName).Columns.Contains(CType(ctrl, swRadioButton).ZColumnName) Then

                            ' The stored value is read from the first row of the table's default
                            ' view, and a checked button counts as data even when that value is
                            ' empty.
                            If Not myDataset.Tables(ZTableName).DefaultView.Item(0).Item(CType(ctrl, swRadioButton).ZColumnName) Is DBNull.Value Then

                                If Not myDataset.Tables(ZTableName).DefaultView.Item(0).Item(CType(ctrl, swRadioButton).ZColumnName).ToString = "" Then

                                    Return True
                                End If
                            End If

                            If CType(ctrl, swRadioButton).Checked Then
                                Return True
                            End If

                        Else
                            If CType(ctrl, swRadioButton).Checked Then
                                Return True
                            End If


                        End If

                    End If
                End If

            End If
            If TypeOf ctrl Is swCheckBox Then

                If Not CType(ctrl, swCheckBox).ZColumnName = "" Then

                    ' Check boxes count when their column holds a non-empty value or the box is
                    ' checked.
                    If myDataset.Tables(ZTableName).Columns.Contains(CType(ctrl, swCheckBox).ZColumnName) Then

                        If Not myDataset.Tables(ZTableName).DefaultView.Item(0).Item(CType(ctrl, swCheckBox).ZColumnName) Is DBNull.Value Then
                            If Not myDataset.Tables(ZTableName).DefaultView.Item(0).Item(CType(ctrl, swCheckBox).ZColumnName).ToString = "" Then

                                Return True
                            End If
                        End If

                        If CType(ctrl, swCheckBox).Checked Then
                            Return True
                        End If

                    Else
                        If CType(ctrl, swCheckBox).Checked Then
                            Return True
                        End If
                    End If

                End If

            End If
            If TypeOf ctrl Is swTextBox Then

                If Not CType(ctrl, swTextBox).ZColumnName = "" Then

                    ' Text boxes bound to row_version, the update and create stamps or visit_id
                    ' are left out of this test.
                    If Not CType(ctrl, swTextBox).ZColumnName.ToLower = "row_version" And _
                    Not CType(ctrl, swTextBox).ZColumnName.ToLower = "update_dt" And _
                    Not CType(ctrl, swTextBox).ZColumnName.ToLower = "update_employee_id" And _
                    Not CType(ctrl, swTextBox).ZColumnName.ToLower = "create_dt" And _
                    Not CType(ctrl, swTextBox).ZColumnName.ToLower = "create_employee_id" And _
                    Not CType(ctrl, swTextBox).ZColumnName.ToLower = "visit_id" Then


                        If myDataset.Tables(ZTableName).Columns.Contains(CType(ctrl, swTextBox).ZColumnName) Then

                            If Not myDataset.Tables(ZTableName).DefaultView.Item(0).Item(CType(ctrl, swTextBox).ZColumnName) Is DBNull.Value Then
                                If Not myDataset.Tables(ZTableName).DefaultView.Item(0).Item(CType(ctrl, swTextBox).ZColumnName).ToString = "" Then

                                    Return True
                                End If
                            End If

                            If Not CType(ctrl, TextBox).Text = "" Then
                                Return True
                            End If

                        Else
                            If Not CType(ctrl, TextBox).Text = "" Then
                                Return True
                            End If
                        End If
                    End If
                End If
            End If

            If TypeOf ctrl Is swDateTimePicker Then

                If Not CType(ctrl, swDateTimePicker).ZColumnName = "" Then

                    If myDataset.Tables(ZTableName).Columns.Contains(CType(ctrl, swDateTimePicker).ZColumnName) Then

                        If Not myDataset.Tables(ZTableName).DefaultView.Item(0).Item(CType(ctrl, swDateTimePicker).ZColumnName) Is DBNull.Value Then
                            If Not myDataset.Tables(ZTableName).DefaultView.Item(0).Item(CType(ctrl, swDateTimePicker).ZColumnName).ToString = "" Then

                                Return True
                            End If
                        End If
                    Else
                        ' Without a matching column, a date picker counts as data only when its
                        ' check box is ticked.
                        If CType(ctrl, DateTimePicker).Checked Then

                            Return True
                        End If

                    End If

                End If
            End If

            If TypeOf ctrl Is swComboBox Then

                If Not CType(ctrl, swComboBox).ZColumnName = "" Then

                    If myDataset.Tables(ZTableName).Columns.Contains(CType(ctrl, swComboBox).ZColumnName) Then

                        If Not myDataset.Tables(ZTableName).DefaultView.Item(0).Item(CType(ctrl, swComboBox).ZColumnName) Is DBNull.Value Then
                            If Not myDataset.Tables(ZTableName).DefaultView.Item(0).Item(CType(ctrl, swComboBox).ZColumnName).ToString = "" Then

                                Return True
                            End If

                        End If

                    Else
                        If Not CType(ctrl, ComboBox).Text = "" Then
                            Return True
                        End If
                    End If

                End If

            End If
            If TypeOf ctrl Is swRichTextBox Then

                If Not CType(ctrl, swRichTextBox).ZColumnName = "" Then

                    If myDataset.Tables(ZTableName).Columns.Contains(CType(ctrl, swRichTextBox).ZColumnName) Then

                        If Not myDataset.Tables(ZTableName).DefaultView.Item(0).Item(CType(ctrl, swRichTextBox).ZColumnName) Is DBNull.Value Then
                            If Not myDataset.Tables(ZTableName).DefaultView.Item(0).Item(CType(ctrl, swRichTextBox).ZColumnName).ToString = "" Then


                                Return True
                            End If
                        End If

                    Else
                        If Not CType(ctrl, RichTextBox).Text = "" Then
                            Return True
                        End If

                    End If

                End If

            End If


            If TypeOf ctrl Is swInkEdit Then

                If Not CType(ctrl, swInkEdit).ZColumnName = "" Then

                    If myDataset.Tables(ZTableName).Columns.Contains(CType(ctrl, swInkEdit).ZColumnName) Then


                        If Not myDataset.Tables(ZTableName).DefaultView.Item(0).Item(CType(ctrl, swInkEdit).ZColumnName) Is DBNull.Value Then
                            If Not myDataset.Tables(ZTableName).DefaultView.Item(0).Item(CType(ctrl, swInkEdit).ZColumnName).ToString = "" Then

                                Return True
                            End If
                        End If
                    Else
                        If Not CType(ctrl, RichTextBox).Text = "" Then

                            Return True
                        End If

                    End If
                End If

            End If

            If TypeOf ctrl Is swInkEditNumbers Then

                If Not CType(ctrl, swInkEditNumbers).ZColumnName = "" Then

                    If myDataset.Tables(ZTableName).Columns.Contains(CType(ctrl, swInkEditNumbers).ZColumnName) Then


                        If Not myDataset.Tables(ZTableName).DefaultView.Item(0).Item(CType(ctrl, swInkEditNumbers).ZColumnName) Is DBNull.Value Then
                            If Not myDataset.Tables(ZTableName).DefaultView.Item(0).Item(CType(ctrl, swInkEditNumbers).ZColumnName).ToString = "" Then

                                Return True
                            End If
                        End If
                    Else
                        If Not CType(ctrl, RichTextBox).Text = "" Then

                            Return True
                        End If

                    End If
                End If

            End If

            If TypeOf ctrl Is swInkPicture Then

                If Not CType(ctrl, swInkPicture).ZColumnName = "" Then
                    ' Ink counts as data when any stroke exists on the tablet ink or on the
                    ' overlay ink, depending on the platform.
                    If gRunningOnTabletPC = True Then
                        If CType(ctrl, swInkPicture).Ink.Strokes.Count > 0 Then
                            Return True

                        End If

                    Else

                        If CType(ctrl, swInkPicture)._inkOverlay.Ink.Strokes.Count > 0 Then
                            Return True

                        End If
                    End If

                End If
            End If

            ' Cycle buttons count whenever their bound value is non-empty, with or without a
            ' column name.
            If TypeOf ctrl Is swCycleButton Then
                If Not CType(ctrl, swCycleButton).ZDatabaseValue = "" Then
                    Return True
                End If
            End If

            ' Learning combos and custom check boxes are unbound, so their own text or checked
            ' state decides.
            If TypeOf ctrl Is swLearningComboBox Then
                If Not CType(ctrl, swLearningComboBox).Text = "" Then
                    Return True
                End If
            End If

            If TypeOf ctrl Is swCheckBoxCustom Then

                If CType(ctrl, swCheckBoxCustom).Checked Then
                    Return True

                End If
            End If


        Next

        ' A non-empty details note alone marks the screen as having data.
        If Not pbDetails.Notes = Nothing And Not pbDetails.Notes = "" Then
            Return True
        End If

        ' The derived form's check runs last, only when nothing else reported data.
        If ScreenHasDataCustom() Then
            Return True
        End If

        Return False

    End Function


End Class
