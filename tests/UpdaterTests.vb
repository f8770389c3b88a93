Imports System.IO
Imports System.Net
Imports System.Net.Sockets
Imports System.Threading
Imports Xunit

' Runs the built AutoUpdate.exe as a user does: in a scratch program folder with its own UpdateList.xml,
' against an HTTP server on 127.0.0.1 inside the test, with the main program's stand-in beside it.
Public Class UpdaterTests
    Implements IDisposable

    ''' <summary>
    ''' xUnit makes a new instance for each test, so each test gets its own random folder with fresh
    ''' copies of both executables and shares no lists, downloads or argument file with another
    ''' test.
    ''' </summary>
    Private ReadOnly folder As String = Path.Combine(Path.GetTempPath(), Path.GetRandomFileName())
    Private ReadOnly server As String
    Private ReadOnly listener As New HttpListener
    Private ReadOnly requests As New List(Of String)
    ''' <summary>
    ''' Keys are request paths without the leading slash, for example "data/City.txt", mapped to the
    ''' body text; any name not in it gets a 404.
    ''' </summary>
    Private ReadOnly served As New Dictionary(Of String, String)
    Private ReadOnly unsized As New List(Of String) ' sent with no Content-Length
    ''' <summary>
    ''' The files the first test expects to be fetched, in the order they appear in its server list.
    ''' </summary>
    Private ReadOnly downloads As String() = {"ReadMe.txt", "data/City.txt", "Notes.txt", "data/Town.txt", "Help.txt"}

    Public Sub New()
        Directory.CreateDirectory(folder)
        For Each exe As String In {"AutoUpdate.exe", "Customerinfo.exe"}
            File.Copy(Path.Combine(AppDomain.CurrentDomain.BaseDirectory, exe), Path.Combine(folder, exe))
        Next
        ' Port 0 lets the system pick a free port; the probe is stopped at once so HttpListener
        ' can bind that same port.
        Dim probe As New TcpListener(IPAddress.Loopback, 0)
        probe.Start()
        server = "http://127.0.0.1:" & CType(probe.LocalEndpoint, IPEndPoint).Port & "/"
        probe.Stop()
        listener.Prefixes.Add(server)
        listener.Start()
        ' A background thread, so a listener blocked in GetContext does not keep the test process
        ' alive.
        Dim serving As New Thread(AddressOf Serve) With {.IsBackground = True}
        serving.Start()
    End Sub

    Private Sub Serve()
        Try
            Do
                Dim context As HttpListenerContext = listener.GetContext()
                ' Dropping the leading "/" makes the name match the keys of served and the Name
                ' entries of the lists.
                Dim name As String = context.Request.Url.AbsolutePath.Substring(1)
                SyncLock requests
                    requests.Add(name)
                End SyncLock
                If served.ContainsKey(name) Then
                    Dim body As Byte() = Text.Encoding.UTF8.GetBytes(served(name))
                    ' Names in unsized go out with no Content-Length, so the updater must read a
                    ' body of unknown length to its end.
                    If Not unsized.Contains(name) Then context.Response.ContentLength64 = body.Length
                    context.Response.OutputStream.Write(body, 0, body.Length)
                Else
                    context.Response.StatusCode = 404
                End If
                context.Response.Close()
            Loop
        Catch ex As HttpListenerException ' the listener was stopped
        End Try
    End Sub

    ' An UpdateList.xml whose entries are "name=version".
    Private Function UpdateList(ByVal ParamArray entries() As String) As String
        ' Each entry is split on "=", so "data/City.txt=1.0" gives Name "data/City.txt" and Ver
        ' "1.0"; Byte is always 9.
        Dim files As String = ""
        For Each entry As String In entries
            files &= "<Files><Name>" & entry.Split("="c)(0) & "</Name><Ver>" & entry.Split("="c)(1) & "</Ver><Byte>9</Byte></Files>"
        Next
        Return "<AutoUpdater><description>t</description><SoftName>Customerinfo</SoftName><Updateserver>" & server &
            "</Updateserver><LastUpdateTime>t</LastUpdateTime>" & files & "</AutoUpdater>"
    End Function

    ' Runs the updater to its end and returns the arguments the main program was started with.
    Private Function RunUpdater(ByVal arguments As String, ByVal localList As String, ByVal serverList As String) As String
        ' The local list is written before the updater starts, and the served list is replaced on
        ' each call.
        File.WriteAllText(Path.Combine(folder, "UpdateList.xml"), localList)
        served("UpdateList.xml") = serverList
        Using updater As Process = Process.Start(New ProcessStartInfo(Path.Combine(folder, "AutoUpdate.exe"), arguments) With {.UseShellExecute = False})
            ' Waits up to 60 s; a hung updater is killed so it cannot outlive the test, then the
            ' assert fails.
            Dim exited As Boolean = updater.WaitForExit(60000)
            If Not exited Then updater.Kill()
            Assert.True(exited, "the updater did not exit")
        End Using
        Dim started As String = Path.Combine(folder, "Customerinfo.args.txt")
        ' The main program may still be writing after the updater exits, so this polls up to 100 ×
        ' 100 ms = 10 s; if the file never appears, ReadAllText throws and the test fails.
        For wait As Integer = 1 To 100
            If File.Exists(started) Then Exit For
            Thread.Sleep(100)
        Next
        ' Trim drops the trailing line break; a start with no arguments gives "".
        Return File.ReadAllText(started).Trim()
    End Function

    Private Function Local(ByVal name As String) As String
        Dim file As String = Path.Combine(folder, name)
        ' Nothing, not "", marks a file that was never written.
        Return If(IO.File.Exists(file), IO.File.ReadAllText(file), Nothing)
    End Function

    Private Sub AssertUpdateFileEmpty()
        ' Recursive, so leftovers in subfolders such as data also fail; the UpdateFile folder must
        ' exist.
        Assert.Empty(Directory.GetFiles(Path.Combine(folder, "UpdateFile"), "*", SearchOption.AllDirectories))
    End Sub

    <Fact>
    Public Sub UpdateFetchesChangedAndNewFilesInListOrderAndStartsMainProgram()
        ' x.txt is served, but the list names it "../x.txt"; License.txt keeps version 1.0, so
        ' neither may be requested.
        For Each name As String In downloads.Concat({"x.txt"})
            served(name) = "new " & name
        Next
        unsized.Add("Help.txt")
        Dim serverList As String = UpdateList("ReadMe.txt=1.1", "License.txt=1.0", "data/City.txt=1.0", "../x.txt=1", "Notes.txt=2", "data/Town.txt=1", "Help.txt=1")
        Dim started As String = RunUpdater("1 1 x", UpdateList("ReadMe.txt=1.0", "License.txt=1.0"), serverList)
        Assert.Equal(New String() {"UpdateList.xml"}.Concat(downloads), requests) ' in list order, as the rows that show their progress
        For Each name As String In downloads
            Assert.Equal("new " & name, Local(name))
        Next
        ' No x.txt may land in the program folder.
        Assert.Null(Local("x.txt"))
        ' The local list must be replaced by the server list verbatim.
        Assert.Equal(serverList, Local("UpdateList.xml"))
        AssertUpdateFileEmpty()
        Assert.Equal("x", started)
    End Sub

    <Fact>
    Public Sub UpToDateFetchesOnlyTheListAndStartsMainProgram()
        ' Equal versions: only the list is requested, and with no arguments the main program
        ' receives an empty line.
        Dim started As String = RunUpdater("", UpdateList("ReadMe.txt=1.0"), UpdateList("ReadMe.txt=1.0"))
        Assert.Equal({"UpdateList.xml"}, requests)
        Assert.Equal("", started)
    End Sub

    <Fact>
    Public Sub FailedDownloadIsRetriedAndLeavesNoFileWhileOthersApply()
        ' Missing.txt is absent from served, so every request for it gets a 404.
        served("ReadMe.txt") = "readme 1.1"
        served("Blocked.txt") = "blocked 1"
        ' A directory at that path blocks writing the file, so this download fails after the
        ' server has answered.
        Directory.CreateDirectory(Path.Combine(folder, "UpdateFile", "Blocked.txt")) ' its download cannot be written
        Dim started As String = RunUpdater("1 1 x", UpdateList("ReadMe.txt=1.0"), UpdateList("Missing.txt=1", "Blocked.txt=1", "ReadMe.txt=1.1"))
        For Each failed As String In {"Missing.txt", "Blocked.txt"}
            ' Each failed file must be requested exactly four times.
            Assert.Equal(4, requests.FindAll(Function(name) name = failed).Count)
        Next
        Assert.Null(Local("Missing.txt"))
        AssertUpdateFileEmpty()
        ' The failures must not stop the other changed file from being applied.
        Assert.Equal("readme 1.1", Local("ReadMe.txt"))
        Assert.Equal("x", started)
    End Sub

    <Fact>
    Public Sub SilentRunAppliesTheUpdateAndStartsMainProgram()
        served("data/City.txt") = "city 1.0"
        ' An empty local list makes data/City.txt new, so it is fetched into a subfolder with no
        ' window shown.
        Dim started As String = RunUpdater("0 0 x", UpdateList(), UpdateList("data/City.txt=1.0"))
        Assert.Equal("city 1.0", Local("data/City.txt"))
        AssertUpdateFileEmpty()
        Assert.Equal("x", started)
    End Sub

    Public Sub Dispose() Implements IDisposable.Dispose
        ' Closing makes GetContext throw HttpListenerException, which ends Serve; the folder is
        ' then deleted recursively.
        listener.Close()
        Directory.Delete(folder, True)
    End Sub
End Class
