''' <summary>
''' Shared setup: the stand-in WMS server of stubs/ on a free loopback port, and fresh homes under
''' one temporary folder, each with its own Daldarix folder and k-Config.txt.
''' </summary>
Public Class WmsStandIn
    Implements IDisposable

    Public ReadOnly Url As String
    ''' <summary>
    ''' A fresh folder for each fixture, removed whole in Dispose.
    ''' </summary>
    Private ReadOnly Root As String = Path.Combine(Path.GetTempPath, "norroBex-" & Guid.NewGuid.ToString("N"))
    ''' <summary>
    ''' Filled from the server's output on another thread, so every access is locked.
    ''' </summary>
    Private ReadOnly _requests As New List(Of String)
    Private ReadOnly _server As Process

    Public Sub New()
        ' Port 0 makes the system choose a free port, and the listener is stopped so the server
        ' can bind it.
        Dim l As New Net.Sockets.TcpListener(Net.IPAddress.Loopback, 0)
        l.Start()
        Dim iPort As Integer = CType(l.LocalEndpoint, Net.IPEndPoint).Port
        l.Stop()
        Url = "http://127.0.0.1:" & iPort
        _server = Mono("WmsServer.exe", iPort.ToString, New Dictionary(Of String, String))
        ' Data is Nothing at end of stream, and that is not recorded.
        AddHandler _server.OutputDataReceived, Sub(s, e)
                                                  SyncLock _requests
                                                      If e.Data IsNot Nothing Then _requests.Add(e.Data)
                                                  End SyncLock
                                              End Sub
        _server.BeginOutputReadLine()
        ' Waits up to 100 x 100 ms = 10 s for the start line, which the server prints after it
        ' begins listening; if the line never comes, set-up goes on anyway.
        For i As Integer = 1 To 100
            If Requests.Length > 0 Then Exit For
            Threading.Thread.Sleep(100)
        Next
    End Sub

    ''' <summary>Lines the stand-in printed: its start line, then one per request.</summary>
    Public Function Requests() As String()
        SyncLock _requests
            Return _requests.ToArray
        End SyncLock
    End Function

    Public Shared Function Mono(sExe As String, sArgs As String, env As Dictionary(Of String, String)) As Process
        ' The exe path is quoted so spaces survive; the arguments follow unquoted, so
        ' "395000,385000,4" arrives as one argument and "" as none.
        Dim psi As New ProcessStartInfo("mono", """" & sExe & """ " & sArgs) With {.UseShellExecute = False, .RedirectStandardOutput = True}
        ' Mono's MONO_IOMAP=all lets backslash paths and paths of differing case resolve on a
        ' case-sensitive file system.
        psi.EnvironmentVariables("MONO_IOMAP") = "all"
        For Each kv In env
            psi.EnvironmentVariables(kv.Key) = kv.Value
        Next
        Return Process.Start(psi)
    End Function

    Public Function NewHome(Optional sConfig As String = "") As Home
        ' The config starts with the WMSSERVER line; any extra lines follow after a line feed.
        Return New Home(Path.Combine(Root, Guid.NewGuid.ToString("N")), "WMSSERVER=" & Url & vbLf & sConfig)
    End Function

    Public Sub Dispose() Implements IDisposable.Dispose
        _server.Kill()
        If Directory.Exists(Root) Then Directory.Delete(Root, True)
    End Sub

End Class

Public Class Home

    Public ReadOnly Dir As String
    Public ReadOnly Daldarix As String

    ''' <summary>
    ''' Run sets HOME to this folder, and Mono places MyDocuments at HOME, so the program's Daldarix
    ''' folder is this one.
    ''' </summary>
    Public Sub New(sDir As String, sConfig As String)
        Dir = sDir
        Daldarix = Path.Combine(Dir, "Daldarix")
        Directory.CreateDirectory(Path.Combine(Daldarix, "MappingDesktop"))
        Directory.CreateDirectory(Path.Combine(Dir, "tmp"))
        File.WriteAllText(Path.Combine(Daldarix, "k-Config.txt"), sConfig)
    End Sub

    ''' <summary>Runs norroBex.exe (or a copy of it) as the mapping application does.</summary>
    Public Sub Run(sArgs As String, Optional sExe As String = "norroBex.exe")
        Dim env As New Dictionary(Of String, String) From {{"HOME", Dir}, {"TMPDIR", Path.Combine(Dir, "tmp")}}
        Using p As Process = WmsStandIn.Mono(sExe, sArgs, env)
            ' Reading the output to the end before waiting keeps the child from blocking on a full
            ' pipe; the wait allows 120000 ms, two minutes.
            p.StandardOutput.ReadToEnd()
            Assert.True(p.WaitForExit(120000))
            Assert.Equal(0, p.ExitCode)
        End Using
    End Sub

    ''' <summary>Names of the tiles in a folder under Daldarix, sorted; none when it is missing.</summary>
    Public Function Tiles(sFolder As String) As String()
        Dim sFull As String = Path.Combine(Daldarix, sFolder)
        If Not Directory.Exists(sFull) Then Return New String() {}
        ' Index.INX is left out so that only image tiles are counted.
        Return Directory.GetFiles(sFull).Select(Function(f) Path.GetFileName(f)).Where(Function(f) f <> "Index.INX").OrderBy(Function(f) f).ToArray
    End Function

    Public Sub Write(sFile As String, sText As String)
        File.WriteAllText(Path.Combine(Daldarix, sFile), sText)
    End Sub

End Class
