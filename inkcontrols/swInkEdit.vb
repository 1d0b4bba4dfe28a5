''' <summary>
''' What swInkEdit and swInkEditNumbers share: a bound text field for pen input whose Binding
''' handlers show a null column as "" and store "" as null.
''' </summary>
Public MustInherit Class swInkEditBase
    Inherits RichTextBox

    Public Property ZColumnName As String = ""
    Public Property ZDataType As String = ""
    Public Property ZIsKey As Boolean

    Public Sub DecimalToString(ByVal sender As Object, ByVal e As ConvertEventArgs)
        e.Value = Melralin.Solutions.globals.swglobals.sNullToEmpty(e.Value)
    End Sub

    Public Sub StringToDecimal(ByVal sender As Object, ByVal e As ConvertEventArgs)
        e.Value = If(e.Value = "", DBNull.Value, CObj(CDec(e.Value)))
    End Sub

    Public Sub SmallintToString(ByVal sender As Object, ByVal e As ConvertEventArgs)
        e.Value = Melralin.Solutions.globals.swglobals.sNullToEmpty(e.Value)
    End Sub

    Public Sub StringToSmallint(ByVal sender As Object, ByVal e As ConvertEventArgs)
        e.Value = If(e.Value = "", DBNull.Value, CObj(CShort(e.Value)))
    End Sub

End Class

''' <summary>
''' A bound text field for pen input.
''' </summary>
Public Class swInkEdit
    Inherits swInkEditBase
End Class
