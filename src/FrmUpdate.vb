Imports System.Net
Imports System.Threading
Imports System.IO
Imports System.Xml
Imports Customerinfo.operateHelper

''' <summary>
''' Windows Forms updater window that compares the local UpdateList.xml with the server's copy,
''' lists changed files, downloads them into an UpdateFile staging folder on a background thread,
''' copies that folder over the application directory, then relaunches the main program named in the
''' manifest and exits. Control runs Load, then ReadXml, then the DownLoadxml thread, then
''' AddItem(999) on the UI thread, then BeginUpdateFiles, then the download thread. UpdateDownList
''' and the ListView rows are filled in the same order, so a row index is also the position of that
''' file's entry in UpdateDownList.
''' </summary>
Public Class FrmUpdate
    ''' <summary>
    ''' Staging folder under the startup directory, always ending in a backslash so file names can
    ''' be appended directly.
    ''' </summary>
    Private DownFilePath As String
    ''' <summary>
    ''' Files nodes from the server's manifest, set by DownLoadxml and read by AddItem when row is
    ''' 999.
    ''' </summary>
    Private DowntheNodeList As XmlNodeList
    Private LastUpdateTime As String
    ''' <summary>
    ''' Counts Timer1 ticks while the server manifest is awaited; it is never reset in this class.
    ''' </summary>
    Private waitSeconds As Integer
    Private meText As String
    Private SoftName As String
    Private T As Thread 'Thread
    ''' <summary>
    ''' Keeps the file list from being built more than once per form load; Load resets it to zero
    ''' and DownLoadxml increments it.
    ''' </summary>
    Private listLoads As Integer
    Private theNodeList As XmlNodeList
    ''' <summary>
    ''' Maps each download URL (Updateserver plus file name) to its local staging path;
    ''' OrderedDictionary keeps insertion order, which download relies on to match each entry to its
    ''' ListView row.
    ''' </summary>
    Private UpdateDownList As Specialized.OrderedDictionary
    Private UpdateFilePath As String
    ''' <summary>
    ''' Local file name to version, read from the local manifest; a lookup for a name missing here
    ''' returns Nothing.
    ''' </summary>
    Private Updatelist As Hashtable
    ''' <summary>
    ''' Joined to file names by plain concatenation, so any separator between server prefix and name
    ''' must be part of the stored value.
    ''' </summary>
    Private Updateserver As String
    Private TipsYesNO As Boolean = True
    Private TipsYesNo2 As Boolean = True
    ''' <summary>
    ''' Passed to the main program each time it is relaunched.
    ''' </summary>
    Private OpenArgs As String = ""
    Dim showYesNo As String = "Yes"

    ''' <summary>
    ''' Start without arguments, so the window stays visible.
    ''' </summary>
    Public Sub New()
        BeginUpdate()
    End Sub


    ''' <summary>
    ''' Start with arguments: the first controls visibility and the third is forwarded to the main
    ''' program; args(1) is not read here.
    ''' </summary>
    Public Sub New(ByVal args() As String)
        TipsYesNO = False
        '0代表不弹出更新提示框 1代表强制更新   2代表启动的时候带参数
        If args.Length >= 1 Then
            ' A first argument of "0" makes the window invisible and not top-level;
            ' BeginUpdateFiles restores both if it asks the user to close the main program.
            If args(0).ToLower = "0" Then
                TipsYesNo2 = False
                Me.Hide()
                Me.showYesNo = "No"
                Me.Visible = False
                Me.TopLevel = False
            End If
        End If

        BeginUpdate()
        '接收从mainform传过来的值
        If (args.Length >= 3) Then
            ' Set after BeginUpdate; it is only read later, when the main program is relaunched.
            OpenArgs = args(2)
        End If

    End Sub

    Private Sub BeginUpdate()
        ' The trailing backslash is stripped first so the joined path has exactly one separator,
        ' e.g. "C:\App\" and "C:\App" both give "C:\App\UpdateList.xml".
        Me.UpdateFilePath = If(Application.StartupPath.EndsWith("\"), Application.StartupPath.Substring(0, Application.StartupPath.Length - 1), Application.StartupPath) + "\UpdateList.xml"
        Me.DownFilePath = If(Application.StartupPath.EndsWith("\"), Application.StartupPath.Substring(0, Application.StartupPath.Length - 1), Application.StartupPath) + "\UpdateFile\"
        Me.UpdateDownList = New Specialized.OrderedDictionary
        Me.Updatelist = New Hashtable
        ' Both constructors reach InitializeComponent only through here, after the paths and
        ' collections are set up.
        Me.InitializeComponent()
    End Sub

    Private Sub FrmUpdate_Load(ByVal sender As Object, ByVal e As EventArgs)
        Try
            Me.Button2.Font = New Font("宋体", 11, FontStyle.Bold, GraphicsUnit.Point, 134)
            Me.Button2.ForeColor = Color.FromArgb(22, 62, 74)
            Me.Button2.Text = "开始更新"
            Me.button1.Font = New Font("宋体", 11, FontStyle.Bold, GraphicsUnit.Point, 134)
            Me.button1.ForeColor = Color.FromArgb(22, 62, 74)
            Me.button1.Text = "取消"
            ' Must exist before any download, because DownLoadxml saves the server manifest
            ' straight into it.
            If Not Directory.Exists(Me.DownFilePath) Then
                MkDir(Me.DownFilePath)
            End If
            ' Must run before the labels and the download thread, since it fills meText,
            ' LastUpdateTime, SoftName, Updateserver and Updatelist; if it fails they stay unset
            ' and the error is only logged.
            Me.ReadXml()
            Me.listLoads = 0
            Me.Label1.Text = Me.meText & "在线升级"
            Me.Label3.Text = "正在获取最新文件,请稍等..."
            Me.Label5.Text = "最近更新:" & Me.LastUpdateTime
            ' Fetching the server manifest off the UI thread keeps the window responsive;
            ' IsBackground lets Application.Exit end the process without waiting for this thread.
            Me.T = New Thread(AddressOf Me.DownLoadxml)
            T.IsBackground = True
            Me.T.Start()


        Catch exception1 As Exception
            Customerinfo.operateHelper.ClassFileLog.WriteLog(exception1.Message + "------  错误函数名称 FrmUpdate_Load")
        End Try
    End Sub

    ''' <summary>
    ''' Same row protocol as AddItem, but it checks the form's InvokeRequired and adds ListView rows
    ''' directly; when marshalling it invokes AddItem, not itself.
    ''' </summary>
    Private Sub AddItem22(ByVal row As Integer, ByVal doneBytes As String, ByVal totalBytes As String)
        Try
            Application.DoEvents()
            If Not Me.InvokeRequired Then
                If (row = 999) Then
                    Dim index As Integer = 0
                    Do While (index <= (Me.DowntheNodeList.Count - 1))
                        Try
                            Dim innerText As String = Me.DowntheNodeList.Item(index).Item("Name").InnerText
                            Dim verText As String = Me.DowntheNodeList.Item(index).Item("Ver").InnerText
                            Dim byteText As String = Me.DowntheNodeList.Item(index).Item("Byte").InnerText
                            Dim key As String = Me.Updateserver + innerText
                            Dim localPath As String = Me.DownFilePath & innerText.Replace("/", "\")
                            ' Same filter as AddItem: the path must stay inside the staging folder
                            ' and the server version must differ from the local one.
                            If IsInsideFolder(Me.DownFilePath, localPath) AndAlso Me.Updatelist.Item(innerText) <> verText Then
                                Dim item As ListViewItem = Me.Lv_List.Items.Add(innerText)
                                item.SubItems.Add(verText)
                                item.SubItems.Add(byteText)
                                item.SubItems.Add("0%")
                                Me.UpdateDownList.Add(key, localPath)
                            End If

                        Catch exception1 As Exception
                            ClassFileLog.WriteLog(exception1.ToString + "------  错误for(int index = 0; index <= this.DowntheNodeList.Count - 1; index++)    AddItem21;" + "  index=" + index.ToString)
                        End Try
                        index += 1
                    Loop
                    Me.Timer1.Enabled = False
                    If (Me.Lv_List.Items.Count <= 0) Then
                        Me.Label3.Text = "您已经是最新版了..."
                        Try
                            Process.Start((If(Application.StartupPath.EndsWith("\"), Application.StartupPath.Substring(0, (Application.StartupPath.Length - 1)), Application.StartupPath) & "\" & Me.SoftName & ".exe"), Me.OpenArgs)
                        Catch exception2 As Exception
                            MessageBox.Show(exception2.Message, "警告", MessageBoxButtons.OK, MessageBoxIcon.Hand)
                            ClassFileLog.WriteLog(exception2.Message & "------  错误    AddItem;")
                        End Try
                        Application.Exit()
                    Else
                        Me.Label3.Text = "点击下一步将开始下载更新文件..."
                        Me.Button2.Enabled = True
                        Me.BeginUpdateFiles()
                    End If
                    Return
                End If
                If (row = 888) Then
                    Me.Timer1.Enabled = False
                Else
                    Me.Lv_List.Items.Item(row).SubItems.Item(3).Text = Mid(CStr(((CDbl(doneBytes) / CDbl(totalBytes)) * 100)), 1, 5) & "%"
                    Me.ProgressBar1.Value = CInt(((CDbl(doneBytes) / CDbl(totalBytes)) * 100))
                End If
            Else
                Dim d As New AddItemCallback(AddressOf Me.AddItem)
                Me.Invoke(d, New Object() {row, doneBytes, totalBytes})
            End If
        Catch exception4 As Exception
            MessageBox.Show(exception4.Message, "警告", MessageBoxButtons.OK, MessageBoxIcon.Hand)
            ClassFileLog.WriteLog(exception4.Message & "------  错误    AddItem2;")
        End Try
    End Sub

    ''' <summary>
    ''' Signature matches AddItem so worker threads can marshal progress calls to the UI thread
    ''' through Invoke.
    ''' </summary>
    Public Delegate Sub AddItemCallback(ByVal row As Integer, ByVal doneBytes As String, ByVal totalBytes As String)

    ''' <summary>
    ''' Central UI update keyed by row: 999 means the server manifest is loaded and the change list
    ''' should be built, 888 means a progress tick from the manifest download that only stops
    ''' Timer1, and any other value is a ListView row whose percentage and the progress bar are set
    ''' from doneBytes and totalBytes.
    ''' </summary>
    Private Sub AddItem(ByVal row As Integer, ByVal doneBytes As String, ByVal totalBytes As String)
        Try
            Application.DoEvents()
            ' From a worker thread this goes to the Else branch, which calls AddItem again on the
            ' UI thread and blocks until it returns.
            If Not Me.Label1.InvokeRequired Then
                If (row = 999) Then
                    ClassFileLog.WriteLog(Me.DowntheNodeList.Count.ToString & "------  错误    this.DowntheNodeList.Count.ToString();")
                    Dim index As Integer = 0
                    Do While (index <= (Me.DowntheNodeList.Count - 1))
                        Try
                            ' Pauses 400 ms for every manifest entry, on the UI thread, since this
                            ' branch only runs there.
                            System.Threading.Thread.Sleep(400)
                            Dim innerText As String = Me.DowntheNodeList.Item(index).Item("Name").InnerText
                            ClassFileLog.WriteLog(innerText & "------  错误    innerText;")
                            Dim verText As String = Me.DowntheNodeList.Item(index).Item("Ver").InnerText
                            ClassFileLog.WriteLog(verText & "------  错误    right;")
                            Dim byteText As String = Me.DowntheNodeList.Item(index).Item("Byte").InnerText
                            ClassFileLog.WriteLog(byteText & "------  错误    text;")
                            Dim key As String = Me.Updateserver & innerText
                            ClassFileLog.WriteLog(key & "------  错误    key;")
                            ' Slashes in manifest names become backslashes, e.g. "lib/a.dll"
                            ' becomes "<staging>\lib\a.dll".
                            Dim localPath As String = Me.DownFilePath & innerText.Replace("/", "\")
                            ClassFileLog.WriteLog(localPath & "------  错误    localPath;")
                            ' A file is queued only if its path resolves inside the staging folder
                            ' and its server version differs from the local one; a name absent
                            ' locally gives Nothing, which VB compares as an empty string, so new
                            ' files are queued unless their version text is empty.
                            If IsInsideFolder(Me.DownFilePath, localPath) AndAlso Me.Updatelist.Item(innerText) <> verText Then
                                Dim str As String = ""

                                Try
                                    ' The trailing comma gives setLvItems four split parts; it
                                    ' reads the first three.
                                    str = innerText + "," + verText + "," + byteText + ","
                                    Dim delegaterefurbish As New MyRefurbish(AddressOf setLvItems)
                                    Lv_List.Invoke(delegaterefurbish, New Object() {str})

                                    ' Added right after its row, so the list and the dictionary
                                    ' keep the same order; a repeated URL makes Add throw, and
                                    ' that is only logged.
                                    Me.UpdateDownList.Add(key, localPath)
                                Catch ex As Exception
                                    ClassFileLog.WriteLog("------   ListViewItem item     ;" + str)
                                End Try


                            End If

                        Catch exception1 As Exception
                            ClassFileLog.WriteLog(exception1.ToString & "------  错误    AddItem21;")
                        End Try
                        index += 1
                    Loop
                    ' Manifest processed, so the waiting counter stops.
                    Me.Timer1.Enabled = False
                    ' Nothing changed: the main program is started with OpenArgs and the updater
                    ' exits.
                    If (Me.Lv_List.Items.Count <= 0) Then
                        Me.Label3.Text = "您已经是最新版了..."
                        Try
                            Process.Start((If(Application.StartupPath.EndsWith("\"), Application.StartupPath.Substring(0, (Application.StartupPath.Length - 1)), Application.StartupPath) & "\" & Me.SoftName & ".exe"), Me.OpenArgs)
                        Catch exception2 As Exception
                            MessageBox.Show(exception2.Message, "警告", MessageBoxButtons.OK, MessageBoxIcon.Hand)
                            ClassFileLog.WriteLog(exception2.Message & "------  错误    AddItem;")
                        End Try
                        Application.Exit()
                    Else
                        Me.Label3.Text = "点击下一步将开始下载更新文件..."
                        Me.Button2.Enabled = True
                        ' Starts the update at once rather than waiting for the button.
                        Me.BeginUpdateFiles()
                    End If
                    Return
                End If
                If (row = 888) Then
                    Me.Timer1.Enabled = False
                Else
                    ' The percentage text is the first five characters of the double, e.g. 1000 of
                    ' 3000 bytes gives "33.3333..." and shows "33.33%", while the bar gets CInt of
                    ' the same value, 33; 512 of 2048 shows "25%".
                    Me.Lv_List.Items.Item(row).SubItems.Item(3).Text = Mid(CStr(((CDbl(doneBytes) / CDbl(totalBytes)) * 100)), 1, 5) & "%"
                    Me.ProgressBar1.Value = CInt(((CDbl(doneBytes) / CDbl(totalBytes)) * 100))
                End If
            Else
                Dim d As New AddItemCallback(AddressOf Me.AddItem)
                Me.Invoke(d, New Object() {row, doneBytes, totalBytes})
                ' Logged after the UI-thread call has completed.
                ClassFileLog.WriteLog("------  错误    AddItemCallback method...;")
            End If
        Catch exception4 As Exception
            MessageBox.Show(exception4.Message, "警告", MessageBoxButtons.OK, MessageBoxIcon.Hand)
            ClassFileLog.WriteLog(exception4.Message & "------  错误    AddItem2;")
        End Try
    End Sub


    Private Delegate Sub MyRefurbish(ByVal para As Object)
    ''' <summary>
    ''' Splits "name,version,size," into the Name, Ver and Byte columns and adds a "0%" progress
    ''' column; it is called through Lv_List.Invoke, so it runs on the UI thread, and it does
    ''' nothing if reached from another thread.
    ''' </summary>
    Private Sub setLvItems(ByVal obj As Object)

        If Not (Lv_List.InvokeRequired) Then
            Dim str As String = obj.ToString
            Dim ss As String() = str.Split(New Char() {","c})

            Dim item As ListViewItem = Me.Lv_List.Items.Add(ss(0))
            item.SubItems.Add(ss(1))
            item.SubItems.Add(ss(2))
            item.SubItems.Add("0%")

        End If
    End Sub

    Private Sub Button1_Click(ByVal sender As Object, ByVal e As EventArgs)
        Application.Exit()
    End Sub

    Private Sub Button2_Click(ByVal sender As Object, ByVal e As EventArgs)
        Me.BeginUpdateFiles()
    End Sub

    ''' <summary>
    ''' Runs from the button or straight after the change list is built. An empty list relaunches
    ''' the main program and exits. Otherwise, if any queued URL names the main executable, an .rsm
    ''' or a .dll, a running process named SoftName must be closed first: Yes kills it, No exits the
    ''' updater. Then the download thread starts.
    ''' </summary>
    Private Sub BeginUpdateFiles()
        Me.Button2.Enabled = False
        If (Me.Lv_List.Items.Count = 0) Then
            Try
                Process.Start((If(Application.StartupPath.EndsWith("\"), Application.StartupPath.Substring(0, (Application.StartupPath.Length - 1)), Application.StartupPath) & "\" & Me.SoftName & ".exe"), Me.OpenArgs)
            Catch exception2 As Exception
                MessageBox.Show(exception2.Message, "警告", MessageBoxButtons.OK, MessageBoxIcon.Hand)
                ClassFileLog.WriteLog(exception2.Message & "------  错误    BeginUpdateFiles;")
            End Try
            Application.Exit()
        Else
            ' Keys are download URLs, compared in lower case.
            Dim enumerator As IDictionaryEnumerator = Me.UpdateDownList.GetEnumerator
            While enumerator.MoveNext
                Dim current As DictionaryEntry = DirectCast(enumerator.Current, DictionaryEntry)
                Dim str As String = CStr(current.Key).ToLower
                If str.Contains(Me.SoftName.ToLower & ".exe") OrElse str.Contains(".rsm") OrElse str.Contains(".dll") Then
                    Dim _Process As Diagnostics.Process = Nothing

                    Dim processes() As Process = Process.GetProcessesByName(SoftName)
                    ' Only the first running instance is offered; after Yes, Exit While leaves
                    ' both loops.
                    For Each _Process In processes


                        If MessageBox.Show("主程序需要升级，是否现在关闭主程序并升级？", "提示", _
MessageBoxButtons.YesNo, MessageBoxIcon.Exclamation) = Windows.Forms.DialogResult.Yes Then

                            _Process.Kill()

                            ' Shows the window again in case the "0" argument hid it.
                            Me.Visible = True
                            Me.TopLevel = True
                            TipsYesNO = True
                            Exit While
                        Else
                            ' Declining ends the updater without downloading.
                            Application.Exit()

                            Exit Sub
                        End If

                    Next
                End If
            End While
            Me.ProgressBar1.Visible = True
            Me.Button2.Text = "正在更新..."
            Me.Button2.Enabled = False

            ' Downloads run on a background thread; progress reaches the UI through AddItem.
            Me.T = New Thread(AddressOf Me.download)
            T.IsBackground = True
            Me.T.Start()
        End If
    End Sub

    ''' <summary>
    ''' Resolves both paths with GetFullPath and checks, ignoring case, that the candidate starts
    ''' with the base plus a trailing separator; e.g. base "C:\App\UpdateFile\" with name "..\x.dll"
    ''' resolves to "C:\App\x.dll" and fails, and the separator keeps "C:\App\UpdateFileX\a" from
    ''' matching.
    ''' </summary>
    Private Function IsInsideFolder(ByVal baseFolder As String, ByVal candidate As String) As Boolean
        Dim root As String = Path.GetFullPath(baseFolder)
        If Not root.EndsWith(Path.DirectorySeparatorChar.ToString()) Then
            root &= Path.DirectorySeparatorChar
        End If
        Return Path.GetFullPath(candidate).StartsWith(root, StringComparison.OrdinalIgnoreCase)
    End Function

    ''' <summary>
    ''' Streams URL to Filename, reporting each chunk to AddItem as row n; returns True on success
    ''' or for an empty URL, and False if the request, the response or the file creation fails.
    ''' </summary>
    Private Function DownFile(ByVal URL As String, ByVal Filename As String, ByVal n As Integer) As Boolean

        If URL <> "" Then
            Try
                Dim myHttpWebRequest As HttpWebRequest = TryCast(WebRequest.Create(URL), HttpWebRequest)
                myHttpWebRequest.AllowAutoRedirect = True
                myHttpWebRequest.MaximumAutomaticRedirections = 3
                myHttpWebRequest.MaximumResponseHeadersLength = 4
                Dim myHttpWebResponse As HttpWebResponse = CType(myHttpWebRequest.GetResponse(), HttpWebResponse)
                Dim totalbytes As Long = myHttpWebResponse.ContentLength
                Dim responseStream As Stream = myHttpWebResponse.GetResponseStream()

                ' The parent folder is everything before the last backslash, so nested manifest
                ' names get their subfolders created; a Filename with no backslash makes Substring
                ' throw, and the call returns False.
                If Not Directory.Exists(Filename.Substring(0, Filename.LastIndexOf("\"))) Then
                    Try
                        MkDir(Filename.Substring(0, Filename.LastIndexOf("\")))
                    Catch ex As Exception
                        ClassFileLog.WriteLog(ex.Message + "------  错误 FileSystem.MkDir(Filename.Substring(0, Filename.LastIndexOf")
                    End Try
                End If
                Dim outStream As Stream = Nothing
                Try
                    outStream = New FileStream(Filename, FileMode.Create)
                Catch ex As Exception
                    ClassFileLog.WriteLog(ex.Message + "------  错误  Stream stream = new FileStream(Filename, FileMode.Create);")
                    responseStream.Close()
                    ' Rethrown so the outer handler returns False and download retries.
                    Throw
                End Try

                Dim doneBytes As Long = 0
                ' An upper bound of 1024 gives a 1025-byte buffer.
                Dim buffer(1024) As Byte
                Dim i As Integer = responseStream.Read(buffer, 0, buffer.Length)
                Do While (i > 0)
                    doneBytes = (i + doneBytes)
                    Try
                        outStream.Write(buffer, 0, i)
                    Catch ex As Exception
                        ' A failed write is logged and the loop carries on, so the call can still
                        ' return True.
                        ClassFileLog.WriteLog(ex.Message + "------  错误   stream.Write(buffer, 0, i  );" + i.ToString)
                    End Try
                    ' When the server sends no length, ContentLength is -1 and doneBytes is used
                    ' as the total, so the row shows 100% after each chunk.
                    AddItem(n, CStr(doneBytes), CStr(If(totalbytes < 0, doneBytes, totalbytes)))
                    i = responseStream.Read(buffer, 0, buffer.Length)
                Loop
                Try
                    outStream.Close()
                    responseStream.Close()
                Catch ex As Exception
                    ClassFileLog.WriteLog(ex.Message + "------  错误     stream.Close();responseStream.Close();")
                End Try

                Return True

            Catch exception1 As Exception
                ClassFileLog.WriteLog(exception1.Message + "------  错误函数 DownFile()")
                Return False
            End Try
        Else
            ' An empty URL counts as success, with nothing written.
            Return True
        End If

    End Function

    ''' <summary>
    ''' Worker-thread body. Entries are downloaded in UpdateDownList order and num2 counts them, so
    ''' it equals each file's ListView row. Afterwards a process is stopped, the staging tree is
    ''' copied over the application folder, the main program is relaunched and the updater exits.
    ''' </summary>
    Private Sub download()

        Dim enumerator As IDictionaryEnumerator = Me.UpdateDownList.GetEnumerator
        Dim num2 As Integer = 0
        Dim b As Boolean = True
        While enumerator.MoveNext
            Dim current As DictionaryEntry = DirectCast(enumerator.Current, DictionaryEntry)
            Dim str As String = CStr(current.Key)

            b = DownFile(str, CStr(current.Value), num2)


            ' One attempt plus up to three retries, so four at most.
            If Not b Then
                Dim i As Integer = 0
                While i < 3 And Not b
                    b = DownFile(str, CStr(current.Value), num2)
                    i += 1
                End While
            End If

            ' A file that never downloaded is deleted, so a partial copy is not installed by the
            ' copy step below.
            If Not b Then
                ' key -->下载地址，value --》本地路径
                Try
                    If File.Exists(current.Value.ToString) Then
                        Kill(current.Value.ToString)
                    End If
                Catch exception1 As Exception
                    ClassFileLog.WriteLog(exception1.Message + "------  错误函数名称   FileSystem.Kill(current.Value.ToString());")

                End Try
            End If
            num2 += 1
        End While

        Try
            ' Stops the first process named exactly Customerinfo before files are overwritten.
            stopProcess("Customerinfo")

            Dim copyFile As DirectoryInfo = Nothing
            Dim createdir As DirectoryInfo = Nothing
            Try
                copyFile = New DirectoryInfo(If(Application.StartupPath.EndsWith("\"), Application.StartupPath.Substring(0, (Application.StartupPath.Length - 1)), Application.StartupPath) & "\UpdateFile\")
            Catch ex As Exception
                ClassFileLog.WriteLog(ex.Message + "------  错误   copyFile = new DirectoryInfo.....")
            End Try
            Try
                createdir = New DirectoryInfo(If(Application.StartupPath.EndsWith("\"), Application.StartupPath.Substring(0, (Application.StartupPath.Length - 1)), Application.StartupPath) & "\")
            Catch ex As Exception
                ClassFileLog.WriteLog(ex.Message + "------  错误    createdir = new DirectoryInfo...;")
            End Try
            Dim copyFileSub As DirectoryInfo
            Dim fileItem As FileInfo
            Dim str As String
            ' Recreates each staging subfolder under the application folder, using its path
            ' relative to the staging root.
            For Each copyFileSub In copyFile.GetDirectories("*", SearchOption.AllDirectories)
                str = ""
                Try
                    str = copyFileSub.FullName.Remove(0, copyFile.FullName.Length)
                    createdir.CreateSubdirectory(str)
                Catch ex As Exception
                    ClassFileLog.WriteLog(ex.Message + "------  错误   createdir.CreateSubdirectory(str);" + str)
                End Try

            Next
            ' This also copies the downloaded UpdateList.xml over the local one, so the next run
            ' compares against the new versions.
            For Each fileItem In copyFile.GetFiles("*", SearchOption.AllDirectories)
                str = ""
                Try
                    str = createdir.FullName + fileItem.FullName.Remove(0, copyFile.FullName.Length)
                    Threading.Thread.Sleep(400)
                    ' Overwrites existing files; each copy waits 400 ms first.
                    fileItem.CopyTo(str, True)

                Catch ex As Exception
                    ClassFileLog.WriteLog(ex.Message + "------  错误    copyFileSub.CopyTo(str, true);;  " + str)
                End Try
                Try
                    ' The staged file is deleted whether or not the copy worked.
                    Kill(fileItem.FullName)
                Catch ex As Exception
                    ClassFileLog.WriteLog(ex.Message + "------  错误    createdir.FileSystem.Kill(copyFileSub.FullName);")
                End Try

            Next


        Catch exception1 As Exception
            MessageBox.Show(exception1.Message, "警告", MessageBoxButtons.OK, MessageBoxIcon.Hand)
            ClassFileLog.WriteLog(exception1.Message + "------  错误函数名称  download  ")
        End Try
        Try
            ' Runs whether or not the install succeeded.
            Process.Start((If(Application.StartupPath.EndsWith("\"), Application.StartupPath.Substring(0, (Application.StartupPath.Length - 1)), Application.StartupPath) & "\" & Me.SoftName & ".exe"), Me.OpenArgs)
        Catch exception4 As Exception
            MessageBox.Show(exception4.Message, "警告", MessageBoxButtons.OK, MessageBoxIcon.Hand)
            ClassFileLog.WriteLog(exception4.Message + "------  错误函数名称   Process.Start((..  ")
        End Try
        Application.Exit()
    End Sub

    ''' <summary>
    ''' Kills only the first process whose name matches procName exactly, case-sensitively, then
    ''' stops; failures are only logged.
    ''' </summary>
    Private Sub stopProcess(ByVal procName As String)
        Try
            Dim myProcess As Process
            Dim myProcesss() As Process = Process.GetProcesses

            For Each myProcess In myProcesss
                If procName = myProcess.ProcessName Then
                    myProcess.Kill()
                    ClassFileLog.WriteLog("------  执行myProcess.Kill(); " + procName)
                    Exit For
                End If
            Next
        Catch ex As Exception
            ClassFileLog.WriteLog(ex.Message + "------  错误函数名称  stopProcess() " + procName)
        End Try
    End Sub

    ''' <summary>
    ''' Saves the server manifest as UpdateList.xml in the staging folder with row 888, so its
    ''' progress ticks only stop Timer1. The result of DownFile is not checked: Load reads whatever
    ''' file is there, and any error is logged, leaving the list unbuilt.
    ''' </summary>
    Private Sub DownLoadxml()
        Try
            Dim destinationFilename As String = Me.DownFilePath & "UpdateList.xml"
            Me.DownFile(Me.Updateserver & "UpdateList.xml", destinationFilename, 888)
            Dim document As New XmlDocument
            ' A null resolver stops the loader from fetching external DTDs or entities.
            document.XmlResolver = Nothing
            document.Load(destinationFilename)
            Me.DowntheNodeList = document.SelectNodes("/AutoUpdater/Files")
            Me.listLoads += 1
            If (Me.listLoads <= 1) Then
                ' Called from this worker thread; AddItem marshals itself onto the UI thread.
                Me.AddItem(999, "", "")
            End If
        Catch exception1 As Exception
            ClassFileLog.WriteLog(exception1.Message + "------  错误函数名称 DownLoadxml")
        End Try
    End Sub

    ''' <summary>
    ''' Reads the file at source\COMCELL.dll as XML and passes its SoftWeb text to Process.Start,
    ''' letting the shell open it; exceptions are not caught here.
    ''' </summary>
    Private Sub Label4_Click(ByVal sender As Object, ByVal e As EventArgs)
        Dim document As New XmlDocument
        document.XmlResolver = Nothing
        document.Load(If(Application.StartupPath.EndsWith("\"), Application.StartupPath.Substring(0, Application.StartupPath.Length - 1), Application.StartupPath) + "\source\COMCELL.dll")
        Process.Start(document.Item("AgentReadInterface").Item("SoftWeb").InnerText)
    End Sub

    ''' <summary>
    ''' Loads the local manifest: description, SoftName, Updateserver, LastUpdateTime, and the Name
    ''' and Ver of every Files entry into Updatelist.
    ''' </summary>
    Private Sub ReadXml()
        Try
            Dim document As New XmlDocument
            document.XmlResolver = Nothing
            document.Load(Me.UpdateFilePath)
            Me.meText = document.Item("AutoUpdater").Item("description").InnerText
            Me.SoftName = document.Item("AutoUpdater").Item("SoftName").InnerText
            Me.Updateserver = document.Item("AutoUpdater").Item("Updateserver").InnerText
            Me.LastUpdateTime = document.Item("AutoUpdater").Item("LastUpdateTime").InnerText
            Me.theNodeList = document.SelectNodes("/AutoUpdater/Files")
            Dim num2 As Integer = (Me.theNodeList.Count - 1)
            Dim index As Integer = 0
            Do While (index <= num2)
                Dim innerText As String = Me.theNodeList.Item(index).Item("Name").InnerText
                Dim verText As String = Me.theNodeList.Item(index).Item("Ver").InnerText
                ' Hashtable.Add throws on a repeated name; the outer handler logs it and the
                ' remaining entries are skipped.
                Me.Updatelist.Add(innerText, verText)
                index += 1
            Loop

        Catch exception1 As Exception
            ClassFileLog.WriteLog(exception1.Message + "------  错误函数名称 ReadXml")
        End Try
    End Sub

    ''' <summary>
    ''' The tick count is shown next to the waiting message; past 40 ticks the text switches to the
    ''' network error message, though counting continues.
    ''' </summary>
    Private Sub Timer1_Tick(ByVal sender As Object, ByVal e As EventArgs)
        Me.waitSeconds += 1
        Me.Label3.Text = "正在获取更新列表,请稍等..." & CStr(Me.waitSeconds)
        If (Me.waitSeconds > 40) Then
            Me.Label3.Text = "网络出错,或是更新服务器未打开,请稍后再试..."
        End If
    End Sub

#Region "新的关闭按钮事件 btnClose_Click"
    ''' <summary>
    ''' The close button closes the form; the minimize handler below only minimizes it.
    ''' </summary>
    Private Sub btnClose_Click(ByVal sender As System.Object, ByVal e As System.EventArgs)
        Me.Close()
    End Sub
    Private Sub btnMin_Click(ByVal sender As Object, ByVal e As EventArgs)
        Me.WindowState = FormWindowState.Minimized
    End Sub
#End Region

End Class
