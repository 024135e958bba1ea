''' <summary>
''' Stand-in for the scale: plays it on its standard input and output, which socat joins to a pseudo
''' terminal. It weighs the weights it is given (each weigh request takes the next, the last repeats),
''' reports "not stable" when the weight changed since its last answer, and takes tare and clear tare.
''' Requests: Digi STX "W" ETX; the others "W" CR, tare "T" CR, clear tare "T" "Z" CR.
''' </summary>
Public Module ScaleStandIn
    Private Const STX As Char = ChrW(2), ETX As Char = ChrW(3), CR As Char = ChrW(13)

    Sub Run(ByVal protocol As String, ByVal weights() As Decimal)
        Dim input As IO.Stream = Console.OpenStandardInput()
        Dim output As IO.Stream = Console.OpenStandardOutput()
        Dim request As String = ""
        Dim weighed As Integer = 0
        Dim gross As Decimal = weights(0)
        Dim tare As Decimal = 0
        Dim lastAnswer As Decimal? = Nothing
        Dim b As Integer = input.ReadByte()
        While b >= 0
            If b = AscW(CR) Or b = AscW(ETX) Then
                Dim command As String = request.Trim(STX)
                Select Case command
                    Case "W"
                        gross = weights(Math.Min(weighed, weights.Length - 1))
                        weighed += 1
                        Dim net As Decimal = gross - tare
                        Dim answer() As Byte = System.Text.Encoding.ASCII.GetBytes(Layout(protocol, net, lastAnswer.Equals(net)))
                        lastAnswer = net
                        output.Write(answer, 0, answer.Length)
                        output.Flush()
                    Case "T"
                        tare = gross
                    Case "TZ"
                        tare = 0
                End Select
                Console.Error.WriteLine("scale {0}: {1}", protocol, command)
                request = ""
            Else
                request &= ChrW(b)
            End If
            b = input.ReadByte()
        End While
    End Sub

    ''' <summary>
    ''' One answer in the layout that the service's Read function for protocol parses.
    ''' </summary>
    Private Function Layout(ByVal protocol As String, ByVal weight As Decimal, ByVal stable As Boolean) As String
        Dim kg As Func(Of String, String) = Function(format) weight.ToString(format, Globalization.CultureInfo.InvariantCulture)
        If protocol.StartsWith("Digi") Then
            Return STX & "W" & "0" & kg("00.000") & "kg" & If(stable, "000", "001") & ETX
        ElseIf protocol.StartsWith("Stathmos") Then
            Return "W" & kg("0.000").PadLeft(8) & " kg   " & If(stable, "000", "001") & CR
        ElseIf protocol.StartsWith("CAS") Then
            Return kg("0.000").PadLeft(7) & " kg " & If(stable, "00", "01") & ETX
        End If
        Return STX & kg("00.000") & CR
    End Function
End Module
