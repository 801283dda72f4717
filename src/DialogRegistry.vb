' Registers this application's file associations for the current user when the dialog loads, then
' closes the dialog straight away. The load handler calls MakeAssociation for .xml and then for
' .inv. Each call writes, in order, an App Paths entry for the exe, a ProgID with a shell open
' command under Software\Classes, the extension's default value, and the Explorer FileExts
' OpenWithProgids entry. The .inv call also adds its ProgID to .ofd through Try2OpenWithProgID.
' Q_Path4App and Q_Job must be set before the form loads, and the Activated handler turns the .inv
' result into the dialog result.
Imports Microsoft.Win32
Imports System.Runtime.InteropServices
Public Class DialogRegistry

    ''' <summary>
    ''' The Activated handler closes the dialog only while this is below 1.
    ''' </summary>
    Private iLoaded As Int16 = 0
    Private sPath4App As String = ""
    ''' <summary>
    ''' Holds the result of the last MakeAssociation call in Load, which is the .inv call. A value
    ''' of 10 means that call got past the App Paths step.
    ''' </summary>
    Private iResult As Integer = 0
    ''' <summary>
    ''' When this is 1, MakeAssociation returns 10 right after the extension key if neither the
    ''' ProgID nor the extension key needed a change. That skips the FileExts and .ofd steps.
    ''' </summary>
    Private iJob As Int16 = 0

    ''' <summary>
    ''' Declares the shell function that MakeAssociation and RegisterFileType4OFD0 call after
    ''' writing, so Explorer picks up changed associations.
    ''' </summary>
    <DllImport("shell32.dll", EntryPoint:="SHChangeNotify")>
    Private Shared Sub SHChangeNotify(eventId As Int32, flags As Int32, item1 As IntPtr, item2 As IntPtr)
    End Sub

    ''' <summary>
    ''' The kind of an OpenWithProgids entry: REG_NONE on Windows. Mono's registry has no REG_NONE,
    ''' so there the entry is an empty REG_BINARY value; only its name is read.
    ''' </summary>
    Private Shared ReadOnly kindProgID As RegistryValueKind = If(Environment.OSVersion.Platform = PlatformID.Win32NT, RegistryValueKind.None, RegistryValueKind.Binary)

    Public WriteOnly Property Q_Job As Int16
        Set(value As Int16)
            iJob = value
        End Set
    End Property
    ''' <summary>
    ''' Set this to the application folder, without a trailing backslash, before the form loads. For
    ''' example, "C:\App" gives the command ""C:\App\InvoiceReader.exe" "%1"", both paths quoted so
    ''' that a space keeps each one argument. An empty value gives ""\InvoiceReader.exe" "%1"".
    ''' </summary>
    Public WriteOnly Property Q_Path4App As String
        Set(value As String)
            sPath4App = value
        End Set
    End Property

    Private Sub OK_Button_Click(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles OK_Button.Click
        Me.DialogResult = System.Windows.Forms.DialogResult.OK
        Me.Close()
    End Sub

    Private Sub Cancel_Button_Click(ByVal sender As System.Object, ByVal e As System.EventArgs)
        Me.DialogResult = System.Windows.Forms.DialogResult.Cancel
        Me.Close()
    End Sub

    ''' <summary>
    ''' Runs both registrations before the form is shown. Only the .inv call passes iExtra 1, so
    ''' only that call can reach the .ofd step.
    ''' </summary>
    Private Sub DialogRegistry_Load(sender As Object, e As EventArgs) Handles MyBase.Load
        iResult = MakeAssociation(".xml", 0)
        iResult = MakeAssociation(".inv", 1)
    End Sub

    ''' <summary>
    ''' Closes the dialog on activation. DialogResult becomes OK only when the .inv registration
    ''' returned 10.
    ''' </summary>
    Private Sub DialogRegistry_Activated(sender As Object, e As EventArgs) Handles MyBase.Activated
        If iLoaded < 1 Then
            If iResult = 10 Then
                Me.DialogResult = System.Windows.Forms.DialogResult.OK
            End If
            Me.Close()
        End If
    End Sub

    ''' <summary>
    ''' Returns 0 when the App Paths key cannot be opened or created, and 10 otherwise. iDone tracks
    ''' whether anything was written: 0 means nothing changed, 1 means a value was written, and 2
    ''' means the ProgID's Shell key already exists and its command must be checked.
    ''' </summary>
    Private Function MakeAssociation(Optional sExt As String = ".inv", Optional iExtra As Int16 = 0) As Int16
        Dim xKey As RegistryKey
        Dim sProgID As String = "Inv.Document"
        Dim sDESC As String = "XML格式数电票"
        Dim sExeName As String = "InvoiceReader.exe"
        ' 1 for .xml and 2 for any other extension; it only gates the .ofd step.
        Dim iExtType As Int16 = 2
        Dim iStep As Int16 = 0
        Dim iDone As Int16 = 0
        Dim byteArray() As Byte

        ' Only .xml gets its own ProgID and description; every other extension uses the defaults
        ' above.
        Select Case sExt
            Case ".xml"
                sProgID = "XML.Document"
                sDESC = "XML文件或数电票"
                iExtType = 1
        End Select

        Try
            ' Opens the key writable, creating App Paths if it is missing. Any exception is
            ' swallowed and leaves iStep at 0, which the check below turns into a return of 0.
            xKey = Registry.CurrentUser.OpenSubKey("Software\Microsoft\Windows\CurrentVersion\App Paths", True)
            If xKey Is Nothing Then
                xKey = Registry.CurrentUser.OpenSubKey("Software\Microsoft\Windows\CurrentVersion", True).CreateSubKey("App Paths")
            End If
            iStep = 1
        Catch ex As Exception
        End Try

        If iStep < 1 Then
            MakeAssociation = iStep
            Exit Function
        End If
        If xKey Is Nothing Then
            MakeAssociation = 0
            Exit Function
        End If

        ' The exe's App Paths default value and its Path value are overwritten on every call. For
        ' example, "C:\App" gives "C:\App\<exe>" and "C:\App\".
        If xKey.OpenSubKey(sExeName) Is Nothing Then
            Dim tempKey As RegistryKey = xKey.CreateSubKey(sExeName)
            tempKey.SetValue("", sPath4App + "\" + sExeName)
            tempKey.SetValue("Path", sPath4App + "\")
            tempKey.Close()
        Else
            With xKey.OpenSubKey(sExeName, True)
                .SetValue("", sPath4App + "\" + sExeName)
                .SetValue("Path", sPath4App + "\")
                .Close()
            End With
        End If
        xKey.Close()


        ' Software\Classes under HKEY_CURRENT_USER holds per-user ProgIDs and extensions, so no
        ' administrator rights are needed.
        xKey = Registry.CurrentUser.OpenSubKey("Software\Classes", True)
        If xKey.OpenSubKey(sProgID) Is Nothing Then
            Dim tempKey As RegistryKey = xKey.CreateSubKey(sProgID)
            tempKey.SetValue("", sDESC)
            tempKey.CreateSubKey("Shell").CreateSubKey("Open").CreateSubKey("Command").SetValue("", """" + sPath4App + "\" + sExeName + """ ""%1""")
            iDone = 1
        Else
            With xKey.OpenSubKey(sProgID, True)
                ' An existing description is kept only if it contains "XML". The check is
                ' case-sensitive, and both descriptions used here pass it.
                If .GetValue("") Is Nothing Then
                    .SetValue("", sDESC)
                    iDone = 1
                Else
                    If Not .GetValue("").ToString.Contains("XML") Then
                        .SetValue("", sDESC)
                        iDone = 1
                    End If
                End If
                ' If the ProgID has no Shell key, the whole command chain is created. Otherwise
                ' iDone becomes 2 so that the existing command is checked below.
                If .OpenSubKey("Shell") Is Nothing Then
                    .CreateSubKey("Shell").CreateSubKey("Open").CreateSubKey("Command").SetValue("", """" + sPath4App + "\" + sExeName + """ ""%1""")
                    iDone = 1
                Else
                    iDone = 2
                End If
                .Close()
            End With
            If iDone = 2 Then
                Try
                    ' CreateSubKey opens any existing Open and Command keys or creates the missing
                    ' ones. Exceptions here are swallowed, and iDone keeps its value.
                    With xKey.OpenSubKey(sProgID, True).CreateSubKey("Shell").CreateSubKey("Open").CreateSubKey("Command")
                        If .GetValue("") Is Nothing Then
                            .SetValue("", """" + sPath4App + "\" + sExeName + """ ""%1""")
                        Else
                            ' If the command already contains this exe's full path, quoted, it is
                            ' left as it is and iDone is set to 0.
                            If .GetValue("").ToString.Contains("""" + sPath4App + "\" + sExeName + """") Then
                                iDone = 0
                            Else
                                .SetValue("", """" + sPath4App + "\" + sExeName + """ ""%1""")
                            End If
                        End If
                        .Close()
                    End With
                Catch ex As Exception
                End Try
            End If

        End If

        ' The extension's default value points at the ProgID. An existing value is kept only if it
        ' contains "XML" (case-sensitive). For example, .xml set to "xmlfile" is rewritten to
        ' "XML.Document", and .inv set to "Inv.Document" is also rewritten and counted as a
        ' change.
        If xKey.OpenSubKey(sExt) Is Nothing Then
            xKey.CreateSubKey(sExt).SetValue("", sProgID)
            iDone = 1
        Else
            With xKey.OpenSubKey(sExt, True)
                If .GetValue("") Is Nothing Then
                    .SetValue("", sProgID)
                    iDone = 1
                Else
                    If Not .GetValue("").ToString.Contains("XML") Then
                        .SetValue("", sProgID)
                        iDone = 1
                    End If
                End If
            End With
        End If
        xKey.Close()
        ' Setting iDone to 0 here means the ProgID, the command and the extension key all matched,
        ' so with Q_Job set to 1 the call ends without touching FileExts.
        If iDone = 0 And iJob = 1 Then
            MakeAssociation = 10
            Exit Function
        End If


        ' This makes a zero-length array. Each OpenWithProgids entry is written as an empty value of
        ' kind kindProgID (REG_NONE on Windows), because Windows reads only the value name as a ProgID.
        ReDim byteArray(-1)
        ' Explorer's FileExts key is per-user. The extension key's default value is set to the
        ' ProgID every time, but only a new OpenWithProgids key or a new entry counts as a change.
        xKey = Registry.CurrentUser.OpenSubKey("Software\Microsoft\Windows\CurrentVersion\Explorer\FileExts", True)
        If xKey.OpenSubKey(sExt) Is Nothing Then
            Dim tempKey As RegistryKey = xKey.CreateSubKey(sExt)
            tempKey.SetValue("", sProgID)
            tempKey.CreateSubKey("OpenWithProgids").SetValue(sProgID, byteArray, kindProgID)
            iDone = 1
        Else
            With xKey.OpenSubKey(sExt, True)
                .SetValue("", sProgID)
                If .OpenSubKey("OpenWithProgids") Is Nothing Then
                    .CreateSubKey("OpenWithProgids").SetValue(sProgID, byteArray, kindProgID)
                    iDone = 1
                ElseIf (.OpenSubKey("OpenWithProgids").GetValue(sProgID, "N").ToString = "N") Then
                    .OpenSubKey("OpenWithProgids", True).SetValue(sProgID, byteArray, kindProgID)
                    iDone = 1
                End If
                .Close()
            End With
        End If
        xKey.Close()
        iStep = 10

        ' Only the non-.xml call with iExtra above 0 adds the ProgID to .ofd; that helper's return
        ' value is not used.
        If iExtType = 2 And iExtra > 0 Then
            Try2OpenWithProgID(".ofd")
        End If

        ' Both exits return 10, because iStep was set above. The shell is notified only when iDone
        ' is not 0.
        If iDone = 0 Then
            MakeAssociation = 10
            Exit Function
        End If

        ' SHCNE_ASSOCCHANGED with SHCNF_FLUSH tells the shell that file associations changed, and
        ' returns once the notification is handled.
        SHChangeNotify(&H8000000, &H1000, IntPtr.Zero, IntPtr.Zero)
        MakeAssociation = iStep
    End Function

    ''' <summary>
    ''' Adds the invoice ProgID to the OpenWithProgids list of the given extension under FileExts.
    ''' The key is opened read-only first and reopened writable only where a write is needed. It
    ''' returns 18 after creating the key or OpenWithProgids, 17 after adding the entry to an
    ''' existing list, and 0 when the entry already exists or a reopen fails.
    ''' </summary>
    Private Function Try2OpenWithProgID(ByVal sExt) As Int16
        Dim sProgID As String = "Inv.Document"
        Dim iStep As Int16 = 0
        Dim byteArray() As Byte = {}
        Dim sMainKey As String
        Dim xKey As RegistryKey

        sMainKey = "Software\Microsoft\Windows\CurrentVersion\Explorer\FileExts\" & sExt
        xKey = Registry.CurrentUser.OpenSubKey(sMainKey)
        ' If the extension key is missing, it is created with the entry. iStep 16 separates a
        ' failure after the key was created, which still closes it, from a failure before, which
        ' returns 0.
        If xKey Is Nothing Then
            Try
                xKey = Registry.CurrentUser.OpenSubKey("Software\Microsoft\Windows\CurrentVersion\Explorer\FileExts", True).CreateSubKey(sExt)
                iStep = 16
                xKey.CreateSubKey("OpenWithProgids").SetValue(sProgID, byteArray, kindProgID)
                iStep = 18
            Catch ex As Exception
                MsgBox("Failed to associate file extention " & sExt & " to this application." & vbCrLf & vbCrLf & ex.Message, vbInformation, "不能建立文件关联")
            End Try

            If iStep < 16 Then
                Try2OpenWithProgID = iStep
                Exit Function
            Else
                GoTo CloseKey
            End If
        End If

        ' The key was opened read-only, so it is closed and reopened writable before
        ' OpenWithProgids is created.
        If xKey.OpenSubKey("OpenWithProgids") Is Nothing Then
            xKey.Close()
            Try
                xKey = Registry.CurrentUser.OpenSubKey(sMainKey, True)
                iStep = 15
            Catch ex As Exception
            End Try
            If iStep < 15 Then
                Try2OpenWithProgID = iStep
                Exit Function
            Else
                xKey.CreateSubKey("OpenWithProgids").SetValue(sProgID, byteArray, kindProgID)
                iStep = 18
            End If
        ElseIf (xKey.OpenSubKey("OpenWithProgids").GetValue(sProgID, "N").ToString = "N") Then
            xKey.Close()
            Try
                xKey = Registry.CurrentUser.OpenSubKey(sMainKey & "\OpenWithProgids", True)
                iStep = 17
            Catch ex As Exception
            End Try
            If iStep < 17 Then
                Try2OpenWithProgID = iStep
                Exit Function
            End If
            xKey.SetValue(sProgID, byteArray, kindProgID)
        End If
CloseKey:
        xKey.Close()
        Try2OpenWithProgID = iStep
    End Function

    ''' <summary>
    ''' Registers .ofd machine-wide under HKEY_CLASSES_ROOT with ProgID OFD.Document, then adds that
    ''' ProgID to the user's FileExts OpenWithProgids. Unlike the other methods, it writes REG_NONE
    ''' directly rather than using kindProgID. It returns 0 when the first HKEY_CLASSES_ROOT step
    ''' fails, 18 after writing OpenWithProgids, and otherwise 11 or 12.
    ''' </summary>
    Private Function RegisterFileType4OFD0() As Int16
        Dim sExt As String = ".ofd"
        Dim sProgID As String = "OFD.Document"
        Dim sDESC As String = "OFD Document File"
        Dim sCmdLine As String
        Dim xKey As RegistryKey
        Dim iStep As Int16 = 0
        Dim byteArray() As Byte
        Dim sMainKey As String
        ReDim byteArray(-1)


        Try
            ' Existing .ofd and ProgID keys under HKEY_CLASSES_ROOT are left as they are; only
            ' missing keys are created. A failure of the first step shows a message box and
            ' returns 0.
            xKey = Registry.ClassesRoot.OpenSubKey(sExt, False)
            If xKey Is Nothing Then
                xKey = Registry.ClassesRoot.CreateSubKey(sExt)
                xKey.SetValue("", sProgID)
                xKey.SetValue("PerceivedType", "Document")
                xKey.CreateSubKey("OpenWithProgids").SetValue(sProgID, byteArray, RegistryValueKind.None)
                xKey.Close()
            Else
                xKey.Close()
            End If
            iStep = 11
        Catch ex As Exception
            MsgBox("需要以管理员身份运行这个程序.", vbInformation, "Step 11")
        End Try

        If iStep = 0 Then
            RegisterFileType4OFD0 = 0
            Exit Function
        End If

        ' Exceptions in the ProgID step are swallowed, leaving iStep at 11, and the method
        ' continues with the per-user FileExts step.
        Try
            xKey = Registry.ClassesRoot.OpenSubKey(sProgID, False)
            If xKey Is Nothing Then
                xKey = Registry.ClassesRoot.CreateSubKey(sProgID)
                xKey.SetValue("", sDESC)
                xKey.CreateSubKey("Shell").CreateSubKey("Open").CreateSubKey("Command").SetValue("", """" + sPath4App + "\InvoiceReader.exe"" ""%1""")
                xKey.Close()
            Else
                xKey.Close()
            End If
            iStep = 12
        Catch ex As Exception
        End Try

        sMainKey = "Software\Microsoft\Windows\CurrentVersion\Explorer\FileExts\" & sExt
        xKey = Registry.CurrentUser.OpenSubKey(sMainKey)
        If xKey Is Nothing Then
            Try
                xKey = Registry.CurrentUser.OpenSubKey("Software\Microsoft\Windows\CurrentVersion\Explorer\FileExts", True).CreateSubKey(sExt)
                iStep = 16
                xKey.CreateSubKey("OpenWithProgids").SetValue(sProgID, byteArray, RegistryValueKind.None)
                iStep = 18
            Catch ex As Exception
                MsgBox("Failed to associate file extention .ofd to this application." + vbCrLf + vbCrLf + ex.Message, vbInformation, "不能建立文件关联")
            End Try

            If iStep < 16 Then
                RegisterFileType4OFD0 = iStep
                Exit Function
            Else
                GoTo CloseKey
            End If
        End If

        If xKey.OpenSubKey("OpenWithProgids") Is Nothing Then
            Try
                xKey = Registry.CurrentUser.OpenSubKey(sMainKey, True)
                iStep = 15
            Catch ex As Exception
            End Try

            If iStep < 15 Then
                RegisterFileType4OFD0 = iStep
                Exit Function
            Else
                xKey.CreateSubKey("OpenWithProgids").SetValue(sProgID, byteArray, RegistryValueKind.None)
                iStep = 18
            End If
        Else
            ' When OpenWithProgids already exists, its entry is only read and nothing is written,
            ' so iStep stays 11 or 12.
            sCmdLine = xKey.OpenSubKey("OpenWithProgids").GetValue(sProgID, "N")
        End If

CloseKey:
        xKey.Close()
        SHChangeNotify(&H8000000, &H1000, IntPtr.Zero, IntPtr.Zero)
        RegisterFileType4OFD0 = iStep
    End Function

    ''' <summary>
    ''' Registers the exe under HKEY_CLASSES_ROOT\Applications with a friendly name, SupportedTypes
    ''' for .ofd, .zip and .xml, and a shell open command. iStep records progress: 1 means read
    ''' access, 2 means Applications is writable, 6 means the key was created and opened writable, 5
    ''' means the key already exists, and 10 means the command is in place. Failures return 0 or the
    ''' step reached.
    ''' </summary>
    Private Function RegisterThisApplication0() As Int16
        Dim xKey As RegistryKey
        Dim sMainKey As String
        Dim iStep As Int16 = 0

        sMainKey = "Applications\InvoiceReader.exe"

        Try
            xKey = Registry.ClassesRoot.OpenSubKey(sMainKey, False)
            iStep = 1
        Catch ex As Exception
            MsgBox("需要以管理员身份运行这个程序.", vbInformation, "Step 1")
        End Try

        If iStep = 0 Then
            RegisterThisApplication0 = 0
            Exit Function
        End If

        ' If the application key is missing, it is created through the writable Applications key,
        ' reopened writable after a 200 ms wait, and given SupportedTypes. Control then jumps to
        ' the command check with iStep 6 and a writable key.
        If xKey Is Nothing Then
            Try
                xKey = Registry.ClassesRoot.OpenSubKey("Applications", True)
                iStep = 2
            Catch ex As Exception
            End Try

            If iStep < 2 Then
                MsgBox("无法注册，需要以管理员身份运行", vbCritical, "Step 2")
                RegisterThisApplication0 = 0
                Exit Function
            Else
                Try
                    xKey.CreateSubKey("InvoiceReader.exe").SetValue("FriendlyAppName", "OFD全电发票阅读器")
                    xKey.Close()
                    Threading.Thread.Sleep(200)
                    xKey = Registry.ClassesRoot.OpenSubKey(sMainKey, True)
                    iStep = 6

                    Dim zKey As RegistryKey = xKey.CreateSubKey("SupportedTypes")
                    zKey.SetValue(".ofd", "")
                    zKey.SetValue(".zip", "")
                    zKey.SetValue(".xml", "")
                Catch ex As Exception
                    If iStep < 6 Then
                        MsgBox("需要以管理员身份运行这个程序." + vbCrLf + vbCrLf + ex.Message, vbInformation, "Step 3")
                    End If
                End Try

                If iStep < 6 Then
                    RegisterThisApplication0 = 0
                    Exit Function
                Else
                    GoTo CheckCommand
                End If
            End If

        End If

        ' If the key exists but lacks SupportedTypes, the types are written and the method returns
        ' 10 without checking the shell command.
        If xKey.OpenSubKey("SupportedTypes") Is Nothing Then

            Try
                xKey = Registry.ClassesRoot.OpenSubKey(sMainKey, True)
                iStep = 5
            Catch ex As Exception
                MsgBox("需要以管理员身份运行这个程序." + vbCrLf + vbCrLf + ex.Message, vbInformation, "Step 5")
            End Try

            If iStep < 5 Then
                RegisterThisApplication0 = 0
                Exit Function
            End If

            Dim OpenKey As RegistryKey = xKey.CreateSubKey("SupportedTypes")
            OpenKey.SetValue(".ofd", "")
            OpenKey.SetValue(".zip", "")
            OpenKey.SetValue(".xml", "")
            xKey.Close()
            RegisterThisApplication0 = 10
            Exit Function
        Else
            iStep = 5
        End If
CheckCommand:

        ' With iStep 5 the key came from the read-only open, so it is reopened writable before the
        ' command chain is created. With iStep 6 it is already writable.
        If xKey.OpenSubKey("shell\open\command") Is Nothing Then

            If iStep = 5 Then

                Try
                    xKey = Registry.ClassesRoot.OpenSubKey(sMainKey, True)
                    iStep = 6
                Catch ex As Exception
                End Try

                If iStep < 6 Then
                    RegisterThisApplication0 = iStep
                    Exit Function
                End If
            End If

            Try
                xKey.CreateSubKey("shell").CreateSubKey("open").CreateSubKey("command").SetValue("", """" + sPath4App + "\InvoiceReader.exe"" ""%1""")
                iStep = 10
                xKey.Close()
            Catch ex As Exception
            End Try

        Else
            ' An existing command that contains the quoted exe path is kept. For example, with
            ' Q_Path4App "C:\App", any command containing "\"C:\App\<exe>\"" counts as registered.
            If CStr(xKey.OpenSubKey("shell\open\command").GetValue("", "")).Contains("""" + sPath4App + "\InvoiceReader.exe""") Then
                iStep = 10
            End If

            If iStep < 10 Then
                Try
                    xKey = Registry.ClassesRoot.OpenSubKey(sMainKey & "\shell\open\command", True)
                    xKey.SetValue("", """" + sPath4App + "\InvoiceReader.exe"" ""%1""")
                    iStep = 10
                    xKey.Close()
                Catch ex As Exception
                    MsgBox("Failed to register this application for ofd file" + vbCrLf + vbCrLf + ex.Message, vbInformation, "shell open")
                End Try
            End If
        End If
        RegisterThisApplication0 = iStep
    End Function

    ''' <summary>
    ''' Shows a message and its step number in the dialog's two labels.
    ''' </summary>
    Private Sub ShowMessage(ByVal sMsg As String, ByVal iStep As Integer)
        Label1.Text = sMsg
        Label2.Text = "Step " + iStep.ToString
    End Sub

    ''' <summary>
    ''' Shows a fixed error message in Label1 and the failing step number in Label2.
    ''' </summary>
    Private Sub SetErrorMessage(ByVal iStep As Integer)
        Label1.Text = "需要以管理员身份来运行！"
        Label2.Text = "Error at Step " + iStep.ToString
    End Sub
End Class
