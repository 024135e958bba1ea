''' <summary>
''' Stand-ins for the till program and the scale, the two hosts around the service that can't be had here.
''' "StandIns.exe till REQUEST" plays the till; "StandIns.exe PROTOCOL WEIGHT..." plays the scale.
''' </summary>
Public Module Program
    Sub Main(ByVal args() As String)
        If args(0) = "till" Then
            TillStandIn.Run(args(1))
        Else
            ScaleStandIn.Run(args(0), args.Skip(1).Select(Function(w) Decimal.Parse(w, Globalization.CultureInfo.InvariantCulture)).ToArray())
        End If
    End Sub
End Module
