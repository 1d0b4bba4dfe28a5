''' <summary>
''' A check box bound through ZDatabaseValue: checked it holds ZSaveValue, unchecked null.
''' </summary>
Public Class swCheckBox
    Inherits CheckBox

    Public Property ZColumnName As String = ""
    Public Property ZDatabaseValue As Object = DBNull.Value
    Public Property ZSaveValue As String = ""
    Public Property ZIsKey As Boolean
    Public Property ZCheckedColor As Integer
    Public Property ZControlId As Integer

    Protected Overrides Sub OnCheckedChanged(ByVal e As EventArgs)
        MyBase.OnCheckedChanged(e)
        If ZCheckedColor > 0 Then
            BackColor = If(Checked, Melralin.Solutions.globals.swglobals.gCheckedColor2, Color.Transparent)
        End If
        ZDatabaseValue = If(Checked, CObj(ZSaveValue), DBNull.Value)
    End Sub

    Public Sub LanguageTranslation(ByVal LanguageId As Integer)
        Text = TranslatedCaption(ZControlId, LanguageId, Text)
    End Sub

End Class

''' <summary>
''' A check box that carries a phrase for the screen's text and its administrator's default.
''' </summary>
Public Class swCheckBoxCustom
    Inherits CheckBox

    Public Property MyPhrase As String
    Public Property MyAdminPhrase As String

End Class
