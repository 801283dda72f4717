Public Class FrmBrowser
    Private iLoaded As Short = 0
    Private iJob As Short = 0   '0查XML签名1查XML发票
    '==================================================================
    Private sQR64 As String = ""    '用于查看发票的base64
    '==================================================================
    Private dtLines As DataTable
    Private dtEntry As DataTable
    ''' <summary>
    ''' Set through Q_Special and compared against 6 and 20 in CompileHTML: 6 and 20 each put a
    ''' fixed label in the header, and 20 also switches the item table to six columns with a
    ''' building-project column instead of unit, quantity and unit price.
    ''' </summary>
    Private iSpecialBiz As Short = 0
    Private sFileFrom As String = ""
    '===================================================================
    Public WriteOnly Property Q_Base64QR As String
        Set(value As String)
            sQR64 = value
        End Set
    End Property
    Public WriteOnly Property Q_FileFrom As String
        Set(value As String)
            sFileFrom = value
        End Set
    End Property
    Public WriteOnly Property Q_Job As Short
        Set(value As Short)
            iJob = value
        End Set
    End Property
    Public WriteOnly Property Q_Special As Short
        Set(value As Short)
            iSpecialBiz = value
        End Set
    End Property
    ''' <summary>
    ''' CompileHTML reads only Rows(0) of this table, taking its Buyer, VTAXID and VNAME columns.
    ''' </summary>
    Public WriteOnly Property EntryTable As DataTable
        Set(value As DataTable)
            dtEntry = value
        End Set
    End Property
    ''' <summary>
    ''' Each row is read by position: index 1 to 3 are text cells, 4 and 5 quantity and unit price,
    ''' 6 amount, 7 rate and 8 tax; index 0 is not read.
    ''' </summary>
    Public WriteOnly Property Q_Lines As DataTable
        Set(value As DataTable)
            dtLines = value
        End Set
    End Property
    Private Sub Button1_Click(sender As Object, e As EventArgs) Handles Button1.Click
        ' Button1 stays disabled in the invoice view until WebBrowser1_DocumentCompleted enables
        ' it, so this dialog never opens on a half-loaded page.
        WebBrowser1.ShowPrintDialog()
    End Sub

    Private Sub LabelSite_Click(sender As Object, e As EventArgs) Handles LabelSite.Click
        Process.Start("https://support.example")
    End Sub

    ''' <summary>
    ''' Assigning DocumentText in CompileHTML loads the page asynchronously, and this handler is
    ''' where printing becomes possible.
    ''' </summary>
    Private Sub WebBrowser1_DocumentCompleted(sender As Object, e As WebBrowserDocumentCompletedEventArgs) Handles WebBrowser1.DocumentCompleted
        Button1.Enabled = True
    End Sub

    Private Sub FrmBrowser_Load(sender As Object, e As EventArgs) Handles MyBase.Load
        ' Only LabelSite is wired to the underline handlers, which is why those handlers can cast
        ' sender straight to a Label.
        AddHandler LabelSite.MouseEnter, AddressOf Label_MouseEnter
        AddHandler LabelSite.MouseLeave, AddressOf Label_MouseLeave
        ' iJob 0 turns the form into a bare viewer: labels and buttons are hidden and Panel1 is
        ' moved to the top and stretched to the form height minus 66 pixels.
        If iJob = 0 Then    '查看数电发票的base64qr
            Label1.Visible = False
            Button1.Visible = False
            Button2.Visible = False
            Button3.Visible = False
            Panel1.Top = 0
            Panel1.Height = Me.Height - 66
            ' A value starting with "<?xml" is shown as page text; any other value is shown in the
            ' title bar and passed to Navigate as an address.
            If sQR64.StartsWith("<?xml") Then
                Text = "查看数电发票的数字签名"
                WebBrowser1.DocumentText = sQR64    '24-05-27
            Else
                Text = sQR64
                WebBrowser1.Navigate(sQR64)
            End If
        Else    '查看XML发票
            ' Printing stays off until the generated page has finished loading; the browser's
            ' shortcuts and context menu are turned off so the page is used only through this
            ' form's buttons.
            Button1.Enabled = False
            WebBrowser1.WebBrowserShortcutsEnabled = False
            WebBrowser1.IsWebBrowserContextMenuEnabled = False
            ' The same iTypeVer > 2 test also picks the single-number header layout inside
            ' CompileHTML.
            If iTypeVer > 2 Then
                Text = "查看与打印全电发票"
            End If
            ' Its return value is always 1 and is not used here.
            CompileHTML()
        End If
        WebBrowser1.AllowWebBrowserDrop = False
    End Sub

    Private Sub Button2_Click(sender As Object, e As EventArgs) Handles Button2.Click
        Me.Close()
    End Sub

    ''' <summary>
    ''' Builds the whole invoice page as one HTML string from dtEntry, dtLines, the Q_ settings and
    ''' the values sFPDM, sInvNo, sKPRQ, sTaxID, sAmt, sTotTax, sTotal, sCapital, sNote and sKPR,
    ''' then hands it to WebBrowser1; an empty dtEntry throws at Rows(0) before anything is shown.
    ''' </summary>
    Private Function CompileHTML() As Short
        Dim rst As DataRow = dtEntry.Rows(0)
        Dim sBuyerName As String = CStr(rst("Buyer"))
        Dim sSellerName As String
        Dim sSellerID As String = CStr(rst("VTAXID"))
        sSellerName = CStr(rst("VNAME"))
        Dim iFontSize As Integer = 16   '正文文字字号 20200501
        ' Every value taken from data goes through HtmlText before it is appended, except the
        ' formatted numbers and the PNG file path.
        Dim sB As New System.Text.StringBuilder
        ' The page title is the file name when Q_FileFrom was set, otherwise the code and number
        ' joined together.
        If String.IsNullOrEmpty(sFileFrom) Then
            sB.Append("<html><head><title>电子发票 " & HtmlText(sFPDM & sInvNo) & "</title>")
        Else
            sB.Append("<html><head><title>" & HtmlText(sFileFrom) & "</title>")
        End If
        sB.AppendLine()
        sB.Append("<style type=" & Chr(34) & "text/css" & Chr(34))
        sB.Append(">")
        sB.AppendLine()
        sB.Append("p {color:#800000;}")
        sB.AppendLine()
        sB.Append("p.right {color:#800000;text-align:right;}")
        sB.AppendLine()
        sB.Append("p.fill {color:#3B3131;text-align:left;}")
        sB.AppendLine()
        ' The classes that carry iFontSize are the ones used for filled-in values, so changing
        ' iFontSize resizes the data but not the printed field labels.
        sB.Append(".sp1 {color:#3B3131;font-size:" & iFontSize.ToString & "px;text-align:center;}")
        sB.AppendLine()
        sB.Append("td#tot2 {border-right: 1px solid #800000;text-align:center;color:#800000;}")
        sB.AppendLine()
        sB.Append("table.sys {margin: 0 auto;border: 1px solid #800000;border-collapse: collapse; }")
        sB.AppendLine()
        sB.Append("table.content {margin: 0 auto;border: 1px solid #800000;border-collapse: collapse;border-style:none solid;}")
        sB.AppendLine()
        sB.Append("table td.sys {color:#800000;}")
        sB.AppendLine()
        sB.Append("table td.sysolid {color:#800000;border: 1px solid #800000;}")
        sB.AppendLine()
        sB.Append("table td.smiddle {color:#800000;text-align:center;}")
        sB.AppendLine()
        sB.Append("table td.sright {color:#800000;text-align:right;}")
        sB.AppendLine()
        sB.Append("table td.fill {color:#3B3131;font-size:" & iFontSize.ToString & "px;text-align:left;}")
        sB.AppendLine()
        sB.Append("table td.fmiddle {color:#3B3131;font-size:" & iFontSize.ToString & "px;text-align:center;}")
        sB.AppendLine()
        sB.Append("table td.number {color:#3B3131;font-size:" & iFontSize.ToString & "px;text-align:right;}")
        sB.AppendLine()
        sB.Append("table td.rednum {color:red;font-size:" & iFontSize.ToString & "px;text-align:right;}")
        sB.AppendLine()
        sB.Append("table td.stot {color:#800000;border-bottom: 1px solid #800000;text-align:center;}")
        sB.AppendLine()
        sB.Append("table td.totfill {color:#000000;border-bottom: 1px solid #800000;text-align:right;}")
        sB.AppendLine()
        sB.Append("table td#totsum {color:#000000;text-align:left;}")
        sB.AppendLine()
        sB.Append("</style></head>")
        sB.AppendLine()
        sB.Append("<body>")
        sB.AppendLine()
        ' The header is a single-row, fixed 1000-pixel table: a spacer cell, the image from sQR64,
        ' a cell for the special business label, the title cell, a label cell and a value cell.
        sB.Append("<div style=" & Chr(34) & "width: 1000px; height: 100px;" & Chr(34))
        sB.Append(">")
        sB.AppendLine()
        sB.Append("<table border=" & Chr(34) & "0" & Chr(34))
        sB.Append(" cellpadding=" & Chr(34) & "0" & Chr(34))
        sB.Append(" cellspacing=" & Chr(34) & "0" & Chr(34))
        sB.Append(" style=" & Chr(34) & "width:1000px;" & Chr(34))
        sB.Append(">")
        sB.AppendLine()
        sB.Append("<tr height=" & Chr(34) & "100" & Chr(34))
        sB.Append(" class=" & Chr(34) & "sys" & Chr(34))
        sB.Append(">")
        sB.AppendLine()
        sB.Append("<td width=" & Chr(34) & "1%" & Chr(34))
        sB.Append("><td width=" & Chr(34) & "12%" & Chr(34))
        sB.Append("><image width=" & Chr(34) & "90" & Chr(34))
        sB.Append(" height=" & Chr(34) & "90" & Chr(34))
        sB.Append(" src=" & Chr(34) & "data:image/png;base64," & HtmlText(sQR64) & Chr(34))
        sB.Append(" vertical-align: top;></td>")
        sB.AppendLine()
        sB.Append("<td width=" & Chr(34) & "17%" & Chr(34))
        ' Only values 6 and 20 get a label here; any other value leaves the cell empty.
        If iSpecialBiz = 6 Then
            sB.Append("><br><p>不动产经营租赁服务</p> </td>")
        ElseIf iSpecialBiz = 20 Then
            sB.Append("><br><p>建筑服务</p> </td>")
        Else
            sB.Append("></td>")
        End If
        sB.AppendLine()
        ' A PNG named after sRegID in sPath4PNG is laid over the title cell when it exists; the
        ' title cell is position:relative so the absolutely placed image sits inside it.
        Dim sFullPNG = sPath4PNG & "\" & sRegID & ".png"
        If My.Computer.FileSystem.FileExists(sFullPNG) Then
            sB.Append("<td width=" & Chr(34) & "40%" & Chr(34) & " style=" & Chr(34) & "position:relative" & Chr(34) & ">")
            sB.Append("<br><img src=" & Chr(34) & sFullPNG & Chr(34) & " style=" & Chr(34) & "position:absolute;top:1px;left:128;" & Chr(34) & " width=" & Chr(34) & "143" & Chr(34) & " height=" & Chr(34) & "95" & Chr(34) & ">")
            sB.Append("<h2 style=" & Chr(34) & "color:#800000;padding:5px 0px 5px 0px; text-align:center; position:relative" & Chr(34) & ">" & HtmlText(sInvType) & "</h2>")
            sB.Append("</td>")
        Else
            sB.Append("<td width=" & Chr(34) & "40%" & Chr(34))
            sB.Append("><h2 style=" & Chr(34) & "color:#800000;padding:5px 0px 5px 0px; text-align:center; position:relative" & Chr(34))
            sB.Append(">")
            sB.AppendLine()
            sB.Append("<strong>" & HtmlText(sInvType) & "</strong></h2></td>")
        End If
        sB.AppendLine()
        sB.Append("<td width=" & Chr(34) & "10%" & Chr(34))
        sB.Append("><p class=" & Chr(34) & "right" & Chr(34))
        ' When iTypeVer is above 2, code and number are joined into one 发票号码 line. Otherwise they
        ' get separate 发票代码 and 发票号码 lines, and the value cell below mirrors this.
        If iTypeVer > 2 Then
            sB.Append(">发票号码：</p><p class=" & Chr(34) & "right" & Chr(34))
        Else
            sB.Append(">发票代码：<br>发票号码：</p><p class=" & Chr(34) & "right" & Chr(34))
        End If
        sB.Append(">开票日期：</p></td>")
        sB.AppendLine()
        sB.Append("<td width=" & Chr(34) & "20%" & Chr(34))
        sB.Append("> <p class=" & Chr(34) & "fill" & Chr(34))
        If iTypeVer > 2 Then
            sB.Append(" >" & HtmlText(sFPDM & sInvNo) & "</p><p class=" & Chr(34) & "fill" & Chr(34))
        Else
            sB.Append(" >" & HtmlText(sFPDM) & "<br>" & HtmlText(sInvNo) & "</p><p class=" & Chr(34) & "fill" & Chr(34))
        End If
        ' Only an eight-character value is split as year, month and day; CInt drops leading zeros,
        ' so a month part of "01" prints as 1, and a non-numeric part would throw. Any other
        ' length is printed unchanged.
        If sKPRQ.Length = 8 Then
            Dim iM As Integer = CInt(sKPRQ.Substring(4, 2))
            Dim iD As Integer = CInt(sKPRQ.Substring(6, 2))
            sB.Append(" >" & HtmlText(sKPRQ.Substring(0, 4)) & "年" & iM.ToString & "月" & iD.ToString & "日</p></td></tr></table></div>")
        Else
            sB.Append(" >" & HtmlText(sKPRQ) & "</p></td></tr></table></div>")
        End If
        sB.AppendLine()
        sB.Append("<p></p>")
        sB.AppendLine()
        ' The body block holds three tables in order: the buyer and seller panel, the item table
        ' and, inside the following div, the notes and issuer rows.
        sB.Append("<div style=" & Chr(34) & "width: 1000px; height: 400px;" & Chr(34))
        sB.Append(">")
        sB.AppendLine()
        sB.Append("<table class=" & Chr(34) & "sys" & Chr(34))
        sB.Append(" style=" & Chr(34) & "width:100%" & Chr(34))
        sB.Append(" border=" & Chr(34) & "0" & Chr(34))
        sB.Append(" cellspacing=" & Chr(34) & "0" & Chr(34))
        sB.Append(" cellpadding=" & Chr(34) & "3" & Chr(34))
        sB.Append(">")
        sB.AppendLine()
        sB.Append("<tr>")
        sB.AppendLine()
        ' Both side labels span four rows, matching the spacer row, the name row, the ID row and
        ' the closing spacer row.
        sB.Append("<td rowspan=" & Chr(34) & "4" & Chr(34))
        sB.Append(" class=" & Chr(34) & "sysolid" & Chr(34))
        sB.Append(" width=" & Chr(34) & "20" & Chr(34))
        sB.Append(">购<br>买<br>方<br>信<br>息</td><td>&emsp;</td>")
        sB.AppendLine()
        sB.Append("<td rowspan=" & Chr(34) & "4" & Chr(34))
        sB.Append(" class=" & Chr(34) & "sysolid" & Chr(34))
        sB.Append(" width=" & Chr(34) & "20" & Chr(34))
        sB.Append(">销<br>售<br>方<br>信<br>息</td>")
        sB.AppendLine()
        sB.Append("<td>&emsp;</td></tr>")
        sB.AppendLine()
        sB.Append("<tr><td")
        sB.Append(" class=" & Chr(34) & "sys" & Chr(34))
        sB.Append(" width=" & Chr(34) & "480" & Chr(34))
        sB.Append(">名称：<span style=" & Chr(34) & "color:#3B3131;" & Chr(34))
        sB.Append(">" & HtmlText(sBuyerName) & "</span></td>")
        sB.AppendLine()
        sB.Append("<td")
        sB.Append(" class=" & Chr(34) & "sys" & Chr(34))
        sB.Append(" width=" & Chr(34) & "480" & Chr(34))
        sB.Append(">名称：<span style=" & Chr(34) & "color:#3B3131;" & Chr(34))
        sB.Append(">" & HtmlText(sSellerName) & "</span></td></tr>")
        sB.AppendLine()
        sB.Append("<tr><td nowrap class=" & Chr(34) & "sys" & Chr(34))
        sB.Append(">统一社会信用代码/纳税人识别号：<span style=" & Chr(34) & "color:#3B3131;" & Chr(34))
        sB.Append(">" & HtmlText(sTaxID) & "</span></td>")
        sB.AppendLine()
        sB.Append("<td nowrap class=" & Chr(34) & "sys" & Chr(34))
        sB.Append(">统一社会信用代码/纳税人识别号：<span style=" & Chr(34) & "color:#3B3131;" & Chr(34))
        sB.Append(">" & HtmlText(sSellerID) & "</span></td></tr>")
        sB.AppendLine()
        sB.Append("<tr>")
        sB.AppendLine()
        sB.Append("<td>&emsp;</td><td></td></tr></table>")
        sB.AppendLine()
        ' The item table has eight columns, or six when iSpecialBiz is 20; every row below,
        ' including the blank filler and both total rows, must add up to that count.
        sB.Append("<table class=" & Chr(34) & "content" & Chr(34))
        sB.Append(" style=" & Chr(34) & "width:100%" & Chr(34))
        sB.Append(" border=" & Chr(34) & "0" & Chr(34))
        sB.Append(" cellspacing=" & Chr(34) & "0" & Chr(34))
        sB.Append(" cellpadding=" & Chr(34) & "3" & Chr(34))
        sB.Append(">")
        sB.AppendLine()
        sB.Append("<tr id=" & Chr(34) & "tab_head_zp" & Chr(34))
        sB.Append(">")
        sB.AppendLine()
        sB.Append("<td class=" & Chr(34) & "smiddle" & Chr(34))
        sB.Append(" width=" & Chr(34) & "30%" & Chr(34))
        If iSpecialBiz = 6 Then
            sB.Append(">项 目 名 称</td>")
        ElseIf iSpecialBiz = 20 Then
            sB.Append(">项 目 名 称</td>")
        Else
            sB.Append(">货物或应税项目名称</td>")
        End If
        sB.AppendLine()
        sB.Append("<td class=" & Chr(34) & "smiddle" & Chr(34))
        sB.Append(" width=" & Chr(34) & "20%" & Chr(34))
        If iSpecialBiz = 6 Then
            sB.Append(">产权证书/证号</td>")
        ElseIf iSpecialBiz = 20 Then
            sB.Append(">建筑服务发生地</td>")
        Else
            sB.Append(">规格型号</td>")
        End If
        sB.AppendLine()
        sB.Append("<td class=" & Chr(34) & "smiddle" & Chr(34))
        ' For 20 one wide column replaces unit, quantity and unit price, so 22.5% equals 4.5% + 8%
        ' + 10% of the other layout.
        If iSpecialBiz = 20 Then
            sB.Append(" width=" & Chr(34) & "22.5%" & Chr(34))
            sB.Append(">建筑项目名称</td>")
        Else
            sB.Append(" width=" & Chr(34) & "4.5%" & Chr(34))
            sB.Append(">单位</td>")
            sB.AppendLine()
            sB.Append("<td class=" & Chr(34) & "sright" & Chr(34))
            sB.Append(" width=" & Chr(34) & "8%" & Chr(34))
            sB.Append(">数量</td>")
            sB.AppendLine()
            sB.Append("<td class=" & Chr(34) & "sright" & Chr(34))
            sB.Append(" width=" & Chr(34) & "10%" & Chr(34))
            sB.Append(">单价</td>")
        End If
        sB.AppendLine()
        sB.Append("<td class=" & Chr(34) & "sright" & Chr(34))
        sB.Append(" width=" & Chr(34) & "12%" & Chr(34))
        sB.Append(">金额</td>")
        sB.AppendLine()
        sB.Append("<td class=" & Chr(34) & "sright" & Chr(34))
        sB.Append(" width=" & Chr(34) & "5%" & Chr(34))
        sB.Append(">税率</td>")
        sB.AppendLine()
        sB.Append("<td class=" & Chr(34) & "sright" & Chr(34))
        sB.Append(" width=" & Chr(34) & "10.5%" & Chr(34))
        sB.Append(">税额</td>")
        sB.AppendLine()
        sB.Append("</tr>")
        sB.AppendLine()
        Dim iCount As Integer = dtLines.Rows.Count
        Dim rowL As DataRow
        For i As Integer = 0 To iCount - 1
            rowL = dtLines.Rows(i)
            sB.Append("<tr height=" & Chr(34) & "20" & Chr(34))
            ' A single item line is centred; with more lines the name column is left-aligned.
            If iCount = 1 Then
                sB.Append("><td class=" & Chr(34) & "fmiddle" & Chr(34))
            Else
                sB.Append("><td class=" & Chr(34) & "fill" & Chr(34))
            End If
            sB.Append(">" & HtmlText(rowL(1).ToString) & "</td>")
            sB.AppendLine()
            sB.Append("<td class=" & Chr(34) & "fmiddle" & Chr(34))
            sB.Append(">" & HtmlText(rowL(2).ToString) & "</td>")
            sB.AppendLine()
            sB.Append("<td class=" & Chr(34) & "fmiddle" & Chr(34))
            sB.Append(">" & HtmlText(rowL(3).ToString) & "</td>")
            sB.AppendLine()
            ' The quantity and unit price cells are written only when iSpecialBiz is below 20.
            If iSpecialBiz < 20 Then
                sB.Append("<td class=" & Chr(34) & "number" & Chr(34))
                ' A zero quantity or zero price prints as an empty cell rather than 0; the price
                ' is always shown with two decimals, so 12.5 becomes 12.50.
                If rowL(4) = 0 Then
                    sB.Append("></td>")
                Else
                    sB.Append(">" & HtmlText(rowL(4).ToString) & "</td>")
                End If
                sB.AppendLine()
                sB.Append("<td class=" & Chr(34) & "number" & Chr(34))
                If rowL(5) = 0 Then
                    sB.Append("></td>")
                Else
                    sB.Append(">" & Format(rowL(5), "0.00") & "</td>")
                End If
            End If
            sB.AppendLine()
            ' Negative amounts and taxes get the rednum class so they print in red; the rate
            ' column is never coloured.
            If rowL(6) < 0 Then
                sB.Append("<td class=" & Chr(34) & "rednum" & Chr(34))
            Else
                sB.Append("<td class=" & Chr(34) & "number" & Chr(34))
            End If
            sB.Append(">" & HtmlText(rowL(6).ToString) & "</td>")
            sB.AppendLine()
            sB.Append("<td class=" & Chr(34) & "number" & Chr(34))
            sB.Append(">" & HtmlText(rowL(7).ToString) & "</td>")
            sB.AppendLine()
            If rowL(8) < 0 Then
                sB.Append("<td class=" & Chr(34) & "rednum" & Chr(34))
            Else
                sB.Append("<td class=" & Chr(34) & "number" & Chr(34))
            End If
            sB.Append(">" & HtmlText(rowL(8).ToString) & "</td></tr>")
            sB.AppendLine()
        Next
        ' Short tables are padded with one empty row so the totals are not pushed up: 1 or 2 lines
        ' add 80 pixels, 3 or 4 lines add 30, and 5 or more add nothing.
        If iCount < 5 Then
            Dim iBL As Integer
            If iCount < 3 Then : iBL = 80 : Else : iBL = 30 : End If
            sB.Append("<tr height=" & Chr(34) & iBL.ToString & Chr(34))
            ' The filler spans 6 or 8 columns to match the header layout chosen by iSpecialBiz.
            sB.Append("> <td colspan=" & Chr(34) & IIf(iSpecialBiz = 20, "6", "8") & Chr(34))
            sB.Append("> </td></tr> ")
            sB.AppendLine()
        End If
        ' 合计 plus a blank span of 4 (or 2), the amount cell and a two-column tax cell add up to 8
        ' (or 6) columns.
        sB.Append("<tr><td class=" & Chr(34) & "stot" & Chr(34))
        sB.Append(">合计</td><td class=" & Chr(34) & "stot" & Chr(34))
        If iSpecialBiz = 20 Then
            sB.Append(" colspan=" & Chr(34) & "2" & Chr(34))
        Else
            sB.Append(" colspan=" & Chr(34) & "4" & Chr(34))
        End If
        sB.Append(">&nbsp;</td>")
        sB.AppendLine()
        sB.Append("<td class=" & Chr(34) & "totfill" & Chr(34))
        ' sAmt itself is overwritten with its formatted text rather than a local copy; CDbl throws
        ' if it is not a number.
        sAmt = Format(CDbl(sAmt), "#,##0.00")
        sB.Append(">¥ " & sAmt & "</td>")
        sB.Append("<td colspan=" & Chr(34) & "2" & Chr(34) & " class=" & Chr(34) & "totfill" & Chr(34))
        ' A tax total containing "*" is printed as text without the ¥ sign; a numeric one is
        ' formatted with separators, so 1234.5 becomes ¥ 1,234.50; anything else keeps the ¥ and
        ' is printed unformatted.
        If sTotTax.Contains("*") Then
            sB.Append(">" & HtmlText(sTotTax) & "</td>")
        ElseIf IsNumeric(sTotTax) Then
            sB.Append(">¥ " & Format(CDbl(sTotTax), "#,##0.00") & "</td>")
        Else
            sB.Append(">¥ " & HtmlText(sTotTax) & "</td>")
        End If
        sB.AppendLine()
        sB.Append("</tr>")
        sB.AppendLine()
        sB.Append("<tr>")
        sB.AppendLine()
        sB.Append("<td id=" & Chr(34) & "tot2" & Chr(34))
        sB.Append(" class=" & Chr(34) & "smiddle" & Chr(34))
        sB.Append(">价税合计（大写）</td>")
        sB.AppendLine()
        ' The label cell, this span of 4 (or 2), the 小写 cell and the two-column sum again add up
        ' to the table width.
        Dim iColSpan As Integer = 4
        If iSpecialBiz = 20 Then : iColSpan = 2 : End If
        sB.Append("<td colspan=" & Chr(34) & iColSpan.ToString & Chr(34) & " class=" & Chr(34) & "fill" & Chr(34))
        sB.Append(">" & HtmlText(sCapital) & "</td>" & vbTab)
        sB.AppendLine()
        sB.Append("<td class=" & Chr(34) & "sright" & Chr(34))
        sB.Append(">（小写）</td><td colspan=" & Chr(34) & "2" & Chr(34))
        sB.Append(" id=" & Chr(34) & "totsum" & Chr(34))
        ' A value that already contains a comma is taken as formatted and printed as is; otherwise
        ' it goes through CDbl and is formatted, which throws on non-numeric text.
        If sTotal.Contains(",") Then
            sB.Append(">¥ " & HtmlText(sTotal) & "</td></tr></table>")
        Else
            sB.Append(">¥ " & Format(CDbl(sTotal), "#,##0.00") & "</td></tr></table>")
        End If
        sB.AppendLine()
        Dim iH0 As Integer = 100
        ' Notes under 100 characters get a 60-pixel band with 备 and 注 stacked in one paragraph;
        ' longer notes get 100 pixels with two paragraphs.
        If sNote.Length < 100 Then : iH0 = 60 : End If
        sB.Append("<div style=" & Chr(34) & "width: 1000px; height: " & iH0.ToString & "px;" & Chr(34))
        sB.Append(">")
        sB.AppendLine()
        sB.Append("<table class=" & Chr(34) & "sys" & Chr(34))
        sB.Append(" style=" & Chr(34) & "width:100%" & Chr(34))
        sB.Append(" border=" & Chr(34) & "0" & Chr(34))
        sB.Append(" cellspacing=" & Chr(34) & "0" & Chr(34))
        sB.Append(" cellpadding=" & Chr(34) & "3" & Chr(34))
        sB.Append(">")
        sB.AppendLine()
        sB.Append("<tr style=" & Chr(34) & "height: " & iH0.ToString & "px" & Chr(34))
        sB.Append("><td class=" & Chr(34) & "sysolid" & Chr(34))
        sB.Append(" width=" & Chr(34) & "20" & Chr(34))
        If iH0 = 100 Then
            sB.Append("><p>备</p><p>注</p></td> ")
        Else
            sB.Append("><p>备<br>注</p></td> ")
        End If
        sB.AppendLine()
        sB.Append("<td class=" & Chr(34) & "fill" & Chr(34))
        sB.Append(" valign=" & Chr(34) & "top" & Chr(34))
        ' Encoding happens before line breaks are turned into tags, so the inserted br tags are
        ' not escaped along with the note text.
        Dim sNoteHtml As String = HtmlText(sNote)
        If sNoteHtml.Contains(vbCrLf) Then
            sNoteHtml = sNoteHtml.Replace(vbCrLf, "<br>")
            ' A single Replace pass removes one break from each adjacent pair, so three breaks in
            ' a row become two, not one.
            If sNoteHtml.Contains("<br><br>") Then : sNoteHtml = sNoteHtml.Replace("<br><br>", "<br>") : End If
            sB.Append(">" & sNoteHtml & "</td></tr></table>")
        Else
            sB.Append(">" & sNoteHtml & "</td></tr></table>")
        End If
        sB.AppendLine()
        ' The last table holds only the issuer name after an empty 20-pixel cell that lines it up
        ' with the side label column above.
        sB.Append("<table style=" & Chr(34) & "width:100%" & Chr(34))
        sB.Append(" border=" & Chr(34) & "0" & Chr(34))
        sB.Append(" cellspacing=" & Chr(34) & "0" & Chr(34))
        sB.Append(" cellpadding=" & Chr(34) & "3" & Chr(34))
        sB.Append(">")
        sB.AppendLine()
        sB.Append("<tr style=" & Chr(34) & "height: 30px" & Chr(34))
        sB.Append("><td width=" & Chr(34) & "20" & Chr(34))
        sB.Append("></td><td class=" & Chr(34) & "sys" & Chr(34))
        sB.Append(" width=" & Chr(34) & "70" & Chr(34))
        sB.Append(">开票人：</td>")
        sB.AppendLine()
        sB.Append("<td class=" & Chr(34) & "fill" & Chr(34))
        sB.Append(" width=" & Chr(34) & "50" & Chr(34))
        sB.Append(">" & HtmlText(sKPR) & "</td><td></td><td class=" & Chr(34) & "sright" & Chr(34))
        sB.Append("></td></tr></table>")
        sB.AppendLine()
        sB.Append("</div>")
        sB.AppendLine()
        sB.Append("</div></body></html>")
        sB.AppendLine()
        ' Assigning DocumentText starts an asynchronous load that ends in
        ' WebBrowser1_DocumentCompleted.
        WebBrowser1.DocumentText = sB.ToString
        Return 1
    End Function

    ''' <summary>
    ''' System.Net.WebUtility.HtmlEncode escapes characters such as &lt; &gt; &amp; and quotes so
    ''' data cannot change the page markup; line breaks pass through unchanged, which CompileHTML
    ''' relies on for the notes.
    ''' </summary>
    Private Shared Function HtmlText(ByVal s As String) As String
        Return System.Net.WebUtility.HtmlEncode(s)
    End Function

    Private Sub FrmBrowser_KeyDown(sender As Object, e As KeyEventArgs) Handles Me.KeyDown
        ' Escape closes the form the same way Button2 does.
        If e.KeyCode = Keys.Escape Then : Me.Close() : End If
    End Sub

    Private Sub Button3_Click(sender As Object, e As EventArgs) Handles Button3.Click
        ' The page setup dialog stays reachable only in the invoice view, since iJob 0 hides
        ' Button3.
        WebBrowser1.ShowPageSetupDialog()
    End Sub

    Private Sub Label_MouseEnter(sender As Object, e As EventArgs)
        ' Each enter and leave creates a new Font from the current one, toggling between underline
        ' and regular.
        Dim oControl As System.Windows.Forms.Label = sender
        oControl.Font = New Font(oControl.Font, FontStyle.Underline)
    End Sub

    Private Sub Label_MouseLeave(sender As Object, e As EventArgs)
        Dim oControl As System.Windows.Forms.Label = sender
        oControl.Font = New Font(oControl.Font, FontStyle.Regular)
    End Sub

    Private Sub Label1_Click(sender As Object, e As EventArgs) Handles Label1.Click

    End Sub

    ''' <summary>
    ''' The browser is disposed as the form closes.
    ''' </summary>
    Private Sub FrmBrowser_FormClosing(sender As Object, e As FormClosingEventArgs) Handles Me.FormClosing
        WebBrowser1.Dispose()
    End Sub
End Class
