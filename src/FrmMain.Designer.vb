<Global.Microsoft.VisualBasic.CompilerServices.DesignerGenerated()> _
Partial Class FrmMain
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
        Me.LabelTitle = New System.Windows.Forms.Label()
        Me.LabelInvNo = New System.Windows.Forms.Label()
        Me.LabelKPRQ = New System.Windows.Forms.Label()
        Me.LabelSeller = New System.Windows.Forms.Label()
        Me.LabelBuyer = New System.Windows.Forms.Label()
        Me.LabelTotal = New System.Windows.Forms.Label()
        Me.ButtonView = New System.Windows.Forms.Button()
        Me.ButtonSign = New System.Windows.Forms.Button()
        Me.ButtonCheck = New System.Windows.Forms.Button()
        Me.ButtonClose = New System.Windows.Forms.Button()
        Me.SuspendLayout()
        '
        'LabelTitle
        '
        Me.LabelTitle.AutoSize = True
        Me.LabelTitle.BackColor = System.Drawing.Color.CornflowerBlue
        Me.LabelTitle.Font = New System.Drawing.Font("Microsoft YaHei UI", 14.25!, System.Drawing.FontStyle.Bold, System.Drawing.GraphicsUnit.Point, CType(134, Byte))
        Me.LabelTitle.ForeColor = System.Drawing.Color.White
        Me.LabelTitle.Location = New System.Drawing.Point(13, 18)
        Me.LabelTitle.Name = "LabelTitle"
        Me.LabelTitle.Size = New System.Drawing.Size(88, 26)
        Me.LabelTitle.TabIndex = 0
        Me.LabelTitle.Text = "数电发票"
        '
        'LabelInvNo
        '
        Me.LabelInvNo.AutoSize = True
        Me.LabelInvNo.Font = New System.Drawing.Font("宋体", 10.5!, System.Drawing.FontStyle.Regular, System.Drawing.GraphicsUnit.Point, CType(134, Byte))
        Me.LabelInvNo.Location = New System.Drawing.Point(20, 64)
        Me.LabelInvNo.Name = "LabelInvNo"
        Me.LabelInvNo.Size = New System.Drawing.Size(77, 14)
        Me.LabelInvNo.TabIndex = 1
        Me.LabelInvNo.Text = "发票号码："
        '
        'LabelKPRQ
        '
        Me.LabelKPRQ.AutoSize = True
        Me.LabelKPRQ.Font = New System.Drawing.Font("宋体", 10.5!, System.Drawing.FontStyle.Regular, System.Drawing.GraphicsUnit.Point, CType(134, Byte))
        Me.LabelKPRQ.Location = New System.Drawing.Point(20, 92)
        Me.LabelKPRQ.Name = "LabelKPRQ"
        Me.LabelKPRQ.Size = New System.Drawing.Size(77, 14)
        Me.LabelKPRQ.TabIndex = 2
        Me.LabelKPRQ.Text = "开票日期："
        '
        'LabelSeller
        '
        Me.LabelSeller.AutoSize = True
        Me.LabelSeller.Font = New System.Drawing.Font("宋体", 10.5!, System.Drawing.FontStyle.Regular, System.Drawing.GraphicsUnit.Point, CType(134, Byte))
        Me.LabelSeller.Location = New System.Drawing.Point(20, 120)
        Me.LabelSeller.Name = "LabelSeller"
        Me.LabelSeller.Size = New System.Drawing.Size(63, 14)
        Me.LabelSeller.TabIndex = 3
        Me.LabelSeller.Text = "销售方："
        '
        'LabelBuyer
        '
        Me.LabelBuyer.AutoSize = True
        Me.LabelBuyer.Font = New System.Drawing.Font("宋体", 10.5!, System.Drawing.FontStyle.Regular, System.Drawing.GraphicsUnit.Point, CType(134, Byte))
        Me.LabelBuyer.Location = New System.Drawing.Point(20, 148)
        Me.LabelBuyer.Name = "LabelBuyer"
        Me.LabelBuyer.Size = New System.Drawing.Size(63, 14)
        Me.LabelBuyer.TabIndex = 4
        Me.LabelBuyer.Text = "购买方："
        '
        'LabelTotal
        '
        Me.LabelTotal.AutoSize = True
        Me.LabelTotal.Font = New System.Drawing.Font("宋体", 10.5!, System.Drawing.FontStyle.Regular, System.Drawing.GraphicsUnit.Point, CType(134, Byte))
        Me.LabelTotal.Location = New System.Drawing.Point(20, 176)
        Me.LabelTotal.Name = "LabelTotal"
        Me.LabelTotal.Size = New System.Drawing.Size(77, 14)
        Me.LabelTotal.TabIndex = 5
        Me.LabelTotal.Text = "价税合计："
        '
        'ButtonView
        '
        Me.ButtonView.BackColor = System.Drawing.Color.CornflowerBlue
        Me.ButtonView.Cursor = System.Windows.Forms.Cursors.Hand
        Me.ButtonView.ForeColor = System.Drawing.Color.White
        Me.ButtonView.Location = New System.Drawing.Point(20, 215)
        Me.ButtonView.Name = "ButtonView"
        Me.ButtonView.Size = New System.Drawing.Size(85, 28)
        Me.ButtonView.TabIndex = 6
        Me.ButtonView.Text = "查看打印"
        Me.ButtonView.UseVisualStyleBackColor = False
        '
        'ButtonSign
        '
        Me.ButtonSign.Cursor = System.Windows.Forms.Cursors.Hand
        Me.ButtonSign.Location = New System.Drawing.Point(115, 215)
        Me.ButtonSign.Name = "ButtonSign"
        Me.ButtonSign.Size = New System.Drawing.Size(85, 28)
        Me.ButtonSign.TabIndex = 7
        Me.ButtonSign.Text = "数字签名"
        Me.ButtonSign.UseVisualStyleBackColor = True
        '
        'ButtonCheck
        '
        Me.ButtonCheck.Cursor = System.Windows.Forms.Cursors.Hand
        Me.ButtonCheck.Location = New System.Drawing.Point(210, 215)
        Me.ButtonCheck.Name = "ButtonCheck"
        Me.ButtonCheck.Size = New System.Drawing.Size(67, 28)
        Me.ButtonCheck.TabIndex = 8
        Me.ButtonCheck.Text = "查验"
        Me.ButtonCheck.UseVisualStyleBackColor = True
        '
        'ButtonClose
        '
        Me.ButtonClose.Cursor = System.Windows.Forms.Cursors.Hand
        Me.ButtonClose.DialogResult = System.Windows.Forms.DialogResult.Cancel
        Me.ButtonClose.Location = New System.Drawing.Point(287, 215)
        Me.ButtonClose.Name = "ButtonClose"
        Me.ButtonClose.Size = New System.Drawing.Size(67, 28)
        Me.ButtonClose.TabIndex = 9
        Me.ButtonClose.Text = "关闭"
        Me.ButtonClose.UseVisualStyleBackColor = True
        '
        'FrmMain
        '
        Me.AutoScaleDimensions = New System.Drawing.SizeF(6.0!, 12.0!)
        Me.AutoScaleMode = System.Windows.Forms.AutoScaleMode.Font
        Me.CancelButton = Me.ButtonClose
        Me.ClientSize = New System.Drawing.Size(374, 262)
        Me.Controls.Add(Me.ButtonClose)
        Me.Controls.Add(Me.ButtonCheck)
        Me.Controls.Add(Me.ButtonSign)
        Me.Controls.Add(Me.ButtonView)
        Me.Controls.Add(Me.LabelTotal)
        Me.Controls.Add(Me.LabelBuyer)
        Me.Controls.Add(Me.LabelSeller)
        Me.Controls.Add(Me.LabelKPRQ)
        Me.Controls.Add(Me.LabelInvNo)
        Me.Controls.Add(Me.LabelTitle)
        Me.MaximizeBox = False
        Me.MinimizeBox = False
        Me.Name = "FrmMain"
        Me.StartPosition = System.Windows.Forms.FormStartPosition.CenterScreen
        Me.Text = "XML/OFD 数电票阅读器"
        Me.ResumeLayout(False)
        Me.PerformLayout()

    End Sub
    Friend WithEvents LabelTitle As System.Windows.Forms.Label
    Friend WithEvents LabelInvNo As System.Windows.Forms.Label
    Friend WithEvents LabelKPRQ As System.Windows.Forms.Label
    Friend WithEvents LabelSeller As System.Windows.Forms.Label
    Friend WithEvents LabelBuyer As System.Windows.Forms.Label
    Friend WithEvents LabelTotal As System.Windows.Forms.Label
    Friend WithEvents ButtonView As System.Windows.Forms.Button
    Friend WithEvents ButtonSign As System.Windows.Forms.Button
    Friend WithEvents ButtonCheck As System.Windows.Forms.Button
    Friend WithEvents ButtonClose As System.Windows.Forms.Button

End Class
