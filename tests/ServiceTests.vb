<Assembly: CollectionBehavior(DisableTestParallelization:=True)>

''' <summary>
''' The jobs of ../shared/JOBS.md, each through the service as its host runs it, the till's requests on
''' 127.0.0.1:13000 and the scale stand-in on the serial port.
''' </summary>
Public Class ServiceTests

    ''' <summary>
    ''' The service as its host holds it, for the starts that fail before anything else is needed.
    ''' </summary>
    Private Class HostedService
        Inherits PCKassaScaleService
        ''' <summary>
        ''' Start runs the service's OnStart in this process with no arguments, so a test can catch
        ''' what start throws without mono-service.
        ''' </summary>
        Sub Start()
            OnStart(New String() {})
        End Sub
        ''' <summary>
        ''' Halt runs OnStop, so a test can stop what a failed start already set up before its
        ''' folder is deleted.
        ''' </summary>
        Sub Halt()
            OnStop()
        End Sub
    End Class

    <Fact>
    Sub StartReadsChaplinIniAndListens()
        ' LogginEnabled=True makes the service log the APPSETTINGS line, whose values come from
        ' stubs/chaplin.ini with Protokoll set to Digi.
        Using service As New ServiceRun("Digi", "LogginEnabled=True")
            Assert.Contains("APPSETTINGS: Protokoll: Digi, Port: 1,Baudrate: 9600, Parity: 0, Databits: 8, Stopbits: 1, Readtimeout: 2000", service.Log())
            Using client As New Net.Sockets.TcpClient("127.0.0.1", 13000)
                Assert.True(client.Connected)
            End Using
        End Using
    End Sub

    <Fact>
    Sub StartWithoutChaplinIniFailsAndLogsOnlyTheErrorWhileLoggingIsOff()
        Dim folder As String = ServiceRun.NewFolder()
        Dim logs As String = IO.Path.Combine(folder, "plugins/scaleservice/logg")
        IO.Directory.CreateDirectory(logs)
        Dim oldLog As String = IO.Path.Combine(logs, "scaleerror_2026-01-01 10.txt")
        IO.File.WriteAllText(oldLog, "")
        IO.File.SetLastWriteTime(oldLog, Now.AddDays(-31)) ' Mono reports the older of the file's times as its creation
        ' PCKassaPath is where the service looks for chaplin.ini and writes its logs; this setting
        ' is shared by every test, and the assembly attribute runs the tests one at a time.
        Global.PCKassaScale.My.MySettings.Default("PCKassaPath") = folder
        Try
            ' The folder has no chaplin.ini, so start throws; the 31-day-old log is expected to be
            ' deleted during that start.
            Dim failure As Exception = Assert.ThrowsAny(Of Exception)(Sub() Call New HostedService().Start())
            Assert.Equal("Not Connected to Scale!", failure.Message)
            Assert.False(IO.File.Exists(oldLog))
            ' The name is built from the current hour, so a start that crosses an hour boundary
            ' before this line would leave its log under another name.
            Dim log As String = IO.File.ReadAllText(IO.Path.Combine(logs, "scaleerror_" & Now.ToString("yyyy-MM-dd HH") & ".txt"))
            Assert.Contains("chaplin.ini", log)
            Assert.DoesNotContain("Scaleservice starts", log)
        Finally
            IO.Directory.Delete(folder, True)
        End Try
    End Sub

    <Fact>
    Sub StartWithUnknownParityAndAPortThatCannotOpenFails()
        Dim folder As String = ServiceRun.NewFolder()
        ' Paritet=Space is a value the service rejects and logs, and Port=9 is a port expected not
        ' to open, so start throws after logging the settings it did read.
        IO.File.WriteAllText(IO.Path.Combine(folder, "chaplin.ini"), "[DIGIVAG]" & vbCrLf & "Port=9" & vbCrLf & "Paritet=Space" & vbCrLf & "Hastighet=9600" & vbCrLf & "Databitar=8" & vbCrLf & "Stoppbitar=1" & vbCrLf & "Protokoll=CAS")
        Global.PCKassaScale.My.MySettings.Default("PCKassaPath") = folder
        Dim service As New HostedService()
        Try
            Assert.Equal("Not Connected to Scale!", Assert.ThrowsAny(Of Exception)(Sub() service.Start()).Message)
            Dim log As String = ServiceRun.LogIn(folder)
            Assert.Contains("Error Unvalid value 'Space' for 'Paritet' in chaplin.ini", log)
            Assert.Contains("APPSETTINGS: Port: 9,Baudrate: 9600", log)
        Finally
            ' Halt runs even though start threw.
            service.Halt()
            IO.Directory.Delete(folder, True)
        End Try
    End Sub

    <Theory>
    <InlineData("Digi", "10,52", "000")>
    <InlineData("Stathmos", "10,52", "000")>
    <InlineData("CAS", "10.52", "00")>
    <InlineData("Datalogic", "10,52", "00")>
    Sub WeighsAndPricesOnceTheWeightSettles(ByVal protocol As String, ByVal price As String, ByVal stable As String)
        ' The scale gives 0.600, then 0.500 on every later request; the first two answers count as
        ' unstable, so the service must ask again until it gets a stable 0.500. 0.500 × 10.52
        ' gives the price 5,260. CAS takes the price with a dot.
        Using service As New ServiceRun(protocol, "ScaleTimeout=1", "0.600", "0.500")
            Assert.Equal("0,500;" & stable & ";5,260", service.AskDecoded("1;" & price))
            Dim scale As String = IO.File.ReadAllText(IO.Path.Combine(service.Folder, "scale.pid")).Trim()
            ServiceRun.Run("kill", "-STOP", scale) ' the scale stops answering: no weight, once ScaleTimeout is over
            Try
                ' With the scale paused, no weight arrives and the answer is the empty ";;0".
                Assert.Equal(";;0", service.AskDecoded("1;" & price))
            Finally
                ServiceRun.Run("kill", "-CONT", scale)
            End Try
        End Using
    End Sub

    <Fact>
    Sub DatalogicGivesUpAfterScaleTimeout()
        ' Datalogic answers carry no stability digits, so after ScaleTimeout=1 the service returns
        ' the unstable flag 01. The price is 1.234 × 10.52 = 12.98168, shown as 12,982.
        Using service As New ServiceRun("Datalogic", "ScaleTimeout=1", "1.234")
            Dim clock As Stopwatch = Stopwatch.StartNew()
            Assert.Equal("01,234;01;12,982", service.AskDecoded("1;10,52"))
            Assert.InRange(clock.ElapsedMilliseconds, 1000, 5000)
        End Using
    End Sub

    <Theory>
    <InlineData("Digi", False)>
    <InlineData("CAS", True)>
    Sub TareAnswersTarerad(ByVal protocol As String, ByVal plain As Boolean)
        Using service As New ServiceRun(protocol)
            ' "2;0" asks for tare; the CAS answer comes back plain, and the Digi answer is
            ' encoded.
            Dim answer As String = service.Ask("2;0")
            Assert.Equal("Tarerad", If(plain, answer, ServiceRun.Service.Decrypt(answer, "PCKASSAN")))
        End Using
    End Sub

    <Fact>
    Sub StathmosTareAndClearTareReachTheScale()
        Using service As New ServiceRun("Stathmos", "0.500")
            Assert.Equal("Tarerad", service.AskDecoded("2;0"))
            ' Tare set the scale's tare to 0.500, so the net weight is 0.
            Assert.StartsWith("0,000;000;", service.AskDecoded("1;10,52"))
            Assert.Equal("Tarerad", service.AskDecoded("3;0"))
            ' After the tare is cleared, the net weight is 0.500 again and the price is 5,260.
            Assert.Equal("0,500;000;5,260", service.AskDecoded("1;10,52"))
        End Using
    End Sub

    <Fact>
    Sub TestModeWeighsOnceOnStart()
        Using service As New ServiceRun("Digi", "TestModeActivated=True", "LogginEnabled=True", "0.500")
            ' The weighing happens after start with no till request, so the test polls the log
            ' rather than reading it once.
            Assert.True(service.LogShows("Returns data: 0,500;000;5,260"), service.Log())
        End Using
    End Sub

    <Fact>
    Sub RequestsTurnedAway()
        Using service As New ServiceRun("Digi", "LogginEnabled=True", "0.500")
            ' Plain whitespace gets no answer line at all.
            Assert.Null(StandIns.TillStandIn.Ask("  "))
            Assert.Contains("GetData: Stream consists of white space only.", service.Log())
            ' "9;1" is not a Digi command and gets an empty line.
            Assert.Equal("", service.Ask("9;1"))
            Assert.Contains("Unknown protokoll Digi command 9-1", service.Log())
            Assert.Null(StandIns.TillStandIn.Ask("not encoded"))
            Assert.True(service.LogShows("GetData: Will try to restart tcp listener."))
            ' This pause gives the restarted listener time to accept the next connection.
            Threading.Thread.Sleep(1000)
            Assert.Equal("0,500;000;5,260", service.AskDecoded("1;10,52"))
        End Using
    End Sub

    <Fact>
    Sub StopLogsAndFreesThePort()
        Using service As New ServiceRun("Digi", "LogginEnabled=True")
            service.Stop()
            Assert.Contains("Scaleservice stops", service.Log())
            ' Start throws if port 13000 is still held after the stop.
            Dim listener As New Net.Sockets.TcpListener(Net.IPAddress.Loopback, 13000)
            listener.Start()
            listener.Stop()
        End Using
    End Sub
End Class
