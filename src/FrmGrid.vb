''' <summary>
''' Shows a DataTable in a grid dialog for picking rows, ticking check boxes, reviewing error rows,
''' or checking cells against lists of allowed values. The caller sets the write-only properties
''' first, and then the form is shown. Load turns those settings into grid configuration: a type
''' code per column, tab-separated titles, number and date formats, the check box column, and hidden
''' QED and QID columns. The first activation paints negative amounts and runs CheckValid once.
''' While the form is open, typing starts an incremental search in tFind, and selection changes keep
''' CheckNext5 and the LabelAmt totals current. OK re-validates, sets DialogResult and, in job types
''' above 10, packs the current row into Q_Number. The iLoaded counter gates the event handlers: 0
''' during Load, 1 after Load, and 2 after the first activation.
''' </summary>
Public Class FrmGrid


    ''' <summary>
    ''' Job mode. Values above 10 give a narrow picker that confirms on double-click. Mode 2 shows
    ''' LabelTitle. Mode 16 changes the layout of the Q_Number result.
    ''' </summary>
    Dim iJobType As Short = 0
    Dim blnSelAll As Boolean = False
    Dim iSetVal4Check As Integer = 0
    Dim blnGetSel As Boolean = False
    Dim iCol4Sel As Integer
    Dim sChar4Split As String = ""
    Dim sItems As String = ""
    Dim blnCheckBoxes As Boolean = False
    ''' <summary>
    ''' Index of the last column of dtList, not a column count. When check boxes are on, it is also
    ''' the check box column.
    ''' </summary>
    Dim nCol As Integer
    Dim blnWithID As Boolean = False
    ''' <summary>
    ''' Check box column index, or -1 when there is none. Handlers test this value before reading
    ''' ticks.
    ''' </summary>
    Dim iColCheckBox As Integer
    Dim dtList As DataTable
    Dim sTableTitles As String
    ''' <summary>
    ''' Type code per column: 0 text and any unlisted type, 1 integer, 2 Double or Decimal, 3 date,
    ''' 5 Boolean. The codes drive formatting, search, cell sums and red painting.
    ''' </summary>
    Dim iDataType() As Integer
    Dim blnShowQID As Boolean = False
    Dim blnMulti As Boolean = False

    Dim blnDel As Boolean = False
    ''' <summary>
    ''' Last search key, trimmed and lowercased. The next key is compared with it to decide whether
    ''' the search can continue from iRowC.
    ''' </summary>
    Dim sPrev As String
    ''' <summary>
    ''' Row of the last search match. The next search starts from this row.
    ''' </summary>
    Dim iRowC As Integer
    ''' <summary>
    ''' First data column: 1 when column 0 is QID, otherwise 0. Search and the initial cursor start
    ''' here.
    ''' </summary>
    Dim iColB As Integer

    ''' <summary>
    ''' Wheat background for ticked rows. instanceRegularStyle holds the grid's default background
    ''' to undo it. Both are filled in Load and shared with CellValueChanged and CheckValid.
    ''' </summary>
    Dim instanceKeyStyle As New DataGridViewCellStyle
    Dim instanceRegularStyle As New DataGridViewCellStyle
    ''' <summary>
    ''' 0 while Load runs, 1 once Load is done, 2 after the first activation. Handlers act only from
    ''' 1, so events raised during setup are ignored.
    ''' </summary>
    Dim iLoaded As Integer
    Dim bln4Edit As Boolean = False

    ''' <summary>
    ''' Name of the column to total. Load replaces it with "Any" when blnSumAny is set, and
    ''' SelectionChanged then sums any selected numeric cells.
    ''' </summary>
    Dim sColSum As String = ""
    Dim blnSumAny As Boolean = False
    Dim sKeyFld As String = ""
    Dim sTable As String = ""
    ''' <summary>
    ''' Allowed-value table for CheckValid. Each row is filtered by its Type column, and the allowed
    ''' value is read from its second column.
    ''' </summary>
    Dim dtLimit As DataTable
    ''' <summary>
    ''' Invalid-cell count from the last CheckValid. OK checks again only while this is above zero.
    ''' </summary>
    Dim iErr As Integer = 0

    Dim sReadOnlyFlds As String = ""

    Dim blnCloseOnly As Boolean = False

    Dim sFormName As String
    ''' <summary>
    ''' True leaves column widths un-autosized. Q_FormName sets it, and so does a table of fewer
    ''' than seven columns.
    ''' </summary>
    Dim blnManual As Boolean = False

    ''' <summary>
    ''' Rows whose sCatFld value equals iCatVal get a Cornsilk background. An iCatVal of 0 turns
    ''' this off.
    ''' </summary>
    Dim sCatFld As String = ""
    Dim iCatVal As Integer = 0

    Dim iShowErrType As Short = 0
    Dim blnShowErr As Boolean = False


    Dim iCloseOnly As Short = 0
    Dim iShowNumber As Integer = 0
    Dim sNumber As String = ""

    ''' <summary>
    ''' Whole-table total of sColSum, computed once in Load. It is shown again whenever fewer than
    ''' two items are selected.
    ''' </summary>
    Dim dblAmtSum As Double = 0

    Public WriteOnly Property Q_JobMode() As Integer
        Set(ByVal value As Integer)
            iJobType = value
        End Set
    End Property
    ''' <summary>
    ''' Switching check boxes on also forces multi-select, but switching them off leaves blnMulti
    ''' unchanged. A later Q_AllowMultiSelect can still override it.
    ''' </summary>
    Public WriteOnly Property Q_WithCheckBoxes() As Boolean
        Set(ByVal value As Boolean)
            blnCheckBoxes = value
            If value Then
                blnMulti = True
            End If
        End Set
    End Property
    Public WriteOnly Property Q_AllowMultiSelect() As Boolean
        Set(ByVal value As Boolean)
            blnMulti = value
        End Set
    End Property
    Public WriteOnly Property AllowDeletion() As Boolean
        Set(ByVal value As Boolean)
            blnDel = value
        End Set
    End Property
    Public WriteOnly Property AllowEdit() As Boolean
        Set(ByVal value As Boolean)
            bln4Edit = value
        End Set
    End Property
    ''' <summary>
    ''' Only switches on. Passing False leaves an earlier True in place.
    ''' </summary>
    Public WriteOnly Property Q_ShowNumber() As Boolean
        Set(ByVal value As Boolean)
            If value Then
                iShowNumber = 1
            End If
        End Set
    End Property
    ''' <summary>
    ''' Result read by the caller after OK in job types above 10. The layout is "first cell|third
    ''' cell", or "first cell,QED|CNAME" in mode 16. It is empty when building the string failed.
    ''' </summary>
    Public Property Q_Number() As String
        Get
            Return sNumber
        End Get
        Set(ByVal Value As String)
            sNumber = Value
        End Set
    End Property

    Public WriteOnly Property Q_ReadOnlyFlds() As String
        Set(ByVal sFlds As String)
            sReadOnlyFlds = sFlds
        End Set
    End Property
    Public WriteOnly Property TableName() As String
        Set(ByVal Value As String)
            sTable = Value
        End Set
    End Property
    Public WriteOnly Property Q_KeyField() As String
        Set(ByVal Value As String)
            sKeyFld = Value
        End Set
    End Property

    Public WriteOnly Property Q_HilightFld() As String
        Set(ByVal sFld As String)
            sCatFld = sFld
        End Set
    End Property
    Public WriteOnly Property Q_HilightFldVal() As Integer
        Set(ByVal iFldVal As Integer)
            iCatVal = iFldVal
        End Set
    End Property
    Public WriteOnly Property Q_Column2SumUp() As String
        Set(ByVal sCol As String)
            sColSum = sCol
        End Set
    End Property
    Public WriteOnly Property Q_SumSelected() As Boolean
        Set(ByVal blnVal As Boolean)
            blnSumAny = blnVal
        End Set
    End Property
    ''' <summary>
    ''' Writes LabelAmt at once: red below zero, blue otherwise. Load overwrites the text when a sum
    ''' column is set, and so do selection changes.
    ''' </summary>
    Public WriteOnly Property Q_TableSum() As Double
        Set(ByVal Amt As Double)
            With LabelAmt
                If Amt < 0 Then
                    .ForeColor = Color.Red
                Else
                    .ForeColor = Color.RoyalBlue
                End If
                .Text = "Total " & FormatNumber(Amt, 2)
                .Visible = True
            End With
        End Set
    End Property
    Public WriteOnly Property Q_ShowErr() As Boolean
        Set(ByVal blnErr As Boolean)
            blnShowErr = blnErr
        End Set
    End Property
    ''' <summary>
    ''' Type 1 sets iCloseOnly to 2, and type 2 relabels both buttons. Any positive type turns on
    ''' error display, and Load then filters the view to ErrType&gt;0. That requires ErrType and
    ''' ErrDesc columns in the table.
    ''' </summary>
    Public WriteOnly Property Q_ShowErrType() As Short
        Set(ByVal iErrType As Short)
            iShowErrType = iErrType
            If iShowErrType = 1 Then
                iCloseOnly = 2
            ElseIf iErrType = 2 Then
                OK_Button.Text = "忽 略"
                Cancel_Button.Text = "中 止"
            End If
            If iShowErrType > 0 Then
                blnShowErr = True
            End If
        End Set
    End Property
    Public WriteOnly Property Q_CloseButtonOnly() As Boolean
        Set(ByVal blnVal As Boolean)
            blnCloseOnly = blnVal
        End Set
    End Property
    Public WriteOnly Property Table4List() As DataTable
        Set(ByVal sl As DataTable)
            dtList = sl
        End Set
    End Property
    Public WriteOnly Property TableTitle() As String
        Set(ByVal Value As String)
            sTableTitles = Value
        End Set
    End Property

    Public WriteOnly Property Q_ComboList() As DataTable
        Set(ByVal Value As DataTable)
            dtLimit = Value
        End Set
    End Property
    Public WriteOnly Property OK_Text() As String
        Set(ByVal Value As String)
            OK_Button.Text = Value
        End Set
    End Property
    Public WriteOnly Property Cancel_Text() As String
        Set(ByVal Value As String)
            Cancel_Button.Text = Value
        End Set
    End Property
    Public WriteOnly Property Q_FormText() As String
        Set(ByVal Value As String)
            Text = Value
        End Set
    End Property
    ''' <summary>
    ''' Also forces manual column sizing. The value "Invoice" makes Load apply SetLayout4InvLines.
    ''' </summary>
    Public WriteOnly Property Q_FormName() As String
        Set(ByVal Value As String)
            sFormName = Value
            blnManual = True
        End Set
    End Property
    Public WriteOnly Property Q_ShowQID() As Boolean
        Set(ByVal Value As Boolean)
            blnShowQID = Value
        End Set
    End Property
    ''' <summary>
    ''' Load reads this to preset CheckAll and CheckNext5 when check boxes are on.
    ''' </summary>
    Public WriteOnly Property Q_SelectAll() As Boolean
        Set(ByVal Value As Boolean)
            blnSelAll = Value
            iSetVal4Check = 1
        End Set
    End Property
    Private Sub SetSizeOfControls()
    End Sub
    Private Sub SetSameSize()
    End Sub
    ''' <summary>
    ''' Resets any auto-size mode to None whenever binding completes. Columns then keep fixed widths
    ''' that the user and the layout code can change.
    ''' </summary>
    Private Sub DataGridView1_DataBindingComplete(sender As Object, e As DataGridViewBindingCompleteEventArgs) Handles DataGridView1.DataBindingComplete
        With DataGridView1
            If .AutoSizeColumnsMode > DataGridViewAutoSizeColumnsMode.None Then
                .AutoSizeColumnsMode = DataGridViewAutoSizeColumnsMode.None
            End If
        End With
    End Sub

    Private Sub FrmGrid_Load(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles MyBase.Load

        Dim iQEDCol As Integer
        Dim c As Integer
        Dim j As Integer
        Dim sa() As String
        Dim s As String
        Dim blnTitles As Boolean
        Dim iv As Short
        iLoaded = 0

        ' With no rows, the form shows a message and closes with Cancel before any grid setup, so
        ' the caller simply sees a cancelled dialog.
        If dtList.Rows.Count < 1 Then
            MsgBox("没有可选项存在 ", MsgBoxStyle.Information)
            DialogResult = Windows.Forms.DialogResult.Cancel
            Me.Close()
            Exit Sub
        End If

        If iJobType > 10 Then
            ' Modes above 10 get a 500-pixel-wide form shifted 400 pixels right of its current
            ' left edge.
            c = Left
            Me.Width = 500
            Left = c + 400
        End If

        If iJobType = 2 Then
            LabelTitle.Visible = True
        Else
            LabelTitle.Visible = False
        End If

        iColCheckBox = -1
        nCol = dtList.Columns.Count - 1
        iQEDCol = 0

        ' nCol is the last index, so this gives exactly one slot per column.
        ReDim iDataType(nCol)

        With dtList
            For c = 0 To nCol
                s = .Columns(c).DataType.ToString
                Select Case s
                    ' Any type not listed, such as Int64 or Single, falls to code 0. It is then
                    ' searched as text, but it is never formatted, painted or summed.
                    Case "System.String" : iDataType(c) = 0
                    Case "System.Int32" : iDataType(c) = 1
                    Case "System.Int16" : iDataType(c) = 1
                    Case "System.Double" : iDataType(c) = 2
                    Case "System.Decimal" : iDataType(c) = 2
                    Case "System.DateTime" : iDataType(c) = 3
                    Case "System.Boolean" : iDataType(c) = 5
                    Case Else : iDataType(c) = 0
                End Select
                ' Only the first QED column past index 0 is kept. A QED column at index 0 leaves
                ' iQEDCol at 0 and is not hidden.
                If iQEDCol < 1 Then
                    If .Columns(c).ColumnName.Equals("QED") Then iQEDCol = c
                End If
            Next
        End With

        If String.IsNullOrEmpty(sTableTitles) Then
            blnTitles = False
        Else
            ' Titles are tab-separated, one per column in order, and j is the last title index.
            ' For example, "Name", an empty entry, and "Amount" hide column 1 and every column
            ' from 3 on.
            sa = sTableTitles.Split(vbTab)
            j = UBound(sa)
            blnTitles = True
        End If
        iv = 0

        If blnSumAny Then sColSum = "Any"


        With DataGridView1
            .RowHeadersVisible = False
            ' Summing arbitrary cells needs cell selection. Every other mode selects whole rows.
            If blnSumAny Then
                .SelectionMode = DataGridViewSelectionMode.CellSelect
            Else
                .SelectionMode = DataGridViewSelectionMode.FullRowSelect
            End If

            .AllowUserToOrderColumns = False
            If dtList.Columns.Count < 7 Then blnManual = True
            If blnManual Then
                .AutoSizeColumnsMode = DataGridViewAutoSizeColumnsMode.None
            Else
                .AutoSizeColumnsMode = DataGridViewAutoSizeColumnsMode.DisplayedCells
            End If


            .AllowUserToResizeColumns = True
            .MultiSelect = blnMulti
            ' Binding creates the grid columns from dtList, so the grid and table column indexes
            ' below match.
            .DataSource = dtList
            .AllowUserToDeleteRows = blnDel

            ' The check box column must be the table's last column. It is displayed first at width
            ' 40, but its grid index stays nCol. All other columns become read-only, so only ticks
            ' are editable.
            If blnCheckBoxes Then
                iColCheckBox = nCol
                .ReadOnly = False
                .Columns(nCol).DisplayIndex = 0
                .Columns(nCol).Width = 40
                For c = 0 To nCol - 1
                    .Columns(c).ReadOnly = True
                Next
            Else
                .ReadOnly = True
            End If


            If iQEDCol > 0 Then .Columns(iQEDCol).Visible = False

            ' iv is reset only when titles are given. Without titles it stays 0, and no column
            ' gets number or date formatting.
            For c = 0 To UBound(iDataType)
                If blnTitles Then
                    iv = 0
                    If c > j Then
                        .Columns(c).Visible = False
                    Else
                        If String.IsNullOrEmpty(sa(c)) Then
                            .Columns(c).Visible = False
                        Else
                            .Columns(c).HeaderText = sa(c)
                            iv = 1
                        End If
                    End If

                End If
                If iv > 0 Then
                    Select Case iDataType(c)
                        Case 1 '数字
                            With .Columns(c).DefaultCellStyle()
                                .Alignment = DataGridViewContentAlignment.MiddleRight
                                .Format = "#,##0"
                            End With
                            ' An integer column named Mark stays hidden even when it has a title.
                            If .Columns(c).Name.Equals("Mark") Then .Columns(c).Visible = False

                        Case 2 '设置金额
                            With .Columns(c).DefaultCellStyle()
                                .Alignment = DataGridViewContentAlignment.MiddleRight
                                .Format = "#,##0.00"
                            End With
                        Case 3 '设置时间显示
                            .Columns(c).DefaultCellStyle.Format = "yyyy-MM-dd"
                    End Select
                End If

            Next

            ' Error mode shows only rows with a positive ErrType and puts the ErrDesc text first,
            ' in blue.
            If iShowErrType > 0 Then
                dtList.DefaultView.RowFilter = "ErrType>0"
                .Columns("ErrType").Visible = False
                Dim objStyle As New DataGridViewCellStyle With {.ForeColor = Color.RoyalBlue}
                .Columns("ErrDesc").DefaultCellStyle = objStyle
                .Columns("ErrDesc").DisplayIndex = 0
                .Columns("ErrDesc").Width = 180

            End If
            ' A first column named QID is treated as an ID. It is hidden unless Q_ShowQID was set,
            ' and search and the cursor skip it.
            blnWithID = dtList.Columns(0).ColumnName.Equals("QID")
            iColB = IIf(blnWithID, 1, 0)
            If blnWithID Then .Columns(0).Visible = blnShowQID 'hide ID


            ' Puts the cursor on the first visible data column of row 0, so keyboard search and
            ' Enter start from there.
            For c = iColB To nCol
                If .Columns(c).Visible Then .CurrentCell = .Rows(0).Cells(c) : Exit For
            Next

        End With

        ' Runs after the general setup, so its fixed widths and hidden column 0 override what came
        ' before.
        If sFormName = "Invoice" Then SetLayout4InvLines()

        If blnCloseOnly Then
            OK_Button.Visible = False
            Cancel_Button.Text = "Close"
        End If

        If blnCheckBoxes Then
            If blnSelAll Then CheckAll.Checked = blnSelAll
            CheckAll.Visible = True
            CheckNext5.Checked = blnSelAll
            CheckNext5.Visible = True
        Else
            CheckAll.Visible = False
            CheckNext5.Visible = False
        End If

        ' In error mode nothing is selected, so no row looks chosen. Otherwise the grid takes
        ' focus for the keyboard.
        If blnShowErr Then
            DataGridView1.ClearSelection()
        Else
            DataGridView1.Select()
        End If

        instanceKeyStyle.BackColor = Color.Wheat
        instanceRegularStyle.BackColor = DataGridView1.DefaultCellStyle.BackColor

        ' Fixed-column mode totals the column with DataTable.Compute. For example, amounts 10 and
        ' -4 give "Count: 2   Sum: 6.00". Any-cell mode starts with an empty label until cells are
        ' selected.
        If Not String.IsNullOrEmpty(sColSum) Then
            If blnSumAny Then
                LabelAmt.Text = ""
            Else
                dblAmtSum = dtList.Compute("Sum(" & sColSum & ")", "")
                LabelAmt.Text = "Count: " & dtList.Rows.Count.ToString & "   Sum: " & FormatNumber(dblAmtSum, 2)
            End If
            LabelAmt.Visible = True
        End If
        ' Set last, so CheckAll, CellEnter and SelectionChanged events raised during setup are
        ' ignored.
        iLoaded = 1
        ' Cleared again because setting CurrentCell and focus above can select a row.
        If blnShowErr Then DataGridView1.ClearSelection()
    End Sub

    ''' <summary>
    ''' Activated fires each time the form gains focus. Raising iLoaded to 2 makes painting and
    ''' validation run only on the first activation after Load.
    ''' </summary>
    Private Sub FrmGrid_Activated(sender As Object, e As EventArgs) Handles Me.Activated
        If iLoaded < 2 Then
            iLoaded = 2
            Paint4NegativeAmt(True)

            If dtLimit Is Nothing Then
                iErr = 0
            Else
                iErr = CheckValid()
                If iErr > 0 Then
                    Text = Text & ", Please check data input"
                End If
            End If
        End If
    End Sub

    ''' <summary>
    ''' Writes the tick straight into every DataRow, and the grid shows the change through binding.
    ''' It also mirrors the state into CheckNext5.
    ''' </summary>
    Private Sub CheckAll_CheckedChanged(sender As Object, e As EventArgs) Handles CheckAll.CheckedChanged
        Dim blnChecked As Boolean
        If iLoaded >= 1 Then
            blnChecked = CheckAll.Checked
            For Each dr As DataRow In dtList.Rows
                dr(iColCheckBox) = blnChecked
            Next
            CheckNext5.Checked = blnChecked
        End If


    End Sub

    ''' <summary>
    ''' Applies CheckNext5's state to every selected row through the grid cells, so CellValueChanged
    ''' recolors those rows. The Space key handler also calls it directly.
    ''' </summary>
    Private Sub CheckNext5_Click() Handles CheckNext5.Click
        Dim blnChecked As Boolean
        Dim i As Integer
        blnChecked = CheckNext5.Checked
        With DataGridView1.SelectedRows()
            For i = 0 To .Count - 1
                .Item(i).Cells(iColCheckBox).Value = blnChecked
            Next

        End With
    End Sub


    Private Sub tFind_Leave(sender As Object, e As EventArgs) Handles tFind.Leave
        ' Hides and empties the box when focus leaves. TextChanged then sees blank text and resets
        ' sPrev, so the next search starts over.
        tFind.Clear()
        tFind.Visible = False
    End Sub

    ''' <summary>
    ''' Mirrors the entered row's tick into CheckNext5, so a click or Space toggles from that row's
    ''' current state.
    ''' </summary>
    Private Sub DataGridView1_CellEnter(sender As Object, e As DataGridViewCellEventArgs) Handles DataGridView1.CellEnter
        Dim blnValue As Boolean

        If iLoaded >= 1 Then
            If iColCheckBox >= 0 Then
                blnValue = False
                blnValue = DataGridView1.Rows(e.RowIndex).Cells(iColCheckBox).Value
                CheckNext5.Checked = blnValue
            End If
        End If
    End Sub

    ''' <summary>
    ''' Ctrl+F opens an empty search box, and a digit or letter opens it seeded with that key.
    ''' Keys.A to Keys.Z equal uppercase character codes, so pressing K gives "K". The search
    ''' lowercases its key, so case does not matter.
    ''' </summary>
    Private Sub DataGridView1_KeyDown(sender As Object, e As KeyEventArgs) Handles DataGridView1.KeyDown

        Dim iAscii As Integer = 0
        If e.Control Then
            Select Case e.KeyCode
                Case Keys.F

                    ShowtFind()
                Case Else
            End Select
        Else

            Select Case e.KeyCode
                Case Keys.Enter
                    ' Enter confirms only in single-pick mode. In check box mode, rows are
                    ' confirmed with OK.
                    If blnGetSel Then
                        If Not blnCheckBoxes Then OK_Button.PerformClick()
                    End If

                Case Keys.Escape
                    Cancel_Button.PerformClick()


                Case Keys.D0 To Keys.D9 '数字
                    iAscii = e.KeyCode
                Case Keys.A To Keys.Z '英文字母
                    iAscii = e.KeyCode

                ' Keypad digits map to digit characters. For example, NumPad7 becomes D7, which is
                ' "7".
                Case Keys.NumPad0 To Keys.NumPad9 '小键盘的数字
                    iAscii = e.KeyCode - Keys.NumPad0 + Keys.D0

                ' Space flips the tick of the selected rows. On the check box column itself it
                ' returns early and leaves the key to the grid's own check box cell.
                Case Keys.Space
                    If iColCheckBox > 0 Then
                        With DataGridView1
                            If .CurrentCell IsNot Nothing Then
                                If .CurrentCell.ColumnIndex = iColCheckBox Then Exit Sub
                            Else
                                Exit Sub
                            End If
                        End With

                        Dim blnChecked As Boolean = CheckNext5.Checked
                        CheckNext5.Checked = Not blnChecked
                        CheckNext5_Click()
                    End If
                    iAscii = 0
                Case Else
                    iAscii = 0
            End Select


            If iAscii > 0 Then
                ShowtFind(Chr(iAscii))
            End If
        End If
    End Sub

    Private Sub ShowtFind(Optional sDefault As String = "")
        With tFind
            If Not .Visible Then
                ' Setting Text raises TextChanged, so the seed character is searched at once. The
                ' caret then sits after it, and typing continues the key.
                .Text = sDefault
                .SelectionStart = 1
                .SelectionLength = 0
                .Visible = True
                .Focus()
            End If
        End With
    End Sub

    ''' <summary>
    ''' Incremental search. When the new key contains the previous one, the search resumes at the
    ''' last match row. Otherwise it restarts at row 0. For example, "ab" matches row 5, so "abc" is
    ''' searched from row 5; deleting back to "a" restarts at row 0.
    ''' </summary>
    Private Sub tFind_TextChanged(sender As Object, e As EventArgs) Handles tFind.TextChanged
        'Locates the fist cell that contains the key
        Dim sKey As String
        Dim iRow As Integer
        Dim i As Integer
        Dim blnBlank As Boolean = False
        Dim blnFound As Boolean = False
        If String.IsNullOrEmpty(tFind.Text) Then
            blnBlank = True
        Else
            sKey = tFind.Text.Trim.ToLower
            blnBlank = String.IsNullOrEmpty(sKey)

            If sPrev = "" Then
                iRowC = 0
            Else
                If Not sKey.Contains(sPrev) Then iRowC = 0
            End If
            sPrev = sKey

        End If
        If blnBlank Then
            sPrev = "" : Exit Sub
        End If

        With dtList.DefaultView
            iRow = .Count - 1

            ' Scans column by column, so a match in an earlier text column wins over an earlier
            ' row in a later column. The view holds the rows as the grid shows them, sorted and
            ' filtered, so the grid cursor moves to the same row index in column iColB.
            For i = iColB To UBound(iDataType)
                ' Only columns typed as text are searched, so numbers and dates never match.
                If iDataType(i) = 0 Then
                    For r As Integer = iRowC To iRow
                        If .Item(r).Item(i).ToString.ToLower.Contains(sKey) Then
                            blnFound = True
                            iRowC = r
                            Exit For
                        End If
                    Next r
                    If blnFound Then Exit For
                End If
            Next i
        End With

        If blnFound Then
            With DataGridView1
                ' Moving the current cell also raises CellEnter and SelectionChanged, which update
                ' CheckNext5 and the sum label.
                .CurrentCell = .Rows(iRowC).Cells(iColB)
            End With
        End If
    End Sub

    ''' <summary>
    ''' Enter, Space and Tab confirm the search and return focus to the grid. In pick mode they also
    ''' tick the Select column of the current row. Escape just returns focus, and Leave then clears
    ''' the box.
    ''' </summary>
    Private Sub tFind_KeyDown(sender As Object, e As KeyEventArgs) Handles tFind.KeyDown
        Dim blnSelect As Boolean = False
        Select Case e.KeyCode
            Case Keys.Enter, Keys.Space, Keys.Tab
                blnSelect = True

            Case Keys.Escape
                DataGridView1.Focus()
                Exit Sub
        End Select

        If blnSelect Then
            If blnGetSel Then
                DataGridView1.CurrentRow.Cells("Select").Value = True
                tFind.Clear()
            End If
            DataGridView1.Focus()
        End If
    End Sub

    ''' <summary>
    ''' Recolors a row whenever its tick changes: Wheat when ticked, the default background when
    ''' cleared.
    ''' </summary>
    Private Sub DataGridView1_CellValueChanged(sender As Object, e As DataGridViewCellEventArgs) Handles DataGridView1.CellValueChanged
        If iLoaded >= 1 Then
            If iColCheckBox >= 0 Then
                If e.ColumnIndex = iColCheckBox Then
                    With DataGridView1.Rows(e.RowIndex)
                        If DataGridView1.Rows(e.RowIndex).Cells(iColCheckBox).Value Then
                            .DefaultCellStyle = instanceKeyStyle
                        Else
                            .DefaultCellStyle = instanceRegularStyle
                        End If
                    End With
                End If
            End If
        End If
    End Sub

    Private Sub DataGridView1_CellDoubleClick(sender As Object, e As DataGridViewCellEventArgs) Handles DataGridView1.CellDoubleClick
        ' Error mode ignores double-clicks. Modes above 10 treat one as OK. Check box mode flips
        ' the row's tick.
        If blnShowErr Then Exit Sub

        If iJobType > 10 Then
            OK_Button.PerformClick()
            Exit Sub
        End If

        If blnGetSel Then
            If Not blnCheckBoxes Then OK_Button.PerformClick() : Exit Sub
        Else
            ' A header (row index -1) has no tick to flip.
            If blnCheckBoxes AndAlso e.RowIndex >= 0 Then
                Dim blnSelect As Boolean = False
                Dim dRow As DataGridViewRow = DataGridView1.Rows(e.RowIndex)
                blnSelect = dRow.Cells(iColCheckBox).Value
                dRow.Cells(iColCheckBox).Value = Not blnSelect
            End If
        End If
    End Sub


    Private Sub FrmGrid_Resize(sender As Object, e As EventArgs) Handles MyBase.Resize

    End Sub
    ''' <summary>
    ''' SelectedRows is not in index order, so the loop finds the topmost selected row. Its Select
    ''' value is shown in CheckNext5, which requires the check box column to be named Select. The
    ''' sum label is then refreshed.
    ''' </summary>
    Private Sub DataGridView1_SelectionChanged(sender As Object, e As EventArgs) Handles DataGridView1.SelectionChanged
        Dim i As Integer, lngTopRow As Integer, lngThisRow As Integer, iCount As Integer
        Dim blnSelect As Boolean

        If iLoaded >= 1 Then
            If blnCheckBoxes Then
                blnSelect = False
                With DataGridView1.SelectedRows
                    iCount = .Count
                    If iCount < 1 Then Exit Sub
                    lngTopRow = .Item(0).Index
                    For i = 0 To iCount - 1
                        lngThisRow = .Item(i).Index
                        If lngTopRow > lngThisRow Then lngTopRow = lngThisRow
                    Next

                End With
                blnSelect = DataGridView1.Rows(lngTopRow).Cells("Select").Value
                If CheckNext5.Checked <> blnSelect Then
                    CheckNext5.Checked = blnSelect
                End If
            End If

            If Not String.IsNullOrEmpty(sColSum) Then
                If sColSum.Equals("Any") Then
                    ShowSelectedSum()
                Else
                    ShowSelectedSum(sColSum)
                End If
            End If
        End If
    End Sub

    ''' <summary>
    ''' Without a field name, the selected cells are summed, and DBNull values are skipped. With a
    ''' name, that column is summed over the selected rows.
    ''' </summary>
    Private Sub ShowSelectedSum(Optional sFldName As String = "")
        Dim iCount As Integer, iA As Integer, iCol As Integer
        Dim dblAdd As Double = 0
        If String.IsNullOrEmpty(sFldName) Then
            With DataGridView1.SelectedCells
                iCount = .Count
                For iA = 0 To iCount - 1
                    iCol = .Item(iA).ColumnIndex
                    Select Case iDataType(iCol)
                        Case 1, 2
                            If Not IsDBNull(.Item(iA).Value) Then
                                dblAdd += .Item(iA).Value
                            End If
                        Case Else
                            ' One non-numeric cell cancels the selection sum. Zeroing iCount sends
                            ' it to the fewer-than-two branch below.
                            iCount = 0
                            Exit For
                    End Select
                Next

            End With
        Else
            With DataGridView1.SelectedRows
                iCount = .Count
                If iCount >= 1 Then
                    For iA = 0 To iCount - 1
                        dblAdd += .Item(iA).Cells(sFldName).Value
                    Next
                End If
            End With
        End If
        ' Fewer than two items shows the whole-table total, or nothing when deletion is allowed or
        ' any cells are summed, which has no table total. For example, cells 10, 20.5 and -5 show
        ' "Count: 3   Sum: 25.50".
        If iCount < 2 Then
            If blnDel OrElse blnSumAny Then
                LabelAmt.Text = ""
            Else
                LabelAmt.Text = "Count: " & dtList.Rows.Count.ToString & "   Sum: " & FormatNumber(dblAmtSum, 2)
            End If

        Else
            LabelAmt.Text = "Count: " & iCount.ToString & "   Sum: " & FormatNumber(dblAdd, 2)
        End If
    End Sub

    ''' <summary>
    ''' A header click sorts the grid, so the painting is redone against the new row order using the
    ''' grid's own cell values.
    ''' </summary>
    Private Sub DataGridView1_ColumnHeaderMouseClick(sender As Object, e As DataGridViewCellMouseEventArgs) Handles DataGridView1.ColumnHeaderMouseClick
        Paint4NegativeAmt(False)
    End Sub
    ''' <summary>
    ''' Paints negative type-2 cells red with two decimals, starting at column 1. blnSame reads
    ''' values from the DataView, which is in grid order. Any cell whose comparison throws is
    ''' skipped by the empty Catch, and the loop continues.
    ''' </summary>
    Private Sub Paint4NegativeAmt(Optional blnSame As Boolean = False)
        Dim objStyle As New DataGridViewCellStyle
        objStyle.ForeColor = Color.Red
        objStyle.Format = "#,##0.00"
        Dim iRows As Integer, iRow As Integer, iCol As Integer
        Dim dv As DataView = dtList.DefaultView
        iRows = dv.Count
        With DataGridView1
            For iRow = 0 To iRows - 1
                For iCol = 1 To nCol

                    Try
                        If iDataType(iCol) = 2 Then
                            If blnSame Then
                                If dv.Item(iRow).Item(iCol) < 0 Then
                                    .Rows(iRow).Cells(iCol).Style = objStyle
                                End If
                            Else
                                If .Rows(iRow).Cells(iCol).Value < 0 Then
                                    .Rows(iRow).Cells(iCol).Style = objStyle
                                End If
                            End If
                        End If
                    Catch ex As Exception
                    End Try
                Next
            Next
        End With

        ' Second pass: rows whose sCatFld equals iCatVal get a Cornsilk background.
        If iCatVal > 0 Then
            Dim objStyle2 As New DataGridViewCellStyle With {.BackColor = Color.Cornsilk}
            With DataGridView1
                For iRow = 0 To iRows - 1
                    If dv.Item(iRow).Item(sCatFld) = iCatVal Then
                        .Rows(iRow).DefaultCellStyle = objStyle2
                    End If
                Next
            End With
        End If
    End Sub
    Private Sub ExportToolStripMenuItem_Click(sender As Object, e As EventArgs) Handles ExportToolStripMenuItem.Click
        OutputThisTable()
    End Sub
    Private Sub CopyThisTable(ByRef dt As DataTable)
        Dim j As Integer
        Dim sa() As String
        If Not String.IsNullOrEmpty(sTableTitles) Then
            sa = sTableTitles.Split(vbTab)
            j = UBound(sa)
        End If


    End Sub
    Private Sub OutputThisTable()


    End Sub

    'Validate inputs against the list of allowed values
    Private Function CheckValid(Optional TargetRow As Integer = -1) As Integer
        Dim iR As Integer
        Dim i As Integer
        Dim iRow As Integer, iLastCol As Integer, iErrCount As Integer, iCol As Integer
        Dim sColName As String, dvLimit As DataView
        Dim s As String, sa() As String
        Dim sLast As String, j As Integer
        Dim blnValid As Boolean
        Dim objStyle As DataGridViewCellStyle


        ' With no limit table or an empty one, every cell counts as valid and the result is 0.
        If dtLimit Is Nothing Then Return 0
        iR = dtLimit.Rows.Count - 1
        If iR < 0 Then Return 0

        dvLimit = dtLimit.DefaultView
        sLast = ""
        s = ""
        blnValid = False
        iErrCount = 0
        objStyle = New DataGridViewCellStyle With {.BackColor = Color.Orange,
                                                   .ForeColor = Color.Black}

        ' Rows are read from the view, in the order and filter that the grid shows them.
        With dtList.DefaultView
            ' Every table column is checked, hidden ones included. A column is validated only when
            ' dtLimit has rows whose Type equals its name.
            iLastCol = .Table.Columns.Count - 1
            j = 0
            ' With TargetRow, only that row is checked. Cells that pass are also reset to the
            ' regular style, while a full pass leaves earlier orange cells as they are.
            If TargetRow < 0 Then
                iR = .Count - 1
            Else
                j = TargetRow
                iR = TargetRow
            End If
            For iCol = 0 To iLastCol
                sColName = .Table.Columns(iCol).ColumnName
                ' This filter stays on dtLimit's shared DefaultView after the function returns.
                ' The allowed values go into sa for exact, case-sensitive matching by
                ' Array.IndexOf.
                dvLimit.RowFilter = "Type='" & sColName & "'"
                i = dvLimit.Count - 1
                If i > -1 Then
                    ReDim sa(i)
                    For iRow = 0 To i
                        sa(iRow) = dvLimit.Item(iRow).Item(1)
                    Next
                    sLast = ""
                    blnValid = False
                    ' Example: Type 'Unit' allows "kg" and "pcs". A row holding "box" turns orange
                    ' and counts 1, a blank cell passes, and a second "box" right after it reuses
                    ' the previous result.
                    For iRow = j To iR
                        s = .Item(iRow).Item(iCol).ToString
                        If String.IsNullOrEmpty(s) Then
                            blnValid = True
                        Else
                            ' sLast holds the last value looked up. A run of equal values therefore
                            ' reuses the previous result instead of searching sa again.
                            If Not s.Equals(sLast) Then
                                i = Array.IndexOf(sa, s)
                                ' blnValid is True when the value was found in the allowed list.
                                ' True keeps the cell as it is; False paints it orange and counts
                                ' it. An empty cell also sets it True, so blanks always pass.
                                blnValid = i >= 0
                                sLast = s
                            End If
                        End If

                        If blnValid Then
                            ' The view row index is the grid row index.
                            If TargetRow > -1 Then DataGridView1.Rows(iRow).Cells(iCol).Style = instanceRegularStyle
                        Else
                            DataGridView1.Rows(iRow).Cells(iCol).Style = objStyle
                            iErrCount += 1
                        End If
                    Next

                End If
            Next

        End With

        Return iErrCount
    End Function

    Private Sub OK_Button_Click(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles OK_Button.Click
        ' Modes above 10 pack the current row into sNumber and close with OK. If a cell or column
        ' is missing, the exception leaves sNumber empty, and the form still closes with OK.
        If iJobType > 10 Then
            sNumber = ""
            Try
                With DataGridView1.CurrentRow
                    If iJobType = 16 Then
                        sNumber = .Cells(0).Value.ToString & "," & .Cells("QED").Value.ToString & "|" & .Cells("CNAME").Value.ToString
                    Else
                        sNumber = .Cells(0).Value.ToString & "|" & .Cells(2).Value.ToString
                    End If
                End With
            Catch ex As Exception
            End Try
            DialogResult = Windows.Forms.DialogResult.OK
            Me.Close()
            Exit Sub
        End If


        ' Re-validation runs only after an earlier failure. This way a user who has corrected the
        ' orange cells can proceed.
        If iErr > 0 Then
            iErr = CheckValid()
            If iErr > 0 Then
                Dim sError As String = "Please check the invalid data input"

                MsgBox(sError)
                Exit Sub
            End If
        End If
        If blnCheckBoxes Then
            ' At least one row must be ticked. For example, three rows with none ticked show a
            ' message, and the form stays open.
            If CInt(dtList.Compute("Count(Select)", "Select =True")) < 1 Then
                MsgBox("您还没有做出任何选择!", MsgBoxStyle.Information)
                Exit Sub
            End If
        End If

        If Not blnGetSel Then
            ' Both branches close with OK. The first branch also runs the output routine when the
            ' OK button's text matches.
            If OK_Button.Text.Equals("导出") Then OutputThisTable()
            DialogResult = Windows.Forms.DialogResult.OK
            Me.Close()
        Else
            DialogResult = Windows.Forms.DialogResult.OK
            Me.Close()
        End If

    End Sub


    Private Sub Cancel_Button_Click(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles Cancel_Button.Click
        ' The caller sees Cancel, and sNumber keeps whatever it held before.
        DialogResult = Windows.Forms.DialogResult.Cancel
        Me.Close()
    End Sub


    ''' <summary>
    ''' Fixed widths for the invoice-line layout, which needs at least nine columns. Column 0 is
    ''' hidden whatever Q_ShowQID says.
    ''' </summary>
    Private Sub SetLayout4InvLines()
        With DataGridView1
            .Columns(0).Visible = False
            .Columns(1).Width = 240
            .Columns(2).Width = 110
            .Columns(3).Width = 45
            .Columns(4).Width = 90
            .Columns(5).Width = 90
            .Columns(6).Width = 135
            .Columns(7).Width = 45
            .Columns(8).Width = 120
        End With

    End Sub


End Class
