''' <summary>
''' The service started as the README starts it (stubs/start.sh: mono-service, the scale stand-in on a pty)
''' in a new till folder, with chaplin.ini from stubs/ in the given protocol; stopped as its host stops it.
''' </summary>
Friend Class ServiceRun
    Implements IDisposable

    Friend Shared ReadOnly Root As String = IO.Path.GetFullPath(IO.Path.Combine(AppDomain.CurrentDomain.BaseDirectory, "../../../.."))
    Friend Shared ReadOnly Service As New PCKassaScaleService()
    Friend ReadOnly Folder As String = NewFolder()

    ''' <summary>
    ''' arguments: Setting=Value and the weights the scale reads, as stubs/start.sh takes them.
    ''' </summary>
    Sub New(ByVal protocol As String, ParamArray arguments() As String)
        IO.File.WriteAllText(IO.Path.Combine(Folder, "chaplin.ini"), IO.File.ReadAllText(IO.Path.Combine(Root, "stubs/chaplin.ini")).Replace("Protokoll=Digi", "Protokoll=" & protocol))
        Dim start As Process = Run("bash", {IO.Path.Combine(Root, "stubs/start.sh"), Folder}.Concat(arguments).ToArray())
        If start.ExitCode <> 0 Then [Stop]()
        Assert.True(start.ExitCode = 0, start.StandardError.ReadToEnd() & Log())
    End Sub

    ''' <summary>
    ''' Sends request encoded as the till does; the answer line as it came, Nothing for none.
    ''' </summary>
    Function Ask(ByVal request As String) As String
        Return StandIns.TillStandIn.Ask(Service.Encrypt(request, "PCKASSAN"))
    End Function

    Function AskDecoded(ByVal request As String) As String
        Return Service.Decrypt(Ask(request), "PCKASSAN")
    End Function

    Function Log() As String
        Return LogIn(Folder)
    End Function

    ''' <summary>
    ''' All that the service logged with PCKassaPath at folder.
    ''' </summary>
    Shared Function LogIn(ByVal folder As String) As String
        Dim logs As String = IO.Path.Combine(folder, "plugins/scaleservice/logg")
        If Not IO.Directory.Exists(logs) Then Return ""
        Return String.Concat(IO.Directory.GetFiles(logs).Select(Function(f) IO.File.ReadAllText(f)))
    End Function

    ''' <summary>
    ''' A new, empty till folder.
    ''' </summary>
    Shared Function NewFolder() As String
        Return IO.Directory.CreateDirectory(IO.Path.Combine(IO.Path.GetTempPath(), "scaletest-" & Guid.NewGuid().ToString("N"))).FullName
    End Function

    ''' <summary>
    ''' Waits up to ten seconds for text to show in the log.
    ''' </summary>
    Function LogShows(ByVal text As String) As Boolean
        For attempt As Integer = 1 To 100
            If Log().Contains(text) Then Return True
            Threading.Thread.Sleep(100)
        Next
        Return False
    End Function

    ''' <summary>
    ''' Stops the service as mono-service's host is told to (kill of the lock file's pid, which runs OnStop),
    ''' waits for it to end, then ends the scale stand-in.
    ''' </summary>
    Sub [Stop]()
        For Each pidFile As String In {"service.lock", "scale.pid"}
            Dim path As String = IO.Path.Combine(Folder, pidFile)
            If Not IO.File.Exists(path) Then Continue For
            Dim pid As String = IO.File.ReadAllText(path).Trim()
            IO.File.Delete(path)
            Run("kill", pid)
            For attempt As Integer = 1 To 100
                If Not IO.Directory.Exists("/proc/" & pid) Then Exit For
                Threading.Thread.Sleep(100)
            Next
        Next
    End Sub

    Shared Function Run(ByVal command As String, ParamArray arguments() As String) As Process
        Dim info As New ProcessStartInfo(command, String.Join(" ", arguments.Select(Function(a) """" & a & """"))) With {
            .UseShellExecute = False, .RedirectStandardError = True}
        Dim started As Process = Process.Start(info)
        started.WaitForExit()
        Return started
    End Function

    Sub Dispose() Implements IDisposable.Dispose
        [Stop]()
        IO.Directory.Delete(Folder, True)
    End Sub
End Class
