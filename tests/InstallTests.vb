Imports Microsoft.Win32

''' <summary>
''' Form1's install and tax-assistant link, with the stand-ins of stubs/ for the Windows parts.
''' </summary>
Public Class InstallTests

    ''' <summary>
    ''' Fills the folder box, runs the OK handler and returns the text of the one message it raises.
    ''' </summary>
    Private Shared Function Install(ByVal sFolder As String) As String
        Dim sMsg As String = ""
        Using ui As New UiScript, frm As New Form1
            frm.TextBoxPath.Text = sFolder
            ui.AnswerMessage(DialogResult.OK, Sub(s) sMsg = s)
            CallPrivate(frm, "OK_Button_Click", frm, EventArgs.Empty)
            ui.Check()
        End Using
        Return sMsg
    End Function

    ''' <summary>
    ''' Returns Nothing when the key is missing. An empty name reads the key's default value.
    ''' </summary>
    Private Shared Function RegValue(ByVal sKey As String, Optional ByVal sName As String = "") As Object
        Dim xKey As RegistryKey = Registry.CurrentUser.OpenSubKey(sKey)
        If xKey Is Nothing Then Return Nothing
        Return xKey.GetValue(sName)
    End Function

    ''' <summary>
    ''' Writes each key's name, its values and then all subkeys recursively into one text. Two
    ''' snapshots can then be compared whole.
    ''' </summary>
    Private Shared Function Dump(ByVal xKey As RegistryKey) As String
        Dim sOut As String = xKey.Name & vbLf
        For Each sName As String In xKey.GetValueNames
            sOut &= sName & "=" & xKey.GetValue(sName, "").ToString & vbLf
        Next
        For Each sSub As String In xKey.GetSubKeyNames
            sOut &= Dump(xKey.OpenSubKey(sSub))
        Next
        Return sOut
    End Function

    <Fact>
    Public Sub Install_CopiesRegistersAndMakesTheShortcut_AndAgainChangesNothing()
        Dim sRoot As String = NewPlace()
        Dim sFolder As String = Path.Combine(sRoot, "my reader")
        Directory.CreateDirectory(sFolder)
        ' An empty zxing.dll in the target is enough for the install to go on. The next test,
        ' without it, gets the download message instead.
        File.WriteAllText(Path.Combine(sFolder, "zxing.dll"), "")
        ModThis.sAppStart = Path.Combine(sRoot, "downloads")
        ' The mark of a downloaded file, a stream that the copy drops.
        Dim sMark As String = Path.Combine(sRoot, "C:", "XML365", "XML格式数电票阅读器.exe:Zone.Identifier")
        ' The mark file sits next to the copy made under the place's C: folder, so the install
        ' must remove it.
        File.WriteAllText(sMark, "[ZoneTransfer]")

        ' The message must start with the success text.
        Assert.StartsWith("恭喜，已顺利安装", Install(sFolder))
        Assert.True(File.Exists(Path.Combine(sFolder, "InvoiceReader.exe")))
        Assert.True(File.Exists(Path.Combine(sFolder, "XML格式数电票阅读器.exe")))
        Assert.True(File.Exists(Path.Combine(sRoot, "C:", "XML365", "XML格式数电票阅读器.exe")))
        Assert.False(File.Exists(sMark))
        ' The open command is the quoted program path followed by a quoted %1 for the file.
        Dim sCommand As String = """" & sFolder & "\InvoiceReader.exe"" ""%1"""
        Assert.Equal("XML.Document", RegValue("Software\Classes\.xml"))
        Assert.Equal("Inv.Document", RegValue("Software\Classes\.inv"))
        Assert.Equal(sCommand, RegValue("Software\Classes\XML.Document\Shell\Open\Command"))
        Assert.Equal(sCommand, RegValue("Software\Classes\Inv.Document\Shell\Open\Command"))
        ' .ofd files are offered Inv.Document as an open-with choice.
        Assert.NotNull(RegValue("Software\Microsoft\Windows\CurrentVersion\Explorer\FileExts\.ofd\OpenWithProgids", "Inv.Document"))
        Dim sShortcut As String = Path.Combine(Environment.GetFolderPath(Environment.SpecialFolder.Desktop), "XML格式数电票阅读器.lnk")
        ' The shortcut file is written by WshShortcut.Save, so its text holds the TargetPath line.
        Assert.Contains("TargetPath=" & sFolder & "\XML格式数电票阅读器.exe", File.ReadAllText(sShortcut))

        ' Snapshot of the file classes before a second install. The registry must come out
        ' identical.
        Dim sClasses As String = Dump(Registry.CurrentUser.OpenSubKey("Software\Classes"))
        Assert.StartsWith("恭喜，已顺利安装", Install(sFolder))
        Assert.Equal(sClasses, Dump(Registry.CurrentUser.OpenSubKey("Software\Classes")))
    End Sub

    <Fact>
    Public Sub Install_WithoutComponentAndNetwork_SaysSo_AndCopiesNothing()
        Dim sFolder As String = Path.Combine(NewPlace(), "reader")
        ' Without zxing.dll in the folder the install asks for a network download and copies no
        ' program.
        Assert.Equal("需要联网下载组件以显示发票二维码", Install(sFolder))
        Assert.False(File.Exists(Path.Combine(sFolder, "InvoiceReader.exe")))
    End Sub

    <Fact>
    Public Sub TaxAssistantLink_StartsTheTaxBrowser_ElseTriesToDownloadIt()
        Dim sTax As String = Path.Combine(NewPlace(), "bravaLix")
        Directory.CreateDirectory(sTax)
        ' Points the tax-browser setting at an empty folder, so the first click finds no program.
        SaveQFSettings("TaxBrowser", sTax, 2)
        Dim sMsg As String = ""
        Using ui As New UiScript
            ui.AnswerMessage(DialogResult.OK, Sub(s) sMsg = s)
            ' The download attempt fails, and its message is answered and kept.
            OnNewForm1("LinkLabel1_LinkClicked", Nothing, Nothing)
            ui.Check()
        End Using
        Assert.StartsWith("Failed to download", sMsg)

        ' Walks four folders up from the test assembly to the project root and takes the
        ' taxbrowser.sh script under stubs.
        Dim sStandIn As String = Path.Combine(Path.GetDirectoryName(GetType(InstallTests).Assembly.Location), "..", "..", "..", "..", "stubs", "taxbrowser.sh")
        ' Copied under the program name the link looks for, so the second click starts it and the
        ' log shows it with its folder.
        File.Copy(sStandIn, Path.Combine(sTax, "bravaLix税局专用浏览器.exe"), True)
        OnNewForm1("LinkLabel1_LinkClicked", Nothing, Nothing)
        Assert.True(LogShows("taxbrowser " & sTax))
    End Sub
End Class
