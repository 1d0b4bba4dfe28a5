Public Class swRichTextBox
    Inherits RichTextBox

    Public Property ZColumnName As String = ""
    Public Property ZIsKey As Boolean

End Class

''' <summary>
''' A container whose bound controls the screen walks.
''' </summary>
Public Class swGroupBox
    Inherits GroupBox
End Class

''' <summary>
''' A tab control that is handed the screen's dataset and table name.
''' </summary>
Public Class swTabControl
    Inherits TabControl

    Public myDataset As DataSet
    Public myTableName As String

End Class

Public Class swLabel
    Inherits Label

    Public Property ZControlId As Integer

    Public Sub LanguageTranslation(ByVal LanguageId As Integer)
        Text = TranslatedCaption(ZControlId, LanguageId, Text)
    End Sub

End Class

Public Class swButton
    Inherits Button

    Public Property ZControlId As Integer

    Public Sub LanguageTranslation(ByVal LanguageId As Integer)
        Text = TranslatedCaption(ZControlId, LanguageId, Text)
    End Sub

End Class

Public Class swButtonClose
    Inherits Button
End Class
