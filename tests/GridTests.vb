Imports System.ComponentModel

''' <summary>
''' FrmGrid, the list dialog: its search, tick, check and sum rules on a table of names and
''' amounts, with the rows sorted by a column as a header click sorts them.
''' </summary>
Public Class GridTests

    Private Shared Function NewGrid() As FrmGrid
        ' Inserted in the order b, a, c, so sorting by CNAME moves b-apple from row 0 to row 1.
        ' This lets the tests show that row positions follow the grid's sort, not the table's
        ' order.
        Dim dt As DataTable = MakeMyTable("Grid", 1, "CNAME,Amt,Select", "@.5", False, True, ",")
        dt.Rows.Add(1, "b-apple", 10, False)
        dt.Rows.Add(2, "a-pear", 20, False)
        dt.Rows.Add(3, "c-plum", 30, False)
        Return New FrmGrid With {.Table4List = dt}
    End Function

    ''' <summary>Shows the grid and runs actStep on it once it is up, then closes it.</summary>
    Private Shared Sub OnGrid(ByVal frm As FrmGrid, ByVal actStep As Action(Of FrmGrid), Optional ByVal sMessage As String = Nothing)
        ' With sMessage set, the first answer leaves the grid open. The message is then expected
        ' with that exact text, and a second grid answer closes the window.
        Using ui As New UiScript
            ui.Answer("FrmGrid", Sub(f)
                                     actStep(frm)
                                     If sMessage Is Nothing Then f.Close()
                                 End Sub)
            If sMessage IsNot Nothing Then
                ui.AnswerMessage(DialogResult.OK, Sub(s) Assert.Equal(sMessage, s))
                ui.Answer("FrmGrid", Sub(f) f.Close())
            End If
            frm.ShowDialog()
            frm.Dispose()
            ui.Check()
        End Using
    End Sub

    <Fact>
    Public Sub Search_FindsTheRowAsSorted()
        OnGrid(NewGrid(), Sub(frm)
                              ' Sorted ascending, the rows read a-pear, b-apple, c-plum.
                              frm.DataGridView1.Sort(frm.DataGridView1.Columns("CNAME"), ListSortDirection.Ascending)
                              frm.tFind.Text = "apple"
                              ' Typing in the search box must move the current row to the match in
                              ' its sorted position, row 1.
                              Assert.Equal("b-apple", frm.DataGridView1.CurrentRow.Cells("CNAME").Value)
                          End Sub)
    End Sub

    <Fact>
    Public Sub Check_MarksTheDisallowedCellAsSorted()
        Dim frm As FrmGrid = NewGrid()
        Dim dtLimit As DataTable = MakeMyTable("Limit", -1, "Type,CNAME", "@@", False, False, ",")
        ' The limit table allows only a-pear and c-plum as CNAME values, so b-apple is the one
        ' invalid cell.
        dtLimit.Rows.Add("CNAME", "a-pear")
        dtLimit.Rows.Add("CNAME", "c-plum")
        frm.Q_ComboList = dtLimit
        OnGrid(frm, Sub(f)
                        f.DataGridView1.Sort(f.DataGridView1.Columns("CNAME"), ListSortDirection.Ascending)
                        ' OK runs the check. The invalid cell turns orange and the message passed
                        ' to OnGrid is raised.
                        f.OK_Button.PerformClick()
                        Dim lstOrange = f.DataGridView1.Rows.Cast(Of DataGridViewRow).Where(Function(r) r.Cells("CNAME").Style.BackColor = Drawing.Color.Orange)
                        Assert.Equal({"b-apple"}, lstOrange.Select(Function(r) CStr(r.Cells("CNAME").Value)))
                    End Sub, "Please check the invalid data input")
    End Sub

    <Fact>
    Public Sub DoubleClick_TicksARow_AndAHeaderDoesNothing()
        Dim frm As FrmGrid = NewGrid()
        frm.Q_WithCheckBoxes = True
        OnGrid(frm, Sub(f)
                        ' The arguments are column 1 and row 1, then column 1 and row -1. The -1
                        ' row is the header and must change nothing.
                        CallPrivate(f, "DataGridView1_CellDoubleClick", f.DataGridView1, New DataGridViewCellEventArgs(1, 1))
                        CallPrivate(f, "DataGridView1_CellDoubleClick", f.DataGridView1, New DataGridViewCellEventArgs(1, -1))
                        ' Only the second row, index 1, is ticked.
                        Assert.Equal({False, True, False}, f.DataGridView1.Rows.Cast(Of DataGridViewRow).Take(3).Select(Function(r) CBool(r.Cells("Select").Value)))
                    End Sub)
    End Sub

    <Fact>
    Public Sub SumSelected_AddsTheCells_AndShowsNothingForOne()
        Dim frm As FrmGrid = NewGrid()
        frm.Q_SumSelected = True
        frm.Q_AllowMultiSelect = True
        OnGrid(frm, Sub(f)
                        With f.DataGridView1
                            .CurrentCell = .Rows(0).Cells("Amt")
                            ' One selected cell shows no count or sum.
                            Assert.Equal("", f.LabelAmt.Text)
                            ' A second cell, as a Ctrl+click adds it; Mono raises no SelectionChanged for it.
                            .Rows(2).Cells("Amt").Selected = True
                            CallPrivate(f, "DataGridView1_SelectionChanged", f.DataGridView1, EventArgs.Empty)
                            ' 10 from row 0 plus 30 from row 2 gives a sum of 40, shown with two
                            ' decimals next to a count of 2.
                            Assert.Equal("Count: 2   Sum: 40.00", f.LabelAmt.Text)
                        End With
                    End Sub)
    End Sub
End Class
