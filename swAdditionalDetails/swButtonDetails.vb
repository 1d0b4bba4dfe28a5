''' <summary>
''' The details button of a screen: a click shows its Notes in a small dialog where the user reads
''' and edits them.
''' </summary>
Public Class swButtonDetails
    Inherits PictureBox

    Public Property ScreenId As Integer
    Public Property Notes As String = ""
    Public Property ZColumnControl As Control
    Public Property ZLabelControl As Control
    Public Property ZDetailType As Melralin.Solutions.globals.swglobals.AdditionalDetailsType

    Public Sub New()
        Cursor = Cursors.Hand
    End Sub

    Protected Overrides Sub OnPaint(ByVal e As PaintEventArgs)
        MyBase.OnPaint(e)
        ' The frame is inset 10 px on the left, 6 at the top, 11 on the right and 7 at the bottom.
        ' The ruled lines fall every 6 px from y=14 while y is at most Height−14, so a 40 px high
        ' button gets lines at 14, 20 and 26 inside a frame that ends at 33.
        e.Graphics.DrawRectangle(Pens.Gray, 10, 6, Width - 21, Height - 13)
        For y As Integer = 14 To Height - 14 Step 6
            e.Graphics.DrawLine(Pens.Gray, 14, y, Width - 15, y)
        Next
    End Sub

    Protected Overrides Sub OnClick(ByVal e As EventArgs)
        MyBase.OnClick(e)
        Dim dialog As New Form
        Dim txtNotes As New TextBox
        Dim btnOk As New Button
        dialog.Text = "Notes"
        dialog.ClientSize = New Size(360, 220)
        dialog.StartPosition = FormStartPosition.CenterParent
        txtNotes.Multiline = True
        txtNotes.ScrollBars = ScrollBars.Vertical
        txtNotes.SetBounds(8, 8, 344, 170)
        txtNotes.Text = Notes
        btnOk.Text = "OK"
        btnOk.DialogResult = DialogResult.OK
        btnOk.SetBounds(272, 186, 80, 26)
        dialog.Controls.Add(txtNotes)
        dialog.Controls.Add(btnOk)
        ' Notes changes only when OK closes the dialog; closing it any other way keeps the old
        ' text. Dispose is needed because a form shown with ShowDialog is not disposed when it
        ' closes.
        If dialog.ShowDialog(FindForm()) = DialogResult.OK Then
            Notes = txtNotes.Text
        End If
        dialog.Dispose()
    End Sub

End Class
