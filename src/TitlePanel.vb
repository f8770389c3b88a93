' The title bar of a borderless form: it shows the form's text and moves the form while dragged.
Public Class TitlePanel
    Inherits Panel
    Private dragStart As Point

    Protected Overrides Sub OnMouseDown(ByVal e As MouseEventArgs)
        MyBase.OnMouseDown(e)
        dragStart = e.Location
    End Sub

    Protected Overrides Sub OnMouseMove(ByVal e As MouseEventArgs)
        MyBase.OnMouseMove(e)
        If e.Button = MouseButtons.Left Then
            FindForm().Location += New Size(e.X - dragStart.X, e.Y - dragStart.Y)
        End If
    End Sub

    Protected Overrides Sub OnPaint(ByVal e As PaintEventArgs)
        MyBase.OnPaint(e)
        TextRenderer.DrawText(e.Graphics, FindForm().Text, Font, New Point(8, 8), ForeColor)
    End Sub
End Class
