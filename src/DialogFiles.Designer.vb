<Global.Microsoft.VisualBasic.CompilerServices.DesignerGenerated()> _
Partial Class DialogFiles
    Inherits System.Windows.Forms.Form

    'Form 重写 Dispose，以清理组件列表。
    <System.Diagnostics.DebuggerNonUserCode()> _
    Protected Overrides Sub Dispose(ByVal disposing As Boolean)
        Try
            If disposing AndAlso components IsNot Nothing Then
                components.Dispose()
            End If
        Finally
            MyBase.Dispose(disposing)
        End Try
    End Sub

    'Windows 窗体设计器所必需的
    Private components As System.ComponentModel.IContainer

    '注意: 以下过程是 Windows 窗体设计器所必需的
    '可以使用 Windows 窗体设计器修改它。   
    '不要使用代码编辑器修改它。
    <System.Diagnostics.DebuggerStepThrough()> _
    Private Sub InitializeComponent()
        Me.components = New System.ComponentModel.Container()
        Dim resources As System.ComponentModel.ComponentResourceManager = New System.ComponentModel.ComponentResourceManager(GetType(DialogFiles))
        Dim TreeNode1 As System.Windows.Forms.TreeNode = New System.Windows.Forms.TreeNode("桌面", 4, 4)
        Dim TreeNode2 As System.Windows.Forms.TreeNode = New System.Windows.Forms.TreeNode("文档", 5, 5)
        Dim TreeNode3 As System.Windows.Forms.TreeNode = New System.Windows.Forms.TreeNode("下载", 6, 6)
        Me.TableLayoutPanel1 = New System.Windows.Forms.TableLayoutPanel()
        Me.OK_Button = New System.Windows.Forms.Button()
        Me.Cancel_Button = New System.Windows.Forms.Button()
        Me.tPath = New System.Windows.Forms.TextBox()
        Me.Label1 = New System.Windows.Forms.Label()
        Me.LabelMsg = New System.Windows.Forms.Label()
        Me.TreeView1 = New System.Windows.Forms.TreeView()
        Me.ImageList1 = New System.Windows.Forms.ImageList(Me.components)
        Me.TreeView2 = New System.Windows.Forms.TreeView()
        Me.Button1 = New System.Windows.Forms.Button()
        Me.BtnUp = New System.Windows.Forms.Button()
        Me.BtnFav = New System.Windows.Forms.Button()
        Me.ListView1 = New System.Windows.Forms.ListView()
        Me.FileName = CType(New System.Windows.Forms.ColumnHeader(), System.Windows.Forms.ColumnHeader)
        Me.Modified = CType(New System.Windows.Forms.ColumnHeader(), System.Windows.Forms.ColumnHeader)
        Me.Size1 = CType(New System.Windows.Forms.ColumnHeader(), System.Windows.Forms.ColumnHeader)
        Me.Panel1 = New System.Windows.Forms.Panel()
        Me.LabelHint = New System.Windows.Forms.Label()
        Me.ContextMenuStrip1 = New System.Windows.Forms.ContextMenuStrip(Me.components)
        Me.TableLayoutPanel1.SuspendLayout()
        Me.Panel1.SuspendLayout()
        Me.SuspendLayout()
        '
        'TableLayoutPanel1
        '
        Me.TableLayoutPanel1.ColumnCount = 2
        Me.TableLayoutPanel1.ColumnStyles.Add(New System.Windows.Forms.ColumnStyle(System.Windows.Forms.SizeType.Percent, 50.0!))
        Me.TableLayoutPanel1.ColumnStyles.Add(New System.Windows.Forms.ColumnStyle(System.Windows.Forms.SizeType.Percent, 50.0!))
        Me.TableLayoutPanel1.Controls.Add(Me.OK_Button, 0, 0)
        Me.TableLayoutPanel1.Controls.Add(Me.Cancel_Button, 1, 0)
        Me.TableLayoutPanel1.Location = New System.Drawing.Point(283, 491)
        Me.TableLayoutPanel1.Name = "TableLayoutPanel1"
        Me.TableLayoutPanel1.RowCount = 1
        Me.TableLayoutPanel1.RowStyles.Add(New System.Windows.Forms.RowStyle(System.Windows.Forms.SizeType.Percent, 50.0!))
        Me.TableLayoutPanel1.Size = New System.Drawing.Size(169, 30)
        Me.TableLayoutPanel1.TabIndex = 0
        '
        'OK_Button
        '
        Me.OK_Button.Anchor = System.Windows.Forms.AnchorStyles.None
        Me.OK_Button.BackColor = System.Drawing.Color.CornflowerBlue
        Me.OK_Button.ForeColor = System.Drawing.Color.White
        Me.OK_Button.Location = New System.Drawing.Point(8, 3)
        Me.OK_Button.Name = "OK_Button"
        Me.OK_Button.Size = New System.Drawing.Size(67, 24)
        Me.OK_Button.TabIndex = 0
        Me.OK_Button.Text = "打开"
        Me.OK_Button.UseVisualStyleBackColor = False
        '
        'Cancel_Button
        '
        Me.Cancel_Button.Anchor = System.Windows.Forms.AnchorStyles.None
        Me.Cancel_Button.DialogResult = System.Windows.Forms.DialogResult.Cancel
        Me.Cancel_Button.Location = New System.Drawing.Point(93, 3)
        Me.Cancel_Button.Name = "Cancel_Button"
        Me.Cancel_Button.Size = New System.Drawing.Size(67, 24)
        Me.Cancel_Button.TabIndex = 1
        Me.Cancel_Button.Text = "取消"
        '
        'tPath
        '
        Me.tPath.Location = New System.Drawing.Point(62, 12)
        Me.tPath.Name = "tPath"
        Me.tPath.Size = New System.Drawing.Size(627, 21)
        Me.tPath.TabIndex = 1
        '
        'Label1
        '
        Me.Label1.AutoSize = True
        Me.Label1.Font = New System.Drawing.Font("宋体", 12.0!, System.Drawing.FontStyle.Regular, System.Drawing.GraphicsUnit.Point, CType(134, Byte))
        Me.Label1.Image = CType(resources.GetObject("Label1.Image"), System.Drawing.Image)
        Me.Label1.Location = New System.Drawing.Point(46, 14)
        Me.Label1.Name = "Label1"
        Me.Label1.Size = New System.Drawing.Size(16, 16)
        Me.Label1.TabIndex = 2
        Me.Label1.Text = " "
        '
        'LabelMsg
        '
        Me.LabelMsg.Anchor = CType((System.Windows.Forms.AnchorStyles.Bottom Or System.Windows.Forms.AnchorStyles.Left), System.Windows.Forms.AnchorStyles)
        Me.LabelMsg.AutoSize = True
        Me.LabelMsg.Cursor = System.Windows.Forms.Cursors.Default
        Me.LabelMsg.Font = New System.Drawing.Font("Microsoft Sans Serif", 9.0!, System.Drawing.FontStyle.Regular, System.Drawing.GraphicsUnit.Point, CType(0, Byte))
        Me.LabelMsg.ForeColor = System.Drawing.Color.RoyalBlue
        Me.LabelMsg.ImageAlign = System.Drawing.ContentAlignment.TopLeft
        Me.LabelMsg.Location = New System.Drawing.Point(6, 488)
        Me.LabelMsg.Name = "LabelMsg"
        Me.LabelMsg.Size = New System.Drawing.Size(58, 15)
        Me.LabelMsg.TabIndex = 212
        Me.LabelMsg.Text = "message"
        Me.LabelMsg.Visible = False
        '
        'TreeView1
        '
        Me.TreeView1.ImageIndex = 0
        Me.TreeView1.ImageList = Me.ImageList1
        Me.TreeView1.ItemHeight = 22
        Me.TreeView1.Location = New System.Drawing.Point(11, 46)
        Me.TreeView1.Margin = New System.Windows.Forms.Padding(3, 10, 3, 3)
        Me.TreeView1.Name = "TreeView1"
        TreeNode1.ImageIndex = 4
        TreeNode1.Name = "Desktop"
        TreeNode1.SelectedImageIndex = 4
        TreeNode1.Text = "桌面"
        TreeNode2.ImageIndex = 5
        TreeNode2.Name = "Doc"
        TreeNode2.SelectedImageIndex = 5
        TreeNode2.Text = "文档"
        TreeNode3.ImageIndex = 6
        TreeNode3.Name = "Down"
        TreeNode3.SelectedImageIndex = 6
        TreeNode3.Text = "下载"
        Me.TreeView1.Nodes.AddRange(New System.Windows.Forms.TreeNode() {TreeNode1, TreeNode2, TreeNode3})
        Me.TreeView1.SelectedImageIndex = 0
        Me.TreeView1.Size = New System.Drawing.Size(195, 119)
        Me.TreeView1.TabIndex = 213
        '
        'ImageList1
        '
        Me.ImageList1.ImageStream = CType(resources.GetObject("ImageList1.ImageStream"), System.Windows.Forms.ImageListStreamer)
        Me.ImageList1.TransparentColor = System.Drawing.Color.Transparent
        Me.ImageList1.Images.SetKeyName(0, "folder.png")
        Me.ImageList1.Images.SetKeyName(1, "xls.png")
        Me.ImageList1.Images.SetKeyName(2, "txt.png")
        Me.ImageList1.Images.SetKeyName(3, "Drive.png")
        Me.ImageList1.Images.SetKeyName(4, "Desktop.png")
        Me.ImageList1.Images.SetKeyName(5, "Documents.png")
        Me.ImageList1.Images.SetKeyName(6, "download.png")
        Me.ImageList1.Images.SetKeyName(7, "network.png")
        Me.ImageList1.Images.SetKeyName(8, "Removable.png")
        Me.ImageList1.Images.SetKeyName(9, "XML16.png")
        Me.ImageList1.Images.SetKeyName(10, "pdf.png")
        Me.ImageList1.Images.SetKeyName(11, "ofd.png")
        Me.ImageList1.Images.SetKeyName(12, "zip16.png")
        '
        'TreeView2
        '
        Me.TreeView2.ImageIndex = 0
        Me.TreeView2.ImageList = Me.ImageList1
        Me.TreeView2.ItemHeight = 20
        Me.TreeView2.Location = New System.Drawing.Point(12, 199)
        Me.TreeView2.Name = "TreeView2"
        Me.TreeView2.SelectedImageIndex = 0
        Me.TreeView2.Size = New System.Drawing.Size(195, 355)
        Me.TreeView2.TabIndex = 214
        '
        'Button1
        '
        Me.Button1.BackColor = System.Drawing.SystemColors.Control
        Me.Button1.Image = CType(resources.GetObject("Button1.Image"), System.Drawing.Image)
        Me.Button1.Location = New System.Drawing.Point(12, 12)
        Me.Button1.Name = "Button1"
        Me.Button1.Size = New System.Drawing.Size(20, 21)
        Me.Button1.TabIndex = 215
        Me.Button1.UseVisualStyleBackColor = False
        '
        'BtnUp
        '
        Me.BtnUp.BackColor = System.Drawing.SystemColors.Control
        Me.BtnUp.Image = CType(resources.GetObject("BtnUp.Image"), System.Drawing.Image)
        Me.BtnUp.Location = New System.Drawing.Point(12, 170)
        Me.BtnUp.Name = "BtnUp"
        Me.BtnUp.Size = New System.Drawing.Size(20, 21)
        Me.BtnUp.TabIndex = 216
        Me.BtnUp.UseVisualStyleBackColor = False
        '
        'BtnFav
        '
        Me.BtnFav.BackColor = System.Drawing.SystemColors.Control
        Me.BtnFav.Image = CType(resources.GetObject("BtnFav.Image"), System.Drawing.Image)
        Me.BtnFav.ImageAlign = System.Drawing.ContentAlignment.MiddleLeft
        Me.BtnFav.Location = New System.Drawing.Point(113, 170)
        Me.BtnFav.Name = "BtnFav"
        Me.BtnFav.Size = New System.Drawing.Size(92, 21)
        Me.BtnFav.TabIndex = 217
        Me.BtnFav.Text = "     最近列表"
        Me.BtnFav.TextAlign = System.Drawing.ContentAlignment.MiddleLeft
        Me.BtnFav.UseVisualStyleBackColor = False
        '
        'ListView1
        '
        Me.ListView1.Columns.AddRange(New System.Windows.Forms.ColumnHeader() {Me.FileName, Me.Modified, Me.Size1})
        Me.ListView1.HideSelection = False
        Me.ListView1.Location = New System.Drawing.Point(3, 13)
        Me.ListView1.MultiSelect = False
        Me.ListView1.Name = "ListView1"
        Me.ListView1.Size = New System.Drawing.Size(465, 442)
        Me.ListView1.SmallImageList = Me.ImageList1
        Me.ListView1.TabIndex = 218
        Me.ListView1.UseCompatibleStateImageBehavior = False
        Me.ListView1.View = System.Windows.Forms.View.Details
        '
        'FileName
        '
        Me.FileName.Text = "  File Name 名称"
        Me.FileName.Width = 230
        '
        'Modified
        '
        Me.Modified.Text = " Date 修改日期"
        Me.Modified.Width = 150
        '
        'Size1
        '
        Me.Size1.Text = " Size 大小"
        Me.Size1.TextAlign = System.Windows.Forms.HorizontalAlignment.Right
        Me.Size1.Width = 81
        '
        'Panel1
        '
        Me.Panel1.BackColor = System.Drawing.Color.White
        Me.Panel1.Controls.Add(Me.LabelHint)
        Me.Panel1.Controls.Add(Me.LabelMsg)
        Me.Panel1.Controls.Add(Me.ListView1)
        Me.Panel1.Controls.Add(Me.TableLayoutPanel1)
        Me.Panel1.Location = New System.Drawing.Point(215, 33)
        Me.Panel1.Name = "Panel1"
        Me.Panel1.Size = New System.Drawing.Size(476, 521)
        Me.Panel1.TabIndex = 219
        '
        'LabelHint
        '
        Me.LabelHint.Anchor = CType((System.Windows.Forms.AnchorStyles.Bottom Or System.Windows.Forms.AnchorStyles.Left), System.Windows.Forms.AnchorStyles)
        Me.LabelHint.AutoSize = True
        Me.LabelHint.Cursor = System.Windows.Forms.Cursors.Default
        Me.LabelHint.Font = New System.Drawing.Font("Microsoft Sans Serif", 9.0!, System.Drawing.FontStyle.Regular, System.Drawing.GraphicsUnit.Point, CType(0, Byte))
        Me.LabelHint.ForeColor = System.Drawing.Color.DeepPink
        Me.LabelHint.ImageAlign = System.Drawing.ContentAlignment.TopLeft
        Me.LabelHint.Location = New System.Drawing.Point(5, 463)
        Me.LabelHint.Name = "LabelHint"
        Me.LabelHint.Size = New System.Drawing.Size(60, 15)
        Me.LabelHint.TabIndex = 220
        Me.LabelHint.Text = "EasyADM"
        '
        'ContextMenuStrip1
        '
        Me.ContextMenuStrip1.Name = "ContextMenuStrip1"
        Me.ContextMenuStrip1.Size = New System.Drawing.Size(61, 4)
        '
        'DialogFiles
        '
        Me.AcceptButton = Me.OK_Button
        Me.AutoScaleDimensions = New System.Drawing.SizeF(6.0!, 12.0!)
        Me.AutoScaleMode = System.Windows.Forms.AutoScaleMode.Font
        Me.CancelButton = Me.Cancel_Button
        Me.ClientSize = New System.Drawing.Size(697, 562)
        Me.Controls.Add(Me.Panel1)
        Me.Controls.Add(Me.BtnFav)
        Me.Controls.Add(Me.BtnUp)
        Me.Controls.Add(Me.Button1)
        Me.Controls.Add(Me.Label1)
        Me.Controls.Add(Me.tPath)
        Me.Controls.Add(Me.TreeView2)
        Me.Controls.Add(Me.TreeView1)
        Me.FormBorderStyle = System.Windows.Forms.FormBorderStyle.FixedDialog
        Me.Icon = CType(resources.GetObject("$this.Icon"), System.Drawing.Icon)
        Me.KeyPreview = True
        Me.MaximizeBox = False
        Me.MinimizeBox = False
        Me.Name = "DialogFiles"
        Me.ShowInTaskbar = False
        Me.StartPosition = System.Windows.Forms.FormStartPosition.CenterScreen
        Me.Text = "Show Files"
        Me.TableLayoutPanel1.ResumeLayout(False)
        Me.Panel1.ResumeLayout(False)
        Me.Panel1.PerformLayout()
        Me.ResumeLayout(False)
        Me.PerformLayout()

    End Sub
    Friend WithEvents TableLayoutPanel1 As System.Windows.Forms.TableLayoutPanel
    Friend WithEvents OK_Button As System.Windows.Forms.Button
    Friend WithEvents Cancel_Button As System.Windows.Forms.Button
    Friend WithEvents tPath As TextBox
    Friend WithEvents Label1 As Label
    Friend WithEvents LabelMsg As Label
    Friend WithEvents TreeView1 As TreeView
    Friend WithEvents ImageList1 As ImageList
    Friend WithEvents TreeView2 As TreeView
    Friend WithEvents Button1 As Button
    Friend WithEvents BtnUp As Button
    Friend WithEvents BtnFav As Button
    Friend WithEvents ListView1 As ListView
    Friend WithEvents FileName As ColumnHeader
    Friend WithEvents Modified As ColumnHeader
    Friend WithEvents Size1 As ColumnHeader
    Friend WithEvents Panel1 As Panel
    Friend WithEvents ContextMenuStrip1 As ContextMenuStrip
    Friend WithEvents LabelHint As Label
End Class
