Imports System.IO
'Runs the built program through start.sh, as it is started, in the display of test.sh, and answers
'its windows as a user would, with xdotool (a click, a key, Ctrl+C to copy a message box's text).
Module Tests
    ''' <summary>
    ''' These titles are matched whole by WaitWindow's anchored search, so they must equal the
    ''' window titles exactly.
    ''' </summary>
    Const MAIN_WINDOW As String = "DownLoad Latest Version"
    Const PROMPT As String = "Upgrade Version"
    ''' <summary>
    ''' HttpFallback passes this as the program's argument, appending a bar and an HTTP address when
    ''' a case needs one.
    ''' </summary>
    Const NO_FTP As String = "127.0.0.1:2129|upgrade|ftpsecret|TRUE"
    ''' <summary>
    ''' Captured once at start-up, so start.sh and the stubs folder are found relative to the folder
    ''' the tests were launched from.
    ''' </summary>
    Private mstrRoot As String = Directory.GetCurrentDirectory()

    ''' <summary>
    ''' Each test runs in order, and any exception counts as a failure. The returned value becomes
    ''' the process exit code: 1 if anything failed.
    ''' </summary>
    Function Main() As Integer
        Dim intPassed As Integer = 0
        Dim intFailed As Integer = 0
        For Each objTest As Action In New Action() {AddressOf StartUp, AddressOf RollBack, AddressOf FtpUpgrade, _
                AddressOf SingleFiles, AddressOf HttpFallback, AddressOf Restart}
            Try
                objTest()
                intPassed += 1
                Console.WriteLine("PASS " & objTest.Method.Name)
            Catch ex As Exception
                intFailed += 1
                Console.WriteLine("FAIL " & objTest.Method.Name & ": " & ex.Message)
            End Try
            ' Kills any leftover program so its windows cannot be found by the next test; the -f
            ' pattern is a regex, hence the escaped dot.
            Run("pkill", "-f ""mono UpgradeVersion\.exe""")
        Next
        Console.WriteLine(intPassed & " passed, " & intFailed & " failed")
        Return If(intFailed = 0, 0, 1)
    End Function

    Sub StartUp()
        Dim strApp As String = NewAppFolder("startup")
        Dim objProgram As Process = Start(strApp)
        WaitWindow(MAIN_WINDOW)
        Dim strLog As String = ReadLog(strApp)
        Check(strLog.Contains("gstrFtpUserName = upgrade") AndAlso strLog.Contains("gstrHttpDownloadUrl = http://127.0.0.1:8080") _
              AndAlso strLog.Contains("gstrFtpPassword = ********") AndAlso strLog.Contains("gstrProxyPassword = ********"), "log: " & strLog)
        ' No log line may contain "secret", so any password text containing it would fail the test
        ' even if the masked entries are present.
        Check(Not strLog.Contains("secret"), "a password is logged")
        Close(objProgram)
        ' Starts the exe directly with no arguments; MONO_IOMAP=all makes Mono ignore file-name
        ' case differences.
        Dim objInfo As New ProcessStartInfo("mono", "UpgradeVersion.exe")
        objInfo.WorkingDirectory = strApp
        objInfo.UseShellExecute = False
        objInfo.EnvironmentVariables("MONO_IOMAP") = "all"
        objProgram = Process.Start(objInfo)
        WaitWindow(MAIN_WINDOW)
        Check(ReadLog(strApp).Contains("args = 0"), "no argument")
        Close(objProgram)
    End Sub

    ''' <summary>
    ''' Prepares BackUp\Version.txt as "Version 3" over a current "Version 4", then expects the
    ''' rollback message, the restored file, and an exit once Enter is pressed.
    ''' </summary>
    Sub RollBack()
        Dim strApp As String = NewAppFolder("rollback")
        Directory.CreateDirectory(Path.Combine(strApp, "BackUp"))
        File.WriteAllText(Path.Combine(strApp, "BackUp", "Version.txt"), "Version 3")
        File.WriteAllText(Path.Combine(strApp, "Version.txt"), "Version 4")
        Dim objProgram As Process = Start(strApp, "127.0.0.1:2121|upgrade|ftpsecret|FALSE")
        Dim strBox As String = WaitWindow("RollBack Version")
        Check(MessageText(strBox).Contains("RollBack Completed"), "no RollBack Completed")
        Check(File.ReadAllText(Path.Combine(strApp, "Version.txt")) = "Version 3", "not rolled back")
        Key(strBox, "Return")
        Check(objProgram.WaitForExit(30000), "still running")

        ' The second case has no BackUp folder; the program must exit on its own within 60 seconds
        ' and log the failure.
        strApp = NewAppFolder("rollback-nobackup")
        Check(Start(strApp, "127.0.0.1:2121|upgrade|ftpsecret|FALSE").WaitForExit(60000), "still running")
        Check(ReadLog(strApp).Contains("Failed to RollBack the Version as there is no BackUp Folder."), "no BackUp not logged")
    End Sub

    ''' <summary>
    ''' Started without an argument: a zip download must upgrade the files, and the old Version.txt
    ''' and exe must end up in BackUp.
    ''' </summary>
    Sub FtpUpgrade()
        Dim strApp As String = NewAppFolder("ftp")
        File.WriteAllText(Path.Combine(strApp, "Version.txt"), "Version 3")
        Dim objProgram As Process = Start(strApp)
        Dim strBox As String = StartDownLoad()
        Check(MessageText(strBox).Contains("Do you want to restart application ?"), "no restart prompt")
        CheckUpgraded(strApp)
        Check(File.ReadAllText(Path.Combine(strApp, "BackUp", "Version.txt")) = "Version 3", "old version not in BackUp")
        Check(File.Exists(Path.Combine(strApp, "BackUp", "UpgradeVersion.exe")), "exe not in BackUp")
        ' The absence of the unzip failure line shows the zip path was taken, not the
        ' individual-file fallback.
        Check(Not ReadLog(strApp).Contains("Failed to UnZip"), "the zip was not unzipped")
        Close(objProgram)
    End Sub

    Sub SingleFiles()
        ' An FTP server on port 2122 serves the version files beside an invalid zip, forcing the
        ' individual-file path.
        Dim objServer As Process = ServeBrokenZip("pyftpdlib -i 127.0.0.1 -p 2122 -u upgrade -P ftpsecret -d")
        Try
            Dim strApp As String = NewAppFolder("singlefiles")
            Dim objProgram As Process = Start(strApp, "127.0.0.1:2122|upgrade|ftpsecret|TRUE")
            StartDownLoad()
            CheckUpgraded(strApp)
            Check(ReadLog(strApp).Contains("Failed to UnZip"), "the zip was unzipped")
            Close(objProgram)
        Finally
            objServer.Kill()
        End Try
    End Sub

    Sub HttpFallback()
        Dim strApp As String = NewAppFolder("http")
        Dim objProgram As Process = Start(strApp, NO_FTP & "|http://127.0.0.1:8080")
        Dim strBox As String = StartDownLoad()
        Check(MessageText(strBox).Contains("Successfully Updated"), "no HTTP download")
        Key(strBox, "Return")
        ' The restart prompt has the same title as the first box, so that box's id is passed in to
        ' be skipped.
        Check(MessageText(WaitWindow(PROMPT, strBox)).Contains("restart"), "no restart prompt")
        CheckUpgraded(strApp)
        Close(objProgram)

        ' Each pair is an argument suffix and the message it must produce: no suffix at all, then
        ' an address whose file is missing.
        For Each strCase As String() In New String()() {New String() {"", "Http Location not set."}, _
                New String() {"|http://127.0.0.1:8080/missing", "Application_Version4.zip Not found on the server."}}
            strApp = NewAppFolder("http-error")
            objProgram = Start(strApp, NO_FTP & strCase(0))
            strBox = StartDownLoad()
            Check(MessageText(strBox).Contains(strCase(1)), "no " & strCase(1))
            Key(strBox, "Return")
            WaitWindow("Error Occured While Downloading")
            Close(objProgram)
        Next

        ' An HTTP server on port 2123 serves the invalid zip; the error window must appear.
        Dim objServer As Process = ServeBrokenZip("http.server 2123 --bind 127.0.0.1 --directory")
        Try
            strApp = NewAppFolder("http-badzip")
            objProgram = Start(strApp, NO_FTP & "|http://127.0.0.1:2123")
            StartDownLoad("Error Occured While Downloading")
            ' xdotool prints nothing when no window matches, so an empty result means no restart
            ' prompt exists.
            Check(Run("xdotool", "search --name ""^" & PROMPT & "$""") = "", "success shown for a zip that was not unzipped")
            Close(objProgram)
        Finally
            objServer.Kill()
        End Try
    End Sub

    ''' <summary>
    ''' Enter accepts the restart prompt; the program must close and start the main application,
    ''' which writes MainApplication.started in the app folder.
    ''' </summary>
    Sub Restart()
        Dim strApp As String = NewAppFolder("restart")
        Dim objProgram As Process = Start(strApp)
        Key(StartDownLoad(), "Return")
        Check(objProgram.WaitForExit(30000), "the window did not close")
        Check(File.Exists(Path.Combine(strApp, "MainApplication.started")), "the main application was not started")
    End Sub

    'Clicks Start DownLoad and returns the first window of that name (a message box) that follows;
    'clicks once more when a click sent as the window maps is lost.
    Private Function StartDownLoad(Optional ByVal pstrWindow As String = PROMPT) As String
        Dim strButton As String = WaitWindow("Start DownLoad")
        Run("xdotool", "mousemove --window " & strButton & " 10 10 click 1")
        Try
            ' The first wait is cut to 15 seconds so that a lost click is retried; the retry waits
            ' the default 60.
            Return WaitWindow(pstrWindow, , 15)
        Catch ex As Exception
            Run("xdotool", "mousemove --window " & strButton & " 10 10 click 1")
            Return WaitWindow(pstrWindow)
        End Try
    End Function

    'Serves the new version's files beside a broken Application_Version4.zip with a Python server:
    'pstrServer is its module and options, the folder is added last.
    Private Function ServeBrokenZip(ByVal pstrServer As String) As Process
        Dim strServe As String = NewAppFolder("brokenzip-server")
        For Each strFile As String In Directory.GetFiles(Path.Combine(mstrRoot, "stubs", "version4"))
            File.Copy(strFile, Path.Combine(strServe, Path.GetFileName(strFile)))
        Next
        ' Plain text under the zip's name makes ZipArchive fail, so the unzip step always reports
        ' False.
        File.WriteAllText(Path.Combine(strServe, "Application_Version4.zip"), "not a zip")
        ' exec replaces bash with python, so the returned process is the server itself and Kill
        ' stops it; its stderr is discarded.
        Return Process.Start("bash", "-c ""exec /usr/bin/python3 -m " & pstrServer & " " & strServe & " 2>/dev/null""")
    End Function

    Private Sub CheckUpgraded(ByVal pstrApp As String)
        WaitWindow("Successfully Upgarded version")
        Check(File.ReadAllText(Path.Combine(pstrApp, "Version.txt")).Trim() = "Version 4", "Version.txt not upgraded")
        Check(File.Exists(Path.Combine(pstrApp, "ReleaseNotes.txt")), "ReleaseNotes.txt not upgraded")
    End Sub

    ''' <summary>
    ''' The fixed name under the temp folder is deleted and recreated, so each run starts from an
    ''' empty folder.
    ''' </summary>
    Private Function NewAppFolder(ByVal pstrName As String) As String
        Dim strPath As String = Path.Combine(Path.GetTempPath(), "upgradeversion-tests", pstrName)
        If Directory.Exists(strPath) Then Directory.Delete(strPath, True)
        Directory.CreateDirectory(strPath)
        Return strPath
    End Function

    ''' <summary>
    ''' Each argument is wrapped in double quotes after start.sh; for example, Start(dir, "a|b")
    ''' runs bash "&lt;root&gt;/start.sh" "a|b". APP_DIR tells the script which folder to use.
    ''' </summary>
    Private Function Start(ByVal pstrApp As String, ByVal ParamArray pstrArgs() As String) As Process
        Dim objInfo As New ProcessStartInfo("bash", """" & Path.Combine(mstrRoot, "start.sh") & """")
        For Each strArg As String In pstrArgs
            objInfo.Arguments &= " """ & strArg & """"
        Next
        objInfo.UseShellExecute = False
        objInfo.EnvironmentVariables("APP_DIR") = pstrApp
        Return Process.Start(objInfo)
    End Function

    Private Sub Close(ByVal pobjProgram As Process)
        ' Kills the main window and then requires the process to exit within 30 seconds.
        Run("xdotool", "windowkill " & WaitWindow(MAIN_WINDOW))
        Check(pobjProgram.WaitForExit(30000), "still running")
    End Sub

    Private Function ReadLog(ByVal pstrApp As String) As String
        ' FileShare.ReadWrite lets the log be read while the running program still holds it open
        ' for writing.
        Using objReader As New StreamReader(New FileStream(Path.Combine(pstrApp, "VERSIONLOG.txt"), FileMode.Open, FileAccess.Read, FileShare.ReadWrite))
            Return objReader.ReadToEnd()
        End Using
    End Function

    'Waits for a window of that name, other than pstrOld, and returns its id.
    Private Function WaitWindow(ByVal pstrName As String, Optional ByVal pstrOld As String = "", Optional ByVal pintSeconds As Integer = 60) As String
        Dim dtmEnd As DateTime = DateTime.Now.AddSeconds(pintSeconds)
        While DateTime.Now < dtmEnd
            ' The ^...$ anchors require the whole title to match. Ids come one per line, and the
            ' first one other than pstrOld is returned; polling repeats every 200 ms until the
            ' deadline, then throws and fails the test.
            For Each strId As String In Run("xdotool", "search --name ""^" & pstrName & "$""").Split(New Char() {ControlChars.Lf}, StringSplitOptions.RemoveEmptyEntries)
                If strId <> pstrOld Then Return strId
            Next
            Threading.Thread.Sleep(200)
        End While
        Throw New Exception("no window """ & pstrName & """")
    End Function

    Private Function MessageText(ByVal pstrWindow As String) As String
        Key(pstrWindow, "ctrl+c")
        ' The pause gives the copy time to reach the clipboard before xclip reads it.
        Threading.Thread.Sleep(300)
        Return Run("xclip", "-o -selection clipboard")
    End Function

    Private Sub Key(ByVal pstrWindow As String, ByVal pstrKey As String)
        Run("xdotool", "key --window " & pstrWindow & " " & pstrKey)
    End Sub

    Private Function Run(ByVal pstrFile As String, ByVal pstrArgs As String) As String
        Dim objInfo As New ProcessStartInfo(pstrFile, pstrArgs)
        objInfo.UseShellExecute = False
        objInfo.RedirectStandardOutput = True
        objInfo.RedirectStandardError = True
        Using objProcess As Process = Process.Start(objInfo)
            ' Both streams are read to the end before waiting, so the child is not left blocked on
            ' a full pipe; only stdout is returned.
            Dim strOut As String = objProcess.StandardOutput.ReadToEnd()
            objProcess.StandardError.ReadToEnd()
            objProcess.WaitForExit()
            Return strOut
        End Using
    End Function

    Private Sub Check(ByVal pblnTrue As Boolean, ByVal pstrWhat As String)
        ' The message thrown here is what Main prints after FAIL.
        If Not pblnTrue Then Throw New Exception(pstrWhat)
    End Sub
End Module
