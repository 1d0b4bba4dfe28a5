''' <summary>
''' A combo bound by SelectedValue; OriginalValue keeps the text shown when the row was loaded.
''' </summary>
Public Class swComboBox
    Inherits ComboBox

    Public Property ZColumnName As String = ""
    Public Property ZIsKey As Boolean
    Public Property ZDataType As String = ""
    Public Property OriginalValue As String = ""

    ''' <summary>
    ''' Under Mono, -1 on a combo with a DataSource whose selected item is not the first moves it to
    ''' the first item; a second -1 leaves it empty.
    ''' </summary>
    Public Overrides Property SelectedIndex As Integer
        Get
            Return MyBase.SelectedIndex
        End Get
        Set(ByVal value As Integer)
            MyBase.SelectedIndex = value
            If value = -1 Then
                MyBase.SelectedIndex = -1
            End If
        End Set
    End Property

End Class

''' <summary>
''' A combo whose list is the options learned for ZDynamicId in dynamic_combos_options; the screen
''' loads and saves its text for the visit.
''' </summary>
Public Class swLearningComboBox
    Inherits ComboBox

    Public Property ZDynamicId As Integer
    Public Property OriginalValue As String = ""

    Protected Overrides Sub OnCreateControl()
        MyBase.OnCreateControl()
        Dim connection As SqlConnection = Melralin.Solutions.globals.swglobals.gDBConnection1
        If connection.State <> ConnectionState.Open Then
            connection.Open()
        End If
        Dim cmd As New SqlCommand("select description from dynamic_combos_options where dynamic_combo_id = @dynamic_combo_id order by sequence_no", connection)
        cmd.Parameters.AddWithValue("@dynamic_combo_id", ZDynamicId)
        Dim dr As SqlDataReader = cmd.ExecuteReader()
        While dr.Read()
            Items.Add(dr.Item("description").ToString)
        End While
        dr.Close()
    End Sub

End Class
