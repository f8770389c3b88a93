Namespace Properties
    ' The form's pictures, embedded in the assembly as Resources\*.png and loaded by name (blank placeholders).
    Friend Class Resources
        ''' <summary>
        ''' Each property is a shared auto-property initialised once, when the class is first used,
        ''' so every read returns the same Bitmap object; if a resource is missing, the Bitmap
        ''' constructor throws and the class fails to initialise.
        ''' </summary>
        Friend Shared ReadOnly Property update_bottom As Bitmap = Load("update_bottom")
        Friend Shared ReadOnly Property btn_09 As Bitmap = Load("btn_09")
        Friend Shared ReadOnly Property btn_10 As Bitmap = Load("btn_10")
        Friend Shared ReadOnly Property login_bg3 As Bitmap = Load("login_bg3")
        Friend Shared ReadOnly Property background_02 As Bitmap = Load("background_02")
        Friend Shared ReadOnly Property shadow13 As Bitmap = Load("shadow13")

        ''' <summary>
        ''' The manifest name is the bare name plus ".png", with no namespace prefix, so it only
        ''' matches resources embedded under exactly that logical name.
        ''' </summary>
        Private Shared Function Load(ByVal name As String) As Bitmap
            Return New Bitmap(GetType(Resources).Assembly.GetManifestResourceStream(name & ".png"))
        End Function
    End Class
End Namespace
