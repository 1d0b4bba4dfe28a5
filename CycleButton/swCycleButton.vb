''' <summary>
''' A button that steps through ZCycleValues, one value a click. ZDatabaseValue is the value shown
''' and binds to ZColumnName; a click on a value that is not among them shows the first.
''' </summary>
Public Class swCycleButton
    Inherits Button

    Public Property ZColumnName As String = ""
    Public Property ZCycleValues As String() = {}

    Public Property ZDatabaseValue As String
        Get
            Return Text
        End Get
        Set(ByVal Value As String)
            Text = Value
        End Set
    End Property

    Protected Overrides Sub OnClick(ByVal e As EventArgs)
        If ZCycleValues.Length > 0 Then
            ZDatabaseValue = ZCycleValues((Array.IndexOf(ZCycleValues, ZDatabaseValue) + 1) Mod ZCycleValues.Length)
        End If
        MyBase.OnClick(e)
    End Sub

End Class
