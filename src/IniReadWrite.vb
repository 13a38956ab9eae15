Option Strict Off
Option Explicit On

Imports System.IO
Imports System.Runtime.InteropServices

Module IniReadWrite

  Private Declare Unicode Function WritePrivateProfileString Lib "kernel32" Alias "WritePrivateProfileStringW" ( _
    ByVal lpApplicationName As String, _
    ByVal lpKeyName As String, _
    <MarshalAs(UnmanagedType.VBByRefStr)> _
    ByRef lpString As String, _
    ByVal lpFileName As String) As Integer


    Private Declare Unicode Function GetPrivateProfileString Lib "kernel32" Alias "GetPrivateProfileStringW" ( _
        ByVal lpApplicationName As String, _
        ByVal lpKeyName As String, _
        ByVal lpDefault As String, _
        <MarshalAs(UnmanagedType.VBByRefStr)> _
    ByRef lpReturnedString As String, _
    ByVal nSize As Integer, _
    ByVal lpFileName As String) As Integer


    Public Function INIRead(ByVal INIPath As String, ByVal SectionName As String, _
     ByVal KeyName As String, ByVal DefaultValue As String) As String
        ' ==================================================================
        ' Read an ini file value
        ' INIPath = Complete pathname of ini file
        ' SectionName = Section to look for
        ' KeyName = Key Name to look for
        ' DefaultValue = Default value to return if key not found
        ' Return = Key value if key is found. DefaultValue if
        ' not found.
        ' ==================================================================
        Dim Result As Integer
        Dim strTemp As String

        strTemp = Space(1024)
        Result = GetPrivateProfileString(SectionName, KeyName, _
                  DefaultValue, strTemp, strTemp.Length, INIPath)
        If Result > 0 Then
            Return strTemp.Substring(0, Result)
        Else
            Return ""
        End If
    End Function

    Public Sub INIWrite(ByVal INIPath As String, ByVal SectionName As String, _
        ByVal KeyName As String, ByVal TheValue As String)
        ' ==================================================================
        ' Write a value to an ini file
        ' INIPath = Complete pathname of ini file
        ' SectionName = Section to look into
        ' KeyName = Key name to write to
        ' TheValue = Value to write
        ' ==================================================================
        WritePrivateProfileString(SectionName, KeyName, _
            TheValue, INIPath)
    End Sub
End Module
