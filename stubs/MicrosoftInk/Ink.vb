' Stand-in for the Tablet PC ink SDK (Microsoft.Ink), a device's SDK that no package registry
' serves. It holds only the members this project calls, and collects strokes from the mouse.

''' <summary>
''' The strokes of one drawing; Save and Load turn them into bytes and back.
''' </summary>
Public Class Ink

    Public ReadOnly Property Strokes As New Strokes

    ''' <summary>
    ''' The stroke count, then for each stroke its point count and the points' X and Y.
    ''' </summary>
    Public Function Save() As Byte()
        Dim stream As New IO.MemoryStream
        Dim writer As New IO.BinaryWriter(stream)
        writer.Write(Strokes.Items.Count)
        For Each stroke As List(Of Point) In Strokes.Items
            writer.Write(stroke.Count)
            For Each p As Point In stroke
                writer.Write(p.X)
                writer.Write(p.Y)
            Next
        Next
        writer.Flush()
        Return stream.ToArray()
    End Function

    Public Sub Load(ByVal Data As Byte())
        Dim reader As New IO.BinaryReader(New IO.MemoryStream(Data))
        For i As Integer = 1 To reader.ReadInt32()
            Dim stroke As New List(Of Point)
            For j As Integer = 1 To reader.ReadInt32()
                stroke.Add(New Point(reader.ReadInt32(), reader.ReadInt32()))
            Next
            Strokes.Items.Add(stroke)
        Next
    End Sub

End Class

Public Class Strokes

    Friend ReadOnly Items As New List(Of List(Of Point))

    Public ReadOnly Property Count As Integer
        Get
            Return Items.Count
        End Get
    End Property

    Public Sub Clear()
        Items.Clear()
    End Sub

End Class

''' <summary>
''' Attached to a control: while Enabled, each mouse drag on it adds a stroke to Ink, and the
''' strokes of Ink are drawn on it.
''' </summary>
Public Class InkOverlay

    Private ReadOnly target As Control
    Private current As List(Of Point)
    Private pInk As New Ink

    Public Property Enabled As Boolean

    Public Sub New(ByVal AttachedControl As Control)
        target = AttachedControl
        AddHandler target.MouseDown, AddressOf OnMouseDown
        AddHandler target.MouseMove, AddressOf OnMouseMove
        AddHandler target.MouseUp, AddressOf OnMouseUp
        AddHandler target.Paint, AddressOf OnPaint
    End Sub

    Public Property Ink As Ink
        Get
            Return pInk
        End Get
        Set(ByVal Value As Ink)
            pInk = Value
            target.Invalidate()
        End Set
    End Property

    Private Sub OnMouseDown(ByVal sender As Object, ByVal e As MouseEventArgs)
        If Enabled And e.Button = MouseButtons.Left Then
            current = New List(Of Point)
            current.Add(e.Location)
        End If
    End Sub

    Private Sub OnMouseMove(ByVal sender As Object, ByVal e As MouseEventArgs)
        If Not current Is Nothing Then
            current.Add(e.Location)
        End If
    End Sub

    Private Sub OnMouseUp(ByVal sender As Object, ByVal e As MouseEventArgs)
        If Not current Is Nothing Then
            pInk.Strokes.Items.Add(current)
            current = Nothing
            target.Invalidate()
        End If
    End Sub

    Private Sub OnPaint(ByVal sender As Object, ByVal e As PaintEventArgs)
        For Each stroke As List(Of Point) In pInk.Strokes.Items
            If stroke.Count > 1 Then
                e.Graphics.DrawLines(Pens.Black, stroke.ToArray())
            End If
        Next
    End Sub

End Class

''' <summary>
''' A picture box that collects and draws its own Ink while InkEnabled.
''' </summary>
Public Class InkPicture
    Inherits PictureBox

    Private ReadOnly collector As InkOverlay

    Public Sub New()
        collector = New InkOverlay(Me)
        collector.Enabled = True
    End Sub

    Public Property Ink As Ink
        Get
            Return collector.Ink
        End Get
        Set(ByVal Value As Ink)
            collector.Ink = Value
        End Set
    End Property

    Public Property InkEnabled As Boolean
        Get
            Return collector.Enabled
        End Get
        Set(ByVal Value As Boolean)
            collector.Enabled = Value
        End Set
    End Property

End Class
