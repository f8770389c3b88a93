Module Program
    ' Arguments as FrmUpdate reads them: first "0" = no window, second "1" = forced update (every run updates), third = handed on to the main program.
    Sub Main(ByVal args() As String)
        Dim form As FrmUpdate = If(args.Length = 0, New FrmUpdate(), New FrmUpdate(args))
        If Not form.TopLevel Then ' silent: the form is no top-level window, so Application.Run neither shows it nor runs its Load
            form.Visible = True
            form.CreateControl() ' makes its handle, out of sight, and runs Load
        End If
        Application.Run(form)
    End Sub
End Module
