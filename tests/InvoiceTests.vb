Imports System.IO.Compression

''' <summary>
''' FrmMain, opened through Form1.LoadReader as the program opens an invoice file, on invoice files
''' written here: a signed e-invoice XML, the same as .inv and an OFD zip that holds it.
''' </summary>
Public Class InvoiceTests
    ''' <summary>
    ''' Written without whitespace, so the signed view must equal the XML declaration followed by
    ''' this exact text.
    ''' </summary>
    Private Const sSignature As String = "<TaxBureauSignature><SignatureValue>c2lnbmVk</SignatureValue></TaxBureauSignature>"

    ''' <summary>
    ''' LabelCode 02 makes the QR type 32. The first line item starts with *经营租赁*, giving special
    ''' business 6. An empty sSign builds an unsigned invoice.
    ''' </summary>
    Private Shared Function InvoiceXml(Optional ByVal sSign As String = sSignature) As String
        Return "<?xml version=""1.0"" encoding=""UTF-8""?>" & vbLf &
            "<EInvoice><Header><InherentLabel><GeneralOrSpecialVAT><LabelCode>02</LabelCode><LabelName>普通发票</LabelName></GeneralOrSpecialVAT></InherentLabel></Header>" &
            "<EInvoiceData><SellerInformation><SellerIdNum>914403001234567890</SellerIdNum><SellerName>深圳市样例科技有限公司</SellerName></SellerInformation>" &
            "<BuyerInformation><BuyerIdNum>91110000987654321X</BuyerIdNum><BuyerName>北京样例贸易有限公司</BuyerName></BuyerInformation>" &
            "<BasicInformation><TotalAmWithoutTax>1100.00</TotalAmWithoutTax><TotalTaxAm>66.00</TotalTaxAm><TotalTax-includedAmount>1166.00</TotalTax-includedAmount>" &
            "<TotalTax-includedAmountInChinese>壹仟壹佰陆拾陆圆整</TotalTax-includedAmountInChinese><Drawer>张三</Drawer></BasicInformation>" &
            "<IssuItemInformation><ItemName>*经营租赁*办公室租金</ItemName><SpecMod>粤(2024)001号</SpecMod><MeaUnits></MeaUnits><Quantity></Quantity><UnPrice></UnPrice>" &
            "<Amount>1000.00</Amount><TaxRate>0.06</TaxRate><ComTaxAm>60.00</ComTaxAm></IssuItemInformation>" &
            "<IssuItemInformation><ItemName>*现代服务*咨询费</ItemName><SpecMod></SpecMod><MeaUnits>次</MeaUnits><Quantity>2</Quantity><UnPrice>50</UnPrice>" &
            "<Amount>100.00</Amount><TaxRate>0.06</TaxRate><ComTaxAm>6.00</ComTaxAm></IssuItemInformation>" &
            "<AdditionalInformation><Remark>租期2024年5月</Remark></AdditionalInformation></EInvoiceData>" &
            "<TaxSupervisionInfo><InvoiceNumber>24442000000012345678</InvoiceNumber><IssueTime>2024-05-27 10:11:12</IssueTime></TaxSupervisionInfo>" &
            sSign & "</EInvoice>"
    End Function

    ''' <summary>Writes the invoice as .xml, .inv or an OFD zip with it under Doc_0/Attachs/.</summary>
    Private Shared Function WriteInvoice(ByVal sKind As String, Optional ByVal sXml As String = Nothing) As String
        If sXml Is Nothing Then sXml = InvoiceXml()
        Dim sFile As String = Path.Combine(NewPlace(), "invoice." & sKind)
        ' .xml and .inv get the same plain text.
        If sKind <> "ofd" Then
            File.WriteAllText(sFile, sXml)
            Return sFile
        End If
        ' OFD.xml comes first and has no <EInvoice>, so the reader must skip it and find the
        ' invoice under Doc_0/Attachs.
        Using zip As ZipArchive = ZipFile.Open(sFile, ZipArchiveMode.Create)
            Using sw As New StreamWriter(zip.CreateEntry("OFD.xml").Open())
                sw.Write("<ofd:OFD xmlns:ofd=""http://www.ofdspec.org/2016""/>")
            End Using
            ' An empty sXml leaves a package with only OFD.xml, which holds no invoice.
            If sXml <> "" Then
                Using sw As New StreamWriter(zip.CreateEntry("Doc_0/Attachs/invoice.xml").Open())
                    sw.Write(sXml)
                End Using
            End If
        End Using
        Return sFile
    End Function

    <Theory>
    <InlineData("xml")>
    <InlineData("inv")>
    <InlineData("ofd")>
    Public Sub OpensTheInvoice_AndHandsItsPageToTheBrowserWindow(ByVal sKind As String)
        Dim sFile As String = WriteInvoice(sKind)
        Dim sQR As String = "", sTitle As String = ""
        Dim dtEntry As DataTable = Nothing, dtLines As DataTable = Nothing
        Dim iSpecial As Short = -1
        Dim lstGlobals As New List(Of String)
        Using ui As New UiScript
            ' The browser window opens first, on the form's first activation. The globals are
            ' captured while it is open, then it is closed.
            ui.Answer("FrmBrowser", Sub(f)
                                        Assert.Equal(1S, Priv(f, "iJob"))
                                        sQR = Priv(f, "sQR64") : iSpecial = Priv(f, "iSpecialBiz") : sTitle = Priv(f, "sFileFrom")
                                        dtEntry = Priv(f, "dtEntry") : dtLines = Priv(f, "dtLines")
                                        lstGlobals.AddRange({ModThis.sInvNo, ModThis.sKPRQ, ModThis.sFPDM, CStr(ModThis.iTypeVer), ModThis.sInvType, ModThis.sTaxID,
                                                             ModThis.sTotTax, ModThis.sTotal, ModThis.sCapital, ModThis.sNote, ModThis.sKPR, ModThis.sRegID})
                                        f.Close()
                                    End Sub)
            ' FrmMain is answered after the browser closes; its labels are checked and it is
            ' closed with its own button.
            ui.Answer("FrmMain", Sub(f)
                                     Dim frm As FrmMain = f
                                     Assert.Equal("发票号码：24442000000012345678", frm.LabelInvNo.Text)
                                     Assert.Contains("20240527", frm.LabelKPRQ.Text)
                                     Assert.Contains("深圳市样例科技有限公司", frm.LabelSeller.Text)
                                     Assert.Contains("北京样例贸易有限公司", frm.LabelBuyer.Text)
                                     Assert.Contains("1166.00", frm.LabelTotal.Text)
                                     frm.ButtonClose.PerformClick()
                                 End Sub)
            OnNewForm1("LoadReader", sFile)
            ui.Check()
        End Using

        ' The date is cut to yyyyMMdd and the invoice code is empty. The type label wraps
        ' LabelName, the tax ID is the buyer's, and the region comes from the seller ID.
        Assert.Equal({"24442000000012345678", "20240527", "", "3", "电子发票（普通发票）", "91110000987654321X",
                      "66.00", "1166.00", "壹仟壹佰陆拾陆圆整", "租期2024年5月", "张三", "4403"}, lstGlobals)
        Assert.Equal({"北京样例贸易有限公司", "914403001234567890", "深圳市样例科技有限公司"},
                     {dtEntry.Rows(0)("Buyer"), dtEntry.Rows(0)("VTAXID"), dtEntry.Rows(0)("VNAME")})
        Assert.Equal(2, dtLines.Rows.Count)
        ' Skip(1) drops the line number. Empty Quantity and UnPrice stay 0.0, and TaxRate "0.06"
        ' becomes "6%".
        Assert.Equal({"*经营租赁*办公室租金", "粤(2024)001号", "", 0.0, 0.0, 1000.0, "6%", 60.0}, dtLines.Rows(0).ItemArray.Skip(1))
        Assert.Equal({"*现代服务*咨询费", "", "次", 2.0, 50.0, 100.0, "6%", 6.0}, dtLines.Rows(1).ItemArray.Skip(1))
        ' The second line matches neither prefix, so the 6 set by the lease line remains.
        Assert.Equal(6S, iSpecial)
        Assert.Equal("invoice." & sKind, sTitle)

        Dim bmpQR As New Drawing.Bitmap(New MemoryStream(Convert.FromBase64String(sQR)))
        ' Decoding the PNG gives back the text built in ReadInvoice: type 32 from LabelCode 02,
        ' the pre-tax total 1100.00 and the date 20240527.
        Assert.Equal("01,32,,24442000000012345678,1100.00,20240527,,", New ZXing.BarcodeReader().Decode(bmpQR).Text)
    End Sub

    <Fact>
    Public Sub Signature_ShowsTheSignedXml_AndIsOffWithoutOne()
        Dim sShown As String = ""
        Using ui As New UiScript
            ' The invoice page that opens on first activation is closed; the sign button is then
            ' clicked on FrmMain.
            ui.Answer("FrmBrowser", Sub(f) f.Close())
            ui.Answer("FrmMain", Sub(f) CType(f, FrmMain).ButtonSign.PerformClick())
            ui.Answer("FrmBrowser", Sub(f)
                                        Assert.Equal(0S, Priv(f, "iJob"))
                                        ' Job 0 with the signature title marks the signature view.
                                        Assert.Equal("查看数电发票的数字签名", f.Text)
                                        sShown = Priv(f, "sQR64")
                                        f.Close()
                                    End Sub)
            ui.Answer("FrmMain", Sub(f) f.Close())
            OnNewForm1("LoadReader", WriteInvoice("xml"))
            ui.Check()
        End Using
        Assert.Equal("<?xml version=""1.0"" encoding=""UTF-8""?>" & sSignature, sShown)

        Dim blnSign As Boolean = True
        Using ui As New UiScript
            ui.Answer("FrmBrowser", Sub(f) f.Close())
            ui.Answer("FrmMain", Sub(f)
                                     blnSign = CType(f, FrmMain).ButtonSign.Enabled
                                     f.Close()
                                 End Sub)
            ' An unsigned invoice, written as .inv, must leave the sign button disabled.
            OnNewForm1("LoadReader", WriteInvoice("inv", InvoiceXml("")))
            ui.Check()
        End Using
        Assert.False(blnSign)
    End Sub

    <Fact>
    Public Sub Check_OpensTheVerificationSite()
        Using ui As New UiScript
            ui.Answer("FrmBrowser", Sub(f) f.Close())
            ui.Answer("FrmMain", Sub(f)
                                     ' The check button runs the browser lookup; the log must show
                                     ' the tax verification site opened.
                                     CType(f, FrmMain).ButtonCheck.PerformClick()
                                     f.Close()
                                 End Sub)
            OnNewForm1("LoadReader", WriteInvoice("inv"))
            ui.Check()
        End Using
        Assert.True(LogShows("browser https://inv-veri.chinatax.gov.cn/index.html"))
    End Sub

    <Theory>
    <InlineData("inv", "<Invoice><No>1</No></Invoice>")>
    <InlineData("ofd", "")>
    Public Sub NoInvoiceData_SaysSo_AndCloses(ByVal sKind As String, ByVal sXml As String)
        Dim sMsg As String = ""
        Using ui As New UiScript
            ' Only the message is answered. No browser window opens, and FrmMain closes on its
            ' own.
            ui.AnswerMessage(DialogResult.OK, Sub(s) sMsg = s)
            OnNewForm1("LoadReader", WriteInvoice(sKind, sXml))
            ui.Check()
        End Using
        Assert.StartsWith("未能读取发票数据", sMsg)
    End Sub
End Class
