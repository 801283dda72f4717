' Holds program-wide state and shared helpers: public fields for the current invoice and paths, a
' key/value settings store kept as XML in Dorvera.tbl under sUserPath, DataTable builders driven
' by type-code strings, browser-window lookup, and small UI helpers. GetQFSettings and
' SaveQFSettings both rebuild the same two-column table through MakeMyTable, so the file's schema
' depends on that call. sUserPath must be set before any settings call. Locate2Edge and
' GetFilesLocation cache their results in sName4IE and sPath4db and persist them through
' SaveQFSettings.
Imports System.IO
Imports System.Environment
Imports System.Data.OleDb
Imports System.Threading
Imports System.ComponentModel
Imports System.Security.Permissions
Imports System.Drawing
Module ModThis
    Public Const sMyVer As String = "1.62"
    Public sUser As String '=========用户名称，可以是登录用的

    '记录发票信息，全局可用，给外部调用，刷新时更新
    Public sUserPath As String
    Public sTableHeadings As String = "" '列表头
    ''' <summary>
    ''' Set by Locate2Edge: 0 means no window was found yet, 1 means a page was just launched, and
    ''' any larger value is the PID of a matching window.
    ''' </summary>
    Public iStartedBrowser As Integer = 0
    ''' <summary>
    ''' Process name of the browser whose window matched; once learned, it is saved under IETYPE and
    ''' searched first on later calls.
    ''' </summary>
    Public sName4IE As String = "" 'Default is from settings
    Public sAppStart As String = "" '程序启动信息
    Public sNote As String = "" '备注信息
    Public sPath4db As String = "" '数据库的存放路径
    Public sKPR As String = ""
    Public sTaxID As String = ""
    Public sRegID As String = ""
    Public iTypeVer As Short = 0
    Public sInvType As String = "" '标识发票和定额发票，0为发票，0333为增值税发票
    Public sInvNo As String '发票号码
    Public sKPRQ As String '开票日期
    Public sVCODE As String '校验码后六位
    Public sAmt As String '不含税金额
    Public sTotal As String '含税金额
    Public sTotTax As String  '税额
    Public sCapital As String = "" '大写总计
    Public sPath4App As String = ""
    Public sPath4PNG As String = ""
    Public sFPDM As String '发票代码

    ''' <summary>
    ''' iType selects the window-title fragment and the page: 1 and 20 have their own pairs, and
    ''' every other value uses the default. Every path returns 1.
    ''' </summary>
    Public Function Locate2Edge(Optional iType As Short = 0) As Short
        Dim sEndTitle As String = "国家税务总局全国"
        Dim sURL As String = "https://inv-veri.chinatax.gov.cn/index.html"
        If iType = 1 Then
            sEndTitle = "深圳市税务局网上"
            sURL = "https://etax.shenzhen.chinatax.gov.cn/BsfwtWeb/apps/views/fp/fpcy/fp_fpcy.html"
        ElseIf iType = 20 Then
            sEndTitle = "财政电子票据查验"
            sURL = "http://pjcy.mof.gov.cn"
        End If

        Dim iFound As Short = 0
        iStartedBrowser = 0 '先标记为0,Edge.exe
        Dim BrowserList() As Process
        ' Fast path: only processes carrying the cached name are checked, and windowless processes
        ' (empty title) are skipped.
        If Not String.IsNullOrEmpty(sName4IE) Then
            BrowserList = Process.GetProcessesByName(sName4IE)
            If BrowserList.Length > 0 Then
                For Each Process1 As Process In BrowserList
                    If Process1.MainWindowTitle.Length = 0 Then Continue For

                    If Process1.MainWindowTitle.Contains(sEndTitle) Then
                        iStartedBrowser = Process1.Id
                        Exit For
                    End If
                Next
                ' Testing for more than 1 separates a real PID from the "launched" marker 1.
                If iStartedBrowser > 1 Then
                    AppActivate(iStartedBrowser)
                    Return 1
                End If
            End If
        End If

        ' Full scan of all processes; the first titled match wins, and its process name is cached
        ' and saved so that the next call can use the fast path.
        Dim ProcessList() As Process = Process.GetProcesses
        If ProcessList.Length > 0 Then
            For Each Process1 As Process In ProcessList
                If Process1.MainWindowTitle.Length > 0 Then
                    If Process1.MainWindowTitle.Contains(sEndTitle) Then
                        iFound = 1
                        iStartedBrowser = Process1.Id
                        sName4IE = Process1.ProcessName
                        SaveQFSettings("IETYPE", sName4IE, 1)
                        Exit For
                    End If
                End If
            Next

            If iStartedBrowser > 1 Then
                AppActivate(iStartedBrowser)
            End If
        End If

        ' iFound is set only by the full scan; a fast-path match has already returned above.
        If iFound > 0 Then
            '对已有的窗口执行激活
            Return 1
        End If
        '尝试使用OpenUrl打开
        Process.Start(sURL)
        iStartedBrowser = 1
        System.Threading.Thread.Sleep(1500)
        Return 1

    End Function

    ''' <summary>
    ''' Reads the whole file on each call and looks up by primary key. It returns an empty string
    ''' for a blank item, a missing file, an empty table, an unknown key, or a null value.
    ''' </summary>
    Public Function GetQFSettings(sItem As String, Optional iUserType As Short = 0) As String
        If sItem.Trim.Length < 1 Then Return ""
        Dim sFileName As String = ""
        sFileName = sUserPath & "\Dorvera.tbl"
        If My.Computer.FileSystem.FileExists(sFileName) Then
            ' blnQID False gives exactly Item and F1 as string columns with Item as primary key,
            ' matching what SaveQFSettings writes, so Rows.Find works after ReadXml.
            Dim DataTable1 As DataTable = MakeMyTable("Dorvera", 0, "Item,F1", "@@", False, False, ",")
            DataTable1.ReadXml(sFileName)
            If DataTable1.Rows.Count < 1 Then Return ""
            Dim DataRow1 As DataRow
            DataRow1 = DataTable1.Rows.Find(sItem)
            Dim sOut As String
            If DataRow1 Is Nothing Then
                sOut = ""
            Else
                If IsDBNull(DataRow1(1)) Then
                    sOut = ""
                Else
                    sOut = DataRow1(1)
                End If

            End If
            DataTable1.Dispose()
            Return sOut
        End If
        Return ""
    End Function
    ''' <summary>
    ''' Writes the file only when the key is new or its value changed. Once the item is non-blank,
    ''' iAppend always ends at 1, so the result is True unless an exception escapes.
    ''' </summary>
    Public Function SaveQFSettings(sItem As String, sDesc As String, Optional iUserType As Short = 0) As Boolean
        If sItem.Trim.Length < 1 Then Return False
        Dim sFileName As String = sUserPath & "\Dorvera.tbl"
        Dim DataTable1 As DataTable = MakeMyTable("Dorvera", 0, "Item,F1", "@@", False, False, ",")
        If My.Computer.FileSystem.FileExists(sFileName) Then
            DataTable1.ReadXml(sFileName)
        End If
        Dim DataRow1 As DataRow
        Dim iAppend As Integer = 0
        With DataTable1
            If .Rows.Count > 0 Then
                DataRow1 = .Rows.Find(sItem)
                If (DataRow1 IsNot Nothing) Then
                    ' A stored null never equals sDesc and is overwritten; an equal value skips
                    ' the disk write entirely.
                    If Not Object.Equals(DataRow1(1), sDesc) Then
                        DataRow1(1) = sDesc
                        .AcceptChanges()
                        .WriteXml(sFileName)
                    End If
                    iAppend = 1
                End If
            End If
            If iAppend = 0 Then
                ' Also covers a missing or empty file: the first save creates the file with this
                ' single row.
                DataRow1 = .NewRow
                DataRow1(0) = sItem
                DataRow1(1) = sDesc
                .Rows.Add(DataRow1)
                .AcceptChanges()
                .WriteXml(sFileName)
                iAppend = 1
            End If
            .Dispose()
        End With
        If iAppend > 0 Then
            Return True
        Else
            Return False
        End If
    End Function


    ''' <summary>
    ''' sDataType holds one code per field by position; a single character applies to every field,
    ''' and positions past the end of a longer string fall back to String. Example: fields
    ''' "Name,Qty,Price" with "@#." give String, Int32 (default 0) and Double (default 0).
    ''' </summary>
    Public Function MakeMyTable(TableName As String, PKeyIndex As Integer, sFieldNames As String, Optional sDataType As String = "@", Optional blnAutoID As Boolean = False, Optional blnQID As Boolean = True, Optional sDelimiter As String = ",") As DataTable
        Dim iDataLen As Integer = 0
        Dim dt As New DataTable(TableName)
        ' The optional leading Int32 column is named QID, or LID when the field list already
        ' contains "QID" anywhere as text; it shifts column indexes, so PKeyIndex counts it.
        If blnQID Then
            Dim dcID As New DataColumn
            With dcID
                .DataType = System.Type.GetType("System.Int32")
                If sFieldNames.Contains("QID") Then
                    .ColumnName = "LID"
                Else
                    .ColumnName = "QID"
                End If
                ' Only with blnAutoID does the ID column become read-only, unique and
                ' auto-incrementing.
                .ReadOnly = blnAutoID
                .Unique = blnAutoID
                .AutoIncrement = blnAutoID
            End With
            dt.Columns.Add(dcID)
        End If
        If String.IsNullOrEmpty(sFieldNames) Then
            sFieldNames = "Item" & sDelimiter & "F1"
        End If
        Dim dcArray As String() = sFieldNames.Split(sDelimiter)
        If Not String.IsNullOrEmpty(sDataType) Then iDataLen = sDataType.Length
        Dim cDataType As Char
        ' With a one-character code, cDataType is set once here and the per-field branch below is
        ' skipped, so every column shares it.
        If iDataLen = 1 Then cDataType = sDataType
        Dim i As Integer
        For i = 0 To UBound(dcArray)
            ' Skipped empty names still advance i, so codes stay aligned to the original
            ' positions: "A,,B" with "#@." gives A Int32 and B Double.
            If dcArray(i).Length < 1 Then Continue For

            Dim dcColumn As New DataColumn
            With dcColumn
                If iDataLen > 0 Then
                    Try
                        If iDataLen > 1 Then
                            If i < iDataLen Then
                                cDataType = sDataType.Substring(i, 1)
                            Else
                                cDataType = "@"c
                            End If
                        End If
                        Select Case cDataType
                            ' Digits and symbols are alternative spellings of the same types; any
                            ' code not listed falls to String.
                            Case "@"c, "0"c, "G"c
                                .DataType = System.Type.GetType("System.String")
                            Case "#"c, "1"c
                                .DataType = System.Type.GetType("System.Int32")
                                .DefaultValue = 0
                            Case "."c, "2"c
                                .DataType = System.Type.GetType("System.Double")
                                .DefaultValue = 0
                            Case "3"c, "D"c, "Y"c, "M"c
                                .DataType = System.Type.GetType("System.DateTime")
                            Case "5"c, "B"c
                                .DataType = System.Type.GetType("System.Boolean")
                                .DefaultValue = False
                            Case Else
                                .DataType = System.Type.GetType("System.String")
                        End Select
                    Catch ex As Exception
                        .DataType = System.Type.GetType("System.String")
                    End Try
                Else
                    .DataType = System.Type.GetType("System.String")
                End If

                .ColumnName = dcArray(i).Trim
                .ReadOnly = False
                .Unique = False
            End With
            dt.Columns.Add(dcColumn)
        Next
        ' -1 leaves the table without a key; any other value selects a single-column key from the
        ' final column list.
        If PKeyIndex > -1 Then
            Dim pk(0) As DataColumn
            pk(0) = dt.Columns(PKeyIndex)
            dt.PrimaryKey = pk
        End If
        Return dt
    End Function
    ''' <summary>
    ''' Type codes are ".", "#", "@" and "D"; any other code leaves the column's type unset. For
    ''' numbers, an empty default becomes 0, a default starting with "n" leaves none, and anything
    ''' else is converted, so non-numeric text throws. For dates, "today" uses the current date.
    ''' </summary>
    Public Sub Append1Column(ByRef dt As DataTable, sFldName As String, Optional sType As String = "#", Optional sDefault As String = "")
        Dim dcColumn As New DataColumn
        With dcColumn
            .ColumnName = sFldName
            .ReadOnly = False
            .Unique = False
            Select Case sType
                Case "."
                    .DataType = System.Type.GetType("System.Double")
                    If String.IsNullOrEmpty(sDefault) Then
                        .DefaultValue = 0
                    ElseIf Not sDefault.ToLower.StartsWith("n") Then
                        .DefaultValue = CDbl(sDefault)
                    End If
                Case "#"
                    .DataType = System.Type.GetType("System.Int32")
                    If String.IsNullOrEmpty(sDefault) Then
                        .DefaultValue = 0
                    ElseIf Not sDefault.ToLower.StartsWith("n") Then
                        .DefaultValue = CInt(sDefault)
                    End If
                Case "@"
                    .DataType = System.Type.GetType("System.String")
                    .DefaultValue = sDefault
                Case "D"
                    .DataType = System.Type.GetType("System.DateTime")
                    If Not String.IsNullOrEmpty(sDefault) Then
                        If sDefault.ToLower.Equals("today") Then
                            .DefaultValue = Today()
                        Else
                            .DefaultValue = CDate(sDefault)
                        End If
                    End If
            End Select
        End With
        dt.Columns.Add(dcColumn)
    End Sub
    Public Function GetFilesLocation() As Short
        ' A cached path short-circuits; otherwise the saved setting is used only if that directory
        ' still exists.
        If Not String.IsNullOrEmpty(sPath4db) Then Return 1
        Dim sCurPath As String = GetQFSettings("Path4Received", 2)

        Dim sPath2 As String

        If (Not String.IsNullOrEmpty(sCurPath)) AndAlso My.Computer.FileSystem.DirectoryExists(sCurPath) Then
            sPath4db = sCurPath
            Return 1
        End If

        '前一版本部分目录
        Dim sPath1 As String = "C:\XML365"
        With My.Computer.FileSystem
            Try
                If Not .DirectoryExists(sPath1) Then .CreateDirectory(sPath1)
            Catch ex As Exception
                Return 0
            End Try
        End With

        sPath2 = sPath1 & "\Received"
        Dim iReturn As Short = 1
        With My.Computer.FileSystem
            If Not .DirectoryExists(sPath2) Then
                Try '避免路径有空格等时出错，否则整个程序将退出
                    .CreateDirectory(sPath2)
                Catch ex As Exception
                    iReturn = 0
                End Try
            End If
        End With
        If iReturn = 0 Then
            Return 0
        End If

        ' The trailing backslash is stored too, so callers can append file names directly.
        sPath4db = sPath2 & "\"

        SaveQFSettings("Path4Received", sPath4db, 2)
        Return 1
    End Function

    ''' <summary>
    ''' Returns the letters of fixed drives concatenated, such as "CD" for C: and D:; removable and
    ''' network drives are left out.
    ''' </summary>
    Public Function GetFixedDrivesList() As String
        Dim sList1 As String = ""
        With My.Computer.FileSystem.Drives
            Dim iDisk As Integer
            For iDisk = 0 To .Count - 1
                If .Item(iDisk).DriveType = DriveType.Fixed Then
                    sList1 &= .Item(iDisk).Name.Substring(0, 1)
                End If
            Next
        End With
        Return sList1
    End Function
    ''' <summary>
    ''' With both defaults True nothing changes; the font is underlined only when blnBold is False,
    ''' and the new font carries underline as its only style.
    ''' </summary>
    Public Sub HandleLabelEnter(ByRef sender As Label, Optional blnUnderLine As Boolean = True, Optional blnBold As Boolean = True)
        With sender
            If blnUnderLine And blnBold Then
                Return
            End If
            If blnUnderLine Then
                .Font = New Drawing.Font(.Font, FontStyle.Underline)
            End If
        End With
    End Sub
    ''' <summary>
    ''' Skips the reset when blnBold is True; otherwise the style returns to Regular, removing any
    ''' underline or bold.
    ''' </summary>
    Public Sub HandleLabelLeave(ByRef sender As Label, Optional blnBold As Boolean = False)
        With sender
            If blnBold Then Return
            .Font = New Drawing.Font(.Font, FontStyle.Regular)
        End With
    End Sub
    ''' <summary>
    ''' Replaces all menu items and returns their count, or -1 for an empty list; tab is the default
    ''' separator, so "A", tab, "B" gives 2 items, and empty segments become blank items.
    ''' </summary>
    Public Function SetContextMenuItems(ByRef ContextMenu1 As ContextMenuStrip, sItemList As String, Optional sChar4Split As String = "") As Integer
        If sItemList.Length < 1 Then Return -1 '没有选项切换，无效

        If String.IsNullOrEmpty(sChar4Split) Then
            sChar4Split = vbTab
        End If

        Dim upper1 As Integer
        Dim sSplitArray As String() = sItemList.Split(sChar4Split)
        upper1 = UBound(sSplitArray)

        Dim ii As Integer

        With ContextMenu1
            .Items.Clear()
            For ii = 0 To upper1
                .Items.Add(sSplitArray(ii))
            Next
        End With
        Return upper1 + 1
    End Function

    ''' <summary>
    ''' Sets sRegID from an ID: under 10 characters leaves it unchanged, and a first character other
    ''' than "9" clears it. Otherwise it takes the two characters at index 2, widened to four for
    ''' five listed prefixes. Example: "91440300..." gives "4403" and "91110000..." gives "11".
    ''' </summary>
    Public Sub GetTaxRegion(sVendorID As String)
        Dim sAreaID As String

        If sVendorID.Length < 10 Then Exit Sub
        If Not sVendorID.StartsWith("9") Then
            sRegID = ""
            Exit Sub
        End If

        sAreaID = sVendorID.Substring(2, 2)

        sRegID = sAreaID
        Select Case sAreaID
            Case "21"
                If sVendorID.Substring(2, 4) = "2102" Then
                    sRegID = sVendorID.Substring(2, 4)
                End If
            Case "33"
                If sVendorID.Substring(2, 4) = "3302" Then
                    sRegID = sVendorID.Substring(2, 4)
                End If
            Case "35"
                If sVendorID.Substring(2, 4) = "3502" Then
                    sRegID = sVendorID.Substring(2, 4)
                End If
            Case "37"
                If sVendorID.Substring(2, 4) = "3702" Then
                    sRegID = sVendorID.Substring(2, 4)
                End If
            Case "44"
                If sVendorID.Substring(2, 4) = "4403" Then
                    sRegID = sVendorID.Substring(2, 4)
                End If
            Case Else

        End Select

    End Sub



    ''' <summary>
    ''' Returns the Id of the last process found with that name, or 0 when none exists; only
    ''' "eTax365" has a second name to try.
    ''' </summary>
    Public Function GetProcessIDof(sKeyWord As String) As Integer
        Dim ProcessList() As Process = Process.GetProcessesByName(sKeyWord)
        If ProcessList.Length = 0 AndAlso sKeyWord = "eTax365" Then
            sKeyWord = "TaxBrowser"
            ProcessList = Process.GetProcessesByName(sKeyWord)
            If ProcessList.Length = 0 Then
                Return 0
            End If
        End If
        Dim ii As Integer = 0
        For Each ProcessOne As Process In ProcessList
            ii = ProcessOne.Id
        Next
        Return ii
    End Function


End Module
