' Stand-in for the Windows Script Host's WScript.Shell: CreateObject("WScript.Shell") finds this
' class by its ProgId under Mono. Only CreateShortcut is called; the shortcut's Save writes a
' text file at its path that holds the target and the working folder.
Imports System.Runtime.InteropServices

<ProgId("WScript.Shell")>
Public Class WshShell
    Public Function CreateShortcut(ByVal sPath As String) As WshShortcut
        Return New WshShortcut(sPath)
    End Function
End Class

Public Class WshShortcut
    Private ReadOnly sFullName As String
    Public Property TargetPath As String = ""
    Public Property WorkingDirectory As String = ""

    Public Sub New(ByVal sPath As String)
        sFullName = sPath
    End Sub

    Public Sub Save()
        IO.File.WriteAllText(sFullName, "TargetPath=" & TargetPath & vbLf & "WorkingDirectory=" & WorkingDirectory & vbLf)
    End Sub
End Class
