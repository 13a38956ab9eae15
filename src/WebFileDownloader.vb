Option Strict Off
Option Explicit On

Imports System.IO
Imports System.Net

' Downloads a file from the web into a local file and tells its progress by events
Public Class WebFileDownloader

    Public Event FileDownloadSizeObtained(ByVal iFileSize As Long)
    Public Event AmountDownloadedChanged(ByVal iNewProgress As Long)
    Public Event FileDownloadComplete()
    Public Event FileDownloadFailed(ByVal ex As Exception)

    ' Download URL into the file Location, returns when it is done or has failed
    Public Sub DownloadFileWithProgress(ByVal URL As String, ByVal Location As String)
        Try
            Using theResponse As WebResponse = WebRequest.Create(URL).GetResponse()
                RaiseEvent FileDownloadSizeObtained(theResponse.ContentLength)
                Using theStream As Stream = theResponse.GetResponseStream(), _
                      theFile As FileStream = File.Create(Location)
                    Dim theBuffer(4095) As Byte
                    Dim iRead As Integer = theStream.Read(theBuffer, 0, theBuffer.Length)
                    While iRead > 0
                        theFile.Write(theBuffer, 0, iRead)
                        RaiseEvent AmountDownloadedChanged(theFile.Length)
                        iRead = theStream.Read(theBuffer, 0, theBuffer.Length)
                    End While
                End Using
            End Using
            RaiseEvent FileDownloadComplete()
        Catch ex As Exception
            RaiseEvent FileDownloadFailed(ex)
        End Try
    End Sub

    ' Size as a person reads it: bytes, KB or MB
    Public Shared Function FormatFileSize(ByVal Size As Long) As String
        If Size < 1024 Then Return Size & " bytes"
        If Size < 1024 * 1024 Then Return (Size / 1024).ToString("0.00") & " KB"
        Return (Size / 1024 / 1024).ToString("0.00") & " MB"
    End Function

End Class
