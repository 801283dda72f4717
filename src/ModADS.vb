' Unblocks a file by clearing its attributes and deleting its Zone.Identifier alternate data
' stream through kernel32 calls. It returns 2 when no such stream remains and 1 when deletion
' fails.
Imports System.Runtime.InteropServices
Imports System.IO
Imports System.Threading
Module ModADS

    '~~~> Get File Attributes
    '此API返回指定文件的属性，失败时返回-1
    <DllImport("kernel32", EntryPoint:="GetFileAttributes", CharSet:=CharSet.Unicode)>
    Private Function GetFileAttributes(ByVal fileName As String) As Integer
    End Function

    '~~~> Delete the specified file
    '此方法用于删除计算机上的一个文件，需要传递文件的名称
    <DllImport("kernel32", EntryPoint:="DeleteFile", CharSet:=CharSet.Unicode)>
    Private Function DeleteFile(ByVal fileName As String) As Boolean
    End Function

    Public Function Unlock4File(sDestiFile As String) As Integer
        Dim sADS As String
        Dim iADSExists As Short
        '文件可以存储多个数据流，
        Try
            ' Setting Normal clears read-only and other flags that could stop the delete; failures
            ' are ignored and the 300 ms pause runs only after a successful change.
            System.IO.File.SetAttributes(sDestiFile, IO.FileAttributes.Normal)
            Thread.Sleep(300)
        Catch ex As Exception

        End Try


        ' The "path:stream" form addresses a named data stream of the file rather than the file
        ' itself.
        sADS = sDestiFile & ":" & "Zone.Identifier"
        iADSExists = 0

        '获取Zone.Identifier数据流的属性，不存在时返回-1
        If GetFileAttributes(sADS) = -1 Then    '数据流不存在时，尝试带:$DATA的名称
            ' The second probe adds the explicit stream type suffix; only if that also answers -1
            ' is the stream treated as absent.
            sADS += ":$DATA"
            If GetFileAttributes(sADS) >= 0 Then '属性不为负值，表示数据流存在
                iADSExists = 1
            End If
        Else ' 如果数据流存在
            iADSExists = 1
        End If

        '删掉数据流
        If iADSExists = 0 Then '数据流不存在
            Return 2
        End If
        ' A missing stream and a successful delete both return 2, so callers cannot tell the two
        ' apart.
        If DeleteFile(sADS) Then
            Return 2
        Else
            Return 1
        End If
    End Function

End Module
