Imports System.Threading
Imports System.IO
Public Class frmUpgardeVersion

    ''' <summary>
    ''' Created in the Load handler, which also wires its events. Its DownLoadVersion method runs on
    ''' mobjDownloadThread, so every event it raises arrives on that worker thread.
    ''' </summary>
    Private mobjDownLoadVersion As clsDownLoadVersion
    ''' <summary>
    ''' Kept after the button click so that the Closing handler can abort the worker through
    ''' CloseThread.
    ''' </summary>
    Private mobjDownloadThread As Thread
    ''' <summary>
    ''' Matches ShowDownLoadRate's signature so the handler can re-invoke itself on the UI thread
    ''' through Me.Invoke.
    ''' </summary>
    Delegate Sub del_StatusDownloadRate(ByVal pintDownloadRate As Integer, ByVal pstrBytesRecvd As String)

    ''' <summary>
    ''' Matches ShowDownLoadStatus's signature for the same Invoke marshalling.
    ''' </summary>
    Delegate Sub del_StatusDownloadStatus(ByVal pblnStatus As Boolean, ByVal pstrMsg As String)

    Public Sub New()
        InitializeComponent()
        ' The click handler is wired here and not with a Handles clause, so btndownload_Click must
        ' not gain a Handles clause as well, or each click would start two threads.
        AddHandler btndownload.Click, AddressOf btndownload_Click
    End Sub

    ''' <summary>
    ''' The events must be wired before the button can start the thread, or the worker's progress
    ''' and status events would reach no handler. The background image is loaded from the file and
    ''' then rescaled to the panel's display size.
    ''' </summary>
    Private Sub frmUpgardeVersion_Load(ByVal sender As Object, ByVal e As System.EventArgs) Handles MyBase.Load
        mobjDownLoadVersion = New clsDownLoadVersion
        AddHandler mobjDownLoadVersion.EInitialize, AddressOf InitializeDownload
        AddHandler mobjDownLoadVersion.EShowDownLoadRate, AddressOf ShowDownLoadRate
        AddHandler mobjDownLoadVersion.EShowDownLoadStatus, AddressOf ShowDownLoadStatus
        AddHandler mobjDownLoadVersion.EShowIndividualFileDownload, AddressOf ShowIndividualFileDownload
        AddHandler mobjDownLoadVersion.EshowIndividualFileDownloadProgrs, AddressOf showIndividualFileDownloadProgrs
        If System.IO.File.Exists(Application.StartupPath & "\Login.JPG") Then
            pnlImage.BackgroundImage = New Drawing.Bitmap(New Drawing.Bitmap(IO.Path.Combine(Application.StartupPath, "Login.JPG")), pnlImage.DisplayRectangle.Width, pnlImage.DisplayRectangle.Height)
        End If
    End Sub

    ''' <summary>
    ''' Disabling the button stops a second worker from starting. ShowDownLoadStatus or the catch
    ''' below enables it again.
    ''' </summary>
    Private Sub btndownload_Click(ByVal sender As Object, ByVal e As System.EventArgs)
        Try
            btndownload.Enabled = False
            mobjDownloadThread = New Thread(AddressOf mobjDownLoadVersion.DownLoadVersion)
            mobjDownloadThread.Start()
        Catch ex As Exception
            btndownload.Enabled = True
            Trace.WriteLine("Failed to start the download. Ex " & ex.Message)
        End Try
    End Sub

    Private Sub InitializeDownload()
        ' When raised from the worker, the method queues itself on the UI thread and returns, so
        ' the body runs once and only on the UI thread.
        If Me.InvokeRequired = True Then
            Me.Invoke(New MethodInvoker(AddressOf InitializeDownload))
            Return
        End If
        ' This setting is process-wide. The two individual-file handlers set it too, and they
        ' update controls from the worker without Invoke.
        Windows.Forms.Control.CheckForIllegalCrossThreadCalls = False
        lblDownLoadRate.Visible = True
        lblDownLoadRate.Text = "Initializing...."
        prgDownloadRate.Visible = True
    End Sub

    Private Sub ShowDownLoadRate(ByVal pintDownloadRate As Integer, ByVal pstrBytesRecvd As String)
        If Me.InvokeRequired = True Then
            ' Invoke is synchronous, so the worker waits here until the label and the bar are
            ' updated.
            Me.Invoke(New del_StatusDownloadRate(AddressOf ShowDownLoadRate), pintDownloadRate, pstrBytesRecvd)
        Else
            ' A rate of 45 shows "45% completed" and moves the bar to 45. A value outside the
            ' bar's Minimum to Maximum range makes the Value setter throw.
            lblDownLoadRate.Text = "Application_Version4.zip : " & pintDownloadRate & "% completed. Bytes Received " & pstrBytesRecvd
            prgDownloadRate.Value = pintDownloadRate
            Application.DoEvents()
        End If
    End Sub

    ''' <summary>
    ''' False means the worker's download failed, and the HTTP fallback then runs right here on the
    ''' UI thread, blocking it. True with the message "CLOSE" closes the form, and any other message
    ''' counts as success.
    ''' </summary>
    Private Sub ShowDownLoadStatus(ByVal pblnStatus As Boolean, ByVal pstrMsg As String)
        If Me.InvokeRequired = True Then
            Me.Invoke(New del_StatusDownloadStatus(AddressOf ShowDownLoadStatus), pblnStatus, pstrMsg)
        Else
            prgDownloadRate.Visible = False
            btndownload.Enabled = True
            If pblnStatus = False Then
                lblDownLoadRate.Text = "Downloading Application Version using HTTP...."
                ' Repaints the label before the blocking HTTP download starts.
                Application.DoEvents()
                If HTTPDownload() = True Then
                    lblDownLoadRate.ForeColor = Drawing.Color.Blue
                    lblDownLoadRate.Text = "Successfully Upgarded version"
                    ReStartFasTradeApplication()
                Else
                    lblDownLoadRate.ForeColor = Drawing.Color.Red
                    lblDownLoadRate.Text = "Error Occured While Downloading"
                End If
            Else
                If pstrMsg <> "CLOSE" Then
                    lblDownLoadRate.ForeColor = Drawing.Color.Blue
                    lblDownLoadRate.Text = "Successfully Upgarded version"
                    ReStartFasTradeApplication()
                Else
                    Me.Close()
                End If
            End If
        End If
    End Sub

    Private Sub ReStartFasTradeApplication()
        ' Only OK starts the executable by its bare file name and closes the form. If the start
        ' fails, it is logged and the form stays open.
        If MessageBox.Show("Application is upgraded successfully." & Microsoft.VisualBasic.vbCrLf & "Do you want to restart application ?", "Upgrade Version", MessageBoxButtons.OKCancel) = Windows.Forms.DialogResult.OK Then
            Try
                Process.Start("FasTradePlus.exe")
                Me.Close()
            Catch Ex As Exception
                Trace.WriteLine("Error while restarting the FasTrade Application." & Ex.Message)
            End Try
        End If
    End Sub

    ''' <summary>
    ''' Runs on the worker without Invoke and turns the bar into a file counter. For 12 files the
    ''' bar runs from 0 to 12, with Value reset to 0 before the new Maximum is set. Any exception is
    ''' swallowed.
    ''' </summary>
    Private Sub ShowIndividualFileDownload(ByVal pintFileCount As Int16)

        Windows.Forms.Control.CheckForIllegalCrossThreadCalls = False
        Try
            lblDownLoadRate.Text = "Unable to UnZip.Downloading Individual files......"
            prgDownloadRate.Minimum = 0
            prgDownloadRate.Value = 0
            prgDownloadRate.Maximum = pintFileCount
        Catch ex As Exception

        End Try
    End Sub

    Private Sub showIndividualFileDownloadProgrs(ByVal pintFileCount As Int16)
        Windows.Forms.Control.CheckForIllegalCrossThreadCalls = False
        Try
            ' A count above the Maximum set earlier throws, and the exception is silently ignored.
            prgDownloadRate.Value = pintFileCount
        Catch ex As Exception

        End Try
    End Sub

    Private Function HTTPDownload(Optional ByVal pblnCalledFromFTP As Boolean = False, Optional ByVal pstrProcessName As String = Nothing) As Boolean
        Dim blnResult As Boolean = True
        Try
            btndownload.Enabled = False
            Me.Cursor = Cursors.WaitCursor
            ' A blank URL returns False at once. Cursor and button are restored here because the
            ' function has no Finally block.
            If gstrHttpDownloadUrl Is Nothing OrElse gstrHttpDownloadUrl.Trim() = "" Then
                blnResult = False
                MessageBox.Show("Http Location not set.", gstrTitle, MessageBoxButtons.OK, MessageBoxIcon.Information)
                Me.Cursor = Cursors.Default
                btndownload.Enabled = True
                Return False
            End If
            Dim WC As Net.WebClient
            WC = New Net.WebClient()
            Dim objProxy As System.Net.WebProxy
            ' Proxy credentials are set only when the system proxy has an address and a proxy user
            ' was passed in. Otherwise the WebClient keeps its default proxy and credentials.
            objProxy = System.Net.WebProxy.GetDefaultProxy()
            If objProxy IsNot Nothing Then
                If objProxy.Address IsNot Nothing Then
                    If gstrProxyUser IsNot Nothing AndAlso gstrProxyUser.Trim().Length > 0 Then
                        Dim objnetcredent As System.Net.NetworkCredential = New System.Net.NetworkCredential(gstrProxyUser, gstrProxyPassword)
                        objProxy.Credentials = objnetcredent
                        WC.Credentials = objnetcredent
                        WC.Proxy = objProxy
                    End If
                End If
            End If

            ' Copies the application folder before anything is replaced, so that RollBackVersion
            ' has something to restore.
            CreateBackUpFolder()

            ' The path is relative, so it resolves against the current directory. The attributes
            ' are reset first so that a read-only copy can still be deleted.
            If System.IO.File.Exists("Application_Version4.zip") Then
                System.IO.File.SetAttributes("Application_Version4.zip", IO.FileAttributes.Normal)
                System.IO.File.Delete("Application_Version4.zip")
            End If

            Try
                WC.DownloadFile(gstrHttpDownloadUrl & "/Application_Version4.zip", "Application_Version4.zip")
                If System.IO.File.Exists("Application_Version4.zip") Then
                    System.IO.File.SetAttributes("Application_Version4.zip", IO.FileAttributes.Normal)
                    ' A failed unzip only clears the result, so the cleanup after the inner Try
                    ' still runs.
                    If clsDownLoadVersion.UnzipFile("Application_Version4.zip", 1024) = False Then
                        blnResult = False
                    End If
                    Me.Cursor = Cursors.Default
                    If blnResult = True Then
                        MessageBox.Show("Successfully Updated ", gstrTitle, MessageBoxButtons.OK, MessageBoxIcon.Information)
                    End If
                End If
            Catch ex As System.Exception
                blnResult = False
                ' A message that contains "(404)" after its first character gets the not-found
                ' text. Any other error shows its raw message.
                If ex.Message IsNot Nothing AndAlso ex.Message.Trim().Length > 0 AndAlso ex.Message.IndexOf("(404)") > 0 Then
                    MessageBox.Show("Application_Version4.zip Not found on the server. ", gstrTitle, MessageBoxButtons.OK, MessageBoxIcon.Information)
                Else
                    MessageBox.Show(ex.Message, gstrTitle, MessageBoxButtons.OK, MessageBoxIcon.Information)
                End If
            End Try
            ' Reached whether the inner download succeeded or failed. The outer catch covers
            ' failures in setup, the proxy, the backup or the delete.
            WC.Dispose()
            Me.Cursor = Cursors.Default
            btndownload.Enabled = True
        Catch ex As Exception
            blnResult = False
            Me.Cursor = Cursors.Default
            btndownload.Enabled = True
            Trace.WriteLine("Failed to download Application version from HTTP Dowload. Ex " & ex.Message)
        End Try
        Return blnResult
    End Function

    Private Sub frmUpgardeVersion_Closing(ByVal sender As Object, ByVal e As System.ComponentModel.CancelEventArgs) Handles MyBase.Closing
        CloseThread()
    End Sub
    Private Sub CloseThread()
        If mobjDownloadThread IsNot Nothing Then
            ' Set to Nothing after the abort, so a later call does nothing.
            mobjDownloadThread.Abort()
            mobjDownloadThread = Nothing
        End If
    End Sub

End Class
