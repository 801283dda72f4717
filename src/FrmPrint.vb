' Attaches to a Word instance that is already running, adds a new document with fixed page
' settings, then shows Word and tries to bring it to the front. The PID of the first WINWORD
' process is read before the COM attach so that activation can target that process. If the page
' settings throw, Word is still made visible but is not activated.
Imports Microsoft.VisualBasic.Logging
Public Class FrmPrint

    Private Sub Button1_Click(sender As Object, e As EventArgs)

    End Sub

    Private Sub LabelWord_Click(sender As Object, e As EventArgs)
        ' If several WINWORD processes exist, only the first one's PID is used; with none, iPID
        ' stays 0 and activation later falls back to the window title.
        Dim ProcessList As Process() = Process.GetProcessesByName("WINWORD")
        Dim iProcessCount As Integer = ProcessList.Length
        Dim iPID As Integer = 0
        If iProcessCount > 0 Then
            iPID = ProcessList(0).Id
        End If

        Dim objWord As Object
        Dim iRet As Short
        Try
            ' GetObject with an empty path only attaches to a running instance and throws when
            ' there is none, so the user is asked to open Word first.
            objWord = GetObject(, "Word.Application")
        Catch ex As Exception
            MsgBox("需要先打开Word文档", MsgBoxStyle.Information)
            Return
        End Try
        If objWord Is Nothing Then
            MsgBox("需要先打开Word文档", MsgBoxStyle.Information)
            Return
        End If

        '尝试使用当前的Word文档
        iRet = 0
        ' iRet stays 0 if any property below throws, which sends control to the early return that
        ' only shows Word.
        Try
            '当Word文档静态页面设置修改时报错，一种情况是多个发票时，打印机不能设置
            With objWord.Documents.Add(DocumentType:=0).PageSetup
                .LineNumbering.Active = False
                .Orientation = 0 'Word.WdOrientation.wdOrientPortrait
                ' Margins and distances are in points; width and height are set explicitly rather
                ' than through a paper-size enum.
                .TopMargin = 30
                .BottomMargin = 30
                .LeftMargin = 30
                .RightMargin = 30
                .Gutter = 0
                .HeaderDistance = 30
                .FooterDistance = 30
                .PageWidth = 616.8571428571428  'wdPaperA4
                .PageHeight = 798.2857142857142   'wdPaperA4
            End With
            iRet = 1
        Catch ex As Exception

        End Try
        If iRet = 0 Then
            '页面设置失败时，直接显示Word
            objWord.Visible = True

            Return
        End If

        objWord.Visible = True

        '转为前端
        Try
            ' AppActivate is tried by PID first and by the title text "Word" second; any failure
            ' is swallowed so the click still ends normally.
            If iPID > 0 Then
                AppActivate(iPID)
            Else
                AppActivate("Word")
            End If
        Catch ex As Exception

        End Try

    End Sub


    Private Sub Button3_Click(sender As Object, e As EventArgs) Handles Button3.Click

    End Sub
End Class
