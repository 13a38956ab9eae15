Option Strict Off
Option Explicit On

Imports System.IO
Imports System.Net

' Stand-in for the update server, which can't be had here.
' Serves the files of FOLDER by the path of the requested URL
' (http://host/smssender/update/version.txt -> FOLDER/smssender/update/version.txt),
' with the file's length, and 404 for a missing file.
' Usage: mono UpdateServer.exe FOLDER PORT
' The program reaches it as a proxy: http_proxy=http://127.0.0.1:PORT
Module UpdateServer

    Sub Main(ByVal args() As String)
        Dim theListener As New HttpListener
        theListener.Prefixes.Add("http://*:" & args(1) & "/")
        theListener.Start()
        Do
            Dim theContext As HttpListenerContext = theListener.GetContext()
            Dim sFilePath As String = Path.Combine(args(0), theContext.Request.Url.AbsolutePath.TrimStart("/"c))
            If File.Exists(sFilePath) Then
                Dim theBytes() As Byte = File.ReadAllBytes(sFilePath)
                theContext.Response.ContentLength64 = theBytes.Length
                theContext.Response.OutputStream.Write(theBytes, 0, theBytes.Length)
            Else
                theContext.Response.StatusCode = 404
            End If
            theContext.Response.Close()
        Loop
    End Sub

End Module
