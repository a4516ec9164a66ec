' Stand-in for the outside drawing library's ZoomableDiagram: shows its DrawingBox filling it, with
' scroll bars, and zooms it when the user turns the mouse wheel with Ctrl held.

Namespace Global.AspenTech.EDR.Drawing

    Public Class ZoomableDiagram
        Inherits Border

        Private Const ZoomStep As Double = 1.25

        Public ReadOnly Property Drawing_Box As New DrawingBox()

        Public Event ZoomChangedEvent(oldZoomFactor As Double, newZoomFactor As Double)

        Public Sub New()
            Child = Drawing_Box
        End Sub

        Protected Overrides Sub OnPreviewMouseWheel(e As MouseWheelEventArgs)
            MyBase.OnPreviewMouseWheel(e)
            If (Keyboard.Modifiers And ModifierKeys.Control) = 0 Then Return
            Dim oldZoomFactor = Drawing_Box.CurrentZoomFactor
            Drawing_Box.ZoomTo(If(e.Delta > 0, oldZoomFactor * ZoomStep, oldZoomFactor / ZoomStep), Drawing_Box.ScreenCenter)
            e.Handled = True
            RaiseEvent ZoomChangedEvent(oldZoomFactor, Drawing_Box.CurrentZoomFactor)
        End Sub
    End Class

End Namespace
