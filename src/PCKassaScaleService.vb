Imports System.ServiceProcess
Imports System.Threading

<Global.Microsoft.VisualBasic.CompilerServices.DesignerGenerated()> _
Public Class PCKassaScaleService
    Inherits System.ServiceProcess.ServiceBase
    ''' <summary>
    ''' Listener that OnStart binds to the loopback address on port 13000, so only programs on the
    ''' same machine can connect. GetData accepts connections from it, and its error handler stops
    ''' and restarts it.
    ''' </summary>
    Friend WithEvents server As Net.Sockets.TcpListener
    ''' <summary>
    ''' Loop flag for GetData. OnStop clears it so the accept loop ends after the request in
    ''' progress.
    ''' </summary>
    Dim active As Boolean = True
    ''' <summary>
    ''' Connection currently served by GetData. GetData closes it in its Finally after every
    ''' request, and OnStop also closes it while stopping.
    ''' </summary>
    Dim client As New Net.Sockets.TcpClient
    ''' <summary>
    ''' Worker thread created in OnStart to run either GetData or GetDataTest. OnStop aborts it as
    ''' its last step.
    ''' </summary>
    Dim getDataThread As Threading.Thread
    ''' <summary>
    ''' The single serial link to the scale, opened once in OnStart and shared by every Read and
    ''' Tare method. All of them run on the worker thread, one request at a time, so scale commands
    ''' never interleave on the port.
    ''' </summary>
    Dim COMPort As New System.IO.Ports.SerialPort
    ''' <summary>
    ''' Filled in OnStart from chaplin.ini and from the application settings. GetData reads its
    ''' protocol value to choose which scale routine handles a request.
    ''' </summary>
    Dim appSettings As Appsettings
    Dim parity As String
    Dim port As Integer
    Dim localAddr As System.Net.IPAddress = Nothing
    ''' <summary>
    ''' Name of the method that last wrote to the log. LogInfo writes a separator header only when
    ''' its func argument differs from this, so consecutive lines from one method share a single
    ''' header.
    ''' </summary>
    Private activeFunction As String = ""

    ''' <summary>
    ''' InitializeComponent sets ServiceName, which ServiceBase uses to identify this service.
    ''' </summary>
    Public Sub New()
        Me.InitializeComponent()
    End Sub

    ''' <summary>
    ''' The main entry point for the process
    ''' </summary>
    <MTAThread()> _
    <System.Diagnostics.DebuggerNonUserCode()> _
    Shared Sub Main()
        Dim ServicesToRun() As System.ServiceProcess.ServiceBase

        ' More than one NT Service may run within the same process. To add
        ' another service to this process, change the following line to
        ' create a second service object.
        ServicesToRun = New System.ServiceProcess.ServiceBase() {New PCKassaScaleService}

        ' Run blocks and hands control to the service control manager, which then calls OnStart
        ' and OnStop on this object.
        System.ServiceProcess.ServiceBase.Run(ServicesToRun)
    End Sub

    ''' <summary>
    ''' Method is run when Service is started.
    ''' </summary>
    Protected Overrides Sub OnStart(ByVal args() As String)
        ' OnStop skips the listener when this is Nothing, so a start that fails before the
        ' listener is created leaves nothing to stop.
        server = Nothing
        LogInfoIfLoggingEnabled("Scaleservice starts", "OnStart")
        Try
            appSettings = New Appsettings()
            ' Serial parameters come from the DIGIVAG section of chaplin.ini in the PCKassaPath
            ' folder. TrimEnd lets the path join correctly whether or not the setting ends with a
            ' backslash.
            Dim myIniFile As New IniFile()
            myIniFile.Load(My.Settings.PCKassaPath.TrimEnd("\"c) & "\chaplin.ini", False)
            appSettings.ComPort = myIniFile.GetKeyValue("DIGIVAG", "Port")
            appSettings.BaudRate = myIniFile.GetKeyValue("DIGIVAG", "Hastighet")
            appSettings.DataBits = myIniFile.GetKeyValue("DIGIVAG", "Databitar")
            parity = myIniFile.GetKeyValue("DIGIVAG", "Paritet")
            ' The text values map onto System.IO.Ports.Parity numbering (None = 0, Odd = 1, Even =
            ' 2), which the cast in the non-Datalogic branch relies on. String.Compare here is
            ' case-sensitive, so "odd" is logged as invalid and Parity keeps whatever value
            ' Appsettings already held.
            If String.Compare("Odd", parity) = 0 Then
                appSettings.Parity = 1
            ElseIf String.Compare("Even", parity) = 0 Then
                appSettings.Parity = 2
            ElseIf String.Compare("None", parity) = 0 Then
                appSettings.Parity = 0
            Else
                LogInfo(String.Format("Error Unvalid value '{0}' for 'Paritet' in chaplin.ini", parity), "OnStart")
            End If

            ' StopBits is later cast straight to System.IO.Ports.StopBits, so the ini value must
            ' be that enum's number, for example 1 for one stop bit or 2 for two.
            appSettings.StopBits = myIniFile.GetKeyValue("DIGIVAG", "Stoppbitar")
            appSettings.protocol = myIniFile.GetKeyValue("DIGIVAG", "Protokoll")
            ' The TCP endpoint is fixed in code, not read from the ini file: port 13000 on
            ' 127.0.0.1.
            appSettings.port = 13000
            appSettings.localAddr = "127.0.0.1"
            ' An empty Readtimeout setting falls back to 2000 ms. This is how long
            ' SerialPort.ReadByte waits for each byte before throwing the TimeoutException that
            ' the Read methods catch.
            appSettings.ReadTimeOut = My.Settings.Readtimeout
            If appSettings.ReadTimeOut = "" Then
                appSettings.ReadTimeOut = 2000
                LogInfoIfLoggingEnabled(String.Format("Setting ReadTimeOut was empty, using {0} as default value.", appSettings.ReadTimeOut), "OnStart")
            End If
            appSettings.ReceivedBytesThreshold = 1
            LogInfoIfLoggingEnabled(String.Format("APPSETTINGS: Protokoll: {6}, Port: {0},Baudrate: {1}, Parity: {2}, Databits: {3}, Stopbits: {4}, Readtimeout: {5} ", appSettings.ComPort, appSettings.BaudRate, appSettings.Parity, appSettings.DataBits, appSettings.StopBits, appSettings.ReadTimeOut, appSettings.protocol), "OnStart")
            port = CInt(appSettings.port)
            localAddr = System.Net.IPAddress.Parse(appSettings.localAddr)
            server = New Net.Sockets.TcpListener(localAddr, port)
            server.Start()
            ' For Datalogic protocols the ini parity and stop-bit values are ignored: the port is
            ' forced to no parity and two stop bits, with DTR and RTS raised. The ASCII encoding
            ' set here is what COMPort.Write(String) in ReadDatalogic uses.
            If appSettings.protocol.StartsWith("Datalogic") Then
                With COMPort
                    .PortName = "COM" & appSettings.ComPort
                    .BaudRate = CInt(appSettings.BaudRate)
                    .Parity = System.IO.Ports.Parity.None
                    .DataBits = CInt(appSettings.DataBits)
                    .StopBits = System.IO.Ports.StopBits.Two
                    .ReadTimeout = CInt(appSettings.ReadTimeOut)
                    ' ReceivedBytesThreshold is set only when the Mono runtime type is absent, so
                    ' under Mono the port keeps its default.
                    If Type.GetType("Mono.Runtime") Is Nothing Then .ReceivedBytesThreshold = CInt(appSettings.ReceivedBytesThreshold)
                    .DtrEnable = True
                    .RtsEnable = True
                    .Encoding = System.Text.Encoding.ASCII
                    .Handshake = System.IO.Ports.Handshake.None
                    .Open()
                End With
            Else
                ' Every protocol other than Datalogic takes parity and stop bits from the ini
                ' values.
                With COMPort
                    .PortName = "COM" & appSettings.ComPort
                    .BaudRate = CInt(appSettings.BaudRate)
                    .Parity = CType(appSettings.Parity, System.IO.Ports.Parity)
                    .DataBits = CInt(appSettings.DataBits)
                    .StopBits = CType(appSettings.StopBits, System.IO.Ports.StopBits)
                    .ReadTimeout = CInt(appSettings.ReadTimeOut)
                    If Type.GetType("Mono.Runtime") Is Nothing Then .ReceivedBytesThreshold = CInt(appSettings.ReceivedBytesThreshold)
                    .Open()
                End With
            End If

            ' TestModeActivated replaces the TCP loop with one canned request, so the serial side
            ' can be exercised without a client connecting.
            If My.Settings.TestModeActivated Then
                getDataThread = New Threading.Thread(AddressOf GetDataTest)
            Else
                getDataThread = New Threading.Thread(AddressOf GetData)
            End If
            ' The worker thread runs with Swedish culture, whose decimal separator is a comma. The
            ' Replace(".", ",") calls before CDec depend on this, so "10,52" converts to 10.52,
            ' and Decimal values convert back to strings with commas.
            getDataThread.CurrentCulture = New System.Globalization.CultureInfo("sv-SE")
            getDataThread.CurrentUICulture = New System.Globalization.CultureInfo("sv-SE")
            getDataThread.Start()
        Catch e As Exception
            ' Logging the settings and then rethrowing makes the service start fail, instead of
            ' leaving it running without a scale connection.
            LogInfo(GetAllInnerExceptionMessages(e), "OnStart")
            LogInfo(String.Format("APPSETTINGS: Port: {0},Baudrate: {1}, Parity: {2}, Databits: {3}, Stopbits: {4}, Readtimeout: {5}, localAddr: {6}", appSettings.ComPort, appSettings.BaudRate, appSettings.Parity, appSettings.DataBits, appSettings.StopBits, appSettings.ReadTimeOut, localAddr), "OnStart")
            Throw New Exception("Not Connected to Scale!", e)

        End Try
    End Sub

    ''' <summary>
    ''' Method runs when service is stopped.
    ''' </summary>
    Protected Overrides Sub OnStop()
        LogInfoIfLoggingEnabled("Scaleservice stops", "OnStop.")
        ' Cleared first, so that GetData does not begin another accept round once the current one
        ' ends.
        active = False
        Try
            ' Each resource is closed inside its own Try, so a failure closing one still lets the
            ' others be released.
            If COMPort IsNot Nothing Then
                COMPort.Close()
            End If
        Catch ex As Exception
            LogInfo(String.Format("Error when closing COMPort: {0}", ex.Message), "OnStop.")
        End Try

        Try
            If client IsNot Nothing Then
                client.Close()
            End If
        Catch ex As Exception
            LogInfo(String.Format("Error when closing Client: {0}", ex.Message), "OnStop.")
        End Try
        Try
            If server IsNot Nothing Then
                server.Stop()
            End If
        Catch ex As Exception
            LogInfo(String.Format("Error when closing Server: {0}", ex.Message), "OnStop.")
        End Try
        Try
            ' The thread is aborted only after the port, the client and the listener it may be
            ' waiting on have been closed.
            If getDataThread IsNot Nothing Then
                getDataThread.Abort()
            End If
        Catch ex As Exception
            LogInfo(String.Format("Error when closing Thread: {0}", ex.Message), "OnStop.")
        End Try
    End Sub

    ''' <summary>
    ''' Method that is running in a separate thread reading from tcp port
    ''' </summary>
    Sub GetData()
        ' Serves one request per TCP connection. It accepts a client, reads the encrypted request,
        ' decrypts it to "command;price", runs the matching scale routine over the serial port,
        ' writes the encrypted reply plus a line feed, and closes the connection.
        Dim LogTag As String = "GetData"

        LogInfoIfLoggingEnabled("Getting data from scale", LogTag)
        While active
            LogInfoIfLoggingEnabled("Is active", LogTag)
            Try
                ' AcceptTcpClient blocks until a client connects. The accepted connection replaces
                ' the client field, so OnStop can close it.
                client = server.AcceptTcpClient
                Dim stream As Net.Sockets.NetworkStream = client.GetStream()
                LogInfoIfLoggingEnabled("Got stream from PCKassa", LogTag)
                If stream.CanRead Then

                    ' VB array bounds are inclusive, so this buffer holds 1025 bytes.
                    Dim myReadBuffer(1024) As Byte
                    Dim myCompleteMessage As New Text.StringBuilder
                    Dim messageString = ""
                    Dim numberOfBytesRead As Integer = 0
                    Dim totalBytesRead As Integer = 0
                    LogInfoIfLoggingEnabled("Can read collected stream", LogTag)
                    ' Reading stops as soon as DataAvailable is false, so the whole request is
                    ' expected to be in the socket buffer by the time each Read returns.
                    Do
                        numberOfBytesRead = stream.Read(myReadBuffer, 0, myReadBuffer.Length)
                        totalBytesRead += numberOfBytesRead
                        ' Bytes are decoded with the system's default code page, and the reply
                        ' below is encoded with the same one.
                        myCompleteMessage.Append(System.Text.Encoding.Default.GetString( _
                        myReadBuffer, 0, numberOfBytesRead))
                    Loop While stream.DataAvailable
                    LogInfoIfLoggingEnabled(String.Format("Number bytes read: {0}", totalBytesRead), LogTag)
                    LogInfoIfLoggingEnabled("You received the following message : " & myCompleteMessage.ToString(), LogTag)

                    ' An empty read, such as a client closing without sending, or a
                    ' whitespace-only payload skips decryption and gets no reply.
                    If totalBytesRead > 0 And Not myCompleteMessage.ToString().Trim.Length = 0 Then
                        Dim str As String = ""
                        Dim messageArray(2) As String
                        ' Decrypt expects an even-length hex string: two digits of starting
                        ' offset, then two digits per character. Any other input throws into the
                        ' outer Catch, which restarts the listener. The decrypted text is
                        ' "command;price", for example "1;10,52".
                        messageString = Decrypt(myCompleteMessage.ToString(), "PCKASSAN")
                        ' A message without ';' yields one element, and the messageArray(1) in the
                        ' log lines below then throws into the outer Catch.
                        messageArray = messageString.Split(";")
                        LogInfoIfLoggingEnabled(String.Format("messageString = {0}", messageString), LogTag)

                        Dim str2() As Byte
                        'User chose digiscale
                        If appSettings.protocol.StartsWith("Digi") Then
                            ' The branch is chosen by the prefix of the ini Protokoll value.
                            ' Command "1" reads weight and price, "2" tares, and for Stathmos "3"
                            ' clears the tare. A protocol matching none of the four prefixes, or
                            ' an unknown command, leaves str empty, so the client receives only a
                            ' line feed.
                            LogInfoIfLoggingEnabled("Protocol starts with Digi so Digi - Nixdorf scale", LogTag)
                            If String.Compare(messageArray(0), "1") = 0 Then
                                LogInfoIfLoggingEnabled("READ protokoll " & appSettings.protocol + ", command " & messageArray(0) + "-" + messageArray(1), LogTag)
                                ' The price gets a comma separator before CDec. Under the thread's
                                ' Swedish culture the Decimal converts back to a comma string when
                                ' passed to the String parameter: "10.52" becomes "10,52", then
                                ' 10.52D, then "10,52" again.
                                Dim price As String = messageArray(1).Replace(".", ",")
                                str = ReadDigi(CDec(price))
                            ElseIf String.Compare(messageArray(0), "2") = 0 Then
                                LogInfoIfLoggingEnabled("TARE protokoll " & appSettings.protocol + ", command " & messageArray(0) + "-" + messageArray(1), LogTag)
                                str = TareDigi()
                            Else
                                LogInfoIfLoggingEnabled("Unknown protokoll " & appSettings.protocol + " command " & messageArray(0) + "-" + messageArray(1), LogTag)
                            End If
                        ElseIf appSettings.protocol.StartsWith("Stathmos") Then
                            LogInfoIfLoggingEnabled("Protocol starts with Stathmos so Stathmos - Prot 13", LogTag)
                            If String.Compare(messageArray(0), "1") = 0 Then
                                LogInfoIfLoggingEnabled("READ protokoll " & appSettings.protocol + ", command " & messageArray(0) + "-" + messageArray(1), LogTag)
                                Dim price As String = messageArray(1).Replace(".", ",")
                                str = ReadStatmos(CDec(price))
                            ElseIf String.Compare(messageArray(0), "2") = 0 Then
                                LogInfoIfLoggingEnabled("TARE protokoll " & appSettings.protocol + ", command " & messageArray(0) + "-" + messageArray(1), LogTag)
                                str = TareStatmos()
                            ElseIf String.Compare(messageArray(0), "3") = 0 Then
                                ' Command 3 writes no log line of its own before calling the
                                ' scale.
                                str = ClearTareStatmos()
                            Else
                                LogInfoIfLoggingEnabled("Unknown " & appSettings.protocol + " command " & messageArray(0) + "-" + messageArray(1), LogTag)
                            End If
                        ElseIf appSettings.protocol.StartsWith("CAS") Then
                            LogInfoIfLoggingEnabled("Protocol starts with CAS so CAS NCI General", LogTag)
                            If String.Compare(messageArray(0), "1") = 0 Then
                                LogInfoIfLoggingEnabled("READ protokoll " & appSettings.protocol + ", command " & messageArray(0) + "-" + messageArray(1), LogTag)
                                Dim price As String = messageArray(1).Replace(".", ",")
                                str = ReadCas(CDec(price))
                            ElseIf String.Compare(messageArray(0), "2") = 0 Then
                                LogInfoIfLoggingEnabled("TARE protokoll " & appSettings.protocol + ", command " & messageArray(0) + "-" + messageArray(1), LogTag)
                                ' CAS tare sends nothing to the scale and returns "Tarerad" as
                                ' plain text, without passing it through Encrypt.
                                str = "Tarerad"
                            Else
                                LogInfoIfLoggingEnabled("Unknown " & appSettings.protocol + " command " & messageArray(0) + "-" + messageArray(1), LogTag)
                            End If
                        ElseIf appSettings.protocol.StartsWith("Datalogic") Then
                            LogInfoIfLoggingEnabled("GetData - Datalogic", LogTag)
                            If String.Compare(messageArray(0), "1") = 0 Then
                                LogInfoIfLoggingEnabled("GetData: READ protokoll " & appSettings.protocol + ", kommandon " & messageArray(0) + "-" + messageArray(1), LogTag)
                                Dim price As String = messageArray(1).Replace(".", ",")
                                str = ReadDatalogic(CDec(price))
                            ElseIf String.Compare(messageArray(0), "2") = 0 Then
                                LogInfoIfLoggingEnabled("GetData: TARE protokoll " & appSettings.protocol + ", kommandon " & messageArray(0) + "-" + messageArray(1), LogTag)
                                ' Datalogic tare likewise sends no serial command and replies with
                                ' plain-text "Tarerad".
                                str = "Tarerad"
                            Else
                                LogInfoIfLoggingEnabled("GetData: Unknown " & appSettings.protocol + " command " & messageArray(0) + "-" + messageArray(1), LogTag)
                            End If
                        End If
                        LogInfoIfLoggingEnabled(String.Format("Sends following back: {0} to client", str), LogTag)
                        ' The reply is terminated by a line feed and encoded with the default code
                        ' page.
                        str2 = System.Text.Encoding.Default.GetBytes(str & ControlChars.Lf)
                        stream.Write(str2, 0, str2.Length)
                        stream.Flush()
                        LogInfoIfLoggingEnabled("Sends back: It worked - " & myCompleteMessage.ToString(), LogTag)
                    Else
                        Dim whatHappened As String = "GetData: No bytes read - empty stream."
                        If totalBytesRead > 0 Then
                            whatHappened = "GetData: Stream consists of white space only."
                        End If
                        LogInfoIfLoggingEnabled(whatHappened, LogTag)
                    End If

                Else
                    LogInfo(String.Format("Error, cannot read from this Network Stream. ({0})", stream.ToString()), LogTag)
                End If

            Catch ex As Exception
                ' Any failure in a request lands here: socket errors, decryption, a missing
                ' message part, or a conversion. The listener is stopped and started again after a
                ' 250 ms pause before the next accept.
                LogInfo(String.Format("GetData: Error: {0}", GetAllInnerExceptionMessages(ex)), LogTag)
                LogInfo("GetData: Will try to restart tcp listener.", LogTag)
                Try
                    server.Stop()
                    Threading.Thread.Sleep(250)
                    server.Start()
                Catch ex2 As Exception
                    LogInfo(String.Format("Restart of tcp listener failed. {0}", GetAllInnerExceptionMessages(ex2)), LogTag)
                End Try

            Finally
                ' The connection is closed after every request, successful or not, so each request
                ' needs a new connection.
                client.Close()

            End Try
        End While
    End Sub


    ''' <summary>
    ''' Called when service started in test mode
    ''' </summary>
    Sub GetDataTest()
        ' Runs GetData's dispatch once with the fixed message "1;10,52" instead of reading a
        ' socket. The result in str is computed but sent nowhere, and the thread ends afterwards,
        ' so test mode exercises only the serial exchange and its logging.
        LogInfo("GetDataTest", "GetDataTest")
        LogInfo("--------------------------------------", "GetDataTest")
        LogInfo("TESTLÄGE!!!!!", "GetDataTest")
        LogInfo("--------------------------------------", "GetDataTest")
        Dim str As String = ""
        Dim messageArray(2) As String
        'Test Data for Stathmos
        Dim messageString = "1;10,52"
        ' Test mode always issues the read command "1" with a price of 10,52.
        messageArray = messageString.Split(";")

        'User chose digiscale
        If appSettings.protocol.StartsWith("Digi") Then
            LogInfoIfLoggingEnabled("GetData - Digi", "GetDataTest")
            If String.Compare(messageArray(0), "1") = 0 Then
                LogInfoIfLoggingEnabled("GetData: READ protokoll " & appSettings.protocol + ", kommandon " & messageArray(0) + "-" + messageArray(1), "GetDataTest")
                Dim price As String = messageArray(1).Replace(".", ",")
                str = ReadDigi(CDec(price))
            ElseIf String.Compare(messageArray(0), "2") = 0 Then
                LogInfoIfLoggingEnabled("GetData: TARE protokoll " & appSettings.protocol + ", kommandon " & messageArray(0) + "-" + messageArray(1), "GetDataTest")
                str = TareDigi()
            Else
                LogInfoIfLoggingEnabled("GetData: Unknown " & appSettings.protocol + " command " & messageArray(0) + "-" + messageArray(1), "GetDataTest")
            End If
        ElseIf appSettings.protocol.StartsWith("Stathmos") Then
            LogInfoIfLoggingEnabled("GetData - Stathmos", "GetDataTest")
            If String.Compare(messageArray(0), "1") = 0 Then
                LogInfoIfLoggingEnabled("GetData: READ protokoll " & appSettings.protocol + ", kommandon " & messageArray(0) + "-" + messageArray(1), "GetDataTest")
                Dim price As String = messageArray(1).Replace(".", ",")
                str = ReadStatmos(CDec(price))
            ElseIf String.Compare(messageArray(0), "2") = 0 Then
                LogInfoIfLoggingEnabled("GetData: TARE protokoll " & appSettings.protocol + ", kommandon " & messageArray(0) + "-" + messageArray(1), "GetDataTest")
                str = TareStatmos()
            ElseIf String.Compare(messageArray(0), "3") = 0 Then
                str = ClearTareStatmos()
            Else
                LogInfoIfLoggingEnabled("GetData: Unknown " & appSettings.protocol + " command " & messageArray(0) + "-" + messageArray(1), "GetDataTest")
            End If
        ElseIf appSettings.protocol.StartsWith("CAS") Then
            LogInfoIfLoggingEnabled("GetData - CAS", "GetDataTest")
            If String.Compare(messageArray(0), "1") = 0 Then
                LogInfoIfLoggingEnabled("GetData: READ protokoll " & appSettings.protocol + ", kommandon " & messageArray(0) + "-" + messageArray(1), "GetDataTest")
                Dim price As String = messageArray(1).Replace(".", ",")
                str = ReadCas(CDec(price))
            ElseIf String.Compare(messageArray(0), "2") = 0 Then
                LogInfoIfLoggingEnabled("GetData: TARE protokoll " & appSettings.protocol + ", kommandon " & messageArray(0) + "-" + messageArray(1), "GetDataTest")
                str = "Tarerad"
            Else
                LogInfoIfLoggingEnabled("GetData: Unknown " & appSettings.protocol + " command " & messageArray(0) + "-" + messageArray(1), "GetDataTest")
            End If
        ElseIf appSettings.protocol.StartsWith("Datalogic") Then
            LogInfoIfLoggingEnabled("GetData - Datalogic", "GetDataTest")
            If String.Compare(messageArray(0), "1") = 0 Then
                LogInfoIfLoggingEnabled("GetData: READ protokoll " & appSettings.protocol + ", kommandon " & messageArray(0) + "-" + messageArray(1), "GetDataTest")
                Dim price As String = messageArray(1).Replace(".", ",")
                str = ReadDatalogic(CDec(price))
            ElseIf String.Compare(messageArray(0), "2") = 0 Then
                LogInfoIfLoggingEnabled("GetData: TARE protokoll " & appSettings.protocol + ", kommandon " & messageArray(0) + "-" + messageArray(1), "GetDataTest")
                str = "Tarerad"
            Else
                LogInfoIfLoggingEnabled("GetData: Unknown " & appSettings.protocol + " command " & messageArray(0) + "-" + messageArray(1), "GetDataTest")
            End If
        End If
    End Sub

    ''' <summary>
    ''' Deletes logg files that are over 30 days old
    ''' </summary>
    Private Sub CleanLogg(ByVal path As String)
        ' Called on every LogInfo call while the log folder exists. Age is measured from each
        ' file's creation time, and TimeSpan.Days counts whole days, so a file 30 days and 23
        ' hours old is kept. Any failure, such as a file still open, is swallowed so logging
        ' continues.
        Try
            Dim diFilePath As New IO.DirectoryInfo(path)
            For Each fi As IO.FileInfo In diFilePath.GetFiles("*.txt")
                Dim tsLifeSpan As TimeSpan = Now - fi.CreationTime
                If tsLifeSpan.Days > 30 Then
                    fi.Delete()
                End If
            Next
        Catch
        End Try
    End Sub


    ''' <summary>
    ''' Logs info in file.
    ''' </summary>
    Private Sub LogInfo(ByVal msg As String, ByVal func As String)
        ' Appends lines to an hourly text file. The stream is opened and closed on every call, so
        ' no handle stays open between calls.
        Dim myWriter As IO.StreamWriter
        Dim myFile As IO.FileStream
        ' The file-name stamp includes the hour, so a new log file starts every clock hour. The
        ' invariant culture keeps the name independent of the thread's Swedish culture.
        Dim dagensDatum As String = DateTime.Now.ToString("yyyy-MM-dd HH", System.Globalization.CultureInfo.InvariantCulture)
        Dim timeStamp As String = DateTime.Now.ToString("yyyy-MM-dd HH:mm:ss.fff", System.Globalization.CultureInfo.InvariantCulture)
        Dim errorMessage As String = ""
        Dim path As String = ""
        ' A failure to create the folder is ignored here; the Exists check below then decides
        ' where to write.
        If Not IO.Directory.Exists(My.Settings.PCKassaPath.TrimEnd("\"c) & "\plugins\scaleservice\logg") Then
            Try
                IO.Directory.CreateDirectory(My.Settings.PCKassaPath.TrimEnd("\"c) & "\plugins\scaleservice\logg")
            Catch ex As Exception
            End Try
        End If

        If IO.Directory.Exists(My.Settings.PCKassaPath.TrimEnd("\"c) & "\plugins\scaleservice\logg") Then
            myFile = New IO.FileStream(My.Settings.PCKassaPath.TrimEnd("\"c) & "\plugins\scaleservice\logg\scaleerror_" & dagensDatum & ".txt", IO.FileMode.Append)
            path = My.Settings.PCKassaPath.TrimEnd("\"c) & "\plugins\scaleservice\logg\"
            CleanLogg(path)
        Else
            ' The fallback writes to the PCKassaPath root, with no underscore in the name, and
            ' records the folder problem in the same file.
            myFile = New IO.FileStream(My.Settings.PCKassaPath.TrimEnd("\"c) & "\scaleerror" & dagensDatum & ".txt", IO.FileMode.Append)
            errorMessage = "Could not create logg folder : " & My.Settings.PCKassaPath.TrimEnd("\"c) & "\plugins\scaleservice\logg"
        End If

        myWriter = New IO.StreamWriter(myFile, System.Text.Encoding.Default)
        ' activeFunction is shared by every thread that logs, so the header reflects whichever
        ' method logged last.
        If Not activeFunction = func Then
            myWriter.WriteLine("---------------" & func & "---------------")
            activeFunction = func
        End If
        If errorMessage.Length > 0 Then
            myWriter.WriteLine(timeStamp & ": " & errorMessage)
        End If
        myWriter.WriteLine(timeStamp & ": " & msg)
        myWriter.Close()
        myFile.Close()
    End Sub

    ''' <summary>
    ''' Logs info in file if logging is enabled
    ''' </summary>
    Private Sub LogInfoIfLoggingEnabled(ByVal msg As String, ByVal func As String)
        ' Trace lines go through here. Errors call LogInfo directly, so they are written whatever
        ' the LogginEnabled setting is.
        If My.Settings.LogginEnabled Then
            LogInfo(msg, func)
        End If
    End Sub

#Region "Digi"

    ''' <summary>
    ''' Method that Runs when 'Tare' is called
    ''' </summary>
    Private Function TareDigi() As String
        ' The Digi tare sends nothing over the serial port. It only returns the encrypted
        ' acknowledgement "Tarerad", so Encrypt is the only step that can fail.
        Try
            Return Encrypt("Tarerad", "PCKASSAN")
        Catch ex As Exception
            LogInfo("Error: " & GetAllInnerExceptionMessages(ex), "TareDigi")
            Return ""
        End Try
    End Function


    ''' <summary>
    ''' Method that is called when 'Read from scale' is called
    ''' </summary>
    Private Function ReadDigi(ByVal price As String) As String
        ' Polls the scale until two consecutive readings give the same weight with status "000",
        ' or until ScaleTimeout seconds pass. It then returns "weight;status;total price"
        ' encrypted with the same key as the request.
        Dim LogTag = "ReadDigi"
        Dim cReturnData As String = ""
        Dim isFinished As Boolean = False
        Dim isStarted As Boolean = False
        Dim receivedByte As Integer
        Dim totalPrice As Decimal
        Dim weight As String = ""
        Dim weightdec As Decimal
        Dim stable As String = ""
        Dim i As Integer
        Dim tempWeight As String = ""
        Dim numberOfAttempts As Integer = 0
        Dim pricedec As Decimal
        Dim weightIsZero As Boolean = False
        Dim checkForZero As String = ""
        Dim sw = Stopwatch.StartNew()
        Try
            i = 0
            ' i reaches 1 only on a confirmed reading. The first reading always differs from the
            ' empty tempWeight, so at least two requests are made. If time runs out, the last
            ' reading is returned as it is, unstable status included, in the second field.
            While i < 1 And sw.ElapsedMilliseconds <= CLng(My.Settings.ScaleTimeout) * 1000
                Try
                    cReturnData = ""
                    isFinished = False
                    isStarted = False
                    ' Stale bytes left from an earlier answer are discarded, so the frame read
                    ' below belongs to this request.
                    COMPort.DiscardInBuffer()
                    ' The request is framed as STX, ASCII 'W', ETX.
                    COMPort.Write(New Byte() {2}, 0, 1)
                    COMPort.Write(New Byte() {87}, 0, 1)
                    COMPort.Write(New Byte() {3}, 0, 1)
                    ' Bytes are collected until an STX has been seen and a later ETX arrives; any
                    ' bytes before the STX are kept too. If ReadByte times out, the
                    ' TimeoutException goes to the inner Catch, which resets i and sends a new
                    ' request while time remains.
                    Do
                        receivedByte = COMPort.ReadByte()
                        cReturnData += System.Text.Encoding.ASCII.GetString(New Byte() {receivedByte})
                        If Not isFinished And receivedByte = 2 Then
                            isStarted = True
                        ElseIf isStarted And receivedByte = 3 Then
                            isFinished = True
                        End If
                    Loop While Not isFinished Or Not isStarted
                    If tempWeight = "" Then
                        LogInfoIfLoggingEnabled("First read of weight", LogTag)
                    Else
                        LogInfoIfLoggingEnabled(String.Format("Has read weight, tempweight is: {0}", tempWeight), LogTag)
                    End If
                    LogInfoIfLoggingEnabled(String.Format("Data collected from scale: {0}", cReturnData), LogTag)
                    LogInfoIfLoggingEnabled(String.Format("Price given: {0}", price), LogTag)
                    ' Only answers containing "kg" are parsed. The weight comes from characters 2
                    ' to 8 and the status from characters 11 to 13 of the raw answer.
                    If cReturnData.Contains("kg") Then
                        Dim c As String = " "
                        Dim j As Integer = 0
                        weight = cReturnData.Substring(2, 7)
                        LogInfoIfLoggingEnabled(String.Format("Weight before parsing {0}", weight), LogTag)
                        Do
                            c = weight.Substring(j, 1)
                            j = j + 1
                        Loop While Not IsNumeric(c)
                        weight = weight.Remove(0, j)
                        LogInfoIfLoggingEnabled(String.Format("Weight after removal of junk characters {0}", weight), LogTag)
                        ' Leading zeros are dropped and a bare separator gets one zero back:
                        ' "00.512" trims to ".512", becomes "0.512", and then "0,512".
                        weight = weight.TrimStart("0"c)
                        LogInfoIfLoggingEnabled(String.Format("Weight after trimming of leading zeros {0}", weight), LogTag)
                        weight = weight.Replace(" ", "")
                        If weight.StartsWith(".") Or weight.StartsWith(",") Then
                            weight = "0" & weight
                            LogInfoIfLoggingEnabled(String.Format("Weight after adding leading zero {0}", weight), LogTag)
                        End If
                        weight = weight.Replace(".", ",")
                        weightdec = CDec(weight)
                        ' A weight with no separator is treated as grams: "1234" gives 1234,
                        ' printed without a separator, so it becomes 1.234. "1,000" keeps its
                        ' scale as 1.000, prints with a comma, and is left as it is.
                        If Not CStr(weightdec).Contains(".") And Not CStr(weightdec).Contains(",") Then
                            weightdec = weightdec / 1000
                        End If
                        ' A price with no separator is treated as hundredths: "1052" becomes
                        ' 10.52, while "10,52" is used as it is.
                        If Not price.Contains(".") And Not price.Contains(",") Then
                            pricedec = CDec(price.Replace(".", ",")) / 100
                        Else
                            pricedec = CDec(price.Replace(".", ","))
                        End If
                        stable = cReturnData.Substring(11, 3)
                        LogInfoIfLoggingEnabled(String.Format("Stable is {0}", stable), LogTag)
                        ' Removing commas, zeros and spaces leaves nothing for "0,000" but "1" for
                        ' "0,010". A zero weight forces status "000", so an empty scale can
                        ' confirm even if the scale reports otherwise.
                        checkForZero = weight
                        checkForZero = checkForZero.Replace(",", "")
                        checkForZero = checkForZero.Replace("0", "")
                        checkForZero = checkForZero.Replace(" ", "")
                        weightIsZero = False
                        If checkForZero = "" Then
                            weightIsZero = True
                            stable = "000"
                            LogInfoIfLoggingEnabled("Weight is zero", LogTag)
                        End If



                        ' The first branch confirms a repeated nonzero weight with status "000",
                        ' and the second confirms a repeated zero weight. Otherwise i resets and
                        ' this reading becomes the one to match. totalPrice is recomputed every
                        ' time, so it matches the last weight even on timeout. Example: "1,234"
                        ' with status "001" followed by "1,234" with "000" confirms on the second
                        ' read.
                        If String.Compare(tempWeight, weight) = 0 And String.Compare(stable, "000") = 0 And Not weightIsZero Then
                            i = i + 1
                            tempWeight = weight
                            totalPrice = weightdec * pricedec

                        ElseIf String.Compare(tempWeight, weight) = 0 And weightIsZero Then
                            i = i + 1
                            tempWeight = weight
                            totalPrice = weightdec * pricedec
                            LogInfoIfLoggingEnabled("Weight is zero, stable is set to 000", LogTag)
                        Else
                            i = 0
                            numberOfAttempts = numberOfAttempts + 1
                            tempWeight = weight
                            totalPrice = weightdec * pricedec
                            If String.Compare(stable, "000") <> 0 Then
                                LogInfoIfLoggingEnabled(String.Format("Not a stable reading will try again ({0}). stable = {1}", numberOfAttempts, stable), LogTag)
                            End If
                            If weightIsZero Then
                                LogInfoIfLoggingEnabled("Weight is zero", LogTag)
                            End If
                        End If
                    Else
                        'Could not find kg in string.
                        LogInfo(String.Format("Error: {0} does not contain kg.", cReturnData), LogTag)
                    End If
                Catch ex As Exception
                    ' A parse or read failure also resets confirmation. tempWeight takes the last
                    ' weight string, which may come from an earlier reading.
                    LogInfo("Error: " & GetAllInnerExceptionMessages(ex), LogTag)
                    i = 0
                    tempWeight = weight
                    totalPrice = weightdec * pricedec
                End Try
            End While

            LogInfoIfLoggingEnabled("Weight: " & weight, LogTag)
            LogInfoIfLoggingEnabled("Weight in decimals: " & weightdec, LogTag)
            LogInfoIfLoggingEnabled("Price: " & price, LogTag)
            LogInfoIfLoggingEnabled("Price in decimals: " & pricedec, LogTag)
            LogInfoIfLoggingEnabled("Total price: " & totalPrice.ToString(), LogTag)
            ' Example: weight "1,234" and price "10,52" give 12.98168, which Math.Round(…, 3)
            ' turns into 12.982 (halves round to even by default). The encrypted text is then
            ' "1,234;000;12,982".
            If weightIsZero Then
                LogInfoIfLoggingEnabled("Returns data weight is zero: " & weight.Replace(".", ",") & ";" & "000" & ";" & Math.Round(totalPrice, 3).ToString().Replace(".", ","), LogTag)
                Return Encrypt(weight.Replace(".", ",") + ";" + "000" + ";" + Math.Round(totalPrice, 3).ToString().Replace(".", ","), "PCKASSAN")
            Else

                LogInfoIfLoggingEnabled("Returns data: " & weight.Replace(".", ",") & ";" & stable & ";" & Math.Round(totalPrice, 3).ToString().Replace(".", ","), LogTag)
                Return Encrypt(weight.Replace(".", ",") + ";" + stable + ";" + Math.Round(totalPrice, 3).ToString().Replace(".", ","), "PCKASSAN")
            End If
        Catch e As System.TimeoutException
            LogInfo(String.Format("Error: {0}", GetAllInnerExceptionMessages(e)), LogTag)
        Catch e2 As Exception
            LogInfo(String.Format("UnknownError: {0}", GetAllInnerExceptionMessages(e2)), LogTag)
        End Try
        ' Reached only when an exception escapes the polling loop, for example while converting
        ' ScaleTimeout or inside Encrypt. GetData then sends only a line feed.
        Return ""
    End Function
#End Region

#Region "Stathmos"
    ''' <summary>
    ''' Method that is called when 'Read from scale' is called
    ''' </summary>
    Private Function ReadStatmos(ByVal price As String) As String
        ' Uses the same confirmation scheme as ReadDigi: two consecutive equal weights with status
        ' "000", or the ScaleTimeout limit, with the same price, gram and zero handling. It
        ' differs in how the request is framed and where fields sit in the answer.
        Dim logTag = "ReadStatmos"
        Dim cReturnData As String = ""
        Dim isFinished As Boolean = False
        Dim receivedByte As Integer
        Dim weight As String = ""
        Dim i As Integer
        Dim stable As String = ""
        Dim tempWeight As String = ""
        Dim totalPrice, pricedec, weightdec As Decimal
        Dim weightIsZero As Boolean = False
        Dim checkForZero As String = ""
        Dim numberOfAttempts As Integer = 0
        Dim sw = Stopwatch.StartNew()
        Try
            i = 0
            While i < 1 And sw.ElapsedMilliseconds <= CLng(My.Settings.ScaleTimeout) * 1000
                cReturnData = ""
                isFinished = False
                ' The request is ASCII 'W' followed by CR, and the answer is read up to the first
                ' CR.
                COMPort.Write(New Byte() {87}, 0, 1)
                COMPort.Write(New Byte() {13}, 0, 1)
                Try
                    Do
                        receivedByte = COMPort.ReadByte()
                        cReturnData += System.Text.Encoding.ASCII.GetString(New Byte() {receivedByte})
                        If receivedByte = 13 Then
                            isFinished = True
                        End If
                    Loop While Not isFinished
                Catch e As Exception
                    ' A read failure is only logged here. Parsing then runs on whatever arrived,
                    ' and data too short for the Substring calls throws into the Catch below,
                    ' which resets confirmation.
                    LogInfo("ReadStatmos: Statmos " & e.Message, logTag)
                End Try
                If tempWeight = "" Then
                    LogInfoIfLoggingEnabled("First read of weight", logTag)
                Else
                    LogInfoIfLoggingEnabled(String.Format("Has read weight, tempweight is: {0}", tempWeight), logTag)
                End If
                LogInfoIfLoggingEnabled(String.Format("Data collected from scale: {0}", cReturnData), logTag)
                LogInfoIfLoggingEnabled(String.Format("Price given: {0}", price), logTag)
                Try
                    ' The weight comes from characters 1 to 8 and the status from characters 15 to
                    ' 17. There is no "kg" check and no leading-zero trim before CDec.
                    weight = cReturnData.Substring(1, 8)
                    LogInfoIfLoggingEnabled(String.Format("Weight before parsing {0}", weight), logTag)
                    weight = weight.Replace(" ", "")
                    If weight.StartsWith(".") Or weight.StartsWith(",") Then
                        weight = "0" & weight
                        LogInfoIfLoggingEnabled(String.Format("Weight started not with 0 {0}", weight), logTag)
                    End If
                    weight = weight.Replace(".", ",")
                    LogInfoIfLoggingEnabled(String.Format("Weight after removal of junk characters {0}", weight), logTag)
                    weightdec = CDec(weight)
                    If Not CStr(weightdec).Contains(".") And Not CStr(weightdec).Contains(",") Then
                        weightdec = weightdec / 1000
                    End If
                    If Not price.Contains(".") And Not price.Contains(",") Then
                        pricedec = CDec(price.Replace(".", ",")) / 100
                    Else
                        pricedec = CDec(price.Replace(".", ","))
                    End If
                    LogInfoIfLoggingEnabled(String.Format("After making sure decimal is correct character in price {0}", price), logTag)
                    stable = cReturnData.Substring(15, 3)
                    LogInfoIfLoggingEnabled(String.Format("Stable is {0}", stable), logTag)
                    checkForZero = weight
                    checkForZero = checkForZero.Replace(",", "")
                    checkForZero = checkForZero.Replace("0", "")
                    checkForZero = checkForZero.Replace(" ", "")
                    weightIsZero = False
                    If checkForZero = "" Then
                        weightIsZero = True
                        stable = "000"
                        LogInfoIfLoggingEnabled("Weight is zero, stable is set to 000", logTag)
                    End If
                    LogInfoIfLoggingEnabled(String.Format("Weight is {0}", weight), logTag)
                    LogInfoIfLoggingEnabled(String.Format("Tempweight is {0}", tempWeight), logTag)
                    If String.Compare(tempWeight, weight) = 0 And String.Compare(stable, "000") = 0 And Not weightIsZero Then
                        i = i + 1
                        tempWeight = weight
                        totalPrice = weightdec * pricedec

                    ElseIf String.Compare(tempWeight, weight) = 0 And weightIsZero Then
                        i = i + 1
                        tempWeight = weight
                        totalPrice = weightdec * pricedec
                        LogInfoIfLoggingEnabled("Weight is zero", logTag)
                    Else
                        i = 0
                        numberOfAttempts = numberOfAttempts + 1
                        tempWeight = weight
                        totalPrice = weightdec * pricedec
                        If String.Compare(stable, "000") <> 0 Then
                            LogInfoIfLoggingEnabled(String.Format("Not a stable reading will try again ({0}). stable = {1}", numberOfAttempts, stable), logTag)
                        End If
                        If weightIsZero Then
                            LogInfoIfLoggingEnabled("Weight is zero", logTag)
                        End If
                    End If
                Catch ex As Exception
                    LogInfo("Error: " & GetAllInnerExceptionMessages(ex), logTag)
                    i = 0
                    tempWeight = weight
                    totalPrice = weightdec * pricedec
                End Try
            End While
            LogInfoIfLoggingEnabled("Weight: " & weight, logTag)
            LogInfoIfLoggingEnabled("Weight in decimals: " & weightdec, logTag)
            LogInfoIfLoggingEnabled("Price: " & price, logTag)
            LogInfoIfLoggingEnabled("Price in decimals: " & pricedec, logTag)
            LogInfoIfLoggingEnabled("Total price: " & totalPrice.ToString(), logTag)
            If weightIsZero Then
                LogInfoIfLoggingEnabled("Returns data weight is zero: " & weight.Replace(".", ",") & ";" & "000" & ";" & Math.Round(totalPrice, 3).ToString().Replace(".", ","), logTag)

                Return Encrypt(weight.Replace(".", ",") + ";" + "000" + ";" + Math.Round(totalPrice, 3).ToString().Replace(".", ","), "PCKASSAN")
            Else

                LogInfoIfLoggingEnabled("Returns data: " & weight.Replace(".", ",") & ";" & stable & ";" & Math.Round(totalPrice, 3).ToString().Replace(".", ","), logTag)

                Return Encrypt(weight.Replace(".", ",") + ";" + stable + ";" + Math.Round(totalPrice, 3).ToString().Replace(".", ","), "PCKASSAN")
            End If
        Catch e As System.TimeoutException
            LogInfo(String.Format("ReadStatmos: TimeoutExceptionError: {0}", GetAllInnerExceptionMessages(e)), logTag)
        Catch e2 As Exception
            LogInfo(String.Format("ReadStatmos: UnknownError: {0}", GetAllInnerExceptionMessages(e2)), logTag)
        End Try
        Return ""
    End Function

    ''' <summary>
    ''' Sends ASCII 'T' and CR to tare and does not wait for an answer. The acknowledgement is
    ''' returned once the bytes are written, or an empty string if writing throws.
    ''' </summary>
    Private Function TareStatmos() As String
        Try
            COMPort.Write(New Byte() {84}, 0, 1)
            COMPort.Write(New Byte() {13}, 0, 1)
        Catch ex As Exception
            LogInfo("TareStatmos: Error: " + ex.Message, "TareStatmos")
            Return ""
        End Try

        Return Encrypt("Tarerad", "PCKASSAN")
    End Function
    ''' <summary>
    ''' Works like TareStatmos but sends 'T', 'Z' and CR, and returns the same "Tarerad"
    ''' acknowledgement.
    ''' </summary>
    Private Function ClearTareStatmos() As String
        Try
            COMPort.Write(New Byte() {84}, 0, 1)
            COMPort.Write(New Byte() {90}, 0, 1)
            COMPort.Write(New Byte() {13}, 0, 1)
        Catch ex As Exception
            LogInfo("ClearTareStatmos: Error: " + ex.Message, "ClearTareStatmos")
            Return ""
        End Try

        Return Encrypt("Tarerad", "PCKASSAN")
    End Function
#End Region

    ''' <summary>
    ''' Sends 'W' and CR, reads until an ETX byte, and parses a CAS answer. Like the other readers,
    ''' it returns the encrypted "weight;status;total price" once readings settle or ScaleTimeout
    ''' runs out.
    ''' </summary>
    Private Function ReadCas(ByVal price As String) As String
        Dim cReturnData As String = ""
        Dim isFinished As Boolean = False
        Dim receivedByte As Integer
        Dim weight As String = ""
        Dim i As Integer = 0
        Dim stable As String = ""
        Dim tempWeight As String = ""
        Dim totalPrice, pricedec, weightdec As Decimal
        Dim sw = Stopwatch.StartNew()
        Try
            ' Two consecutive equal weights with status "00" end the loop. The first read ends
            ' with i back at 0; a matching second read takes it through 1 to 2. Because i is
            ' raised before parsing, a reading that throws during parsing leaves it raised, so two
            ' such readings in a row also end the loop.
            While i < 2 And sw.ElapsedMilliseconds <= CLng(My.Settings.ScaleTimeout) * 1000
                cReturnData = ""
                isFinished = False
                COMPort.Write(New Byte() {87}, 0, 1)
                COMPort.Write(New Byte() {13}, 0, 1)
                Try
                    Do
                        receivedByte = COMPort.ReadByte()
                        cReturnData += System.Text.Encoding.ASCII.GetString(New Byte() {receivedByte})
                        If receivedByte = 3 Then
                            isFinished = True
                        End If
                    Loop While Not isFinished
                Catch e As Exception
                    LogInfo("ReadCas: ReadCas " + e.Message, "ReadCas")
                End Try

                i = i + 1
                If My.Settings.LogginEnabled Then
                    LogInfo("ReadCas: Inkommen vägning: " & cReturnData, "ReadCas")
                    LogInfo("ReadCas: Inkommet pris: " & price, "ReadCas")
                End If

                Try
                    ' The weight comes from the first 7 characters. k stops on the index of the
                    ' first digit, so Remove drops only the non-digit prefix: "  1.234" becomes
                    ' "1.234".
                    weight = cReturnData.Substring(0, 7)
                    Dim tmp As String = " "
                    Dim k As Integer = -1
                    Do
                        k = k + 1
                        tmp = weight.Substring(k, 1)
                    Loop While Not IsNumeric(tmp)

                    weight = weight.Remove(0, k)
                    weight = weight.TrimStart("0"c)
                    If weight.StartsWith(".") Or weight.StartsWith(",") Then
                        weight = "0" & weight
                    End If
                    weight = weight.Replace(".", ",")
                    weightdec = CDec(weight)
                    If Not CStr(weightdec).Contains(".") And Not CStr(weightdec).Contains(",") Then
                        weightdec = weightdec / 1000
                    End If
                    If Not price.Contains(".") And Not price.Contains(",") Then
                        pricedec = CDec(price.Replace(".", ",")) / 100
                    Else
                        pricedec = CDec(price.Replace(".", ","))
                    End If
                    ' The status comes from characters 11 and 12, trimmed; "00" counts as stable.
                    stable = Trim(cReturnData.Substring(11, 2))

                    If String.Compare(tempWeight, weight) = 0 And String.Compare(stable, "00") = 0 Then
                        tempWeight = weight
                        totalPrice = weightdec * pricedec
                        i = i + 1
                    Else
                        i = 0
                        tempWeight = weight
                        totalPrice = weightdec * pricedec
                    End If

                Catch ex As Exception
                    LogInfo("ReadCas: Fel: " & GetAllInnerExceptionMessages(ex), "ReadCas")

                End Try
            End While
            If My.Settings.LogginEnabled Then
                LogInfo("ReadCas: Vikt: " & weight, "ReadCas")
                LogInfo("ReadCas: Decimal vikt: " & weightdec, "ReadCas")
                LogInfo("ReadCas: Pris: " & price, "ReadCas")
                LogInfo("ReadCas: Decmal pris: " & pricedec, "ReadCas")
                LogInfo("ReadCas: TotalPris: " & totalPrice.ToString(), "ReadCas")
                LogInfo("ReadCas: Returns data: " & weight.Replace(".", ",") & ";" & stable & ";" & Math.Round(totalPrice, 3).ToString().Replace(".", ","), "ReadCas")

            End If

            ' The result is returned even when time ran out, carrying the last status read.
            Return Encrypt(weight.Replace(".", ",") + ";" + stable + ";" + Math.Round(totalPrice, 3).ToString().Replace(".", ","), "PCKASSAN")
        Catch e As System.TimeoutException
            LogInfo(String.Format("ReadCas: TimeoutExceptionError: {0}", GetAllInnerExceptionMessages(e)), "ReadCas")
        Catch e2 As Exception
            LogInfo(String.Format("ReadCas: UnknownError: {0}", GetAllInnerExceptionMessages(e2)), "ReadCas")
        End Try
        Return ""
    End Function
    ''' <summary>
    ''' Sends "W" plus CR as an ASCII string, and keeps answer bytes except STX and CR, stopping at
    ''' CR. Three identical readings with status "00" are needed, because the first only sets
    ''' tempWeight and each later match adds one to i. The time limit is checked at the end of each
    ''' pass, so a started reading always completes or times out first.
    ''' </summary>
    Private Function ReadDatalogic(ByVal price As String) As String
        Dim cReturnData As String = ""
        Dim isFinished As Boolean = False
        Dim receivedByte As Integer
        Dim weight As String = ""
        Dim i As Integer = 0
        Dim stable As String = ""
        Dim tempWeight As String = ""
        Dim totalPrice, pricedec As Decimal
        Dim weightdec As Decimal
        Dim readData As String = ""
        Dim stopCheck As Boolean = False
        Dim sw = New Stopwatch
        sw.Start()
        Try
            While i < 2 And Not stopCheck
                Try
                    COMPort.Write("W" & Chr(13))
                Catch ex As Exception
                    If My.Settings.LogginEnabled Then
                        LogInfo("ReadDatalogic: Sends write: " & ex.Message, "ReadDatalogic")
                    End If
                End Try

                cReturnData = ""
                isFinished = False

                Try
                    Do
                        receivedByte = COMPort.ReadByte()
                        If receivedByte = 2 Or receivedByte = 13 Then
                            readData = ""
                            If receivedByte = 13 Then
                                isFinished = True
                            End If
                        Else
                            readData = Chr(receivedByte)
                        End If
                        If My.Settings.LogginEnabled Then
                            LogInfo("ReadDatalogic: ReadyByte: " & readData, "ReadDatalogic")
                        End If

                        If Not readData = "" Then
                            cReturnData += readData

                        End If
                    Loop While Not isFinished
                Catch e As Exception
                    LogInfo("ReadDatalogic: Exception: " & e.Message, "ReadDatalogic")
                End Try
                If My.Settings.LogginEnabled Then
                    LogInfo("ReadDatalogic: Inkommen vägning (" & i.ToString & "): " & cReturnData, "ReadDatalogic")
                    LogInfo("ReadDatalogic: Inkommet pris (" & i.ToString & "): " & price, "ReadDatalogic")
                End If
                ' Example: the answer "00,512" becomes "00.512", loses one leading zero to
                ' "0.512", and is then converted as "0,512", which gives 0.512.
                weight = cReturnData.Replace(",", ".")

                If weight.StartsWith("00.") Then
                    weight = weight.Remove(0, 1)
                End If
                If My.Settings.LogginEnabled Then
                    LogInfo("ReadDatalogic: Snyggat till vikt (" & i.ToString & "): " & weight, "ReadDatalogic")
                End If

                Try
                    weight = weight.Replace(".", ",")
                    weightdec = CDec(weight)
                    If My.Settings.LogginEnabled Then
                        LogInfo("ReadDatalogic: Konverterad vägning (" & i.ToString & "): " & weight, "ReadDatalogic")
                    End If

                    If Not price.Contains(".") And Not price.Contains(",") Then
                        pricedec = CDec(price.Replace(".", ",")) / 100
                    Else
                        pricedec = CDec(price.Replace(".", ","))
                    End If
                    ' The status is the first two characters of the same answer the weight came
                    ' from; "00" counts as stable.
                    stable = Trim(cReturnData.Substring(0, 2))

                    If String.Compare(tempWeight, weight) = 0 And String.Compare(stable, "00") = 0 Then
                        tempWeight = weight
                        totalPrice = weightdec * pricedec
                        i = i + 1
                    Else
                        i = 0
                        tempWeight = weight
                        totalPrice = weightdec * pricedec
                    End If

                Catch ex As Exception
                    LogInfo("ReadDatalogic: Fel: " & GetAllInnerExceptionMessages(ex), "ReadDatalogic")
                    If My.Settings.LogginEnabled Then
                        LogInfo("ReadDatalogic: Vikt: " & weight, "ReadDatalogic")
                        LogInfo("ReadDatalogic: Decimal vikt: " & weightdec, "ReadDatalogic")
                        LogInfo("ReadDatalogic: Pris: " & price, "ReadDatalogic")
                        LogInfo("ReadDatalogic: Decimal pris: " & pricedec, "ReadDatalogic")
                        LogInfo("ReadDatalogic: TotalPris: " & totalPrice.ToString(), "ReadDatalogic")

                    End If

                    i = 0
                End Try
                If sw.ElapsedMilliseconds > CLng(My.Settings.ScaleTimeout) * 1000 Then
                    If My.Settings.LogginEnabled Then
                        LogInfo("ReadDatalogic: Tiden är slut och vi avbryter nu" & sw.ElapsedMilliseconds.ToString, "ReadDatalogic")
                    End If
                    stopCheck = True
                End If
            End While
            sw.Stop()
            If My.Settings.LogginEnabled Then
                LogInfo("ReadDatalogic: Vikt: " & weight, "ReadDatalogic")
                LogInfo("ReadDatalogic: Decimal vikt: " & weightdec, "ReadDatalogic")
                LogInfo("ReadDatalogic: Pris: " & price, "ReadDatalogic")
                LogInfo("ReadDatalogic: Decimal pris: " & pricedec, "ReadDatalogic")
                LogInfo("ReadDatalogic: TotalPris: " & totalPrice.ToString(), "ReadDatalogic")
                LogInfo("ReadDatalogic: Returns data: " & weight.Replace(".", ",") & ";" & stable & ";" & Math.Round(totalPrice, 3).ToString().Replace(".", ","), "ReadDatalogic")
            End If

            Return Encrypt(weight.Replace(".", ",") + ";" + stable + ";" + Math.Round(totalPrice, 3).ToString().Replace(".", ","), "PCKASSAN")
        Catch e As System.TimeoutException
            LogInfo(String.Format("ReadDatalogic: TimeoutExceptionError: {0}", GetAllInnerExceptionMessages(e)), "ReadDatalogic")
        Catch e2 As Exception
            LogInfo(String.Format("ReadDatalogic: UnknownError: {0}", GetAllInnerExceptionMessages(e2)), "ReadDatalogic")
        End Try
        Return ""
    End Function


    ''' <summary>
    ''' Returns hex text: two digits of a random starting offset, then two digits per character.
    ''' Example: with offset 16 and key letter code 80, the character 'T' (84) becomes (84 + 16) Mod
    ''' 255 = 100, XOR 80 = 52, so the output is "10" then "34".
    ''' </summary>
    Friend Function Encrypt(ByVal Src As String, ByVal Key As String) As String


        Dim SrcPos As Integer
        Dim KeyPos As Integer
        Dim Offset As Integer
        Dim dest As String = ""
        Dim SrcAsc As Integer
        Dim Range As Integer = 255


        Try
            KeyPos = Key.Length

            Dim r As System.Random = New System.Random
            ' Random.Next excludes its upper bound, so the offset lies between 1 and 254 and
            ' always fits in two hex digits. Being random, the same text encrypts differently on
            ' each call.
            Offset = r.Next(1, Range)


            dest = Offset.ToString("X").PadLeft(2, "0"c)

            SrcPos = 0
            While SrcPos < Src.Length
                SrcAsc = (Asc(Src(SrcPos)) + Offset) Mod Range
                ' KeyPos starts at Key.Length, so the first step wraps it to 1 and the key is used
                ' cyclically from its first letter. KeyPos is 1-based here but 0-based in Decrypt.
                If KeyPos < Key.Length Then
                    KeyPos = KeyPos + 1
                Else
                    KeyPos = 1
                End If

                ' metod 2
                SrcAsc = SrcAsc Xor Asc(Key(KeyPos - 1))

                dest = dest & SrcAsc.ToString("X").PadLeft(2, "0"c)
                ' Each output byte becomes the offset for the next character, chaining the
                ' characters; Decrypt follows the same chain from the encrypted bytes.
                Offset = SrcAsc
                SrcPos = SrcPos + 1
            End While

            Return dest
        Catch ex As Exception
            Throw New System.Exception(String.Format("Encrypt: Can Not encrypt {0}.", Src), ex)
        End Try
    End Function


    ''' <summary>
    ''' Reverses Encrypt for the same key. Src must be an even-length hex string whose first pair is
    ''' the starting offset; any parse failure is rethrown wrapped, with Src in the message.
    ''' </summary>
    Friend Function Decrypt(ByVal Src As String, ByVal Key As String) As String

        Dim KeyLen As Integer
        Dim SrcPos As Integer
        Dim KeyPos As Integer
        Dim Offset As Integer
        Dim dest As String = ""
        Dim SrcAsc As Integer
        Dim TmpSrcAsc As Integer

        Try
            ' Initiera variabler
            dest = ""
            KeyLen = Key.Length
            KeyPos = 0

            SrcPos = 0
            SrcAsc = 0
            ' The "&H" prefix makes CInt read each two-character pair as a hexadecimal number.
            Offset = CInt("&H" + Src.Substring(0, 2))
            SrcPos = 2
            While SrcPos < Src.Length
                SrcAsc = CInt("&H" + Src.Substring(SrcPos, 2))
                TmpSrcAsc = SrcAsc Xor Asc(Key(KeyPos))
                ' Undoes the Mod 255 addition. When the XOR result is at most Offset, the sum had
                ' wrapped, so 255 is added back. Example: 52 XOR 80 = 100, which is above offset
                ' 16, so 100 − 16 = 84.
                If TmpSrcAsc <= Offset Then
                    TmpSrcAsc = 255 + TmpSrcAsc - Offset
                Else
                    TmpSrcAsc = TmpSrcAsc - Offset
                End If

                dest = dest & Chr(TmpSrcAsc)
                Offset = SrcAsc
                SrcPos = SrcPos + 2
                If KeyPos < KeyLen - 1 Then
                    KeyPos = KeyPos + 1
                Else
                    KeyPos = 0
                End If
            End While
            Return dest
        Catch ex As Exception
            Throw New System.Exception(String.Format("Decrypt: Could not decrypt {0}.", Src), ex)
        End Try
    End Function


    ''' <summary>
    ''' Walks the InnerException chain from outermost to innermost and joins the messages with "; ",
    ''' including a trailing one. e must not be Nothing, because the first pass reads e.Message
    ''' before any check.
    ''' </summary>
    Public Function GetAllInnerExceptionMessages(ByVal e As Exception) As String
        Dim vMsg As String = ""
        Do
            vMsg += e.Message & "; "
            e = e.InnerException
        Loop Until e Is Nothing
        Return vMsg
    End Function

    <System.Diagnostics.DebuggerNonUserCode()> _
    Protected Overrides Sub Dispose(ByVal disposing As Boolean)
        ' The Finally makes sure the base class is disposed even if disposing components throws.
        Try
            If disposing AndAlso components IsNot Nothing Then
                components.Dispose()
            End If
        Finally
            MyBase.Dispose(disposing)
        End Try
    End Sub

    ''' <summary>
    ''' Container that Dispose releases when it is not Nothing. InitializeComponent below sets
    ''' ServiceName, the name under which ServiceBase runs this service.
    ''' </summary>
    Private components As System.ComponentModel.IContainer

    <System.Diagnostics.DebuggerStepThrough()> _
    Private Sub InitializeComponent()
        Me.ServiceName = "PCKassaScaleService"
    End Sub

End Class
