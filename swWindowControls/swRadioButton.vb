''' <summary>
''' A radio button bound through ZDatabaseValue. Checked by the user, it stores its ZSaveValue in
''' ZDatabaseValue and in its column of the current row, so that the radios of one column agree.
''' </summary>
Public Class swRadioButton
    Inherits RadioButton

    Public bInitialized As Boolean
    Public bDoNotIncludeAsScreenData As Boolean
    Public myDataset As DataSet

    Public Property ZColumnName As String = ""
    Public Property ZDatabaseValue As String = ""
    Public Property ZSaveValue As String = ""
    Public Property ZFamily As Integer
    Public Property ZIsKey As Boolean
    Public Property ZCheckedColor As Integer
    Public Property ZTableName As String
    Public Property ZControlId As Integer

    Protected Overrides Sub OnCheckedChanged(ByVal e As EventArgs)
        MyBase.OnCheckedChanged(e)
        If ZCheckedColor > 0 Then
            BackColor = If(Checked, Melralin.Solutions.globals.swglobals.gCheckedColor2, Color.Transparent)
        End If
        If Checked And bInitialized And Not myDataset Is Nothing Then
            ZDatabaseValue = ZSaveValue
            CType(BindingContext(myDataset, ZTableName), CurrencyManager).Current(ZColumnName) = ZSaveValue
        End If
    End Sub

    Public Sub LanguageTranslation(ByVal LanguageId As Integer)
        Text = TranslatedCaption(ZControlId, LanguageId, Text)
    End Sub

End Class
