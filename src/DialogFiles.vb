' Shows a modal dialog that lists the files of one folder, filtered by a job code, and returns the
' chosen file's full path. Callers set Q_Folder, Q_Job and optionally Q_List and Q_Hint before
' ShowDialog, then read Q_FileName after OK. Load builds the drive tree (TreeView1), the subfolder
' tree (TreeView2) and the file table dtShow, whose sorted view dvShow fills ListView1. Drive
' nodes, subfolder nodes, the up buttons, the history menu and a copied path all change sFolder,
' then call PaintTV2 and ShowFiles; most of these restore the old sFolder when PaintTV2 returns 0.
' Confirming with a job above 0 records the folder in a history table that is saved to FRQ.tbl.
Imports System.ComponentModel
Imports System.IO

Public Class DialogFiles
    ''' <summary>
    ''' sFolder is the current folder, shared by every navigation method. nSub is the subfolder
    ''' count from the last PaintTV2; when it is 0, TreeView2 is taken to show siblings of sFolder
    ''' rather than its children.
    ''' </summary>
    Private sFolder As String = "", nSub As Integer = 0
    ''' <summary>
    ''' dtShow holds one row per listed file, dvShow is its default view (sorted in Load) and
    ''' sChosen is the bare file name that Q_FileName appends to sFolder.
    ''' </summary>
    Private dtShow As DataTable, dvShow As DataView, sChosen As String = ""
    Public WriteOnly Property Q_Folder() As String
        Set(ByVal value As String)
            sFolder = value
        End Set
    End Property
    ''' <summary>
    ''' iloaded is 0 during Load, 1 after Load and 2 after the first Activated. iJob picks the file
    ''' filter, the title, the icons and whether history is written.
    ''' </summary>
    Private iloaded As Short = 0, iJob As Short = 0
    Public WriteOnly Property Q_Job() As Short
        Set(ByVal value As Short)
            iJob = value
        End Set
    End Property
    ''' <summary>
    ''' dtList is the history table, read by index as QID then folder. It may come from the caller
    ''' or from GetFRQ, and ShowFiles replaces it with an empty copy of dtShow's layout when iJob is
    ''' 0.
    ''' </summary>
    Private dtList As DataTable
    Public WriteOnly Property Q_List() As DataTable
        Set(ByVal value As DataTable)
            dtList = value
        End Set
    End Property
    ''' <summary>
    ''' Load greys the hint label only when no caller set a hint.
    ''' </summary>
    Private iSetHint As Short = 0
    Public WriteOnly Property Q_Hint() As String
        Set(ByVal value As String)
            Me.LabelHint.Text = value
            iSetHint = 1
        End Set
    End Property
    ''' <summary>
    ''' Joins folder and name with exactly one backslash: "C:\" with "a.txt" gives "C:\a.txt", and
    ''' "D:\Data" gives "D:\Data\a.txt".
    ''' </summary>
    Public Overloads ReadOnly Property Q_FileName() As String
        Get
            Dim sFileName = ""
            If sFolder.EndsWith("\") Then
                sFileName = sFolder & sChosen
            Else
                sFileName = sFolder & "\" & sChosen
            End If
            Return sFileName
        End Get
    End Property


    ''' <summary>
    ''' An empty view closes with Cancel. Otherwise a row must be selected; if none is, a message is
    ''' shown and the dialog stays open. The name is trimmed because ShowFiles stores each name with
    ''' a leading space.
    ''' </summary>
    Private Sub OK_Button_Click(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles OK_Button.Click
        If dvShow.Count < 1 Then
            Me.DialogResult = System.Windows.Forms.DialogResult.Cancel
        Else
            If Me.ListView1.SelectedItems.Count < 1 Then
                MsgBox("您需要选择一个文件", MsgBoxStyle.Information)
                Return
            End If
            sChosen = Me.ListView1.SelectedItems(0).SubItems(0).Text.Trim
            ' History is written only for jobs above 0.
            If iJob > 0 Then Append2FRQ()
            Me.DialogResult = System.Windows.Forms.DialogResult.OK
        End If
        Me.Close()
    End Sub

    Private Sub Cancel_Button_Click(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles Cancel_Button.Click
        Me.DialogResult = System.Windows.Forms.DialogResult.Cancel
        Me.Close()
    End Sub
    ''' <summary>
    ''' Empties dtShow, checks the folder, picks file patterns by iJob, adds one row per file
    ''' (number, name, last write time, size, age in days) and rebuilds ListView1. An empty path
    ''' only moves focus to the path box.
    ''' </summary>
    Private Sub ShowFiles()
        dtShow.Clear()
        dtShow.AcceptChanges()
        Me.LabelMsg.Text = ""
        If String.IsNullOrEmpty(sFolder) Then
            Me.tPath.Focus()
            Return
        End If

        If My.Computer.FileSystem.DirectoryExists(sFolder) = False Then
            Me.LabelMsg.Text = "文件夹不存在"
            Return
        End If
        Dim dToday As Date
        dToday = Today.Date
        ' The default pattern is "*.txt", or "*.xml" for job 2. Job 3 later uses both xls patterns
        ' instead.
        Dim sExt As String = "txt"
        If iJob = 2 Then sExt = "xml"
        If iJob = 3 Then sExt = "xls"

        Dim vFiles As ObjectModel.ReadOnlyCollection(Of String)
        Dim saFiles() As String
        Dim iCount, i As Integer
        ' Jobs 3, 10, 8 and 15 have their own pattern sets (Excel, inv/xml, all files, jpg/png).
        ' Every other job uses the single extension chosen above.
        If iJob = 3 Then
            vFiles = My.Computer.FileSystem.GetFiles(sFolder, Microsoft.VisualBasic.FileIO.SearchOption.SearchTopLevelOnly, New String() {"*.xls", "*.xlsx"})
            iCount = vFiles.Count
            If iCount > 0 Then
                ReDim saFiles(iCount - 1)
                vFiles.CopyTo(saFiles, 0)
            End If
            vFiles = Nothing
        ElseIf iJob = 10 Then
            vFiles = My.Computer.FileSystem.GetFiles(sFolder, Microsoft.VisualBasic.FileIO.SearchOption.SearchTopLevelOnly, New String() {"*.inv", "*.xml"})
            iCount = vFiles.Count
            If iCount > 0 Then
                ReDim saFiles(iCount - 1)
                vFiles.CopyTo(saFiles, 0)
            End If
            vFiles = Nothing
        ElseIf iJob = 8 Then
            vFiles = My.Computer.FileSystem.GetFiles(sFolder, Microsoft.VisualBasic.FileIO.SearchOption.SearchTopLevelOnly, New String() {"*.*"})
            iCount = vFiles.Count
            If iCount > 0 Then
                ReDim saFiles(iCount - 1)
                vFiles.CopyTo(saFiles, 0)
            End If
            vFiles = Nothing
        ElseIf iJob = 15 Then
            vFiles = My.Computer.FileSystem.GetFiles(sFolder, Microsoft.VisualBasic.FileIO.SearchOption.SearchTopLevelOnly, New String() {"*.jpg", "*.png"})
            iCount = vFiles.Count
            If iCount > 0 Then
                ReDim saFiles(iCount - 1)
                vFiles.CopyTo(saFiles, 0)
            End If
            vFiles = Nothing
        Else
            vFiles = My.Computer.FileSystem.GetFiles(sFolder, Microsoft.VisualBasic.FileIO.SearchOption.SearchTopLevelOnly, New String() {"*." & sExt})
            iCount = vFiles.Count
            If iCount > 0 Then
                ReDim saFiles(iCount - 1)
                vFiles.CopyTo(saFiles, 0)
            End If
            vFiles = Nothing
        End If

        ' With no files, jobs below 10 clear ListView1 and stop. Jobs 10 and above go on, so the
        ' list is rebuilt from the now empty view.
        If iCount < 1 Then
            Me.LabelMsg.Text = "此文件为空"
            If iJob < 10 Then
                Me.ListView1.Items.Clear()
                Return
            End If
        Else
            Me.LabelMsg.Text = "共 " & iCount.ToString & " 个文件"
        End If
        ' For job 0 dtList is replaced by an empty table with dtShow's columns, so no history rows
        ' remain in it.
        If iJob = 0 Then dtList = dtShow.Clone
        Dim iOld As Integer = 0, iSkipped As Integer = 0
        Dim iShow As Short = 0
        ' iLen is where the file name starts in each full path. "D:\Data" has length 7 and gets 1
        ' added for the separator, so Substring(8) of "D:\Data\a.txt" gives "a.txt". "C:\" already
        ' ends with a backslash and stays at 3.
        Dim iLen As Integer = Me.sFolder.Length
        If sFolder.EndsWith("\") = False Then iLen += 1
        Dim sSize As String, dLength As Double, dt1 As DateTime, iDiff As Integer
        With My.Computer.FileSystem
            For i = 0 To iCount - 1
                ' The test is on the file name, so a "~" in the folder skips no file. Skipped files
                ' are taken off the count below.
                If saFiles(i).Substring(iLen).Contains("~") Then
                    iSkipped += 1
                Else

                    ' Sizes are rounded up to whole KB: 1500 bytes gives 1.46, shown as "2 KB". An
                    ' empty file shows "0 KB".
                    dLength = .GetFileInfo(saFiles(i)).Length / 1024
                    sSize = Format(CInt(Math.Ceiling(dLength)), "#,##0") & " KB"
                    dt1 = .GetFileInfo(saFiles(i)).LastWriteTime
                    ' Age counts from midnight today. A file written today gives a negative
                    ' fraction, and a file written yesterday at 23:00 gives minus one hour; Days
                    ' truncates both to 0.
                    iDiff = dToday.Subtract(dt1).Days
                    iShow += 1
                    ' iShow numbers the kept files in folder order, so skipped files leave no
                    ' gaps.
                    dtShow.Rows.Add(New Object() {iShow, " " & saFiles(i).Substring(iLen), dt1, sSize, iDiff})
                End If
            Next i
        End With
        If iSkipped > 0 Then iCount -= iSkipped
        If iJob = 0 Then
            iCount -= iOld
            If iOld > 0 Then
                If iCount < 2 Then
                    Me.LabelMsg.Text = "已自动隐藏" & iOld.ToString & " 个一月前的文件"
                Else
                    Me.LabelMsg.Text = "共 " & iCount.ToString & " 个文件,已自动隐藏" & iOld.ToString & " 个一月前的文件"
                End If
            End If
        End If

        ' The list is rebuilt only for jobs below 20.
        If iJob < 20 Then SetListViewFromDataview()

    End Sub

    ''' <summary>
    ''' The table and view are created here, before the first ShowFiles call. The view sorts on
    ''' PTYPE, then newest modification first. After that the path box becomes read-only, the drive
    ''' tree is filled, the title is set by job and the files are listed.
    ''' </summary>
    Private Sub DialogFiles_Load(ByVal sender As Object, ByVal e As System.EventArgs) Handles MyBase.Load
        iloaded = 0
        If iSetHint = 0 Then Me.LabelHint.ForeColor = Color.DarkGray
        dtShow = ModThis.MakeMyTable("", -1, "NAME1,Modified,Size,PTYPE", "@@@#", False, True, ",")
        dvShow = dtShow.DefaultView
        dvShow.Sort = "PTYPE,Modified DESC"
        If String.IsNullOrEmpty(sFolder) = False Then
            ' The trailing backslash is removed so later joins add exactly one. A drive root such
            ' as "C:\" keeps it.
            If sFolder.EndsWith("\") = True AndAlso sFolder.Length > 3 Then
                Dim iLen As Integer = sFolder.Length
                sFolder = sFolder.Substring(0, iLen - 1)
            End If
            Me.tPath.Text = sFolder
        End If
        Me.tPath.ReadOnly = True
        PaintTV1()
        ' Job 0 hides the history button, so BtnFav_Click is reachable only for other jobs.
        If iJob = 0 Then
            ShowFiles()
            Me.BtnFav.Visible = False
        Else
            If iJob = 3 Then
                Me.Text = "请选择待读取的Excel文件"
            ElseIf iJob < 2 Then
                Me.Text = "请选择待导入的txt文本文件"
            Else
                Me.Text = "请选择待读取的文件"
            End If
            ShowFiles()
        End If
        ' nSub is forced to 1 whatever PaintTV2 counted, so the first click in TreeView2 is
        ' treated as entering a child of sFolder.
        If iJob < 10 Then
            PaintTV2(1)
            nSub = 1
        End If
        Me.ListView1.FullRowSelect = True
        Me.LabelMsg.Visible = True
        iloaded = 1
    End Sub

    ''' <summary>
    ''' Only on the first activation, an empty folder selects a drive-tree node. That fires
    ''' TreeView1_AfterSelect, which lists the node's folder: node 2 for job 10, otherwise node 0.
    ''' On every activation the clipboard is checked, and a copied file path (code 2) closes with
    ''' OK, so Q_FileName returns that file.
    ''' </summary>
    Private Sub DialogFiles_Activated(ByVal sender As Object, ByVal e As System.EventArgs) Handles MyBase.Activated
        If iloaded < 2 Then
            If String.IsNullOrEmpty(sFolder) Then
                Me.TreeView1.HideSelection = False
                If iJob = 10 Then
                    Me.TreeView1.SelectedNode = TreeView1.Nodes(2)
                Else
                    Me.TreeView1.SelectedNode = TreeView1.Nodes(0)
                End If
            End If
            iloaded = 2
        End If
        If Me.CheckClipboard = 2 Then
            Me.DialogResult = System.Windows.Forms.DialogResult.OK
            Me.Close()
        End If
    End Sub

    Private Sub DataGridView1_DoubleClick(ByVal sender As Object, ByVal e As System.EventArgs)
        If iJob = 0 Then OK_Button.PerformClick()

    End Sub

    Private Sub DialogFiles_KeyDown(ByVal sender As Object, ByVal e As System.Windows.Forms.KeyEventArgs) Handles MyBase.KeyDown
        Select Case e.KeyCode
            Case Keys.Enter
                ' Enter confirms only for job 0; Escape always cancels.
                If iJob = 0 Then OK_Button.PerformClick()
            Case Keys.Escape
                Me.DialogResult = System.Windows.Forms.DialogResult.Cancel
                Me.Close()
        End Select

    End Sub

    ''' <summary>
    ''' Opens a second dialog with job 10 on the same folder and history table. If it returns OK,
    ''' the message label here is hidden.
    ''' </summary>
    Private Sub ClickMsgLink2Del()
        Dim tempD As New DialogFiles
        tempD.Q_Job = 10
        tempD.Q_List = Me.dtList
        tempD.Q_Folder = sFolder
        tempD.ShowDialog()
        If tempD.DialogResult = Windows.Forms.DialogResult.OK Then
            Me.LabelMsg.Visible = False
        End If
        tempD.Dispose()


    End Sub


    ''' <summary>
    ''' The hover look of the message label is handled in ModThis.
    ''' </summary>
    Private Sub LabelMsg_MouseEnter(ByVal sender As Object, ByVal e As System.EventArgs) Handles LabelMsg.MouseEnter
        Dim oLabel As System.Windows.Forms.Label = DirectCast(sender, System.Windows.Forms.Label)
        ModThis.HandleLabelEnter(oLabel, True, False)
    End Sub

    Private Sub LabelMsg_MouseLeave(ByVal sender As Object, ByVal e As System.EventArgs) Handles LabelMsg.MouseLeave
        Dim oLabel As System.Windows.Forms.Label = DirectCast(sender, System.Windows.Forms.Label)
        ModThis.HandleLabelLeave(oLabel, False)
    End Sub


    ''' <summary>
    ''' Returns 0 when the clipboard holds nothing usable, 1 when it held a folder (the dialog moves
    ''' there) and 2 when it held an existing file (sFolder and sChosen are set from it). A file
    ''' drop list counts only when it holds exactly one entry; text is used as it stands.
    ''' </summary>
    Private Function CheckClipboard() As Short
        Dim sPath As String = ""
        If My.Computer.Clipboard.ContainsFileDropList Then
            Dim col As Specialized.StringCollection = My.Computer.Clipboard.GetFileDropList
            If col.Count = 1 Then
                sPath = col.Item(0)
            End If
        ElseIf My.Computer.Clipboard.ContainsText Then
            sPath = My.Computer.Clipboard.GetText
        End If
        If String.IsNullOrEmpty(sPath) Then Return 0
        ' A copy of the current folder, with or without a trailing backslash, is ignored: with
        ' sFolder "D:\Data", both "D:\Data" and "D:\Data\" return 0.
        If sPath.Contains(":\") Then
            If sFolder = sPath Then Return 0
            If sPath = sFolder & "\" Then Return 0
        End If
        If My.Computer.FileSystem.DirectoryExists(sPath) Then
            Dim sOld As String = sFolder
            If sPath.EndsWith("\") = True AndAlso sPath.Length > 3 Then
                Dim iLen As Integer = sPath.Length
                sFolder = sPath.Substring(0, iLen - 1)
            Else
                sFolder = sPath
            End If
            ' The clipboard is cleared so the next Activated does not apply it again. Code 1 is
            ' returned even when PaintTV2 fails and the old folder is kept.
            My.Computer.Clipboard.Clear()
            If PaintTV2(1) > 0 Then
                Me.tPath.Text = sFolder
                ShowFiles()
            Else
                sFolder = sOld
            End If
            Return 1
        ElseIf My.Computer.FileSystem.FileExists(sPath) = True Then
            ' Job 10 accepts only .xml and .inv files, in any letter case.
            If iJob = 10 Then
                Dim sCheck As String = sPath.ToLower
                If Not sCheck.EndsWith(".xml") AndAlso Not sCheck.EndsWith(".inv") Then
                    Return 0
                End If
                sCheck = Nothing
            End If
            ' The path is split at its last backslash: "D:\Data\a.xml" gives "D:\Data" and
            ' "a.xml". For "C:\a.xml" sFolder becomes "C:", and Q_FileName still returns
            ' "C:\a.xml".
            Dim iPos As Integer = sPath.LastIndexOf("\")
            sFolder = sPath.Substring(0, iPos)
            sChosen = sPath.Substring(iPos + 1)
            My.Computer.Clipboard.Clear()
            Return 2
        End If
        Return 0


    End Function


    Private Sub TreeView1_Click(ByVal sender As Object, ByVal e As EventArgs) Handles TreeView1.Click
    End Sub


    Private Sub TreeView1_AfterSelect(ByVal sender As Object, ByVal e As System.Windows.Forms.TreeViewEventArgs) Handles TreeView1.AfterSelect
        Dim sName As String = Me.TreeView1.SelectedNode.Name
        If sName.StartsWith("D") Then
            If sName.StartsWith("Des") Then
                sFolder = My.Computer.FileSystem.SpecialDirectories.Desktop
            ElseIf sName.StartsWith("Dow") Then
                sFolder = My.Computer.FileSystem.SpecialDirectories.MyDocuments
                Dim iPos As Integer = sFolder.LastIndexOf("\")
                If iPos > 0 Then
                    sFolder = sFolder.Substring(0, iPos + 1) & "Downloads"
                End If

            Else
                sFolder = My.Computer.FileSystem.SpecialDirectories.MyDocuments
            End If
        Else
            sFolder = sName.Substring(1, 1) & ":\"
        End If

        ' PaintTV2's result is not checked here, so sFolder keeps the new path even when its
        ' subfolders cannot be read.
        PaintTV2(1)
        Me.tPath.Text = sFolder
        ShowFiles()


    End Sub

    Private Sub TreeView2_DoubleClick(ByVal sender As Object, ByVal e As EventArgs) Handles TreeView2.DoubleClick
    End Sub

    ''' <summary>
    ''' When nSub is above 0 the nodes are children, so the clicked name is appended. When it is 0
    ''' the nodes are siblings, so the name replaces the last part: "D:\Data\A" with "B" becomes
    ''' "D:\Data\B". Selecting the current folder again does nothing.
    ''' </summary>
    Private Sub TreeView2_AfterSelect(ByVal sender As Object, ByVal e As System.Windows.Forms.TreeViewEventArgs) Handles TreeView2.AfterSelect
        Dim sSub As String = Me.TreeView2.SelectedNode.Text
        Dim sOld As String = sFolder
        If nSub > 0 Then
            If sFolder.EndsWith("\") Then
                sFolder &= sSub
            Else
                sFolder &= "\" & sSub
            End If
        Else
            Dim sParent As String = GetParentFolder()
            Dim sCheck As String = sParent & "\" & sSub
            If sParent.EndsWith("\") Then sCheck = sParent & sSub
            If sCheck = sFolder Then Return
            sFolder = sCheck
        End If

        ' Passing 0 keeps the sibling list on screen when the new folder has no subfolders. A
        ' folder that cannot be listed is not entered.
        If PaintTV2(0) > 0 Then
            Me.tPath.Text = sFolder
            ShowFiles()
        Else
            sFolder = sOld
        End If
    End Sub

    ''' <summary>
    ''' Scans back from the second-to-last character, so a trailing backslash is ignored, and cuts
    ''' at the backslash before it. "D:\Data\A" gives "D:\Data". "D:\Data" finds position 2, which
    ''' is not above 2, so it gives "D:\". "D:\" itself also gives "D:\". The path must be at least
    ''' three characters long.
    ''' </summary>
    Private Function GetParentFolder() As String
        Dim iPos As Integer
        Dim iLen As Integer = sFolder.Length
        With sFolder
            For iPos = iLen - 2 To 1 Step -1
                If .Substring(iPos, 1) = "\" Then Exit For
            Next iPos
        End With
        If iPos > 2 Then
            Return sFolder.Substring(0, iPos)
        Else
            Return sFolder.Substring(0, 3)
        End If

    End Function

    ''' <summary>
    ''' Adds one node for each fixed, network and removable drive; other drive types get no node.
    ''' Each node name is a type letter plus the drive letter, which TreeView1_AfterSelect reads
    ''' back. The image indexes refer to the tree's image list.
    ''' </summary>
    Private Sub PaintTV1()
        Dim sName As String = ""
        Dim cDriv As Char = Chr(0)
        Dim i As Integer
        Dim iDriveType As Integer
        Dim enumDrives As ObjectModel.ReadOnlyCollection(Of DriveInfo) = My.Computer.FileSystem.Drives
        Dim iCount As Integer = enumDrives.Count
        For i = 0 To iCount - 1
            iDriveType = enumDrives.Item(i).DriveType
            cDriv = enumDrives.Item(i).Name.Substring(0, 1)
            If iDriveType = DriveType.Fixed Then
                Dim newNode As New System.Windows.Forms.TreeNode("本地磁盘(" & cDriv & ":)")
                newNode.Name = "F" & cDriv
                newNode.ImageIndex = 3
                newNode.SelectedImageIndex = 3
                Me.TreeView1.Nodes.Add(newNode)
            ElseIf iDriveType = DriveType.Network Then
                Dim newNode As New System.Windows.Forms.TreeNode(cDriv & ":(网络硬盘)")
                newNode.Name = "N" & cDriv
                newNode.ImageIndex = 7
                newNode.SelectedImageIndex = 7
                Me.TreeView1.Nodes.Add(newNode)
            ElseIf iDriveType = DriveType.Removable Then
                sName = enumDrives.Item(i).DriveType.ToString
                Dim newNode As New System.Windows.Forms.TreeNode(cDriv & ":(" & sName & ")")
                newNode.Name = "R" & cDriv
                newNode.ImageIndex = 8
                newNode.SelectedImageIndex = 8
                Me.TreeView1.Nodes.Add(newNode)
            End If
        Next i
        enumDrives = Nothing


    End Sub

    ''' <summary>
    ''' Both buttons do the same thing.
    ''' </summary>
    Private Sub Button1_Click(ByVal sender As Object, ByVal e As EventArgs) Handles Button1.Click
        Me.ShowUpperLevel()
    End Sub


    Private Sub BtnUp_Click(ByVal sender As Object, ByVal e As EventArgs) Handles BtnUp.Click
        Me.ShowUpperLevel()
    End Sub

    Private Sub ShowUpperLevel()
        Dim sOld As String = sFolder
        ' When nSub is 0 and the tree still shows the siblings, it already shows the parent's
        ' children. It climbs twice so the view actually moves up one level. An empty tree shows
        ' no siblings, so it climbs once.
        If nSub = 0 AndAlso TreeView2.Nodes.Count > 0 Then sFolder = GetParentFolder()
        sFolder = GetParentFolder()
        If PaintTV2(1) > 0 Then
            Me.tPath.Text = sFolder
            ShowFiles()
        Else
            sFolder = sOld
        End If
    End Sub

    ''' <summary>
    ''' Returns 0 when listing sFolder throws; nSub is restored and the tree is left unchanged.
    ''' Returns 1 when there are no subfolders, clearing the tree only if iClear is above 0. Returns
    ''' 2 after refilling the tree. Callers treat any result above 0 as a folder they can enter.
    ''' </summary>
    Private Function PaintTV2(ByVal iClear As Short) As Short
        Dim vFolder As ObjectModel.ReadOnlyCollection(Of String)
        Dim saFolder() As String
        Dim i, iSkipped As Integer, bR As Short = 0, nOld As Integer = nSub
        nSub = 0
        Try
            vFolder = My.Computer.FileSystem.GetDirectories(sFolder)
            nSub = vFolder.Count
            If nSub > 0 Then
                ReDim saFolder(nSub - 1)
                vFolder.CopyTo(saFolder, 0)
            End If
            vFolder = Nothing
            bR = 1
        Catch ex As Exception
        End Try
        If bR = 0 Then nSub = nOld : Return 0
        If nSub = 0 Then
            If iClear > 0 Then TreeView2.Nodes.Clear()
            Return 1
        Else
            Me.TreeView2.Nodes.Clear()
            Dim iLen As Integer = sFolder.Length
            If sFolder.EndsWith("\") = False Then iLen += 1
            iSkipped = 0
            For i = 0 To nSub - 1
                ' Folders whose names start with "$" get no node and are taken off nSub, so nSub
                ' ends as the number of nodes shown.
                If saFolder(i).Substring(iLen).StartsWith("$") Then
                    iSkipped += 1
                Else
                    Dim nodeNewX As New System.Windows.Forms.TreeNode("P" & i.ToString)
                    nodeNewX.Text = saFolder(i).Substring(iLen)
                    nodeNewX.ImageIndex = 0
                    nodeNewX.SelectedImageIndex = 0
                    TreeView2.Nodes.Add(nodeNewX)
                End If
            Next i
        End If

        nSub -= iSkipped
        Return 2
    End Function

    ''' <summary>
    ''' Lists up to ten history folders, highest QID first, joined by tabs for
    ''' ModThis.SetContextMenuItems. With no history a single "No history" item is shown. The menu
    ''' opens at the button's lower left corner, and the first item is selected when there is more
    ''' than one.
    ''' </summary>
    Private Sub BtnFav_Click(ByVal sender As Object, ByVal e As EventArgs) Handles BtnFav.Click
        Dim sMsg As String
        If GetFRQ() < 1 Then
            sMsg = "No history 没有历史记录"
        Else
            Dim dv1 As DataView = dtList.DefaultView
            dv1.Sort = "QID Desc"
            Dim iShow As Integer = dv1.Count
            If iShow > 10 Then iShow = 10
            Dim j As Integer
            With dv1
                sMsg = .Item(0).Item(1)
                For j = 1 To iShow - 1
                    sMsg &= vbTab & .Item(j).Item(1)
                Next j
            End With
        End If
        Dim iCount As Integer = ModThis.SetContextMenuItems(Me.ContextMenuStrip1, sMsg, "")
        Dim oButton As Button = Me.BtnFav
        Dim leftBottomOfButton As Point = oButton.PointToScreen(New Point(0, oButton.Height))
        With Me.ContextMenuStrip1
            .Show(leftBottomOfButton)
            .Focus()
            If iCount > 1 Then .Items(0).Select()
        End With
    End Sub

    ''' <summary>
    ''' The "No history" item is ignored because of its "No" prefix. Any other item is entered as a
    ''' folder, and nSub is set to 1 so TreeView2 nodes count as its children.
    ''' </summary>
    Private Sub ContextMenuStrip1_ItemClicked(sender As Object, e As ToolStripItemClickedEventArgs) Handles ContextMenuStrip1.ItemClicked
        Dim sName As String = e.ClickedItem.Text
        If Not sName.StartsWith("No") Then
            Dim sOld As String = sFolder
            sFolder = sName.Trim
            If PaintTV2(1) > 0 Then
                Me.tPath.Text = sFolder
                ShowFiles()
                Me.nSub = 1
            Else
                sFolder = sOld
            End If
        End If
    End Sub


    ''' <summary>
    ''' Loads the history from FRQ.tbl on first use. A file that cannot be read is overwritten with
    ''' the empty table. Returns the row count, which is 0 when the file is missing or unreadable.
    ''' </summary>
    Private Function GetFRQ() As Integer
        Dim sFile As String = "", i As Integer = 0
        If dtList Is Nothing Then
            dtList = ModThis.MakeMyTable("FRQ", 1, "CNAME", "@", False, True, ",")
            sFile = ModThis.sUserPath & "\FRQ.tbl"
            If My.Computer.FileSystem.FileExists(sFile) = True Then
                Try
                    dtList.ReadXml(sFile)
                    i = dtList.Rows.Count
                Catch ex As Exception
                    dtList.WriteXml(sFile, False)
                End Try
            End If
            Return i
        Else
            i = dtList.Rows.Count
            Return i
        End If
    End Function

    ''' <summary>
    ''' The path box is read-only, so a click only selects its text for copying.
    ''' </summary>
    Private Sub tPath_Click(sender As Object, e As EventArgs) Handles tPath.Click
        Me.tPath.SelectAll()
    End Sub

    Private Sub ListView1_DoubleClick(sender As Object, e As EventArgs) Handles ListView1.DoubleClick
        If ListView1.SelectedItems.Count < 1 Then Return
        OK_Button.PerformClick()
    End Sub

    ''' <summary>
    ''' nSortOrder is kept between clicks. Clicking the name column sorts ascending (1) first, then
    ''' switches between 2 and 1 each time, the SortOrder values for Descending and Ascending.
    ''' Clicking the modified column clears the sort and rebuilds the list in dvShow's order, and
    ''' does nothing when already unsorted.
    ''' </summary>
    Private Sub ListView1_ColumnClick(sender As Object, e As ColumnClickEventArgs) Handles ListView1.ColumnClick
        Static nSortOrder As Short = 0

        ' Determine what the last sort order was and change it.
        Select Case e.Column
            Case 0 ' lvwFilename
                Select Case nSortOrder
                    Case 0
                        Me.ListView1.Sorting = SortOrder.Ascending
                        nSortOrder = 1
                    Case Else
                        nSortOrder = 3 - nSortOrder
                        Me.ListView1.Sorting = nSortOrder
                End Select
            Case 1 ' lvwModified
                If nSortOrder = 0 Then Return
                nSortOrder = 0
                Me.ListView1.Sorting = SortOrder.None
                SetListViewFromDataview()
        End Select
    End Sub


    ''' <summary>
    ''' Refills ListView1 in dvShow's order with name, modified time ("yyyy-MM-dd HH:mm") and size.
    ''' Job 0 rows all use image 2. For other jobs the extension picks the image: 9 for xml or inv,
    ''' 11 for ofd, 12 for zip; other files get none.
    ''' </summary>
    Private Sub SetListViewFromDataview()
        Dim i As Integer, iCnt As Integer = Me.dvShow.Count
        Dim oRecord As DataRowView
        Dim sModified As String, sName As String, iB As Integer
        With Me.ListView1
            .BeginUpdate()
            .Items.Clear()
            For i = 0 To iCnt - 1
                oRecord = Me.dvShow(i)
                sModified = Format(CDate(oRecord.Item(2)), "yyyy-MM-dd HH:mm")
                sName = oRecord.Item(1)
                Dim item As ListViewItem = .Items.Add(sName)
                item.SubItems.Add(sModified)
                item.SubItems.Add(oRecord.Item(3))
                If iJob = 0 Then
                    item.ImageIndex = 2
                Else
                    iB = sName.LastIndexOf(".")
                    ' A name with no dot gets an empty extension and no image.
                    If iB < 0 Then iB = sName.Length
                    Dim sExt As String = sName.Substring(iB).ToLower
                    If sExt.EndsWith("xml") Then
                        item.ImageIndex = 9
                    ElseIf sExt.Contains("inv") Then
                        item.ImageIndex = 9
                    ElseIf sExt.EndsWith("ofd") Then
                        item.ImageIndex = 11
                    ElseIf sExt.EndsWith("zip") Then
                        item.ImageIndex = 12
                    End If
                End If
            Next i
            .EndUpdate()
        End With


    End Sub

    ''' <summary>
    ''' Any key pressed with Ctrl in the path box checks the clipboard. The result is not used, so a
    ''' copied file sets sFolder and sChosen but does not close or relist.
    ''' </summary>
    Private Sub tPath_KeyDown(sender As Object, e As KeyEventArgs) Handles tPath.KeyDown
        If e.Control Then CheckClipboard()
    End Sub

    ''' <summary>
    ''' Records sFolder as the most recent history entry and saves the table to FRQ.tbl. With QIDs
    ''' 1, 2 and 3, an existing entry at QID 1 gets 4, and a new folder is added with 4. A folder
    ''' already at the highest QID leaves the file unwritten.
    ''' </summary>
    Private Sub Append2FRQ()
        Dim iCount As Integer = 0

        If dtList Is Nothing Then
            iCount = GetFRQ()
            ' GetFRQ always sets dtList, so this return is a guard only.
            If dtList Is Nothing Then Return
        Else
            iCount = dtList.Rows.Count

        End If
        Dim iLen As Integer, iMax As Integer, shFlag As Short, i As Integer
        ' A trailing backslash is removed so "C:\Inv\" and "C:\Inv" match the same entry. A drive
        ' root such as "C:\" keeps it.
        If sFolder.EndsWith("\") AndAlso sFolder.Length > 3 Then
            iLen = sFolder.Length
            sFolder = sFolder.Substring(0, iLen - 1)
        End If
        If iCount < 1 Then
            dtList.Rows.Add(New Object() {1, sFolder})
            dtList.WriteXml(ModThis.sUserPath & "\FRQ.tbl", False)
            Return
        Else
            iMax = dtList.Compute("Max(QID)", "")

            shFlag = 0
            With dtList
                For i = 0 To iCount - 1
                    If .Rows(i).Item(1) = sFolder Then
                        If .Rows(i).Item(0) = iMax Then
                            shFlag = 2
                        Else
                            shFlag = 1
                            .Rows(i).Item(0) = iMax + 1
                        End If
                        Exit For
                    End If
                Next i
            End With
            If shFlag < 1 Then
                dtList.Rows.Add(New Object() {iMax + 1, sFolder})
            End If

            If shFlag < 2 Then dtList.WriteXml(ModThis.sUserPath & "\FRQ.tbl", False)
        End If


    End Sub

End Class
