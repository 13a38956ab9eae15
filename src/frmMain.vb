Option Explicit On

Imports System.IO
Imports ICSharpCode.SharpZipLib
Imports ICSharpCode.SharpZipLib.Core
Imports ICSharpCode.SharpZipLib.Zip
Imports System.Net


Public Class frmMain

#Region "Auto Update Code"

    Private URL_VERSION As String = "http://updates.example/smssender/update/version.txt"

    Private URL_UPDATE As String = "http://updates.example/smssender/update/update.zip"


    Private DIR_UPDATE As String = Application.StartupPath

    Private WithEvents _Downloader As WebFileDownloader

#End Region

    Public Sub New()
        MyBase.New()

        'This call is required by the Windows Form Designer.
        InitializeComponent()

        'Add any initialization after the InitializeComponent() call

    End Sub

    Public Shared Sub Main()
        Application.EnableVisualStyles()
        Application.DoEvents()
        Application.Run(New frmMain)
        Application.Exit()
    End Sub

    Private Sub cmdClose_Click(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles cmdClose.Click
        Me.Close()
    End Sub

    Private Function GetFileNameFromURL(ByVal URL As String) As String
        If (URL.IndexOf("/"c) = -1) Then Return String.Empty Else Return "\" & URL.Substring(URL.LastIndexOf("/"c) + 1)
    End Function

#Region "'Downloader' Event Handlers"

    Private Sub _Downloader_FileDownloadSizeObtained(ByVal iFileSize As Long) Handles _Downloader.FileDownloadSizeObtained
        ProgBar.Value = 0
        ProgBar.Maximum = Convert.ToInt32(iFileSize)
    End Sub

    Private Sub _Downloader_FileDownloadComplete() Handles _Downloader.FileDownloadComplete
        ProgBar.Value = ProgBar.Maximum
        MessageBox.Show("File Download Complete")
    End Sub

    Private Sub _Downloader_FileDownloadFailed(ByVal ex As System.Exception) Handles _Downloader.FileDownloadFailed
        MessageBox.Show("An error has occured during download: " & ex.Message)

    End Sub

    Private Sub _Downloader_AmountDownloadedChanged(ByVal iNewProgress As Long) Handles _Downloader.AmountDownloadedChanged
        ProgBar.Value = Convert.ToInt32(iNewProgress)
        lblProgress.Text = WebFileDownloader.FormatFileSize(iNewProgress) & " of " & _
            WebFileDownloader.FormatFileSize(ProgBar.Maximum) & " downloaded"
        Application.DoEvents()
    End Sub

#End Region

    Private Sub frmMain_Load(ByVal sender As Object, ByVal e As System.EventArgs) Handles MyBase.Load
        If MsgBox(" هل تريد تحميل التحديثات ", MsgBoxStyle.YesNo) = MsgBoxResult.No Then
            End
        End If
        lblProgress.Text = String.Empty
        Me.Show()

        Try
            Dim theClient = New System.Net.WebClient
            Dim sVersion As String = theClient.DownloadString(URL_VERSION)
            _Downloader = New WebFileDownloader
            _Downloader.DownloadFileWithProgress(URL_UPDATE, DIR_UPDATE.TrimEnd("\"c) & GetFileNameFromURL(URL_UPDATE))

            'now unzip file
            Try
                Unzip(Application.StartupPath & "\update.zip", Application.StartupPath)
                Application.DoEvents()

                Try
                    If Dir(Application.StartupPath & "\UpdateNew.zip") <> "" Then
                        Kill(Application.StartupPath & "\UpdateNew.zip")
                    End If
                    Rename(Application.StartupPath & "\update.zip", Application.StartupPath & "\UpdateNew.zip")
                Catch ex As Exception

                End Try

            Catch ex As Exception
                MsgBox("لم يتم تحديث البرنامج")
                Me.Close()
                End
            End Try
            IniReadWrite.INIWrite(Application.StartupPath & "\Main.ini", "Update", "version", sVersion)

            MsgBox(" تمت عملية تحديث البرنامج بنجاح ")

            Me.Close()
            End
        Catch ex As Exception
            MessageBox.Show("Error: " & ex.Message)
        End Try
        End
    End Sub

#Region "UnZip File ZIP_NAME zip file to location of SETUP_NEW Folder"

    ' This Function to Unzip FileName zip
    ' to Folder InstallPath
    Private Sub Unzip(ByVal sFilePath As String, ByVal sInstallPath As String)
        ' check if the file zip is not exists
        If Dir(sFilePath) = "" Then
            Throw New FileNotFoundException("The update was not downloaded", sFilePath)
        End If

        ' if filename of the zip file is blank then exit sub
        If sFilePath = "" Then
            Exit Sub
        End If

        ' open the zip file
        Dim theZipFile As New ZipFile(sFilePath)

        Dim theZipEntry As ZipEntry
        Dim theInputStream As Stream
        Dim theTempFilePath As String

        Application.DoEvents()
        Me.Refresh()

        ' go through all files and folders in the zip file
        For Each theZipEntry In theZipFile

            ' if the zipEntry is a File not Directory
            If Not theZipEntry.IsDirectory Then

                'define where to save the unzipped file, I leave the structure
                theTempFilePath = sInstallPath & "\" & theZipEntry.Name.Replace("/", "\")

                ' only extract entries that stay inside the install folder
                If IsInsideFolder(theTempFilePath, sInstallPath) Then

                    'read the zip row with the temp path for the file
                    theInputStream = theZipFile.GetInputStream(theZipEntry)

                    'check first if the file's folder exist
                    Call MakeFolders(theZipEntry.Name, sInstallPath)

                    'create the file with the temp path specified
                    MakeFile(theInputStream, theTempFilePath)
                    theInputStream.Close()
                    Application.DoEvents()
                    Me.Refresh()

                End If

            End If
        Next
        theZipFile.Close()

    End Sub

    ' returns True if sPath resolves to a location inside sFolderPath
    Private Function IsInsideFolder(ByVal sPath As String, ByVal sFolderPath As String) As Boolean
        Dim sBase As String = Path.GetFullPath(sFolderPath).TrimEnd("\"c, "/"c) & Path.DirectorySeparatorChar
        Dim sFull As String = Path.GetFullPath(sPath)
        Return sFull.StartsWith(sBase, StringComparison.OrdinalIgnoreCase)
    End Function

    ' Make File in sTempFilePath from a ByRef oStream 
    ' Just like the command copy (oStream into sTempFilePath)
    Private Function MakeFile(ByRef oStream As System.IO.Stream, ByVal sTempFilePath As String) As Long

        ' Create File in the sTempFilePath Path
        Dim theNewFile As FileStream = File.Create(sTempFilePath)
        Dim iBuf As Integer
        Dim theBuffer() As Byte
        Dim iRealRead As Int32
        Dim iWritten As Int64

        ' define the maximum buffer to read and write at time
        iBuf = 2048

        ' define length of array to create 
        ' this array is used as Temp storage of bytes to write before writing them
        ReDim theBuffer(iBuf)

        ' define value of bytes written so far , it equals zero when starting copying

        iWritten = 0

        ' loop while is used to write the bytes from the oStream into afile
        Do While True

            ' read up to iBuf bytes from oStream and put them inside the theBuffer
            ' iRealRead will hold the number of bytes read from the oStream
            ' put in mind that iRealRead must be equal to iBuf most of the time
            ' but in the last loop it will be smaller than iBuf and equal to the 
            ' number of leftover bytes in the oStream ( not to always 2048 )
            iRealRead = oStream.Read(theBuffer, 0, iBuf)

            ' if iRealRead = zero that means there is nothing left to read in the oStream
            ' and we close everything and exit function 
            If iRealRead <= 0 Then
                theNewFile.Close()
                Return iWritten
            End If

            ' if there is something to put in the file from the theBuffer
            ' then write the bytes from read (iRealRead) from theBuffer into theNewFile
            ' using command write on the file
            theNewFile.Write(theBuffer, 0, iRealRead)

            ' add the iRealRead value to the iWritten value then the next Loop
            iWritten = iWritten + iRealRead

        Loop

    End Function


    ' creates every folder of sFilePath under sFolderPath if it doesn't exist

    Private Sub MakeFolders(ByVal sFilePath As String, ByVal sFolderPath As String)

        ' iLenLastSlash is the index of the first slash in the path
        Dim iLenLastSlash As Integer = sFilePath.IndexOf("/")

        ' sTempFolder To save the new folder path to be created 
        Dim sTempFolder As String

        ' sNewFolderPath To save the new folder complete path to be created 
        Dim sNewFolderPath As String

        ' if the interger of the slash = -1 then there is no slashes and exit
        If iLenLastSlash = -1 Then Exit Sub

        ' otherwise begin looping but maybe we will reach the end without any need
        ' to create a folder

        While iLenLastSlash <> -1

            ' TempFolder = "Folder"
            sTempFolder = sFilePath.Substring(0, iLenLastSlash)

            ' iLenLastSlash will save the index of the slash after the last folder instance found
            iLenLastSlash = sFilePath.IndexOf("/", iLenLastSlash + 1)

            ' NewFolderPath = 'C:' & '\' & "Folder"
            sNewFolderPath = sFolderPath & "\" & sTempFolder.Replace("/", "\")

            ' if NewFolderPath given  doesn't exist then create it as a new folder
            If Directory.Exists(sNewFolderPath) = False Then
                Directory.CreateDirectory(sNewFolderPath)
            End If
        End While

    End Sub
#End Region

End Class
