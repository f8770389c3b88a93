' Stand-in for Customerinfo.exe, the host program that AutoUpdate updates and starts:
' it only appends the arguments it was started with, as a line, to Customerinfo.args.txt beside it.
' AutoUpdate starts it by a path with backslashes, which Mono's own folder lookup takes as part of a file name.
Module Program
    Sub Main(ByVal args() As String)
        IO.File.AppendAllText(IO.Path.Combine(IO.Path.GetDirectoryName(Environment.GetCommandLineArgs()(0).Replace("\", "/")), "Customerinfo.args.txt"), String.Join(" ", args) & vbLf)
    End Sub
End Module
