''' <summary>
''' Starts the updater. Main resets a trace log file beside the executable, splits one
''' pipe-delimited argument into the shared module fields, and then either shows the upgrade form or
''' restores the backup. The form's HTTP download reads the URL, proxy and title fields and calls
''' CreateBackUpFolder before it replaces any files. That call copies the application folder tree
''' into a BackUp subfolder, and RollBackVersion copies that tree back over the application folder.
''' A copy failure is logged through Trace and then skipped, so a backup or a restore can end partly
''' done without any visible error.
''' </summary>
Module startUp
    Public gstrFtpServer As String
    Public gstrFtpUserName As String
    Public gstrFtpPassword As String
    Public gstrHttpDownloadUrl As String
    Public gstrProxyUser As String
    Public gstrProxyPassword As String
    Public gblnRollBack As Boolean
    Public gstrTitle As String = "Upgrade Version"
    ''' <summary>
    ''' Computed once at startup. CopyFileNDirectories skips folders named "BackUp", so the backup
    ''' never copies into itself.
    ''' </summary>
    Public gstrBackUpPath As String = System.Windows.Forms.Application.StartupPath & "\BackUp"
    ''' <summary>
    ''' Deleted at every start, so the log holds only the current run.
    ''' </summary>
    Const DEBUG_VERSION_FILE_NAME As String = "VERSIONLOG.txt"


    Private Function IsInDesignerMode() As Boolean


        ' True only when the process runs under the Visual Studio hosting process name.
        If System.Diagnostics.Process.GetCurrentProcess().ProcessName.Trim().ToUpper() = "UPGRADEVERSIONPLUS.VSHOST" Then
            Return True
        Else
            Return False
        End If

    End Function
    Public Sub DeleteDebugFile()
        Try
            ' Clears the read-only attribute before the delete. Failures, such as a locked file,
            ' are ignored.
            If IO.File.Exists(Application.StartupPath & "\" & DEBUG_VERSION_FILE_NAME) = True Then
                IO.File.SetAttributes(Application.StartupPath & "\" & DEBUG_VERSION_FILE_NAME, IO.FileAttributes.Normal)
                IO.File.Delete(Application.StartupPath & "\" & DEBUG_VERSION_FILE_NAME)
            End If
        Catch ex As Exception

        End Try
    End Sub
    Public Sub StartDebuging()
        Try
            Dim objListener As New TextWriterTraceListener(Application.StartupPath & "\" & DEBUG_VERSION_FILE_NAME)
            objListener.Name = DEBUG_VERSION_FILE_NAME
            ' In .NET, Debug.Listeners and Trace.Listeners are the same collection, so the
            ' Trace.WriteLine calls elsewhere also reach this file. AutoFlush writes each line
            ' immediately.
            Debug.Listeners.Add(objListener)
            Debug.AutoFlush = True
            Console.SetOut(objListener.Writer)

        Catch ex As Exception

        End Try


    End Sub
    ''' <summary>
    ''' Windows Forms and message boxes need a single-threaded apartment.
    ''' </summary>
    <STAThread()> _
    Sub Main(ByVal args() As String)
        DeleteDebugFile()
        StartDebuging()
        If args IsNot Nothing Then
            Debug.WriteLine("args = " & args.Length)
            If args.Length >= 1 Then
                Dim argsArray As String() = args(0).Split("|"c)
                gstrFtpServer = argsArray(0)
                Debug.WriteLine("gstrFtpServer = " & gstrFtpServer)
                If argsArray.Length >= 2 Then
                    gstrFtpUserName = argsArray(1)
                End If
                If argsArray.Length >= 3 Then
                    gstrFtpPassword = argsArray(2)
                End If
                If argsArray.Length >= 4 Then
                    ' The comparison is trimmed and case-insensitive. "TRUE" selects the upgrade
                    ' form, "FALSE" selects the rollback, and any other value leaves the default
                    ' False.
                    If argsArray(3).Trim().ToUpper() = "TRUE" Then
                        gblnRollBack = False
                    ElseIf argsArray(3).Trim().ToUpper() = "FALSE" Then
                        gblnRollBack = True
                    End If
                End If
                If argsArray.Length >= 5 Then
                    gstrHttpDownloadUrl = argsArray(4)
                End If
                If argsArray.Length >= 6 Then
                    gstrProxyUser = argsArray(5)
                End If
                If argsArray.Length >= 7 Then
                    gstrProxyPassword = argsArray(6)
                End If
                Trace.WriteLine("gstrFtpServer = " & gstrFtpServer)
                Trace.WriteLine("gstrFtpUserName = " & gstrFtpUserName)
                Trace.WriteLine("gstrFtpPassword = ********")
                Trace.WriteLine("gblnRollBack = " & gblnRollBack)
                Trace.WriteLine("gstrHttpDownloadUrl = " & gstrHttpDownloadUrl)
                Trace.WriteLine("gstrProxyUser = " & gstrProxyUser)
                Trace.WriteLine("gstrProxyPassword = ********")


            End If
        End If

        ' Under the hosting process, fixed values replace anything parsed from the arguments, and
        ' the upgrade form is forced.
        If IsInDesignerMode() = True Then
            gstrFtpServer = "10.1.101.251"
            gstrFtpUserName = "ftpuser"
            gstrFtpPassword = "<FTP_PASSWORD>"
            gstrHttpDownloadUrl = "https://downloads.example/stocks/Masters"
            gstrProxyUser = "corpdomain\proxyuser"
            gstrProxyPassword = "<PROXY_PASSWORD>"
            gblnRollBack = False
        End If
        If gblnRollBack = False Then
            System.Windows.Forms.Application.Run(New frmUpgardeVersion())
        Else
            RollBackVersion()
        End If
    End Sub

    Public Sub CreateBackUpFolder()
        Try
            If IO.Directory.Exists(gstrBackUpPath) = True Then
                ' Only the latest pre-upgrade copy is kept. If this delete throws, the catch skips
                ' both the creation and the copy.
                IO.Directory.Delete(gstrBackUpPath, True)
            End If

            IO.Directory.CreateDirectory(gstrBackUpPath)
            Dim objApplicationFolder As IO.DirectoryInfo = New IO.DirectoryInfo(Application.StartupPath)
            CopyFileNDirectories(gstrBackUpPath, objApplicationFolder)
        Catch ex As Exception
            Trace.WriteLine("Failed to create the BackUp Folder. Ex " & ex.Message)

        End Try
    End Sub

    Private Sub CopyFileNDirectories(ByVal pstrPath As String, ByVal pobjDirectory As IO.DirectoryInfo)
        Try
            Dim strNewPath As String
            ' Files are copied with overwrite before the subfolders are processed. A failed file
            ' is logged and skipped, but a failure while listing a folder abandons that folder.
            For Each objFile As IO.FileInfo In pobjDirectory.GetFiles()
                Try
                    objFile.CopyTo(pstrPath & "\" & objFile.Name, True)
                Catch ex As Exception
                    Trace.WriteLine("Error while copying the File " & objFile.Name & "  to " & pstrPath & " ; beacause " & ex.Message)
                End Try
            Next
            For Each objDir As IO.DirectoryInfo In pobjDirectory.GetDirectories()
                ' The check is exact and case-sensitive, and it applies at every depth, not only
                ' at the top level.
                If objDir.Name <> "BackUp" Then
                    strNewPath = pstrPath & "\" & objDir.Name
                    IO.Directory.CreateDirectory(strNewPath)
                    CopyFileNDirectories(strNewPath, objDir)
                End If
            Next
        Catch ex As Exception
            Trace.WriteLine("Error in CopyFileNDirectories " & ex.Message)
        End Try

    End Sub

    Public Sub RollBackVersion()
        If IO.Directory.Exists(gstrBackUpPath) = True Then
            ' Same-named files are overwritten, and files added since the backup remain in place.
            ' With no backup folder, the only trace is a log line and no message is shown.
            CopyFileNDirectories(Application.StartupPath, New IO.DirectoryInfo(gstrBackUpPath))
            MessageBox.Show("RollBack Completed. Please Relogin into the Application. ", "RollBack Version", MessageBoxButtons.OK, MessageBoxIcon.Information)
        Else
            Trace.WriteLine("Failed to RollBack the Version as there is no BackUp Folder.")
        End If
    End Sub
End Module
