''' <summary>
''' A modal dialog that lets the user pick one row from a table the caller supplies and returns a
''' relative file path built from that row. The caller sets Q_Table4List and Q_Title before showing
''' the form. Load binds the table's default view to the grid and formats its columns by position.
''' OK, or a double-click on a data row, builds the path from the current row's KPRQ year, InvNo and
''' VCODE cells and closes with DialogResult.OK. The caller then reads Q_ChosenFile.
''' </summary>
Public Class DlgList

    Private iSetGrid As Int16 = 0
    Private dtList As DataTable
    Private dvShow As DataView
    ''' <summary>
    ''' Keeps its initial value unless OK finds a current row, so callers should check DialogResult
    ''' before using Q_ChosenFile.
    ''' </summary>
    Private sChosen As String = ""

    Public WriteOnly Property Q_Table4List() As DataTable
        Set(value As DataTable)
            ' Must be set before the form loads, because Load reads dtList.DefaultView straight
            ' away.
            dtList = value
        End Set

    End Property

    Public ReadOnly Property Q_ChosenFile() As String
        Get
            Return sChosen
        End Get
    End Property

    Public WriteOnly Property Q_Title() As String
        Set(value As String)
            Me.Text = value
        End Set
    End Property

    Private Sub OK_Button_Click(sender As Object, e As EventArgs) Handles OK_Button.Click
        Dim rowThis As DataGridViewRow
        
        ' With an empty table there is no current row, so OK does nothing and the dialog stays
        ' open.
        If DataGridView1.CurrentRow Is Nothing Then
            Exit Sub
        End If

        rowThis = DataGridView1.CurrentRow

        ' The bound table must contain columns named KPRQ, InvNo and VCODE, and these cells must
        ' hold values that CDate and CStr can convert.
        Dim dtKPRQ As Date = CDate(rowThis.Cells("KPRQ").Value)
        Dim sInvNo As String = CStr(rowThis.Cells("InvNo").Value)
        Dim sVcode As String = CStr(rowThis.Cells("VCODE").Value)
        ' For example, KPRQ in year 2020, InvNo 12345 and VCODE xml give 2020\dz_12345.xml.
        sChosen = dtKPRQ.Year.ToString & "\dz_" & sInvNo & "." & sVcode

        Me.DialogResult = Windows.Forms.DialogResult.OK
        Me.Close()

    End Sub

    Private Sub Cancel_Button_Click(sender As Object, e As EventArgs) Handles Cancel_Button.Click
        ' When the user clicks Cancel, the form closes. First, set the DialogResult property
        ' of the form. It is also good design practice to set the form's CancelButton property 
        ' to the Cancel button.
        Me.DialogResult = Windows.Forms.DialogResult.Cancel
        Me.Close()
    End Sub

    Private Sub DlgList_Load(sender As Object, e As EventArgs) Handles MyBase.Load
        ' DefaultView is the table's own shared view, so the grid follows any later changes to
        ' rows in dtList.
        dvShow = dtList.DefaultView
        SetGridView()
    End Sub

    Private Sub SetGridView()

        '以下为表格的格式设置
        With DataGridView1
            .RowHeadersVisible = False     '删除最左边的闲杂列
            ' Several rows can be selected, but OK uses only CurrentRow.
            .MultiSelect = True
            .ClipboardCopyMode = DataGridViewClipboardCopyMode.EnableAlwaysIncludeHeaderText
            .SelectionMode = DataGridViewSelectionMode.FullRowSelect
            .ReadOnly = True                  '禁用修改功能
            .AutoSizeColumnsMode = DataGridViewAutoSizeColumnsMode.None
            .AllowUserToResizeRows = False   '禁用调整行
            .AllowUserToAddRows = False
            .AllowUserToResizeColumns = True   '允许调整栏
            ' The grid generates its columns from this binding, so the index-based formatting
            ' below has to come after it.
            .DataSource = dvShow
            .AllowUserToDeleteRows = False '禁用手工删除行，所有删除行的操作都需要在代码中完成
            Dim cellS As DataGridViewCellStyle = New DataGridViewCellStyle
            cellS.ForeColor = Color.Black
            cellS.Alignment = DataGridViewContentAlignment.MiddleRight
            ' A value of 1234.5 is shown as 1,234.50.
            cellS.Format = "#,##0.00"
            Dim cellC As DataGridViewCellStyle = New DataGridViewCellStyle
            cellC.ForeColor = Color.Black
            cellC.Alignment = DataGridViewContentAlignment.MiddleCenter
            cellC.Format = "yyyy-MM-dd"
            ' Columns are addressed by position, so the table needs at least 15 columns in this
            ' fixed order, or these lines throw.
            With DataGridView1
                .Columns(0).Visible = False
                .Columns(1).Visible = False
                .Columns(2).HeaderText = "发票号码"
                .Columns(2).Width = 130
                .Columns(3).HeaderText = "开票日期"
                .Columns(3).Width = 80
                .Columns(3).DefaultCellStyle = cellC
                .Columns(4).Visible = False
                .Columns(5).HeaderText = "购方名称"
                .Columns(5).Width = 120
                .Columns(6).HeaderText = "商品类别"
                .Columns(6).Width = 120
                .Columns(7).DefaultCellStyle = cellS
                .Columns(7).HeaderText = "不含税金额"
                .Columns(7).Width = 90
                .Columns(8).HeaderText = "税额"
                .Columns(8).Width = 90
                .Columns(8).DefaultCellStyle = cellS
                .Columns(9).HeaderText = "价税合计"
                .Columns(9).Width = 100
                .Columns(9).DefaultCellStyle = cellS
                .Columns(10).HeaderText = "销售方名称"
                .Columns(10).Width = 120
                .Columns(11).HeaderText = "销售方税号"
                .Columns(11).Width = 120
                .Columns(12).Visible = False
                .Columns(13).Visible = False
                .Columns(14).HeaderText = "归档时间"
                .Columns(14).Width = 100
            End With


        End With
        iSetGrid = 1

    End Sub

    Private Sub DataGridView1_CellDoubleClick(sender As Object, e As DataGridViewCellEventArgs) Handles DataGridView1.CellDoubleClick
        ' A header double-click (row index -1), such as one to resize a column, opens nothing.
        If e.RowIndex < 0 Then Exit Sub
        ' Double-clicking a data row goes through the same path-building and close logic as
        ' pressing OK.
        OK_Button.PerformClick()
    End Sub
End Class
