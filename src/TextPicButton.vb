' A flat button drawn from its background picture, with its text on top; greyed while disabled.
Public Class TextPicButton
    Inherits Button

    Public Sub New()
        FlatStyle = FlatStyle.Flat
        FlatAppearance.BorderSize = 0
        BackgroundImageLayout = ImageLayout.Stretch
    End Sub
End Class
