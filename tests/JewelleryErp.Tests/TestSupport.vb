Imports System.Diagnostics
Imports System.IO
Imports System.Reflection
Imports System.Runtime.CompilerServices

''' <summary>
''' A stand-in of stubs/ run from its built dll as a child process (built first when it is missing),
''' ended when disposed. Ready is the first line it prints when it takes requests ("Listening on
''' http://127.0.0.1:PORT/", "Scale on /dev/pts/N"), waited for at most 30 seconds; Put writes a line
''' to its standard input.
''' </summary>
Friend NotInheritable Class StandIn
    Implements IDisposable

    Private ReadOnly _process As Process
    Public ReadOnly Ready As String

    Public Sub New(name As String, ParamArray args As String())
        Dim project = Path.Combine(DatabaseFixture.RepoRoot, "stubs", name)
        Dim dll = BuiltDll(project, name)
        If dll Is Nothing Then
            Using b = Process.Start(New ProcessStartInfo("dotnet", $"build ""{project}"" -c Debug") With {.UseShellExecute = False, .RedirectStandardOutput = True})
                b.StandardOutput.ReadToEnd()
                b.WaitForExit()
            End Using
            dll = BuiltDll(project, name)
        End If
        Dim psi As New ProcessStartInfo(If(Environment.GetEnvironmentVariable("DOTNET_HOST_PATH"), "dotnet")) With {
            .UseShellExecute = False, .RedirectStandardInput = True, .RedirectStandardOutput = True}
        psi.ArgumentList.Add(dll)
        For Each a In args
            psi.ArgumentList.Add(a)
        Next
        _process = Process.Start(psi)
        Dim line = _process.StandardOutput.ReadLineAsync()
        If Not line.Wait(TimeSpan.FromSeconds(30)) OrElse line.Result Is Nothing Then
            Dispose()
            Throw New InvalidOperationException($"stubs/{name} did not start")
        End If
        Ready = line.Result
    End Sub

    ''' <summary>An HTTP stand-in on a free 127.0.0.1 port.</summary>
    Public Shared Function Server(name As String, ParamArray args As String()) As StandIn
        Return New StandIn(name, args.Concat({"--port", "0"}).ToArray())
    End Function

    ''' <summary>The address an HTTP stand-in prints when ready, without its closing slash.</summary>
    Public ReadOnly Property Url As String
        Get
            Return Ready.Substring(Ready.IndexOf("http", StringComparison.Ordinal)).TrimEnd("/"c)
        End Get
    End Property

    Public Sub Put(line As String)
        _process.StandardInput.WriteLine(line)
        _process.StandardInput.Flush()
    End Sub

    Private Shared Function BuiltDll(project As String, name As String) As String
        Dim bin = Path.Combine(project, "bin")
        If Not Directory.Exists(bin) Then Return Nothing
        Return Directory.GetFiles(bin, name & ".dll", SearchOption.AllDirectories).
            OrderByDescending(Function(f) File.GetLastWriteTimeUtc(f)).FirstOrDefault()
    End Function

    Public Sub Dispose() Implements IDisposable.Dispose
        If Not _process.HasExited Then _process.Kill(True)
        _process.WaitForExit()
        _process.Dispose()
    End Sub
End Class

''' <summary>
''' Driving view models beneath WPF (PresentationFramework is absent on Linux: a method that touches a
''' WPF type fails when it is compiled), their private members, and the grids' rows.
''' </summary>
Friend Module TestSupport

    Private Const Any As BindingFlags = BindingFlags.Instance Or BindingFlags.Public Or BindingFlags.NonPublic

    ''' <summary>True for the failure of a method that reached a WPF type.</summary>
    Public Function IsWpf(ex As Exception) As Boolean
        Return TypeOf ex Is FileNotFoundException AndAlso
            {"PresentationFramework", "PresentationCore", "WindowsBase"}.Any(Function(a) ex.Message.Contains(a))
    End Function

    ''' <summary>Runs a view-model action up to its first WPF call (a message box, a window); True when it stopped there.</summary>
    Public Function UntilWpf(act As Action) As Boolean
        Try
            act()
            Return False
        Catch ex As Exception When IsWpf(ex)
            Return True
        End Try
    End Function

    ''' <summary>A view model made without running its constructor, for its own members.</summary>
    Public Function Uninitialized(Of T)() As T
        Return CType(RuntimeHelpers.GetUninitializedObject(GetType(T)), T)
    End Function

    ''' <summary>A view model whose constructor ran up to its first WPF call.</summary>
    Public Function Partly(Of T)(ParamArray args As Object()) As T
        Dim vm = Uninitialized(Of T)()
        Try
            GetType(T).GetConstructor(args.Select(Function(a) a.GetType()).ToArray()).Invoke(vm, args)
        Catch ex As TargetInvocationException When IsWpf(ex.InnerException)
        End Try
        Return vm
    End Function

    ''' <summary>Calls a method of the object's own (one whose public caller ends in WPF).</summary>
    Public Function CallPrivate(target As Object, name As String, ParamArray args As Object()) As Object
        Return target.GetType().GetMethod(name, Any).Invoke(target, args)
    End Function

    Public Function GetField(target As Object, name As String) As Object
        Return target.GetType().GetField(name, Any).GetValue(target)
    End Function

    Public Sub SetField(target As Object, name As String, value As Object)
        target.GetType().GetField(name, Any).SetValue(target, value)
    End Sub

    Public Sub SetProperty(target As Object, name As String, value As Object)
        target.GetType().GetProperty(name, Any).SetValue(target, value)
    End Sub

    ''' <summary>One column of a grid's rows, as text.</summary>
    Public Function Column(view As DataView, name As String) As String()
        Return view.Cast(Of DataRowView)().Select(Function(r) r(name).ToString()).ToArray()
    End Function

    ''' <summary>The grid's one row whose column holds the value.</summary>
    Public Function RowOf(view As DataView, name As String, value As String) As DataRowView
        Return view.Cast(Of DataRowView)().Single(Function(r) r(name).ToString() = value)
    End Function

    ''' <summary>A procedure of the `common` database called with named parameters, as the login and administration windows call them.</summary>
    Public Function CallCommon(sp As String, params As Dictionary(Of String, Object)) As DataTable
        Return New GarsaVia.DBHelper().MySelectSP_mysql("COMMON", sp, GarsaVia.Utilities.SerializeJson(params)).Tables(0)
    End Function

    ''' <summary>A PC of the test's own, registered (not yet activated) as the login window registers one.</summary>
    Public Function RegisterPc(deviceName As String) As (Id As String, Key As String, NodeId As Integer)
        Dim key = Guid.NewGuid().ToString("N") & Guid.NewGuid().ToString("N")
        Dim id = "TEST-" & key.Substring(0, 10).ToUpperInvariant()
        Dim row = DeviceIdentityService.CallManageNodesSp(New Dictionary(Of String, Object) From {
            {"OpMode", "REGISTER_DEVICE"}, {"DeviceId", id}, {"DeviceName", deviceName}, {"DeviceKeyHash", key}, {"IsBootstrap", 0}}).Tables(0).Rows(0)
        Return (id, key, Convert.ToInt32(row("NodeID")))
    End Function

End Module
