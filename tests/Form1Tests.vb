''' <summary>
''' Form1's jobs, behind its expiry check: the start itself, then the handlers as the program calls
''' them once the check is passed.
''' </summary>
Public Class Form1Tests

    <Fact>
    Public Sub Start_ShowsUpgradeMessage_OpensUpdatePage_AndCloses()
        ' Called for a fresh working place; its folder is not needed here.
        NewPlace()
        Dim sMsg As String = ""
        Using ui As New UiScript
            ' The start is expected to raise exactly one message. It is answered with OK and its
            ' text kept for the assertion after the script is checked.
            ui.AnswerMessage(DialogResult.OK, Sub(s) sMsg = s)
            Dim frm As New Form1
            ' Run blocks until the form closes. The IsDisposed check below shows that the start
            ' closed the form itself after the upgrade message.
            Application.Run(frm)
            ui.Check()
            Assert.True(frm.IsDisposed)
        End Using
        Assert.StartsWith("软件版本需要升级", sMsg)
        ' The log line shows that a browser was started on the update page.
        Assert.True(LogShows("browser https://www.reader-updates.example"))
    End Sub

    <Fact>
    Public Sub OpenPlainXml_ShowsTheFileInTheBrowserWindow()
        Dim sFile As String = Path.Combine(NewPlace(), "order.xml")
        ' A well-formed XML file without <EInvoice>, so it must open as a plain document rather
        ' than as an invoice.
        File.WriteAllText(sFile, "<?xml version=""1.0""?><Order><No>1</No></Order>")
        Using ui As New UiScript
            ui.Answer("FrmBrowser", Sub(f)
                                        ' Job 0 and a title equal to the full path mark the
                                        ' plain-document view, not the invoice page.
                                        Assert.Equal(0S, Priv(f, "iJob"))
                                        Assert.Equal(sFile, f.Text)
                                        f.Close()
                                    End Sub)
            OnNewForm1("LoadReader", sFile)
            ui.Check()
        End Using
    End Sub

    <Fact>
    Public Sub ArchiveList_OpensTheChosenInvoice_ElseOffersThePicker()
        ' Ends with "/" because folder and file names are appended straight onto it, as on the
        ' next line.
        Dim sArchive As String = Path.Combine(NewPlace(), "archive") & "/"
        Directory.CreateDirectory(sArchive & "2024")
        ' With the folder saved but no list file yet, the handler falls back to the file picker,
        ' job 10.
        SaveQFSettings("Path4Received", sArchive, 2)
        Using ui As New UiScript
            ui.Answer("DialogFiles", Sub(f)
                                         Assert.Equal(10S, Priv(f, "iJob"))
                                         f.Close()
                                     End Sub)
            OnNewForm1("ShowListOrChooseFile2Open")
            ui.Check()
        End Using

        ' The list table is written as "My" plus the current year with .tbl, so the row is found
        ' whatever year the test runs. Its invoice number and KPRQ of 2024 point to the file
        ' written below.
        Dim dtList As DataTable = MakeMyTable("List1", 2, "FPDM,InvNo,KPRQ,VCODE,Buyer,CostCAT,Amt,Tax,Amount,VNAME,VTAXID,Mark,VAT,Created", "@@D@@@...@@##D", False, True, ",")
        dtList.Rows.Add(1, "", "24442000000012345678", #5/27/2024#, "xml", "北京样例贸易有限公司", "租赁", 1000, 60, 1060, "深圳市样例科技有限公司", "914403001234567890", 0, 1, Today)
        dtList.WriteXml(sArchive & "My" & Today.Year & ".tbl")
        ' Placed under the 2024 folder with the name dz_ plus the invoice number, where the
        ' expected path on the browser title points.
        File.WriteAllText(sArchive & "2024/dz_24442000000012345678.xml", "<?xml version=""1.0""?><Archived/>")
        Using ui As New UiScript
            ui.Answer("DlgList", Sub(f)
                                     Dim grid As DataGridView = CType(f, DlgList).DataGridView1
                                     Assert.Equal(1, grid.Rows.Count)
                                     Assert.Equal("24442000000012345678", grid.Rows(0).Cells("InvNo").Value)
                                     ' Confirms the only row; the browser window must then open
                                     ' that archived file.
                                     CType(f, DlgList).OK_Button.PerformClick()
                                 End Sub)
            ui.Answer("FrmBrowser", Sub(f)
                                        ' The root ends in "/" but the expected path joins the
                                        ' year folder with "\", matching how the handler builds
                                        ' it.
                                        Assert.Equal(sArchive & "2024\dz_24442000000012345678.xml", f.Text)
                                        f.Close()
                                    End Sub)
            OnNewForm1("ShowListOrChooseFile2Open")
            ui.Check()
        End Using
    End Sub

    <Fact>
    Public Sub FilePicker_ListsInvoiceFiles_AsksForAChoice_AndRemembersTheFolder()
        Dim sRoot As String = NewPlace()
        Dim sFolder As String = Path.Combine(sRoot, "inbox")
        Directory.CreateDirectory(sFolder)
        ' c.txt is written so the listing has a file it must leave out.
        For Each sName As String In {"a.xml", "b.inv", "c.txt"}
            File.WriteAllText(Path.Combine(sFolder, sName), "x")
        Next
        Dim sMsg As String = ""
        Dim sChosen As String = ""
        Using ui As New UiScript, dlg As New DialogFiles With {.Q_Job = 10, .Q_Folder = sFolder}
            ui.Answer("DialogFiles", Sub(f)
                                         Dim lv As ListView = CType(f, DialogFiles).ListView1
                                         ' Names are trimmed and sorted, so neither padding nor
                                         ' listing order affects the comparison.
                                         Dim lstNames = lv.Items.Cast(Of ListViewItem).Select(Function(it) it.Text.Trim).OrderBy(Function(s) s)
                                         Assert.Equal({"a.xml", "b.inv"}, lstNames)
                                         ' OK with nothing selected must keep the dialog open and
                                         ' raise the message answered below.
                                         CType(f, DialogFiles).OK_Button.PerformClick()
                                         Assert.True(f.Visible)
                                         lv.Items.Cast(Of ListViewItem).First(Function(it) it.Text.Trim = "a.xml").Selected = True
                                         CType(f, DialogFiles).OK_Button.PerformClick()
                                     End Sub)
            ' Answers the "choose a file" message raised by the first OK click.
            ui.AnswerMessage(DialogResult.OK, Sub(s) sMsg = s)
            Assert.Equal(DialogResult.OK, dlg.ShowDialog())
            sChosen = dlg.Q_FileName
            ui.Check()
        End Using
        Assert.Equal("您需要选择一个文件", sMsg)
        Assert.Equal(sFolder & "\a.xml", sChosen)
        ' The chosen folder must be remembered in FRQ.tbl under the profile folder of this test's
        ' place.
        Assert.Contains(sFolder, File.ReadAllText(Path.Combine(sRoot, "profile", "FRQ.tbl")))

        ' The remembered folder, once deleted, is not taken: the dialog stays in its own folder.
        Dim sRecent As String = ""
        ' Gives the root a file, so the dialog has something to pick after it stays in the root.
        File.WriteAllText(Path.Combine(sRoot, "d.xml"), "x")
        Using ui As New UiScript, dlgNext As New DialogFiles With {.Q_Job = 10, .Q_Folder = sRoot}
            ui.Answer("DialogFiles", Sub(f)
                                         Dim dlg As DialogFiles = f
                                         ' Opens the recent-folders menu. Its first item must be
                                         ' the inbox remembered by the first dialog, as asserted
                                         ' after the script.
                                         dlg.BtnFav.PerformClick()
                                         Dim itRecent As ToolStripItem = dlg.ContextMenuStrip1.Items(0)
                                         sRecent = itRecent.Text
                                         dlg.ContextMenuStrip1.Close()
                                         ' The folder is removed after its menu item is read but
                                         ' before the click is replayed, so the handler meets a
                                         ' path that no longer exists.
                                         Directory.Delete(sFolder, True)
                                         ' Raises the menu's item-clicked handler directly with
                                         ' the recent item, as a click on it would.
                                         CallPrivate(dlg, "ContextMenuStrip1_ItemClicked", dlg.ContextMenuStrip1, New ToolStripItemClickedEventArgs(itRecent))
                                         ' The deleted folder is not taken; the path box stays on
                                         ' the dialog's own folder.
                                         Assert.Equal(sRoot, dlg.tPath.Text)
                                         dlg.ListView1.Items(0).Selected = True
                                         dlg.OK_Button.PerformClick()
                                     End Sub)
            dlgNext.ShowDialog()
            sChosen = dlgNext.Q_FileName
            ui.Check()
        End Using
        Assert.Equal(sFolder, sRecent)
        Assert.Equal(sRoot & "\d.xml", sChosen)
    End Sub

    <Fact>
    Public Sub FilePicker_UpGoesToTheParent_AndADriveRootStaysWhole()
        Dim sRoot As String = NewPlace()
        Directory.CreateDirectory(Path.Combine(sRoot, "a", "b"))
        ' One nested folder whose parent must be shown, and one drive root.
        For Each sStart As String In {sRoot & "\a\b", "C:\"}
            Using ui As New UiScript, dlg As New DialogFiles With {.Q_Job = 10, .Q_Folder = sStart}
                ui.Answer("DialogFiles", Sub(f)
                                             Dim frm As DialogFiles = f
                                             ' A drive root keeps its trailing backslash. Up is
                                             ' then clicked with no assertion, so it only has to
                                             ' run without error.
                                             If sStart = "C:\" Then Assert.Equal("C:\", frm.tPath.Text)
                                             frm.BtnUp.PerformClick()
                                             If sStart <> "C:\" Then Assert.Equal(sRoot & "\a", frm.tPath.Text)
                                             f.Close()
                                         End Sub)
                dlg.ShowDialog()
                ui.Check()
            End Using
        Next
    End Sub

    <Fact>
    Public Sub FilePicker_ASubfolderThatCannotBeListed_KeepsTheFolder()
        Dim sFolder As String = Path.Combine(NewPlace(), "inbox")
        Directory.CreateDirectory(Path.Combine(sFolder, "gone"))
        File.WriteAllText(Path.Combine(sFolder, "a.xml"), "x")
        ' Job 8 here, where the other picker tests use 10.
        Using ui As New UiScript, dlg As New DialogFiles With {.Q_Job = 8, .Q_Folder = sFolder}
            ui.Answer("DialogFiles", Sub(f)
                                         Dim frm As DialogFiles = f
                                         ' The subfolder vanishes after the tree was filled.
                                         ' Selecting the first node must still leave the path and
                                         ' listing on the inbox.
                                         Directory.Delete(Path.Combine(sFolder, "gone"))
                                         frm.TreeView2.SelectedNode = frm.TreeView2.Nodes(0)
                                         Assert.Equal(sFolder, frm.tPath.Text)
                                         frm.ListView1.Items(0).Selected = True
                                         frm.OK_Button.PerformClick()
                                     End Sub)
            Assert.Equal(DialogResult.OK, dlg.ShowDialog())
            Assert.Equal(sFolder & "\a.xml", dlg.Q_FileName)
            ui.Check()
        End Using
    End Sub

    <Fact>
    Public Sub InstallFolder_TakesDriveC_RefusesALaterDrive()
        NewPlace()
        Dim sMsg As String = ""
        ' The first pass must be accepted. The second must be refused with a message and leave the
        ' default path.
        For Each sChosen As String In {"C:\发票阅读器", "E:\发票阅读器"}
            Using ui As New UiScript, frm As New Form1
                ui.Answer("DialogForm", Sub(f)
                                            ' Sets the folder dialog's private selectedPath field,
                                            ' so it returns the chosen path once its form is
                                            ' answered with OK.
                                            SetPriv(frm.FolderBrowserDialog1, "selectedPath", sChosen)
                                            f.DialogResult = DialogResult.OK
                                        End Sub)
                ' Only the refused drive raises a message, so only that pass answers one.
                If sChosen.StartsWith("E") Then
                    ui.AnswerMessage(DialogResult.OK, Sub(s) sMsg = s)
                End If
                CallPrivate(frm, "ButtonFolder_Click", frm, EventArgs.Empty)
                ui.Check()
                If sChosen.StartsWith("C") Then Assert.Equal(sChosen, frm.TextBoxPath.Text) Else Assert.Equal("C:\XML365", frm.TextBoxPath.Text)
            End Using
        Next
        ' The message comes from the E drive pass, the only one that sets sMsg.
        Assert.Equal("需要安装到本地C盘", sMsg)
    End Sub

    <Fact>
    Public Sub Uninstall_CancelKeepsTheWindow_OkClosesIt()
        Using ui As New UiScript, frm As New Form1
            ' Two confirmations are queued in order: the first click gets Cancel, the second gets
            ' OK.
            ui.AnswerMessage(DialogResult.Cancel)
            ui.AnswerMessage(DialogResult.OK)
            CallPrivate(frm, "Cancel_Button_Click", frm, EventArgs.Empty)
            ' A cancelled confirmation leaves DialogResult at None, so the window stays.
            Assert.Equal(DialogResult.None, frm.DialogResult)
            CallPrivate(frm, "Cancel_Button_Click", frm, EventArgs.Empty)
            ' A confirmed one sets DialogResult to Cancel, which closes a modal window.
            Assert.Equal(DialogResult.Cancel, frm.DialogResult)
            ui.Check()
        End Using
    End Sub
End Class
