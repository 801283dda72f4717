Imports System.IO

Public Class Form1
    ''' <summary>
    ''' Lifecycle flag read by Form1_Activated: 0 closes the form on its first activation, 1 sets
    ''' the window title and moves to 2, and 2 leaves the form alone. Form1_Load leaves it at 0
    ''' whenever it ends early or after LoadReader has opened a file, so the window closes once that
    ''' work returns.
    ''' </summary>
    Private iLoaded As Int16 = 0
    Private sFileName As String = ""
    Private sPathXML As String = "C:\XML365"
    ''' <summary>
    ''' Launch mode chosen in Form1_Load from the startup folder: 0 is standalone or install mode, 1
    ''' is the shared product folder, 2 is the older spreadsheet-hosted mode. Any value above 0
    ''' makes OK_Button open invoices instead of installing.
    ''' </summary>
    Private iStartFromType As Integer = 0
    Private sDesk As String = ""

    Private Sub Form1_Load(sender As Object, e As EventArgs) Handles MyBase.Load
        ' Falls back to APPDATA when USERPROFILE is unset, so the image folder always has a base
        ' path.
        sUserPath = Environ("USERPROFILE")
        If String.IsNullOrEmpty(sUserPath) Then sUserPath = Environ("APPDATA")
        sPath4PNG = sUserPath & "\mivoMex"

        With My.Computer.FileSystem
            If Not .DirectoryExists(sPath4PNG) Then .CreateDirectory(sPath4PNG)
        End With

        sPath4App = sPathXML

        sUser = Environment.UserName.ToLower
        ' The user name is lower-cased and cut to its first 20 characters.
        If sUser.Length > 20 Then sUser = sUser.Substring(0, 20)
        sAppStart = Application.StartupPath

        If sAppStart.EndsWith("\XML365") Then
            If sAppStart.StartsWith("C:") Then
                iStartFromType = 2  ' 从旧版本的excel模式
            Else
                iStartFromType = 0  ' 独立模式
            End If
        ElseIf sAppStart.EndsWith(":\bravaLix") Then
            iStartFromType = 1    ' bravaLix环境下启动  
        Else
            iStartFromType = 0  ' 独立模式
        End If

        ' Once the current year passes the hard-coded limit, the form stops here with iLoaded
        ' still 0, so Form1_Activated closes it.
        If Today.Year > 2024 Then
            MsgBox("软件版本需要升级。请访问网站 www.reader-updates.example 获取免费更新", MsgBoxStyle.Information)
            System.Diagnostics.Process.Start("https://www.reader-updates.example")
            Exit Sub
        End If

        ' Recovers the file argument from the raw command line. For an unquoted path such as
        ' C:\X\app.exe D:\a.xml, ".exe " is found and the text from iPos+5 gives D:\a.xml.
        Dim txtAll As String = Environment.CommandLine
        Dim iPos As Int32 = txtAll.IndexOf(".exe ")

        If iPos > 0 Then
            sFileName = txtAll.Substring(iPos + 5).Trim.Trim(Chr(34))
        Else
            sFileName = ""
            ' Covers a quoted executable path, where a quote mark follows ".exe". For
            ' "C:\X\app.exe" "D:\a.xml", skipping five characters from ".exe" drops ".exe" and the
            ' closing quote, and trimming then leaves D:\a.xml.
            If Not txtAll.EndsWith(".exe") Then
                iPos = txtAll.IndexOf(".exe")
                If iPos > 0 Then
                    txtAll = txtAll.Substring(iPos + 5).Trim.Trim(Chr(34))
                    If txtAll.Contains(vbLf) Then txtAll = txtAll.Replace(vbLf, "")
                    If txtAll.Contains(vbCr) Then txtAll = txtAll.Replace(vbCr, "")
                    ' An argument of six characters or fewer is ignored, so a bare quote or stray
                    ' whitespace does not count as a file.
                    If txtAll.Length > 6 Then sFileName = txtAll
                End If
            End If
        End If

        If String.IsNullOrEmpty(sFileName) Then
            ' Mode 1 without a file falls back to standalone mode when the application folder is
            ' missing.
            If iStartFromType = 1 Then
                With My.Computer.FileSystem
                    If Not .DirectoryExists(sPath4App) Then iStartFromType = 0
                End With
            End If
        End If
        ' A "/install" argument in mode 2 is a switch, not a file, so it is cleared and the form
        ' runs the installer path.
        If iStartFromType = 2 AndAlso sFileName.StartsWith("/install") Then
            iStartFromType = 0
            sFileName = ""
        End If

        Dim FFN As String = sPath4App & "\zxing.dll"
        Dim iResult As Int16 = 0
        ' Hosted modes need zxing.dll next to the running executable. Mode 2 also needs the two
        ' compression assemblies in sPath4App. Each file is downloaded only if it is missing.
        If iStartFromType > 0 Then
            With My.Computer.FileSystem
                FFN = sAppStart & "\zxing.dll"
                If Not .FileExists(FFN) Then
                    Try
                        My.Computer.Network.DownloadFile("https://files-a.example/zxing.dll", FFN)
                    Catch ex As Exception
                        iResult = -2
                    End Try
                End If
                If iResult < 0 Then
                    MsgBox("需要联网。未能下载组件zxing", MsgBoxStyle.Information)
                    ' After this message the jump to SkipDownload shows a second, critical
                    ' message, because iResult is still negative.
                    GoTo SkipDownload
                End If
                If iStartFromType = 2 Then
                    FFN = sPath4App & "\System.IO.Compression.dll"
                    If Not .FileExists(FFN) Then
                        Try
                            My.Computer.Network.DownloadFile("https://files-b.example/Compression.dll", FFN)
                        Catch ex As Exception
                            iResult = -2
                        End Try
                    End If
                    ' A failed first compression download skips the second. A failed second
                    ' download is caught by the check after this block.
                    If iResult < 0 Then GoTo SkipDownload
                    FFN = sPath4App & "\System.IO.Compression.FileSystem.dll"
                    If Not .FileExists(FFN) Then
                        Try
                            My.Computer.Network.DownloadFile("https://files-b.example/FileSystem.dll", FFN)
                        Catch ex As Exception
                            iResult = -2
                        End Try
                    End If
                End If
            End With
        End If

        If iResult < 0 Then GoTo SkipDownload
        If iStartFromType > 0 Then
            ' In a hosted mode with no file, the form stays open and the OK button switches to its
            ' view caption. With a file, the reader opens straight away.
            If String.IsNullOrEmpty(sFileName) Then
                OK_Button.Text = "查看"
                iLoaded = 1
            Else
                LoadReader(sFileName)
            End If
            Exit Sub
        End If

        ' With no file in standalone mode, the button caption becomes the upgrade label only when
        ' both installed executables already exist. In every case iLoaded becomes 1, so the form
        ' stays visible.
        Dim iExisted As Int16 = 0
        If String.IsNullOrEmpty(sFileName) Then
            With My.Computer.FileSystem
                If .FileExists(sPath4App & "\InvoiceReader.exe") Then
                    iExisted = 1
                End If
                If .FileExists(sPathXML & "\XML格式数电票阅读器.exe") Then
                    iExisted += 1
                End If
                If iExisted = 2 Then
                    OK_Button.Text = "升级"
                    iLoaded = 1
                Else
                    iLoaded = 1
                End If
            End With
            Exit Sub
        End If
        LoadReader(sFileName)
        Exit Sub

SkipDownload:
        If iResult < 0 Then MsgBox("请保持网络连接通畅，需要下载必要的组件以支持阅读器", MsgBoxStyle.Critical)
    End Sub

    ''' <summary>
    ''' Copies the running executable over sDestiFile and returns 1 on success or -1 on failure. If
    ''' the first copy fails because the target is locked, it ends the other running reader
    ''' processes, resets the file attributes, waits 300 ms and tries once more.
    ''' </summary>
    Private Function ReplaceReader(ByVal sDestiFile As String, Optional ByVal iSetAttribute As Int16 = 0) As Int16
        Dim iResult As Int16 = 0
        With My.Computer.FileSystem
            Try
                .CopyFile(Application.ExecutablePath, sDestiFile, True)
                iResult = 1
            Catch ex As Exception
                iResult = -1
            End Try

            If iResult < 0 Then
                ' The process name is fixed, so the same processes are ended whichever destination
                ' is being written.
                KillExistingProcess("InvoiceReader")
                Try
                    System.IO.File.SetAttributes(sDestiFile, System.IO.FileAttributes.Normal)
                    System.Threading.Thread.Sleep(300)
                Catch ex As Exception
                End Try
                Try
                    .CopyFile(Application.ExecutablePath, sDestiFile, True)
                    iResult = 1
                Catch ex As Exception
                    iResult = -1
                End Try
            End If
        End With

        If iResult = 1 Then
            Call Unlock4File(sDestiFile)
        End If
        Return iResult
    End Function

    Private Sub KillExistingProcess(ByVal sKeyWord As String)
        Dim runningProcesses() As Process = Process.GetProcessesByName(sKeyWord)
        Dim iCounts As Integer = runningProcesses.Length
        If iCounts >= 1 Then
            Dim iPID As Integer = Process.GetCurrentProcess().Id
            For ix As Integer = 0 To iCounts - 1
                ' Skips the current process, so an installer that runs under the same name does
                ' not end itself.
                If runningProcesses(ix).Id <> iPID Then
                    runningProcesses(ix).Kill()
                End If
            Next
        End If
    End Sub

    Private Sub Form1_FormClosing(sender As Object, e As FormClosingEventArgs) Handles MyBase.FormClosing
    End Sub

    Private Sub Form1_Activated(sender As Object, e As EventArgs) Handles MyBase.Activated
        If iLoaded = 0 Then
            Close() : Dispose()
        ElseIf iLoaded = 1 Then
            Me.Text = "bravaLix 数电票阅读器 (Version " & sMyVer & ")"
            iLoaded = 2
        End If
    End Sub

    Private Sub ShowListOrChooseFile2Open()
        ' If the archive list was shown, the file dialog is skipped even when the user picked
        ' nothing.
        If CheckFiling2Show() > 0 Then Exit Sub

        Dim txtFN As String = ""

        With DialogFiles
            .Q_Job = 10
            .Q_Folder = ""
            .ShowDialog()
            If .DialogResult = DialogResult.OK Then
                txtFN = .Q_FileName
            End If
            .Dispose()
        End With
        If String.IsNullOrEmpty(txtFN) Then Exit Sub
        LoadReader(txtFN)
    End Sub

    ''' <summary>
    ''' Returns 0 when there is no archive location or no archived rows, 1 when the list was shown
    ''' but closed without a choice, and 2 when a chosen file was opened. Only a return of 0 makes
    ''' the caller fall back to the file dialog.
    ''' </summary>
    Private Function CheckFiling2Show() As Int16
        If GetFilesLocation() < 1 Then Return 0

        Dim txtTmp As String = sPath4db & "My" & Today.Year.ToString & ".tbl"
        If Not My.Computer.FileSystem.FileExists(txtTmp) Then
            ' From January to March, a missing table for the current year falls back to the
            ' previous year's file. For example, in February with no My(N).tbl, it reads
            ' My(N-1).tbl.
            If Today.Month < 4 Then
                Dim iYR As Integer = Today.Year - 1
                txtTmp = sPath4db & "My" & iYR.ToString & ".tbl"
            End If
        End If

        Dim dtShow As DataTable = MakeMyTable("List1", 2, "FPDM,InvNo,KPRQ,VCODE,Buyer,CostCAT,Amt,Tax,Amount,VNAME,VTAXID,Mark,VAT,Created", "@@D@@@...@@##D", False, True, ",")
        If My.Computer.FileSystem.FileExists(txtTmp) Then
            Try
                ' A table that cannot be read is ignored, which leaves the table empty and makes
                ' the function return 0.
                dtShow.ReadXml(txtTmp)
            Catch ex As Exception
            End Try
        End If
        If dtShow.Rows.Count < 1 Then Return 0

        Dim txtFN As String = ""
        With DlgList
            .Q_Table4List = dtShow : .Q_Title = "查看已归档的发票"
            .ShowDialog()
            If .DialogResult = DialogResult.OK Then txtFN = .Q_ChosenFile
        End With

        If String.IsNullOrEmpty(txtFN) Then Return 1
        ' The list returns a name relative to the archive folder, so the folder path is added in
        ' front before loading.
        txtFN = sPath4db & txtFN
        LoadReader(txtFN)
        Return 2
    End Function

    ''' <summary>
    ''' Chooses a viewer by file type and always returns 1. Files not ending in .xml, such as OFD
    ''' files, go to FrmMain. An .xml file goes to FrmMain only when all four invoice tags are
    ''' present; otherwise FrmBrowser receives the file path.
    ''' </summary>
    Private Function LoadReader(ByVal sFileName As String) As Int16
        Dim iType As Int16 = 1       ' 0-XML, 1-OFD   
        If sFileName.EndsWith(".xml", StringComparison.OrdinalIgnoreCase) Then
            iType = 0
            Dim txtInvoice As String = My.Computer.FileSystem.ReadAllText(sFileName)
            If txtInvoice.Contains("<EInvoice>") AndAlso (txtInvoice.Contains("<GeneralOrSpecialVAT>") And txtInvoice.Contains("<SellerIdNum>")) AndAlso txtInvoice.Contains("<TaxBureauSignature>") Then
                iType = 1
            End If
            txtInvoice = Nothing
        End If

        If iType = 0 Then
            With FrmBrowser
                .Q_Job = 0
                .Q_Base64QR = sFileName
                .ShowDialog()
                .Dispose()
            End With
        Else
            With FrmMain
                .Q_Job = 1
                .Q_FileAddress = sFileName
                .ShowDialog()
                .Dispose()
            End With
        End If
        Return 1
    End Function

    Private Sub Cancel_Button_Click(sender As Object, e As EventArgs) Handles Cancel_Button.Click
        ' Only shows a confirmation and closes the form. Choosing Cancel in the message box keeps
        ' the form open.
        If MsgBox("确认要卸载 bravaLix数电票阅读器吗？" & vbCrLf & vbCrLf & "这是绿色软件，删除所在的XML365文件夹即可", MsgBoxStyle.Information + MsgBoxStyle.OkCancel, "XML格式数电票阅读器") = MsgBoxResult.Cancel Then Exit Sub
        Me.DialogResult = System.Windows.Forms.DialogResult.Cancel
        Me.Close()
    End Sub

    Private Sub OK_Button_Click(sender As Object, e As EventArgs) Handles OK_Button.Click
        ' In hosted modes this button opens invoices; the install steps below run only in
        ' standalone mode.
        If iStartFromType > 0 Then
            ShowListOrChooseFile2Open()
            Exit Sub
        End If

        Dim iResult As Int16 = 0
        Dim iUpdated As Integer = 0
        Dim FFN As String

        ' An empty target folder makes the click do nothing. The folder normally comes from
        ' ButtonFolder_Click, which only accepts drive C or lower.
        If Not String.IsNullOrEmpty(TextBoxPath.Text) Then
            sPath4App = TextBoxPath.Text
            iResult = 0

            FFN = sPath4App & "\zxing.dll"
            With My.Computer.FileSystem
                If Not .DirectoryExists(sPath4App) Then .CreateDirectory(sPath4App)
                If Not .DirectoryExists(sPathXML) Then .CreateDirectory(sPathXML)
                If Not .FileExists(FFN) Then
                    Try
                        My.Computer.Network.DownloadFile("https://files-a.example/zxing.dll", FFN)
                    Catch ex As Exception
                        iResult = -2
                    End Try
                End If
            End With
            ' Only a missing zxing.dll stops the install. The results of the compression downloads
            ' are not checked before copying.
            If iResult < 0 Then
                MsgBox("需要联网下载组件以显示发票二维码", MsgBoxStyle.Information) : Exit Sub
            End If

            FFN = sPath4App & "\System.IO.Compression.dll"
            With My.Computer.FileSystem
                If Not .FileExists(FFN) Then
                    Try
                        My.Computer.Network.DownloadFile("https://files-b.example/Compression.dll", FFN)
                    Catch ex As Exception
                        iResult = -2
                    End Try
                End If

                FFN = sPath4App & "\System.IO.Compression.FileSystem.dll"
                If Not .FileExists(FFN) Then
                    Try
                        My.Computer.Network.DownloadFile("https://files-b.example/FileSystem.dll", FFN)
                    Catch ex As Exception
                        iResult = -2
                    End Try
                End If
            End With
            If Not sFileName.StartsWith("/install") Then
                ' The executable copies itself under both names only when it is not already
                ' running from inside the target folder. The first copy goes to sPath4App and the
                ' second goes to the fixed XML folder.
                If Not sAppStart.StartsWith(sPath4App) Then  ' 允许不同目录的数电票阅读器复制自身
                    iUpdated = ReplaceReader(sPath4App & "\InvoiceReader.exe")
                    If iUpdated < 1 Then LabelMsg.Text = "未能顺利复制 InvoiceReader.exe" : Exit Sub
                    iUpdated = ReplaceReader(sPathXML & "\XML格式数电票阅读器.exe", 1)
                    If iUpdated < 1 Then LabelMsg.Text = "未能顺利复制 xmlReader.exe" : Exit Sub
                End If
            End If

            ' Makes sure both executable names exist in sPath4App. FFN ends up as the second name,
            ' which becomes the shortcut target.
            FFN = sPath4App & "\InvoiceReader.exe"
            If Not My.Computer.FileSystem.FileExists(FFN) Then
                ReplaceReader(FFN)
            End If
            FFN = sPath4App & "\XML格式数电票阅读器.exe"
            If Not My.Computer.FileSystem.FileExists(FFN) Then
                ReplaceReader(FFN)
            End If

            With DialogRegistry
                .Q_Job = 1
                .Q_Path4App = sPath4App
                .ShowDialog()
                iUpdated = .DialogResult
                .Dispose()
                ' A desktop shortcut is created only when the registry dialog returns OK. The form
                ' closes with Cancel either way.
                If iUpdated = DialogResult.OK Then
                    CreateMyShortcut(FFN)
                    MsgBox("恭喜，已顺利安装XML格式数电票阅读器，双击数电票文件即可轻松查看!", MsgBoxStyle.Information, "XML/OFD 数电票阅读器")
                End If
            End With
            Me.DialogResult = System.Windows.Forms.DialogResult.Cancel
            Me.Close()
        End If
    End Sub

    Private Sub ButtonFolder_Click(sender As Object, e As EventArgs) Handles ButtonFolder.Click
        Dim txtFolder As String = ""
        With FolderBrowserDialog1
            .RootFolder = System.Environment.SpecialFolder.MyComputer
            .ShowNewFolderButton = True
            .ShowDialog()
            txtFolder = .SelectedPath
            .Dispose()
        End With

        If String.IsNullOrEmpty(txtFolder) Then Exit Sub
        ' Asc reads the first character of the path, which is the drive letter. A value above 67,
        ' the code for "C", rejects other drives, and it also rejects lower-case letters.
        If Asc(txtFolder) > 67 Then
            MsgBox("需要安装到本地C盘", MsgBoxStyle.Information)
        Else
            TextBoxPath.Text = txtFolder
        End If
    End Sub

    Private Sub LinkLabel1_LinkClicked(sender As Object, e As LinkLabelLinkClickedEventArgs) Handles LinkLabel1.LinkClicked
        ' An already running browser is brought to the front instead of being started again.
        Dim iPID As Integer = GetProcessIDof("TaxBrowser")
        If iPID > 0 Then
            AppActivate(iPID) : Exit Sub
        End If

        Dim sPath As String = GetQFSettings("TaxBrowser", 2)
        If Not String.IsNullOrEmpty(sPath) Then
            ' A saved path whose drive letter is above "D" is discarded. Otherwise, an executable
            ' name and then a trailing \Sys folder are removed. For example, D:\Apps\Sys\x.exe
            ' becomes D:\Apps\Sys and then D:\Apps.
            If Asc(sPath) > 68 Then
                sPath = ""
            Else
                If sPath.EndsWith(".exe") Then
                    Dim iPos As Integer = sPath.LastIndexOf("\")
                    sPath = sPath.Substring(0, iPos)
                End If
                If sPath.EndsWith("\Sys") Then
                    Dim iPos As Integer = sPath.LastIndexOf("\")
                    sPath = sPath.Substring(0, iPos)
                End If
                If Not My.Computer.FileSystem.DirectoryExists(sPath) Then sPath = ""
            End If
        End If
        If String.IsNullOrEmpty(sPath) Then
            ' The default install root goes on drive D when it appears among the fixed drives,
            ' otherwise on C.
            Dim sDrv As String = "C:" : If GetFixedDrivesList().Contains("D") Then sDrv = "D:"
            sPath = sDrv & "\bravaLix"
        End If
        If Not sPath.EndsWith("\") Then sPath &= "\"
        Dim txtApp As String = sPath & "bravaLix税局专用浏览器.exe"

        If Not My.Computer.FileSystem.FileExists(txtApp) Then
            Dim iResult As Int16 = 0
            Try
                My.Computer.Network.DownloadFile("https://files-b.example/TaxBrowser0.exe", txtApp)
                System.Threading.Thread.Sleep(300)
            Catch ex As Exception
                iResult = -1
                MsgBox("Failed to download:" & vbCrLf & ex.Message, MsgBoxStyle.Critical, "TaxBrowser")
            End Try
            If iResult < 0 Then Exit Sub
            Call Unlock4File(txtApp)
        End If

        ' The quotes keep paths that contain spaces intact. Shell starts the process without
        ' waiting for it.
        Call Shell(Chr(34) & txtApp & Chr(34), AppWinStyle.NormalFocus, False)
    End Sub

    ''' <summary>
    ''' Builds the .lnk name from the target's file name without ".exe", and puts the link on the
    ''' desktop, whose path is cached in sDesk. For C:\Dir\Reader.exe, it creates Desktop\Reader.lnk
    ''' with C:\Dir as the working folder. An existing link is left untouched.
    ''' </summary>
    Private Sub CreateMyShortcut(ByVal sTargetApp As String)
        If String.IsNullOrEmpty(sDesk) Then sDesk = My.Computer.FileSystem.SpecialDirectories.Desktop
        Dim iPos As Int32 = sTargetApp.LastIndexOf("\")
        Dim sAppName As String = sTargetApp.Substring(iPos + 1)
        Dim sTargetFolder As String = sTargetApp.Substring(0, iPos)
        If sAppName.EndsWith(".exe") Then
            Dim iLen As Int32 = sAppName.Length
            sAppName = sAppName.Substring(0, iLen - 4)
        End If
        If Not My.Computer.FileSystem.FileExists(sDesk & "\" & sAppName & ".lnk") Then
            Dim objShell As Object = CreateObject("WScript.Shell")
            ' Any COM error while creating or saving the shortcut jumps to the end label, so the
            ' install carries on without a shortcut.
            On Error GoTo SkipCreateShortcut
            Dim objShortcut As Object = objShell.CreateShortcut(sDesk & "\" & sAppName & ".lnk")
            objShortcut.TargetPath = sTargetApp
            objShortcut.WorkingDirectory = sTargetFolder
            objShortcut.Save()
            objShortcut = Nothing
        End If
SkipCreateShortcut:
    End Sub

End Class
