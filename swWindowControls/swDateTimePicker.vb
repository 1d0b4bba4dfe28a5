''' <summary>
''' A date picker bound to ZColumnName: a null column shows it unchecked, and unchecked it stores
''' null.
''' </summary>
Public Class swDateTimePicker
    Inherits DateTimePicker

    Public Property ZColumnName As String = ""
    Public Property ZIsKey As Boolean

    Public Sub New()
        ShowCheckBox = True
    End Sub

    Public Sub DTFormatter(ByVal sender As Object, ByVal e As ConvertEventArgs)
        Checked = Not IsDBNull(e.Value)
        If Not Checked Then
            e.Value = Value
        End If
    End Sub

    Public Sub DTParser(ByVal sender As Object, ByVal e As ConvertEventArgs)
        If Not Checked Then
            e.Value = DBNull.Value
        End If
    End Sub

End Class
