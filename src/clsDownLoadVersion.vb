Imports System.IO
Imports System.Net
''' <summary>
''' Downloads the version zip over FTP into the current folder and unzips it there. If unzipping
''' fails, every other name in the FTP root listing is downloaded one by one instead. The caller
''' sees progress and outcome only through the events, which are raised synchronously on the calling
''' thread.
''' </summary>
Public Class clsDownLoadVersion

    ''' <summary>
    ''' The same name serves as the FTP path, as the local file name, and as the one entry skipped
    ''' by DownLoadIndividualFiles.
    ''' </summary>
    Private Const ZIP_FILE_NAME As String = "Application_Version4.zip"

    Public Event EInitialize()
    ''' <summary>
    ''' pintDownloadRate is a whole percent from 0 to 100, and pstrBytesRecvd is the running byte
    ''' count as text.
    ''' </summary>
    Public Event EShowDownLoadRate(ByVal pintDownloadRate As Integer, ByVal pstrBytesRecvd As String)
    Public Event EShowDownLoadStatus(ByVal pblnStatus As Boolean, ByVal pstrMsg As String)
    ''' <summary>
    ''' Carries the number of files about to be downloaded; the next event then reports the 1-based
    ''' count finished after each one.
    ''' </summary>
    Public Event EShowIndividualFileDownload(ByVal pintFileCount As Int16)
    Public Event EshowIndividualFileDownloadProgrs(ByVal pintFileCount As Int16)

    ''' <summary>
    ''' CreateBackUpFolder runs before any download. A failed zip download ends with a False status
    ''' and no fallback; only a failed unzip falls back to the individual files.
    ''' </summary>
    Public Sub DownLoadVersion()
        RaiseEvent EInitialize()
        CreateBackUpFolder()
        Try
            ' GetFileSize runs first and returns 0 on any failure, which turns off the percent
            ' events but still lets the download go ahead.
            DownLoadFile(ZIP_FILE_NAME, GetFileSize(ZIP_FILE_NAME))
        Catch ex As Exception
            Trace.WriteLine("Failed to download " & ZIP_FILE_NAME & " from FTP. Ex " & ex.Message)
            RaiseEvent EShowDownLoadStatus(False, ex.Message)
            Return
        End Try
        ' 1024 is only the copy buffer size passed on to UnzipFile.
        If UnzipFile(ZIP_FILE_NAME, 1024) = False Then
            Try
                DownLoadIndividualFiles()
            Catch ex As Exception
                Trace.WriteLine("Failed to download the individual files from FTP. Ex " & ex.Message)
                RaiseEvent EShowDownLoadStatus(False, ex.Message)
                Return
            End Try
        End If
        RaiseEvent EShowDownLoadStatus(True, "Successfully Upgarded version")
    End Sub

    ''' <summary>
    ''' With an empty file name the URL ends in "/", so the request addresses the server root, which
    ''' DownLoadIndividualFiles relies on. Binary mode keeps the file bytes unchanged.
    ''' </summary>
    Private Function CreateFtpRequest(ByVal pstrFileName As String, ByVal pstrMethod As String) As FtpWebRequest
        Dim objRequest As FtpWebRequest = CType(WebRequest.Create("ftp://" & gstrFtpServer & "/" & pstrFileName), FtpWebRequest)
        objRequest.Credentials = New NetworkCredential(gstrFtpUserName, gstrFtpPassword)
        objRequest.Method = pstrMethod
        objRequest.UseBinary = True
        Return objRequest
    End Function

    'The size is read from the listing, as a server may refuse SIZE in ASCII mode.
    Private Function GetFileSize(ByVal pstrFileName As String) As Long
        Try
            Using objReader As New StreamReader(CreateFtpRequest(pstrFileName, WebRequestMethods.Ftp.ListDirectoryDetails).GetResponse().GetResponseStream())
                ' Takes the fifth space-separated field of the first listing line, as in
                ' Unix-style listings, so "-rw-r--r-- 1 ftp ftp 52344 ..." gives 52344. An empty
                ' listing (ReadLine returns Nothing) or a non-numeric field throws and ends up as
                ' 0.
                Return CLng(objReader.ReadLine().Split(New Char() {" "c}, StringSplitOptions.RemoveEmptyEntries)(4))
            End Using
        Catch ex As Exception
            Trace.WriteLine("Failed to get the size of " & pstrFileName & ". Ex " & ex.Message)
            Return 0
        End Try
    End Function

    ''' <summary>
    ''' Streams the response in 1 KB chunks into a file of the same name in the current folder,
    ''' overwriting any existing copy. With no size given, no rate events are raised.
    ''' </summary>
    Private Sub DownLoadFile(ByVal pstrFileName As String, Optional ByVal plngFileSize As Long = 0)
        Dim bytBuffer(1023) As Byte
        Dim lngBytesRecvd As Long = 0
        ' Starting at -1 makes the first chunk raise an event even when it still rounds to 0
        ' percent.
        Dim intPercent As Integer = -1
        Dim intNewPercent As Integer
        Using objResponse As WebResponse = CreateFtpRequest(pstrFileName, WebRequestMethods.Ftp.DownloadFile).GetResponse(), _
              objFile As New FileStream(pstrFileName, FileMode.Create)
            Dim objStream As Stream = objResponse.GetResponseStream()
            Dim intRead As Integer = objStream.Read(bytBuffer, 0, bytBuffer.Length)
            While intRead > 0
                objFile.Write(bytBuffer, 0, intRead)
                lngBytesRecvd += intRead
                'The form is told once a percent, as each call waits for the window.
                If plngFileSize > 0 Then
                    ' Integer division: 512 of 2048 bytes gives 51200 \ 2048 = 25. Math.Min caps
                    ' the value at 100 when the listed size is smaller than what actually arrives.
                    intNewPercent = CInt(Math.Min(100, lngBytesRecvd * 100 \ plngFileSize))
                    If intNewPercent <> intPercent Then
                        intPercent = intNewPercent
                        RaiseEvent EShowDownLoadRate(intPercent, lngBytesRecvd.ToString())
                    End If
                End If
                intRead = objStream.Read(bytBuffer, 0, bytBuffer.Length)
            End While
        End Using
    End Sub

    ''' <summary>
    ''' Exceptions are not caught here, so the first failed download stops the loop and the files
    ''' already written stay on disk.
    ''' </summary>
    Private Sub DownLoadIndividualFiles()
        Dim objFiles As New List(Of String)
        Using objReader As New StreamReader(CreateFtpRequest("", WebRequestMethods.Ftp.ListDirectory).GetResponse().GetResponseStream())
            Dim strLine As String = objReader.ReadLine()
            While strLine IsNot Nothing
                Dim strFile As String = Path.GetFileName(strLine.Trim())
                ' Path.GetFileName drops any folder prefix a server puts in the names; blank lines
                ' are skipped.
                If strFile <> "" AndAlso strFile <> ZIP_FILE_NAME Then objFiles.Add(strFile)
                strLine = objReader.ReadLine()
            End While
        End Using
        RaiseEvent EShowIndividualFileDownload(CShort(objFiles.Count))
        For intIndex As Integer = 0 To objFiles.Count - 1
            DownLoadFile(objFiles(intIndex))
            RaiseEvent EshowIndividualFileDownloadProgrs(CShort(intIndex + 1))
        Next
    End Sub

    ''' <summary>
    ''' Extracts into the folder that holds the zip, keeping each entry's relative path and
    ''' overwriting existing files. Any exception is logged and gives False, and files extracted
    ''' before the failure stay in place.
    ''' </summary>
    Public Shared Function UnzipFile(ByVal pstrZipFile As String, ByVal pintBufferSize As Integer) As Boolean
        Try
            Dim strFolder As String = Path.GetDirectoryName(Path.GetFullPath(pstrZipFile))
            Using objZip As New Compression.ZipArchive(File.OpenRead(pstrZipFile), Compression.ZipArchiveMode.Read)
                For Each objEntry As Compression.ZipArchiveEntry In objZip.Entries
                    Dim strTarget As String = Path.Combine(strFolder, objEntry.FullName)
                    ' Runs for folder entries too, so empty folders in the archive are still
                    ' created.
                    Directory.CreateDirectory(Path.GetDirectoryName(strTarget))
                    ' An entry with an empty Name is a folder entry, whose FullName ends in "/";
                    ' only its directory is created.
                    If objEntry.Name <> "" Then
                        Using objIn As Stream = objEntry.Open(), objOut As New FileStream(strTarget, FileMode.Create)
                            objIn.CopyTo(objOut, pintBufferSize)
                        End Using
                    End If
                Next
            End Using
            Return True
        Catch ex As Exception
            Trace.WriteLine("Failed to UnZip " & pstrZipFile & ". Ex " & ex.Message)
            Return False
        End Try
    End Function

End Class
