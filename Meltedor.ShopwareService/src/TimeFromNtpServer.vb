Imports System
Imports System.Net
Imports System.Net.Sockets

''' <summary>
''' Helper class to get the current time from an NTP server (via SNTP).
''' </summary>
Public Module TimeFromNtpServer

    ''' <summary>
    ''' Default server used when no server is given.
    ''' </summary>
    Public DEFAULT_NTP_SERVER As String

    ''' <summary>
    ''' Date of 1.1.1900 00:00:00. Needed to calculate the NTP time stamp.
    ''' </summary>
    Private ReadOnly NTP_DATETIME As DateTime = New DateTime(1900, 1, 1, 0, 0, 0, DateTimeKind.Utc)

    ''' <summary>
    ''' NTP communicates on port 123.
    ''' </summary>
    Private Const NTP_PORT As Integer = 123

    ''' <summary>
    ''' SNTP packet size.
    ''' </summary>
    Private Const NTP_PAKETSIZE As Integer = 48

    ''' <summary>
    ''' Offset of the NTP time stamp within the package.
    ''' </summary>
    Private Const NTP_TRANSMIT_TS_OFFSET As Integer = 40

    ''' <summary>
    ''' Requests the NTP time stamp from an NTP server, calculates and returns it in local time.
    ''' </summary>
    ''' <returns>Current time from NTP server as local time.</returns>
    Public Function GetNetworkTimeLocal() As DateTime
        ' DEFAULT_NTP_SERVER must be set first, or this throws ArgumentNullException.
        Return GetNetworkTimeLocal(DEFAULT_NTP_SERVER)
    End Function

    ''' <summary>
    ''' Requests the NTP time stamp from the given NTP server, calculates and returns it in local time.
    ''' </summary>
    ''' <returns>Current time from NTP server as local time.</returns>
    Public Function GetNetworkTimeLocal(ntpServer As String) As DateTime
        Dim requestedTime As DateTime = GetNetworkTimeUtc(ntpServer)

        requestedTime = requestedTime.ToLocalTime()

        Return requestedTime
    End Function

    ''' <summary>
    ''' Requests the NTP time stamp from an NTP server, calculates and returns it in UTC.
    ''' </summary>
    ''' <returns>Current time from NTP server as UTC.</returns>
    Public Function GetNetworkTimeUtc() As DateTime
        Return GetNetworkTimeUtc(DEFAULT_NTP_SERVER)
    End Function

    ''' <summary>
    ''' Requests the NTP time stamp from the given NTP server, calculates and returns it in UTC.
    ''' </summary>
    ''' <returns>Current time from NTP server as UTC.</returns>
    Public Function GetNetworkTimeUtc(ntpServer As String) As DateTime
        Dim networkTime As TimeSpan = GetNetworkTimeStamp(ntpServer)

        ' Adding to a Utc epoch keeps the Kind Utc, which ToLocalTime relies on.
        Dim requestedDateTime As DateTime = NTP_DATETIME.Add(networkTime)

        Return requestedDateTime
    End Function

    ''' <summary>
    ''' Requests the NTP time stamp from an NTP server and calculates the ontained timestamp.
    ''' </summary>
    ''' <returns>Current time from NTP server as TimeSpan.</returns>
    Private Function GetNetworkTimeStamp(ntpServer As String) As TimeSpan
        If String.IsNullOrEmpty(ntpServer) Then
            ' An empty name also raises ArgumentNullException.
            Throw New ArgumentNullException("ntpServer")
        End If

        Dim addressList As IPAddress() = Dns.GetHostEntry(ntpServer).AddressList

        If addressList Is Nothing OrElse addressList.Length = 0 Then
            Throw New ArgumentException("Could not resolve ip address.", "ntpServer")
        End If

        Dim ntpData As Byte() = New Byte(NTP_PAKETSIZE - 1) {}
        ntpData(0) = 27

        ' Every byte after the first stays zero in the request.
        Array.Clear(ntpData, 1, NTP_PAKETSIZE - 1)

        ' Only the first resolved address is used, and the socket is IPv4, so that address must be
        ' IPv4.
        Dim ipEndPoint As New IPEndPoint(addressList(0), NTP_PORT)

        Using socket As New Socket(AddressFamily.InterNetwork, SocketType.Dgram, ProtocolType.Udp)
            socket.Connect(ipEndPoint)
            socket.Send(ntpData)
            ' The reply overwrites the request buffer. With no receive timeout set, this waits
            ' until a datagram arrives.
            socket.Receive(ntpData)
        End Using

        Dim ticks As Long = 0
        Dim ticksLo As Long = 0
        ' Bytes 40-43 hold the whole seconds and bytes 44-47 the fraction, both big-endian. Long
        ' keeps ticks * 1000 from overflowing.
        For i As Integer = 0 To 3
            ticks = (ticks << 8) + ntpData(NTP_TRANSMIT_TS_OFFSET + i)
            ticksLo = (ticksLo << 8) + ntpData(44 + i)
        Next

        ' The fraction counts units of 1/2^32 second, so a fraction of &H80000000 adds 500 ms.
        ' Anything below one millisecond is dropped.
        Dim milliseconds As Long = (ticks * 1000) + ((ticksLo * 1000) \ &H100000000L)
        Dim networkTime As TimeSpan = TimeSpan.FromTicks(milliseconds * TimeSpan.TicksPerMillisecond)

        Return networkTime
    End Function
End Module
