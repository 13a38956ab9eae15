Imports System.IO.Compression
Imports System.Net
Imports System.Net.Sockets

' Each test serves sRoot/server with the stand-in update server of stubs/ and,
' where it runs the program, a copy of the built program in sApp.
Public Class LiveUpdateTests
    Implements IDisposable

    ''' <summary>
    ''' Each test gets its own temporary tree: a copy of the built files in sApp and a folder under
    ''' server that the update server process serves by URL path. The constructor picks a free port,
    ''' starts that server under mono and waits until it accepts connections. Dispose kills it and
    ''' deletes the tree. Tests put version.txt and update.zip in place with ServeUpdate and
    ''' MakeZip. They then either call WebFileDownloader directly or run LiveUpdate.exe and answer
    ''' its dialogs with xdotool key presses.
    ''' </summary>
    Private sRoot As String = Path.Combine(Path.GetTempPath(), Path.GetRandomFileName())
    Private sApp As String = Path.Combine(sRoot, "app")
    ''' <summary>
    ''' The folder mirrors the URL path /smssender/update/, because the server joins the request
    ''' path onto its served folder.
    ''' </summary>
    Private sUpdate As String = Path.Combine(sRoot, "server", "smssender", "update")
    Private iPort As Integer
    Private theServer As Process

    Public Sub New()
        Directory.CreateDirectory(sApp)
        Directory.CreateDirectory(sUpdate)
        For Each sFile As String In Directory.GetFiles(AppDomain.CurrentDomain.BaseDirectory)
            File.Copy(sFile, Path.Combine(sApp, Path.GetFileName(sFile)))
        Next
        ' Port 0 lets the system choose a free port; the listener is stopped again so the server
        ' can bind that port.
        Dim theListener As New TcpListener(IPAddress.Loopback, 0)
        theListener.Start()
        iPort = CType(theListener.LocalEndpoint, IPEndPoint).Port
        theListener.Stop()
        theServer = Process.Start("mono", String.Format("""{0}"" ""{1}"" {2}", _
            Path.Combine(sApp, "UpdateServer.exe"), Path.Combine(sRoot, "server"), iPort))
        ' Polls up to 100 times, 100 ms apart (about 10 seconds); a completed connection shows the
        ' server is listening.
        For i As Integer = 1 To 100
            Try
                Using theClient As New TcpClient("127.0.0.1", iPort)
                End Using
                Exit For
            Catch ex As SocketException
                Threading.Thread.Sleep(100)
            End Try
        Next
    End Sub

    Public Sub Dispose() Implements IDisposable.Dispose
        theServer.Kill()
        Directory.Delete(sRoot, True)
    End Sub

    ' Starts the program as its users do and answers each message box with sKeys until it ends;
    ' tells whether the last one was a MsgBox, captioned with the program's name
    Private Function RunProgram(ByVal sKeys As String) As Boolean
        Dim theInfo As New ProcessStartInfo("mono", "LiveUpdate.exe")
        theInfo.WorkingDirectory = sApp
        theInfo.UseShellExecute = False
        ' Lets Mono find files whatever their case or path separators.
        theInfo.EnvironmentVariables("MONO_IOMAP") = "all"
        ' Sends the program's HTTP requests to the local server, which answers by path whatever
        ' host was asked for.
        theInfo.EnvironmentVariables("http_proxy") = "http://127.0.0.1:" & iPort
        Dim theProgram As Process = Process.Start(theInfo)
        Dim bMsgBox As Boolean
        ' Waits up to 60 seconds, one second per round. Each round checks for a visible window
        ' titled exactly LiveUpdate (xdotool exits 0 when one is found) and sends sKeys. The
        ' result is whether that window was present in the last round before the program exited.
        For i As Integer = 1 To 60
            If theProgram.WaitForExit(1000) Then Return bMsgBox
            bMsgBox = Xdotool("search --onlyvisible --name ^LiveUpdate$") = 0
            Xdotool("key " & sKeys)
        Next
        theProgram.Kill()
        Throw New TimeoutException("the program did not end")
    End Function

    Private Function Xdotool(ByVal sArguments As String) As Integer
        Dim theInfo As New ProcessStartInfo("xdotool", sArguments)
        theInfo.UseShellExecute = False
        theInfo.RedirectStandardOutput = True
        Using theProcess As Process = Process.Start(theInfo)
            ' Draining the output before WaitForExit keeps the child from blocking on a full pipe.
            theProcess.StandardOutput.ReadToEnd()
            theProcess.WaitForExit()
            Return theProcess.ExitCode
        End Using
    End Function

    Private Sub ServeUpdate(ByVal sVersion As String, ByVal theZip As Byte())
        File.WriteAllText(Path.Combine(sUpdate, "version.txt"), sVersion)
        File.WriteAllBytes(Path.Combine(sUpdate, "update.zip"), theZip)
    End Sub

    ''' <summary>
    ''' Each entry holds "content of " plus its own name, so a test can tell where each entry was
    ''' extracted.
    ''' </summary>
    Private Function MakeZip(ByVal ParamArray sEntries() As String) As Byte()
        Using theStream As New MemoryStream
            Using theZip As New ZipArchive(theStream, ZipArchiveMode.Create)
                For Each sEntry As String In sEntries
                    Using theWriter As New StreamWriter(theZip.CreateEntry(sEntry).Open())
                        theWriter.Write("content of " & sEntry)
                    End Using
                Next
            End Using
            ' The archive is disposed before this line, which writes its closing records into the
            ' stream; only then are the bytes complete.
            Return theStream.ToArray()
        End Using
    End Function

    <Fact>
    Public Sub DownloaderReportsProgressAndFailure()
        Dim theData(9999) As Byte
        ' Seed 1 gives the same 10000 bytes on every run.
        Call New Random(1).NextBytes(theData)
        ServeUpdate("1", theData)
        Dim theDownloader As New WebFileDownloader
        Dim theSizes As New List(Of Long)
        Dim sEvents As String = ""
        AddHandler theDownloader.FileDownloadSizeObtained, Sub(iSize) sEvents &= "size " & iSize & ";"
        AddHandler theDownloader.AmountDownloadedChanged, Sub(iProgress) theSizes.Add(iProgress)
        AddHandler theDownloader.FileDownloadComplete, Sub() sEvents &= "complete;"
        AddHandler theDownloader.FileDownloadFailed, Sub(ex) sEvents &= "failed;"
        Dim sTarget As String = Path.Combine(sRoot, "update.zip")

        theDownloader.DownloadFileWithProgress("http://127.0.0.1:" & iPort & "/smssender/update/update.zip", sTarget)
        ' The size comes from the served Content-Length of 10000, then completion follows with no
        ' failure event.
        Assert.Equal("size 10000;complete;", sEvents)
        Assert.Equal(10000L, theSizes.Last())
        ' Progress reports the file length after each write, so the values must never decrease.
        Assert.Equal(theSizes.OrderBy(Function(i) i), theSizes)
        Assert.Equal(theData, File.ReadAllBytes(sTarget))

        sEvents = ""
        File.Delete(sTarget)
        ' The server answers 404, so GetResponse throws before File.Create, and only the failure
        ' event fires.
        theDownloader.DownloadFileWithProgress("http://127.0.0.1:" & iPort & "/smssender/update/missing.zip", sTarget)
        Assert.Equal("failed;", sEvents)
        Assert.False(File.Exists(sTarget))
    End Sub

    <Fact>
    Public Sub UpdateUnzipsOverTheProgramFolder()
        ' The ../evil.txt entry checks that extraction writes nothing outside the program folder;
        ' Return accepts each dialog's default button.
        ServeUpdate("2.0.1", MakeZip("readme.txt", "docs/notes.txt", "../evil.txt"))
        Assert.True(RunProgram("Return"))
        Assert.Equal("content of readme.txt", File.ReadAllText(Path.Combine(sApp, "readme.txt")))
        Assert.Equal("content of docs/notes.txt", File.ReadAllText(Path.Combine(sApp, "docs", "notes.txt")))
        Assert.Empty(Directory.GetFiles(sRoot, "evil.txt", SearchOption.AllDirectories))
        Assert.False(File.Exists(Path.Combine(sApp, "update.zip")))
        Assert.Equal(File.ReadAllBytes(Path.Combine(sUpdate, "update.zip")), File.ReadAllBytes(Path.Combine(sApp, "UpdateNew.zip")))
        Assert.Equal("[Update]" & vbLf & "version=2.0.1" & vbLf, File.ReadAllText(Path.Combine(sApp, "Main.ini")))
    End Sub

    <Fact>
    Public Sub DecliningDownloadsNothing()
        ServeUpdate("2.0.1", MakeZip("readme.txt"))
        Dim iFiles As Integer = Directory.GetFiles(sApp).Length
        ' Tab moves focus off the default button before Return, declining the update.
        RunProgram("Tab Return")
        Assert.Equal(iFiles, Directory.GetFiles(sApp).Length)
    End Sub

    <Fact>
    Public Sub FailedUpdateLeavesMainIniUnwritten()
        ' no update.zip on the server: the download fails
        File.WriteAllText(Path.Combine(sUpdate, "version.txt"), "2.0.1")
        Assert.True(RunProgram("Return"))
        Assert.False(File.Exists(Path.Combine(sApp, "Main.ini")))

        ' Three bytes are not a valid zip, so the download succeeds but extraction fails.
        ServeUpdate("2.0.1", New Byte() {1, 2, 3})
        Assert.True(RunProgram("Return"))
        Assert.False(File.Exists(Path.Combine(sApp, "Main.ini")))
        Assert.False(File.Exists(Path.Combine(sApp, "UpdateNew.zip")))
    End Sub

End Class
