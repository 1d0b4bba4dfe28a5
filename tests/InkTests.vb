''' <summary>
''' Ink pictures saved into their image column and loaded back, on a Tablet PC and off it.
''' </summary>
<TestFixture>
Public Class InkTests

    ''' <summary>
    ''' The globals are reset after each test so that a Tablet PC or treatment-screen setting does
    ''' not carry into the next test.
    ''' </summary>
    <TearDown>
    Public Sub ResetGlobals()
        swglobals.gRunningOnTabletPC = False
        swglobals.gOnTreatmentScreen = False
        swglobals.gHideTreatmentImageAP = False
    End Sub

    ''' <summary>
    ''' The test runs once on a Tablet PC and once off it, with separate visits so their rows do not
    ''' collide.
    ''' </summary>
    <TestCase(True, 150)>
    <TestCase(False, 151)>
    Public Sub StrokesAreSavedAndOpenedAgain(ByVal TabletPC As Boolean, ByVal VisitId As Integer)
        swglobals.gRunningOnTabletPC = TabletPC
        Dim screen = Harness.Open(Of InkScreen)(VisitId)
        screen.DrawStroke()
        screen.txtPain.Text = "7"
        Harness.Validate(screen.txtPain)
        Assert.That(screen.Save(), [Is].True)
        screen.Close()

        screen = Harness.Open(Of InkScreen)(VisitId)

        ' On a Tablet PC the strokes are read from picDrawing.Ink. Off it, they are read from the
        ' ink overlay.
        Dim ink = If(TabletPC, screen.picDrawing.Ink, screen.picDrawing._inkOverlay.Ink)
        Assert.That(ink.Strokes.Count, [Is].EqualTo(1))
        Assert.That(screen.txtPain.Text, [Is].EqualTo("7"))
        screen.Close()
    End Sub

    <Test>
    Public Sub AScreenWithItsTreatmentImageHiddenSavesAndKeepsTheStoredStrokes()
        Dim screen = Harness.Open(Of InkScreen)(153)
        screen.DrawStroke()
        Assert.That(screen.Save(), [Is].True)
        screen.Close()
        ' These settings hide the treatment image when the screen is reopened.
        swglobals.gOnTreatmentScreen = True
        swglobals.gHideTreatmentImageAP = True
        screen = Harness.Open(Of InkScreen)(153)
        screen.txtPain.Text = "4"
        Harness.Validate(screen.txtPain)

        Dim saved As Boolean = False
        ' Saving with the image hidden must raise no dialog, so Answering returns an empty list.
        Assert.That(Harness.Answering(Sub() saved = screen.Save()), [Is].Empty)
        Assert.That(saved, [Is].True)
        screen.Close()

        swglobals.gHideTreatmentImageAP = False
        screen = Harness.Open(Of InkScreen)(153)
        ' One stroke means the save made while the image was hidden kept the stored drawing.
        Assert.That(screen.picDrawing._inkOverlay.Ink.Strokes.Count, [Is].EqualTo(1))
        Assert.That(screen.txtPain.Text, [Is].EqualTo("4"))
        screen.Close()
    End Sub

    <Test>
    Public Sub ANewStrokeIsAChangeThatClearBindsAndResetFormUndo()
        swglobals.gRunningOnTabletPC = True
        Dim screen = Harness.Open(Of InkScreen)(152)
        screen.DrawStroke()
        Assert.That(screen.Save(), [Is].True)
        screen.Close()
        screen = Harness.Open(Of InkScreen)(152)
        Assert.That(screen.ScreenHasChanges(), [Is].False)

        screen.DrawStroke()
        Assert.That(screen.ScreenHasChanges(), [Is].True)
        ' ClearBinds empties the ink.
        screen.ClearBinds(screen)
        Assert.That(screen.picDrawing.Ink.Strokes.Count, [Is].EqualTo(0))
        ' ResetForm restores the saved drawing. That gives one stroke, not two, because the
        ' unsaved stroke is gone.
        screen.ResetForm()

        Assert.That(screen.picDrawing.Ink.Strokes.Count, [Is].EqualTo(1))
        screen.Close()
    End Sub

End Class
