Imports System.Threading
Imports System.Text
Imports System.Net
Imports System.IO
Imports System.Diagnostics
Imports System.Collections.Specialized
Imports SharpCompress.Archives
Imports SharpCompress.Common

''' <summary>
''' Checks a web folder listing for a .rar update, downloads it into a hidden LatestUpdates folder
''' and unpacks it into the working directory. OnLoad fetches the listing, takes the last .rar link,
''' reads its Last-Modified header and closes the form if that archive already exists locally or
''' anything fails. The start button runs Download on a worker thread, which downloads each .rar
''' link and then, in its Finally block, extracts the last one. On success a helper thread closes
''' the form; otherwise the archive is deleted and the form is shown again. Every close runs
''' OnClosed, which launches the executable named there.
''' </summary>
Public Class DownloadUpdatesForm
    ''' <summary>
    ''' File names parsed from the listing are appended to this by plain concatenation, so the
    ''' setting is expected to end with a slash.
    ''' </summary>
    Private httpPath As String = My.Settings.UpdatesPath
    Private downloadThread As Thread = Nothing
    Private totalFiles As Integer = 0
    Private filesRead As Integer = 0
    Private Shared percentProgress As Integer
    ''' <summary>
    ''' The parser looks for single-quoted hrefs first and tries the double-quoted form only when no
    ''' single-quoted one exists.
    ''' </summary>
    Private knownToken As String = " href='"
    Private knownToken1 As String = " href="""
    Private Delegate Sub UpdateProgessCallback(ByVal filesRead As Integer, ByVal totalFiles As Integer)
    Private Delegate Sub SetTextCallback(ByVal text As String)
    Private Delegate Sub EnableBtnDownloadCallback()
    Public Sub New()
        InitializeComponent()
    End Sub

    Private Sub btnStartDownload_Click(ByVal sender As Object, ByVal e As EventArgs) Handles btnStartDownload.Click
        UpdateStatusBox("بدأ تنزيل الملفات")
        ' The button stays disabled until Download fails, so only one worker thread runs at a
        ' time.
        btnStartDownload.Enabled = False
        downloadThread = New System.Threading.Thread(AddressOf Download)
        downloadThread.Start()
    End Sub

    Private Sub UpdateProgress(ByVal filesRead As Integer, ByVal totalFiles As Integer)
        Try
            ' Worked example: 3 of 8 gives 37.5, which Convert.ToInt32 rounds to 38. With
            ' totalFiles of zero the division yields Infinity, and the conversion throws
            ' OverflowException, which the empty Catch swallows.
            percentProgress = Convert.ToInt32(filesRead * 100 / totalFiles)
            UpdateStatusBox("Downloaded " + filesRead.ToString() + " out of " + totalFiles.ToString() + " (" + percentProgress.ToString() + "%)")
        Catch ex As Exception

        End Try
    End Sub

    Private Sub Download()
        Dim rarPath As String
        Dim updated As Boolean = False
        Try
            filesRead = 0

            'Get the web page's HTML
            Dim sb As StringBuilder = New StringBuilder()
            Dim fileNamesHeap As StringCollection = New StringCollection()
            Dim webPage As String = Nothing

            UpdateStatusBox("جلب صفحة الويب ...")
            GetHTTPContent(sb, httpPath)
            webPage = sb.ToString()
            ParseFileNamesFromWebPage(fileNamesHeap, webPage)

            ' Download all the files named in the web page content
            For Each fileName As String In fileNamesHeap
                'extract only rar file 
                If fileName.EndsWith(".rar") Then
                    ' The path is relative to the working directory and lands in the folder that
                    ' OnLoad creates.
                    rarPath = "LatestUpdates/" + fileName
                    ' This only creates or truncates the local file. The transfer itself is the
                    ' network call below.
                    DownloadFile(httpPath & fileName, rarPath)

                    Try
                        ' Switches off the process-wide cross-thread check. The form is then
                        ' hidden on the UI thread before the download's own progress dialog
                        ' appears.
                        Windows.Forms.Control.CheckForIllegalCrossThreadCalls = False
                        Me.Invoke(New MethodInvoker(AddressOf Me.Hide))
                        ' The arguments request the built-in progress UI, a 100000 ms connection
                        ' timeout and overwriting the empty file.
                        My.Computer.Network.DownloadFile(httpPath & fileName, _
                            rarPath, Nothing, Nothing, True, 100000, True)

                    Catch ex As Exception
                        ' A failed file is reported, and the loop goes on to the next name.
                        MessageBox.Show(" حدث الخطأ التالي أثناء عملية تنزيل التحديث" & ControlChars.CrLf _
                        & ex.Message & ControlChars.CrLf & "يرجى المحاولة مرة أخرى")
                    End Try

                End If
            Next

        Catch ex As System.NotSupportedException
            ' Only these three exception types are reported. In each case the Finally block still
            ' runs.
            UpdateStatusBox("Exception! " + ex.Message)
        Catch ex As System.Net.WebException
            UpdateStatusBox("Exception! " + ex.Message)
        Catch ex As System.InvalidOperationException
            UpdateStatusBox("Exception! " + ex.Message)
        Finally
            'extract all files from rar file
            Try
                ' rarPath holds the last .rar name reached. If the listing failed before that, it
                ' is Nothing, and File.Exists returns False, so nothing is extracted.
                If File.Exists(rarPath) Then
                    Using ARC As IArchive = ArchiveFactory.Open(rarPath)
                        Dim cur As String = Directory.GetCurrentDirectory
                        For Each entry As IArchiveEntry In ARC.Entries
                            ' The IsInsideFolder filter skips entries whose key resolves outside
                            ' the working directory, such as one starting with "..\".
                            If Not entry.IsDirectory AndAlso IsInsideFolder(cur, entry.Key) Then
                                Console.WriteLine(entry.Key)
                                ' ExtractFullPath recreates the entry's subfolders, and Overwrite
                                ' replaces files already in place.
                                entry.WriteToDirectory(cur, New ExtractionOptions With {.ExtractFullPath = True, .Overwrite = True})
                            End If
                        Next
                    End Using
                    ' This is reached only when every entry was written without an exception.
                    updated = True
                End If
            Catch ex As Exception
                MessageBox.Show(ex.Message)
            Finally
            End Try

            If updated Then
                UpdateStatusBox("تمت عملية التحديث بنجاح")
                ' Close is marshalled by CloseApp. Closing triggers OnClosed, which starts the
                ' executable.
                Dim t As Thread = New Thread(AddressOf CloseApp)
                t.Start()
            Else
                'no record of a failed update, so that the next start offers it again
                If File.Exists(rarPath) Then File.Delete(rarPath)
                ' Invoke is required because this runs on the worker thread. It reverses the Hide
                ' done before the download.
                Me.Invoke(New MethodInvoker(AddressOf Me.Show))
                Me.Invoke(New EnableBtnDownloadCallback(AddressOf EnableBtnDownload))
            End If
        End Try
    End Sub
    Private Sub CloseApp()

        ' Invoke blocks the calling thread until the UI thread has closed the form.
        Me.Invoke(New MethodInvoker(AddressOf Me.Close))
    End Sub
    ''' <summary>
    ''' Worked example: base "C:\app" becomes "C:\app\". "sub\a.dll" resolves to "C:\app\sub\a.dll"
    ''' and passes, while "..\b.dll" resolves to "C:\b.dll" and fails. The trailing separator stops
    ''' "C:\app2\x" from matching.
    ''' </summary>
    Private Shared Function IsInsideFolder(ByVal baseFolder As String, ByVal relativePath As String) As Boolean
        Dim basePath As String = Path.GetFullPath(baseFolder)
        If Not basePath.EndsWith(Path.DirectorySeparatorChar.ToString()) Then
            basePath &= Path.DirectorySeparatorChar
        End If
        Dim target As String = Path.GetFullPath(Path.Combine(basePath, relativePath))
        Return target.StartsWith(basePath, StringComparison.OrdinalIgnoreCase)
    End Function
    ''' <summary>
    ''' Collects the text between each href token and its closing quote. Worked example: "&lt;a
    ''' href='a.rar'&gt;x&lt;/a&gt;&lt;a href='b.rar'&gt;" yields a.rar, then b.rar. Once IndexOf
    ''' finds no further token, idx becomes -1 and the loop stops.
    ''' </summary>
    Private Sub ParseFileNamesFromWebPage(ByVal fileNames As StringCollection, ByVal webPageContent As String)
        Dim idx As Integer = webPageContent.IndexOf(knownToken)
        Dim idx1 As Integer = webPageContent.IndexOf(knownToken1)
        If idx <> -1 Then
            webPageContent = webPageContent.Remove(0, idx + knownToken.Length)

            While webPageContent.Length > 0 AndAlso idx > 0
                Dim rightIndex As Integer = webPageContent.IndexOf("'")
                ' A name without a closing quote makes rightIndex -1. Substring then throws, and
                ' the exception propagates to the caller.
                Dim fName = webPageContent.Substring(0, rightIndex)
                fileNames.Add(fName)
                idx = webPageContent.IndexOf(knownToken)
                webPageContent = webPageContent.Remove(0, idx + knownToken.Length)
            End While
        Else
            ' A page that mixes both quoting styles yields only its single-quoted names.
            If idx1 <> -1 Then
                webPageContent = webPageContent.Remove(0, idx1 + knownToken1.Length)

                While webPageContent.Length > 0 AndAlso idx1 > 0
                    Dim rightIndex1 As Integer = webPageContent.IndexOf("""")
                    Dim fName = webPageContent.Substring(0, rightIndex1)
                    fileNames.Add(fName)
                    idx1 = webPageContent.IndexOf(knownToken1)
                    webPageContent = webPageContent.Remove(0, idx1 + knownToken1.Length)
                End While
            End If
        End If

    End Sub

    ''' <summary>
    ''' Reads the response in 8 KB chunks. ASCII decoding turns every byte above 127 into '?'.
    ''' Errors from GetResponse propagate to the caller.
    ''' </summary>
    Private Sub GetHTTPContent(ByVal webPageString As StringBuilder, ByVal url As String)
        Dim buff(8191) As Byte
        Dim readStr As String = Nothing
        Dim bytes As Integer = 0

        'Read from the server and write to our local buffer
        Dim reqHttp As HttpWebRequest = CType(HttpWebRequest.Create(url), HttpWebRequest)
        Dim repHttp As HttpWebResponse = CType(reqHttp.GetResponse(), HttpWebResponse)
        Dim reader As Stream = repHttp.GetResponseStream()
        Do
            bytes = reader.Read(buff, 0, buff.Length)
            If bytes <> 0 Then
                readStr = Encoding.ASCII.GetString(buff, 0, bytes)
                webPageString.Append(readStr)
            End If
        Loop Until bytes <= 0
        repHttp.Close()
    End Sub
    ''' <summary>
    ''' No network access happens here. Errors, such as a missing folder, are swallowed.
    ''' </summary>
    Private Sub DownloadFile(ByVal downloadFileName As String, ByVal localFileName As String)
        Dim writer As Stream = Nothing
        Try
            ' Create the local file 

            writer = New FileStream(localFileName, FileMode.Create, FileAccess.Write, FileShare.None)
        Catch ex As Exception

        Finally
            If writer IsNot Nothing Then
                writer.Dispose()
            End If
        End Try

    End Sub
    Private Sub btnSkip_Click(ByVal sender As Object, ByVal e As EventArgs) Handles btnSkip.Click
        Me.Close()
    End Sub

    ''' <summary>
    ''' From the worker thread, this marshals synchronously to SetText. On the UI thread, Refresh
    ''' repaints at once.
    ''' </summary>
    Private Sub UpdateStatusBox(ByVal statusMsg As String)
        If (textStatus.InvokeRequired) Then
            Dim d As New SetTextCallback(AddressOf SetText)
            Me.Invoke(d, New Object() {statusMsg})
        Else
            textStatus.Text = statusMsg
            textStatus.Refresh()
        End If
    End Sub

    Private Sub SetText(ByVal text As String)
        textStatus.Text = text
    End Sub

    Private Sub EnableBtnDownload()
        btnStartDownload.Enabled = True
    End Sub

    ''' <summary>
    ''' Assigns the value to the ByRef target and returns it, so an assignment can serve as an
    ''' expression.
    ''' </summary>
    Private Shared Function InlineAssignHelper(Of T)(ByRef target As T, ByVal value As T) As T
        target = value
        Return value
    End Function

    ''' <summary>
    ''' Runs for every close path, including the closes in OnLoad. The executable is looked up in
    ''' the working directory, and failures to start it are swallowed.
    ''' </summary>
    Protected Overrides Sub OnClosed(ByVal e As EventArgs)
        MyBase.OnClosed(e)
        Me.Hide()
        Try
            If File.Exists("FundAccountingSys.Win.exe") Then
                Process.Start("FundAccountingSys.Win.exe")
            Else
                MessageBox.Show("لم يتم العثور على الملف التشغيلي للبرنامج " + ControlChars.CrLf + "FundAccountingSys.Win.exe")
            End If
        Catch ex As Exception

        End Try

    End Sub
    Protected Overrides Sub OnLoad(ByVal e As EventArgs)
        MyBase.OnLoad(e)
        Dim fileNameTxt As Object
        Dim sb As StringBuilder = New StringBuilder()
        Dim fileNamesHeap As StringCollection = New StringCollection()
        Dim dateRar As DateTime
        Dim webPage As String = Nothing
        Dim headReq As Object
        Try
            GetHTTPContent(sb, httpPath)
            webPage = sb.ToString()
            ParseFileNamesFromWebPage(fileNamesHeap, webPage)
            For Each fileName As String In fileNamesHeap
                If fileName.EndsWith(".rar") Then
                    fileNameTxt = fileName
                End If
            Next
            ' With no .rar link, fileNameTxt stays Nothing and the HEAD request goes to the
            ' listing URL itself. The late-bound Object calls resolve at run time.
            headReq = WebRequest.Create(httpPath & fileNameTxt)
            headReq.Method = "HEAD"
            Dim headResponse As Object = headReq.GetResponse
            dateRar = Convert.ToDateTime(headResponse.Headers.Item("Last-Modified"))
            headResponse.Close()

            If Not Directory.Exists("LatestUpdates") Then

                ' The folder is hidden right after creation; Download writes archives into it.
                Directory.CreateDirectory("LatestUpdates")
                File.SetAttributes("LatestUpdates", FileAttributes.Hidden)

            End If

            ' An archive that is still present was extracted earlier, because a failed update
            ' deletes it. In that case the form closes and the program starts without asking.
            If File.Exists("LatestUpdates/" & fileNameTxt) Then
                Me.Close()

            End If


        Catch ex As Exception
            ' Any failure here closes the form, so the program starts without updating.
            Me.Close()

        End Try

    End Sub

    Protected Overrides Sub OnShown(ByVal e As EventArgs)
        MyBase.OnShown(e)
    End Sub

    ''' <summary>
    ''' Both this and btnSkip_Click handle btnSkip.Click; this one does nothing.
    ''' </summary>
    Private Sub btnSkip_Click_1(ByVal sender As Object, ByVal e As EventArgs) Handles btnSkip.Click
    End Sub

    Private Sub DownloadUpdatesForm_Load(ByVal sender As Object, ByVal e As EventArgs) Handles MyBase.Load
    End Sub
End Class
