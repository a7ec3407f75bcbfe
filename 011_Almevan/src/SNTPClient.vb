Imports System.Net
Imports System.Net.Sockets

''' <summary>
''' Asks an SNTP server (RFC 4330, UDP) for the current time. The server asked is the setting
''' NtpServer ("host" or "host:port", an environment variable seen by every program); unset, it is
''' this machine. The server a caller names is not called.
''' </summary>
Public Class SNTPClient

    Public Shared Function CurrentTimeUTC(server As String) As Date
        Dim host = Environment.GetEnvironmentVariable("NtpServer")
        If String.IsNullOrWhiteSpace(host) Then host = "localhost"
        Dim port = 123
        Dim colon = host.LastIndexOf(":"c)
        If colon > 0 Then
            port = CInt(host.Substring(colon + 1))
            host = host.Substring(0, colon)
        End If
        Using udp As New UdpClient()
            udp.Client.ReceiveTimeout = 3000
            udp.Connect(host, port)
            Dim request(47) As Byte
            request(0) = &H1B 'no leap warning, version 3, mode 3 (client)
            udp.Send(request, request.Length)
            Dim remote As IPEndPoint = Nothing
            Dim reply = udp.Receive(remote)
            If reply.Length < 48 Then Throw New IO.InvalidDataException("The SNTP reply is too short.")
            ' The transmit timestamp at 40: seconds since 1900 and a fraction of 2^32, big-endian.
            Dim seconds As ULong = 0, fraction As ULong = 0
            For b = 40 To 43
                seconds = (seconds << 8) Or reply(b)
                fraction = (fraction << 8) Or reply(b + 4)
            Next
            Dim ticks = seconds * 10000000UL + ((fraction * 10000000UL) >> 32)
            Return New Date(1900, 1, 1, 0, 0, 0, DateTimeKind.Utc).AddTicks(CLng(ticks))
        End Using
    End Function

End Class
