''' <summary>
''' Line and listener settings that OnStart gathers from chaplin.ini and My.Settings, held as text.
''' </summary>
Public Class Appsettings
    Public Property ComPort As String
    Public Property BaudRate As String
    Public Property DataBits As String
    Public Property Parity As String
    Public Property StopBits As String
    Public Property protocol As String
    Public Property port As String
    Public Property localAddr As String
    Public Property ReadTimeOut As String
    Public Property ReceivedBytesThreshold As String
End Class
