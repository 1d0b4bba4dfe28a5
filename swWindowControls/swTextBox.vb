''' <summary>
''' A text box bound to ZColumnName. Its Binding handlers show a null column as "" and store ""
''' as null, and otherwise convert between the text and the column's type.
''' </summary>
Public Class swTextBox
    Inherits TextBox

    ''' <summary>
    ''' With None as its only named member, None is also the default value of Z_Val_RegExPattern.
    ''' </summary>
    Public Enum RegularExpressionModes
        None
    End Enum

    ''' <summary>
    ''' NotValidated is the only named member, so it is also the default value of
    ''' Z_Val_ValidationMode.
    ''' </summary>
    Public Enum ValidationModes
        NotValidated
    End Enum

    ''' <summary>
    ''' This is the public backing field of ZNotesMiscKey. The property adds no logic, so writing
    ''' the field directly has the same effect as setting the property.
    ''' </summary>
    Public bNotesMiscKey As Boolean
    ''' <summary>
    ''' This is the public backing field of ZScreenPartId. As with bNotesMiscKey, setting the field
    ''' or the property has the same effect.
    ''' </summary>
    Public intScreenPartId As Integer

    Public Property Z_Val_FieldReference As Control
    Public Property Z_Val_MaskEdit As String = ""
    Public Property Z_Val_RegExPattern As RegularExpressionModes
    Public Property Z_Val_Required As Boolean
    Public Property Z_Val_ShowErrorIcon As Boolean
    Public Property Z_Val_ValidationMode As ValidationModes
    Public Property Z_Val_ValidText As String
    Public Property ZColumnName As String = ""
    Public Property ZControlId As Integer
    Public Property ZDataType As String = ""
    Public Property ZIsKey As Boolean
    Public Property ZTableName As String

    Public Property ZNotesMiscKey As Boolean
        Get
            Return bNotesMiscKey
        End Get
        Set(ByVal Value As Boolean)
            bNotesMiscKey = Value
        End Set
    End Property

    Public Property ZScreenPartId As Integer
        Get
            Return intScreenPartId
        End Get
        Set(ByVal Value As Integer)
            intScreenPartId = Value
        End Set
    End Property

    ''' <summary>
    ''' Integer, big-integer and decimal columns are all formatted through sNullToEmpty, so
    ''' IntToString, BigIntToString and DecimalToString differ only in name.
    ''' </summary>
    Public Sub IntToString(ByVal sender As Object, ByVal e As ConvertEventArgs)
        e.Value = Melralin.Solutions.globals.swglobals.sNullToEmpty(e.Value)
    End Sub

    ''' <summary>
    ''' CInt rounds half to even, so "2.5" is stored as 2 and "3.5" as 4. Text that is not a number,
    ''' or that falls outside Int32, throws here.
    ''' </summary>
    Public Sub StringToInt(ByVal sender As Object, ByVal e As ConvertEventArgs)
        e.Value = If(e.Value = "", DBNull.Value, CObj(CInt(e.Value)))
    End Sub

    Public Sub BigIntToString(ByVal sender As Object, ByVal e As ConvertEventArgs)
        e.Value = Melralin.Solutions.globals.swglobals.sNullToEmpty(e.Value)
    End Sub

    ''' <summary>
    ''' This parses like StringToInt, but with CLng the text can reach the full Int64 range.
    ''' </summary>
    Public Sub StringToBigInt(ByVal sender As Object, ByVal e As ConvertEventArgs)
        e.Value = If(e.Value = "", DBNull.Value, CObj(CLng(e.Value)))
    End Sub

    ''' <summary>
    ''' ToShortDateString drops the time of day, so a stored 2026-03-04 10:00 shows as the short
    ''' form of March 4 in the current culture.
    ''' </summary>
    Public Sub DateToString(ByVal sender As Object, ByVal e As ConvertEventArgs)
        e.Value = If(IsDBNull(e.Value), "", CDate(e.Value).ToShortDateString)
    End Sub

    ''' <summary>
    ''' CDate parses by the current culture. A date read back from DateToString comes back at
    ''' midnight, so any stored time is lost on the round trip.
    ''' </summary>
    Public Sub StringToDate(ByVal sender As Object, ByVal e As ConvertEventArgs)
        e.Value = If(e.Value = "", DBNull.Value, CObj(CDate(e.Value)))
    End Sub

    Public Sub DecimalToString(ByVal sender As Object, ByVal e As ConvertEventArgs)
        e.Value = Melralin.Solutions.globals.swglobals.sNullToEmpty(e.Value)
    End Sub

    ''' <summary>
    ''' CDec parses by the current culture, so "3.25" becomes 3.25D where the decimal separator is a
    ''' dot.
    ''' </summary>
    Public Sub StringToDecimal(ByVal sender As Object, ByVal e As ConvertEventArgs)
        e.Value = If(e.Value = "", DBNull.Value, CObj(CDec(e.Value)))
    End Sub

End Class
