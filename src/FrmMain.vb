Imports System.IO
Imports System.IO.Compression

''' <summary>
''' Job 1 reads the e-invoice XML from Q_FileAddress (an .xml or .inv file, or the XML entry of an
''' OFD zip package), fills the invoice globals of ModThis and hands them to FrmBrowser.
''' </summary>
Public Class FrmMain
    ''' <summary>
    ''' Load state read by Activated. 0 means the load failed or never ran (the window then closes),
    ''' 1 means the invoice is read but its page is not yet shown, and 2 means the page has been
    ''' opened once.
    ''' </summary>
    Private iLoaded As Short = 0
    ''' <summary>
    ''' Only 1 does any work in Load. Any other value leaves iLoaded at 0, so the window closes
    ''' itself on activation.
    ''' </summary>
    Private iJob As Short = 0   '1查看XML/OFD发票
    Private sFileAddress As String = ""
    ''' <summary>
    ''' Built by MakeQR64 in ReadInvoice and passed to FrmBrowser as Q_Base64QR by the view button.
    ''' </summary>
    Private sQR64 As String = ""    '发票二维码的base64 PNG
    ''' <summary>
    ''' Empty when the invoice has no TaxBureauSignature element. Empty disables ButtonSign;
    ''' otherwise the sign button passes it through the same Q_Base64QR property.
    ''' </summary>
    Private sSignature As String = ""   '数字签名的XML
    ''' <summary>
    ''' 0 unless a line item name starts with one of the two prefixes checked in ReadInvoice (20 or
    ''' 6). A later matching line overrides an earlier one.
    ''' </summary>
    Private iSpecialBiz As Short = 0
    ''' <summary>
    ''' Both tables stay Nothing until ReadInvoice succeeds. Load and the view button only touch
    ''' them after that.
    ''' </summary>
    Private dtEntry As DataTable
    Private dtLines As DataTable

    ''' <summary>
    ''' Write-only inputs. Both must be set before the form is shown, because Load reads them.
    ''' </summary>
    Public WriteOnly Property Q_Job As Short
        Set(value As Short)
            iJob = value
        End Set
    End Property
    Public WriteOnly Property Q_FileAddress As String
        Set(value As String)
            sFileAddress = value
        End Set
    End Property

    ''' <summary>
    ''' Reads the file, fills the labels from the globals and dtEntry, and only then marks the load
    ''' as done. Every early exit leaves iLoaded at 0.
    ''' </summary>
    Private Sub FrmMain_Load(sender As Object, e As EventArgs) Handles MyBase.Load
        iLoaded = 0
        If iJob <> 1 Then Exit Sub
        ' A zip with no invoice entry gives "" from GetInvoiceXML. ReadInvoice returns 0 for that,
        ' as for any text without <EInvoice>, so both cases end at this message.
        If ReadInvoice(GetInvoiceXML(sFileAddress)) < 1 Then
            MsgBox("未能读取发票数据" & vbCrLf & sFileAddress, MsgBoxStyle.Information)
            Exit Sub
        End If
        LabelInvNo.Text = "发票号码：" & sInvNo
        LabelKPRQ.Text = "开票日期：" & sKPRQ
        ' Row 0 always exists here, because ReadInvoice adds exactly one row before returning 1.
        LabelSeller.Text = "销售方：" & dtEntry.Rows(0)("VNAME")
        LabelBuyer.Text = "购买方：" & dtEntry.Rows(0)("Buyer")
        LabelTotal.Text = "价税合计：¥ " & sTotal
        ButtonSign.Enabled = Not String.IsNullOrEmpty(sSignature)
        ' Set last, so a failure in any label line above still leaves the window to be closed.
        iLoaded = 1
    End Sub

    Private Sub FrmMain_Activated(sender As Object, e As EventArgs) Handles MyBase.Activated
        ' 读取失败时关闭窗口；首次显示时直接打开发票页面
        If iLoaded = 0 Then
            Close()
        ElseIf iLoaded = 1 Then
            ' Raised before the click, because the modal browser window reactivates this form when
            ' it closes. Left at 1, that reactivation would open the page again.
            iLoaded = 2
            ButtonView.PerformClick()
        End If
    End Sub

    ''' <summary>
    ''' A zip package (OFD) gives its first XML entry that holds &lt;EInvoice&gt;, any other file its
    ''' text. Returns "" when there is none.
    ''' </summary>
    Private Function GetInvoiceXML(ByVal sFileName As String) As String
        Dim txtInvoice As String = ""
        ' The first two bytes are compared with 80 and 75, the ASCII letters "PK" that begin a zip
        ' archive. Anything else, including a file shorter than two bytes, is read as plain text.
        Dim byteHead() As Byte = My.Computer.FileSystem.ReadAllBytes(sFileName)
        If byteHead.Length < 2 OrElse byteHead(0) <> 80 OrElse byteHead(1) <> 75 Then     '不是PK开头的压缩包
            Using sr As New StreamReader(New MemoryStream(byteHead))
                Return sr.ReadToEnd
            End Using
        End If
        ' The file is opened a second time, by path, as an archive.
        Using zipOFD As ZipArchive = ZipFile.OpenRead(sFileName)
            For Each entryX As ZipArchiveEntry In zipOFD.Entries
                ' Only entries whose name ends in .xml, in any letter case, are read.
                If Not entryX.FullName.EndsWith(".xml", StringComparison.OrdinalIgnoreCase) Then Continue For
                Using sr As New StreamReader(entryX.Open())
                    txtInvoice = sr.ReadToEnd
                End Using
                ' The first .xml entry containing the literal text <EInvoice> wins. Other XML
                ' entries, such as the package's own OFD.xml, are skipped.
                If txtInvoice.Contains("<EInvoice>") Then Return txtInvoice
            Next
        End Using
        Return ""
    End Function

    ''' <summary>
    ''' Returns 1 after the globals, the tables, the QR code and the signature are set, 0 when the
    ''' text holds no e-invoice.
    ''' </summary>
    Private Function ReadInvoice(ByVal txtInvoice As String) As Short
        ' A plain substring test, so the root tag must appear exactly as <EInvoice>, without
        ' attributes. Text that passes but is not well-formed XML returns 0 from the Catch below.
        If Not txtInvoice.Contains("<EInvoice>") Then Return 0
        Dim xInv As XElement
        Try
            xInv = XDocument.Parse(txtInvoice).Root
        Catch ex As Exception
            Return 0
        End Try

        ' May be Nothing. GetText then returns "", so LabelName gives an empty type label and the
        ' QR type falls to 32.
        Dim xVAT As XElement = xInv.Descendants("GeneralOrSpecialVAT").FirstOrDefault
        Dim sSellerID As String = GetText(xInv, "SellerIdNum")
        sInvNo = GetText(xInv, "InvoiceNumber")
        sKPRQ = GetText(xInv, "IssueTime")
        ' For example "2024-05-27 10:11:12" becomes "20240527". Text that is not a date is kept as
        ' it stands.
        If IsDate(sKPRQ) Then sKPRQ = Format(CDate(sKPRQ), "yyyyMMdd")
        sFPDM = ""  '数电票没有发票代码
        iTypeVer = 3
        sInvType = "电子发票（" & GetText(xVAT, "LabelName") & "）"
        sTaxID = GetText(xInv, "BuyerIdNum")
        sAmt = GetText(xInv, "TotalAmWithoutTax")
        sTotTax = GetText(xInv, "TotalTaxAm")
        sTotal = GetText(xInv, "TotalTax-includedAmount")
        sCapital = GetText(xInv, "TotalTax-includedAmountInChinese")
        sNote = GetText(xInv, "Remark")
        sKPR = GetText(xInv, "Drawer")
        ' Cleared first, so the region comes only from GetTaxRegion on the seller ID. The tests
        ' expect 4403 for seller 914403001234567890.
        sRegID = ""
        GetTaxRegion(sSellerID)

        dtEntry = MakeMyTable("Entry", -1, "Buyer,VTAXID,VNAME", "@", False, False, ",")
        dtEntry.Rows.Add(New Object() {GetText(xInv, "BuyerName"), sSellerID, GetText(xInv, "SellerName")})

        '0序号 1名称 2规格型号 3单位 4数量 5单价 6金额 7税率 8税额
        dtLines = MakeMyTable("Lines", -1, "ItemName,SpecMod,MeaUnits,Quantity,UnPrice,Amount,TaxRate,ComTaxAm", "@@@...@.", False, True, ",")
        ' Reset on every read, so a previous invoice's value does not carry over.
        iSpecialBiz = 0
        Dim iCount As Integer = 0
        For Each xLine As XElement In xInv.Descendants("IssuItemInformation")
            iCount += 1
            Dim rowL As DataRow = dtLines.NewRow
            rowL(0) = iCount
            ' Starts at 1 to skip the number column. Each column's name is also the element looked
            ' up inside this IssuItemInformation.
            For i As Integer = 1 To 8   '列名即XML元素名
                Dim sValue As String = GetText(xLine, dtLines.Columns(i).ColumnName)
                If dtLines.Columns(i).DataType Is GetType(Double) Then
                    ' For example Quantity "2" becomes 2.0. Non-numeric text leaves the column's
                    ' default value.
                    If IsNumeric(sValue) Then rowL(i) = CDbl(sValue)   '空的数量与单价保持为0，显示为空白
                ElseIf i = 7 AndAlso IsNumeric(sValue) Then
                    ' "0.##%" multiplies by 100, so "0.06" becomes "6%" and "0.135" becomes
                    ' "13.5%". A rate that is not numeric falls to the Else branch and is kept as
                    ' text.
                    rowL(i) = Format(CDbl(sValue), "0.##%")    '税率显示为百分比
                Else
                    rowL(i) = sValue
                End If
            Next
            dtLines.Rows.Add(rowL)
            ' Checked after the row is stored. A line matching neither prefix leaves the value set
            ' by an earlier line.
            If CStr(rowL(1)).StartsWith("*建筑服务*") Then
                iSpecialBiz = 20
            ElseIf CStr(rowL(1)).StartsWith("*经营租赁*") Then
                iSpecialBiz = 6
            End If
        Next

        ' Comma-separated QR text, for example "01,32,,24442000000012345678,1100.00,20240527,,".
        ' The amount is the pre-tax total and the date has already been cut to yyyyMMdd.
        Dim sQR As String = "01,"
        ' Only LabelCode "01" gives 31. Any other code, or a missing one, gives 32.
        If GetText(xVAT, "LabelCode") = "01" Then sQR &= "31" Else sQR &= "32"
        sQR &= ",," & sInvNo & "," & sAmt & "," & sKPRQ & ",,"
        sQR64 = MakeQR64(sQR)

        Dim xSign As XElement = xInv.Descendants("TaxBureauSignature").FirstOrDefault
        If xSign Is Nothing Then
            sSignature = ""
        Else
            ' Serialised without whitespace and prefixed with a UTF-8 declaration. The signature
            ' test compares this exact string.
            sSignature = "<?xml version=""1.0"" encoding=""UTF-8""?>" & xSign.ToString(SaveOptions.DisableFormatting)
        End If
        Return 1
    End Function

    ''' <summary>
    ''' Searches all descendants, not just direct children, so the first match in document order is
    ''' taken wherever it sits. The value is trimmed; a missing parent or element gives "".
    ''' </summary>
    Private Function GetText(ByVal xParent As XElement, ByVal sName As String) As String
        If xParent Is Nothing Then Return ""
        Dim xFound As XElement = xParent.Descendants(sName).FirstOrDefault
        If xFound Is Nothing Then Return ""
        Return xFound.Value.Trim
    End Function

    ''' <summary>
    ''' Encodes the text as a 180 by 180 QR code with a one-module margin, saves it as PNG into
    ''' memory and returns that PNG as base64.
    ''' </summary>
    Private Function MakeQR64(ByVal sText As String) As String
        Dim qrWriter As New ZXing.BarcodeWriter
        qrWriter.Format = ZXing.BarcodeFormat.QR_CODE
        qrWriter.Options = New ZXing.Common.EncodingOptions With {.Width = 180, .Height = 180, .Margin = 1}
        Using bmpQR As Bitmap = qrWriter.Write(sText), ms As New MemoryStream
            bmpQR.Save(ms, Imaging.ImageFormat.Png)
            Return Convert.ToBase64String(ms.ToArray)
        End Using
    End Function

    ''' <summary>
    ''' FrmBrowser is the default form instance. Disposing it after the modal call makes the next
    ''' use get a fresh instance with none of these values set.
    ''' </summary>
    Private Sub ButtonView_Click(sender As Object, e As EventArgs) Handles ButtonView.Click
        With FrmBrowser
            .Q_Job = 1
            .Q_Base64QR = sQR64
            .Q_Special = iSpecialBiz
            ' Only the file name, without its folder, is passed.
            .Q_FileFrom = Path.GetFileName(sFileAddress)
            .EntryTable = dtEntry
            .Q_Lines = dtLines
            .ShowDialog()
            .Dispose()
        End With
    End Sub

    Private Sub ButtonSign_Click(sender As Object, e As EventArgs) Handles ButtonSign.Click
        With FrmBrowser
            ' Job 0 shows the signature XML, which travels through the same property used for the
            ' QR image in job 1.
            .Q_Job = 0
            .Q_Base64QR = sSignature
            .ShowDialog()
            .Dispose()
        End With
    End Sub

    Private Sub ButtonCheck_Click(sender As Object, e As EventArgs) Handles ButtonCheck.Click
        ' The saved setting is read only while the name is empty, so a name already held in this
        ' run is kept.
        If String.IsNullOrEmpty(sName4IE) Then sName4IE = GetQFSettings("IETYPE", 1)  '上次找到查验网站的浏览器
        Locate2Edge()
    End Sub

    Private Sub ButtonClose_Click(sender As Object, e As EventArgs) Handles ButtonClose.Click
        Me.Close()
    End Sub
End Class
