Imports System.Reflection

<Assembly: CollectionBehavior(DisableTestParallelization:=True)>

''' <summary>
''' Answers the windows that a job opens, as a person would: each step waits until a visible form
''' of the named type is on top, then runs its action on it (read it, then close it or drive it on).
''' A step not reached within 15 s, a window left open 15 s after the last step, or an action
''' that fails, is recorded and its window closed.
''' </summary>
Friend Class UiScript
    Implements IDisposable
    Private ReadOnly tmrTick As New Timer With {.Interval = 100}
    Private ReadOnly qSteps As New Queue(Of KeyValuePair(Of String, Action(Of Form)))
    Private iWaited As Integer = 0
    Private frmLastTop As Form
    Private ReadOnly lstErrors As New List(Of String)

    Public Sub New()
        AddHandler tmrTick.Tick, AddressOf OnTick
        tmrTick.Start()
    End Sub

    Public Function Answer(ByVal sFormType As String, ByVal actStep As Action(Of Form)) As UiScript
        qSteps.Enqueue(New KeyValuePair(Of String, Action(Of Form))(sFormType, actStep))
        Return Me
    End Function

    ''' <summary>Answers a message box with the button given, handing its text to actText.</summary>
    Public Function AnswerMessage(ByVal dlgResult As DialogResult, Optional ByVal actText As Action(Of String) = Nothing) As UiScript
        Return Answer("MessageBoxForm", Sub(f)
                                            If actText IsNot Nothing Then actText(MsgText(f))
                                            f.DialogResult = dlgResult
                                        End Sub)
    End Function

    Private Sub OnTick(sender As Object, e As EventArgs)
        Dim frmTop As Form = Application.OpenForms.Cast(Of Form)().LastOrDefault(Function(f) f.Visible)
        ' A window is answered once it has stayed on top for a tick, so that it is fully shown.
        Dim blnSettled As Boolean = frmTop IsNot Nothing AndAlso frmTop Is frmLastTop
        frmLastTop = frmTop
        If blnSettled AndAlso qSteps.Count > 0 AndAlso frmTop.GetType.Name = qSteps.Peek.Key Then
            iWaited = 0
            Dim actStep As Action(Of Form) = qSteps.Dequeue.Value
            ' Posted, not run here: the timer ticks again while a window that the step opens is up.
            frmTop.BeginInvoke(Sub()
                                   Try
                                       actStep(frmTop)
                                   Catch ex As Exception
                                       lstErrors.Add(ex.ToString)
                                       frmTop.Close()
                                   End Try
                               End Sub)
            Return
        End If
        If qSteps.Count = 0 AndAlso frmTop Is Nothing Then Return
        iWaited += 1
        If iWaited < 150 Then Return
        iWaited = 0
        Dim sWaiting As String = "nothing"
        If qSteps.Count > 0 Then sWaiting = qSteps.Dequeue.Key
        Dim sOnTop As String = "none"
        If frmTop IsNot Nothing Then sOnTop = frmTop.GetType.Name & " " & MsgText(frmTop) : frmTop.Close()
        lstErrors.Add("waiting for " & sWaiting & ", on top: " & sOnTop)
    End Sub

    ''' <summary>Every step was answered and none failed.</summary>
    Public Sub Check()
        Assert.True(lstErrors.Count = 0, String.Join(vbLf, lstErrors))
        Assert.Empty(qSteps.Select(Function(kv) kv.Key))
    End Sub

    Public Sub Dispose() Implements IDisposable.Dispose
        tmrTick.Stop()
        tmrTick.Dispose()
    End Sub

    Private Shared Function MsgText(ByVal frm As Form) As String
        If frm.GetType.Name <> "MessageBoxForm" Then Return ""
        Return CStr(Priv(frm, "msgbox_text"))
    End Function
End Class

Friend Module Reach
    Public Function Priv(ByVal obj As Object, ByVal sName As String) As Object
        Dim fld As FieldInfo = obj.GetType.GetField(sName, BindingFlags.NonPublic Or BindingFlags.Public Or BindingFlags.Instance)
        Return fld.GetValue(obj)
    End Function

    Public Sub SetPriv(ByVal obj As Object, ByVal sName As String, ByVal value As Object)
        obj.GetType.GetField(sName, BindingFlags.NonPublic Or BindingFlags.Instance).SetValue(obj, value)
    End Sub

    ''' <summary>Calls a private method or handler as the program does.</summary>
    Public Function CallPrivate(ByVal obj As Object, ByVal sName As String, ParamArray args() As Object) As Object
        Return obj.GetType.GetMethod(sName, BindingFlags.NonPublic Or BindingFlags.Instance).Invoke(obj, args)
    End Function

    ''' <summary>Calls a private method of a new Form1, which is disposed after.</summary>
    Public Function OnNewForm1(ByVal sName As String, ParamArray args() As Object) As Object
        Using frm As New Form1
            Return CallPrivate(frm, sName, args)
        End Using
    End Function

    ''' <summary>
    ''' A new empty folder, made the working folder with a C: folder in it that stands in for drive
    ''' C: (C:\XML365 and its Received folder), and the user profile of the program's settings.
    ''' </summary>
    Public Function NewPlace() As String
        Dim sRoot As String = Path.Combine(Path.GetTempPath, "invtest-" & Guid.NewGuid.ToString("N"))
        Directory.CreateDirectory(Path.Combine(sRoot, "C:", "XML365", "Received"))
        Directory.CreateDirectory(Path.Combine(sRoot, "profile"))
        Environment.CurrentDirectory = sRoot
        ModThis.sUserPath = Path.Combine(sRoot, "profile")
        ModThis.sPath4db = ""
        ModThis.sPath4App = "C:\XML365"
        Return sRoot
    End Function

    Public Function StubsLog() As String
        Dim sFile As String = Environment.GetEnvironmentVariable("STUBS_LOG")
        If Not File.Exists(sFile) Then Return ""
        Return File.ReadAllText(sFile)
    End Function

    ''' <summary>Waits up to 5 s for a line in the stand-ins' log.</summary>
    Public Function LogShows(ByVal sLine As String) As Boolean
        For i As Integer = 1 To 50
            If StubsLog.Contains(sLine) Then Return True
            Threading.Thread.Sleep(100)
            Application.DoEvents()
        Next
        Return False
    End Function
End Module
