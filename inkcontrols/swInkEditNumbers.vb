''' <summary>
''' A bound field for numbers written with the pen.
''' </summary>
Public Class swInkEditNumbers
    Inherits swInkEditBase
End Class
