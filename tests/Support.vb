''' <summary>
''' What the tests share: the folders they work in, the answers to message boxes, the stand-ins
''' of stubs/ and the child run for the paths on which a program ends itself with End.
''' </summary>
Friend Module Support

    Friend Const Flags As Reflection.BindingFlags = Reflection.BindingFlags.Instance Or
        Reflection.BindingFlags.Static Or Reflection.BindingFlags.Public Or Reflection.BindingFlags.NonPublic

    ''' <summary>
    ''' The programs' own folder (Application.StartupPath): the runner's folder, where the tests
    ''' lay out the textures or the archive that a program expects beside it.
    ''' </summary>
    Friend ReadOnly Property Here As String
        Get
            Return Application.StartupPath
        End Get
    End Property

    Friend Function Stub(ParamArray parts() As String) As String
        Dim d = New DirectoryInfo(AppDomain.CurrentDomain.BaseDirectory)
        Do Until Directory.Exists(Path.Combine(d.FullName, "stubs"))
            d = d.Parent
        Loop
        Return Path.Combine({d.FullName, "stubs"}.Concat(parts).ToArray())
    End Function

    Friend Function NewTemp() As String
        Dim sDir = Path.Combine(Path.GetTempPath(), "zt-" & Guid.NewGuid().ToString("N").Substring(0, 8))
        Directory.CreateDirectory(sDir)
        Return sDir
    End Function

    Friend Sub CopyTree(sFrom As String, sTo As String)
        FileIO.FileSystem.CopyDirectory(sFrom, sTo, True)
    End Sub

    Friend Sub Remove(sPath As String)
        If Directory.Exists(sPath) Then Directory.Delete(sPath, True)
        If File.Exists(sPath) Then File.Delete(sPath)
    End Sub

    ''' <summary>Files named sName anywhere under sDir.</summary>
    Friend Function Under(sDir As String, sName As String) As String()
        If Not Directory.Exists(sDir) Then Return {}
        Return Directory.GetFiles(sDir, sName, SearchOption.AllDirectories)
    End Function

    ''' <summary>Runs the message loop until done() or the time is up.</summary>
    Friend Sub Pump(done As Func(Of Boolean), Optional nSeconds As Double = 20)
        Dim dtEnd = DateTime.Now.AddSeconds(nSeconds)
        Do Until done() OrElse DateTime.Now > dtEnd
            Application.DoEvents()
            Threading.Thread.Sleep(10)
        Loop
    End Sub

    Friend Function Field(obj As Object, sName As String) As Object
        Return obj.GetType().GetField(sName, Flags).GetValue(obj)
    End Function

    Friend Sub SetField(obj As Object, sName As String, value As Object)
        obj.GetType().GetField(sName, Flags).SetValue(obj, value)
    End Sub

    ''' <summary>Calls a member of the program's own class; ByRef arguments come back in args.</summary>
    Friend Function CallMember(obj As Object, sName As String, ParamArray args() As Object) As Object
        Try
            Return obj.GetType().GetMethod(sName, Flags).Invoke(obj, args)
        Catch ex As Reflection.TargetInvocationException
            Throw ex.InnerException
        End Try
    End Function

    ''' <summary>A user's click on a check box, which has no PerformClick.</summary>
    Friend Sub ClickBox(chk As CheckBox)
        CallMember(chk, "OnClick", EventArgs.Empty)
    End Sub

    ''' <summary>The sample Config.dat with its SERVER line pointed at sServer.</summary>
    Friend Sub WriteConfig(sDir As String, sServer As String)
        Dim sText = File.ReadAllText(Stub("archive", "Config.dat"))
        File.WriteAllText(Path.Combine(sDir, "Config.dat"),
                          Text.RegularExpressions.Regex.Replace(sText, "SERVER=[^\r]*", "SERVER=" & sServer))
    End Sub

    ''' <summary>
    ''' Runs one test of this assembly in a child process started from sDir, with the runner and the
    ''' programs copied in, so that sDir is the program's folder and End ends only the child.
    ''' </summary>
    Friend Function RunChild(sDir As String, sMethod As String) As (Code As Integer, Output As String)
        For Each sFile In Directory.GetFiles(Here)
            If {".dll", ".exe", ".config"}.Contains(Path.GetExtension(sFile)) Then
                File.Copy(sFile, Path.Combine(sDir, Path.GetFileName(sFile)), True)
            End If
        Next
        Dim psi As New ProcessStartInfo("mono", String.Format("""{0}/xunit.console.exe"" ""{0}/Tests.dll"" -method Tests.{1} -noappdomain -parallel none", sDir, sMethod)) With {
            .WorkingDirectory = sDir, .UseShellExecute = False, .RedirectStandardOutput = True}
        psi.EnvironmentVariables("TEST_CHILD") = "1"
        Using p = Process.Start(psi)
            Dim output = p.StandardOutput.ReadToEndAsync()
            If Not p.WaitForExit(120000) Then p.Kill()
            Return (p.ExitCode, output.Result)
        End Using
    End Function

End Module

''' <summary>A test that only a child run (RunChild) carries out.</summary>
Public Class ChildFactAttribute
    Inherits FactAttribute

    Public Sub New()
        If Environment.GetEnvironmentVariable("TEST_CHILD") Is Nothing Then Skip = "runs inside a child run"
    End Sub
End Class

''' <summary>
''' Answers each message box as its user would: a WinForms timer finds the open box, notes its text
''' and clicks the button that the answer picks (OK when no answer is given).
''' </summary>
Friend Class Dialogs
    Implements IDisposable

    Friend ReadOnly Seen As New List(Of String)
    Private ReadOnly answer As Func(Of String, DialogResult)
    Private ReadOnly handled As New List(Of Form)
    Private WithEvents tmr As New Timer With {.Interval = 50}

    Friend Sub New(Optional answer As Func(Of String, DialogResult) = Nothing)
        Me.answer = If(answer, Function(s) DialogResult.OK)
        tmr.Start()
    End Sub

    Friend Function Has(sPart As String) As Boolean
        Return Seen.Any(Function(s) s.Contains(sPart))
    End Function

    Private Sub Tick(sender As Object, e As EventArgs) Handles tmr.Tick
        For Each frm In Application.OpenForms.Cast(Of Form)().ToList()
            If frm.GetType().Name = "MessageBoxForm" AndAlso frm.Visible AndAlso Not handled.Contains(frm) Then
                Dim sText = CStr(Field(frm, "msgbox_text"))
                Dim buttons = CType(Field(frm, "buttons"), Button()).Where(Function(b) b IsNot Nothing)
                Dim want = answer(sText)
                Dim btn = buttons.FirstOrDefault(Function(b) b.Text = want.ToString())
                If btn Is Nothing Then btn = buttons.First()
                If btn.CanSelect Then
                    handled.Add(frm)
                    Seen.Add(sText)
                    Console.WriteLine("[box] " & sText)
                    ' Clicked from the message queue, since a timer does not tick again while its
                    ' handler runs, and the click may open the next box.
                    frm.BeginInvoke(New Action(AddressOf btn.PerformClick))
                End If
            End If
        Next
    End Sub

    Public Sub Dispose() Implements IDisposable.Dispose
        tmr.Stop()
        tmr.Dispose()
    End Sub
End Class

''' <summary>
''' The update server stand-in, stubs/update_server/serve.sh, run over a copy of its folder on a
''' free port of 127.0.0.1; sUpdate replaces its Update.dat ("" removes it).
''' </summary>
Friend Class UpdateServer
    Implements IDisposable

    Friend ReadOnly Folder As String = NewTemp()
    Friend ReadOnly Port As Integer
    Friend ReadOnly Log As New Text.StringBuilder
    Private ReadOnly proc As Process

    Friend Sub New(Optional sUpdate As String = Nothing)
        CopyTree(Stub("update_server"), Folder)
        If sUpdate = "" And sUpdate IsNot Nothing Then File.Delete(Path.Combine(Folder, "Update.dat"))
        If sUpdate <> "" Then File.WriteAllText(Path.Combine(Folder, "Update.dat"), sUpdate)
        Port = FreePort()
        Dim psi As New ProcessStartInfo("bash", """" & Path.Combine(Folder, "serve.sh") & """") With {
            .UseShellExecute = False, .RedirectStandardError = True, .RedirectStandardOutput = True}
        psi.EnvironmentVariables("UPDATE_SERVER_PORT") = CStr(Port)
        proc = Process.Start(psi)
        AddHandler proc.ErrorDataReceived, Sub(s, e)
                                               SyncLock Log
                                                   Log.AppendLine(e.Data)
                                               End SyncLock
                                           End Sub
        proc.BeginErrorReadLine()
        Dim dtEnd = DateTime.Now.AddSeconds(10)
        Do
            Try
                Using c As New Net.Sockets.TcpClient("127.0.0.1", Port)
                End Using
                Exit Do
            Catch ex As Net.Sockets.SocketException When DateTime.Now < dtEnd
                Threading.Thread.Sleep(100)
            End Try
        Loop
    End Sub

    Friend ReadOnly Property Url As String
        Get
            Return "http://127.0.0.1:" & Port
        End Get
    End Property

    Friend Shared Function FreePort() As Integer
        Dim l As New Net.Sockets.TcpListener(Net.IPAddress.Loopback, 0)
        l.Start()
        FreePort = CType(l.LocalEndpoint, Net.IPEndPoint).Port
        l.Stop()
    End Function

    Public Sub Dispose() Implements IDisposable.Dispose
        If Not proc.HasExited Then proc.Kill()
        proc.WaitForExit()
        Remove(Folder)
    End Sub
End Class
