' The title bar's minimize and close buttons: picture boxes that show a drawn glyph at their own size.
Public Class MinimizeButton
    Inherits PictureBox

    Public Sub New()
        Image = New Bitmap(28, 17)
        Using g As Graphics = Graphics.FromImage(Image)
            g.DrawLine(Pens.Black, 9, 11, 19, 11)
        End Using
    End Sub
End Class

Public Class CloseButton
    Inherits PictureBox

    Public Sub New()
        Image = New Bitmap(29, 17)
        Using g As Graphics = Graphics.FromImage(Image)
            g.DrawLine(Pens.Black, 10, 4, 18, 12)
            g.DrawLine(Pens.Black, 18, 4, 10, 12)
        End Using
    End Sub
End Class
