''' <summary>
''' An ink picture bound to an image column. On a Tablet PC it collects its own Ink; elsewhere
''' _inkOverlay collects the strokes.
''' </summary>
Public Class swInkPicture
    Inherits Microsoft.Ink.InkPicture

    Public _inkOverlay As Microsoft.Ink.InkOverlay

    Public Property ZColumnName As String = ""

    Public Sub New()
        _inkOverlay = New Microsoft.Ink.InkOverlay(Me)
        InkEnabled = Melralin.Solutions.globals.swglobals.gRunningOnTabletPC
    End Sub

End Class
