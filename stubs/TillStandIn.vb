''' <summary>
''' Stand-in for the till program: sends one request, encoded with the service's own Encrypt, to the
''' service on 127.0.0.1:13000 and prints the answer line, decoded with the service's own Decrypt where
''' it is encoded (CAS and Datalogic answer tare with a plain "Tarerad").
''' </summary>
Public Module TillStandIn
    Private ReadOnly service As New PCKassaScale.PCKassaScaleService()

    Sub Run(ByVal request As String)
        Dim answer As String = Ask(service.Encrypt(request, "PCKASSAN"))
        Try
            answer = service.Decrypt(answer, "PCKASSAN")
        Catch ex As Exception
        End Try
        Console.WriteLine(If(answer, "(no answer)"))
    End Sub

    ''' <summary>
    ''' Sends message as it is and returns the answer line as it came, or Nothing where the service closed
    ''' the connection without one; waits 30 seconds at most.
    ''' </summary>
    Function Ask(ByVal message As String) As String
        Using client As New Net.Sockets.TcpClient("127.0.0.1", 13000) With {.ReceiveTimeout = 30000}
            Dim stream As Net.Sockets.NetworkStream = client.GetStream()
            Dim bytes() As Byte = System.Text.Encoding.Default.GetBytes(message)
            stream.Write(bytes, 0, bytes.Length)
            Return New IO.StreamReader(stream, System.Text.Encoding.Default).ReadLine()
        End Using
    End Function
End Module
