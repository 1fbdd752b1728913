Imports System.Net
Imports System.Net.Sockets

''' <summary>
''' Universeller Zeitabruf vom mangandierten Server in DateTime Objekt
''' </summary>
Public Module TimeFromNtpServer

    ''' <summary>
    ''' Standard NTP Server
    ''' </summary>
    Public DEFAULT_NTP_SERVER As String

    ''' <summary>
    ''' Port 123 is the standard NTP port, and an NTP request and reply both take 48 bytes.
    ''' </summary>
    Private Const NTP_PORT As Integer = 123
    Private Const NTP_PAKETSIZE As Integer = 48
    Private Const NTP_TRANSMIT_TS_OFFSET As Integer = 40

    ' 1.1.1900
    Private ReadOnly NTP_DATETIME As DateTime = New DateTime(1900, 1, 1, 0, 0, 0, DateTimeKind.Utc)


    ''' <summary>
    ''' Serverzeit über Standard NTP Server holen
    ''' </summary>
    ''' <returns>Serverzeit in Lokaler Zeit</returns>
    Public Function GetNetworkTimeLocal() As DateTime
        ' DEFAULT_NTP_SERVER has no value until it is set from outside; while it is empty or
        ' Nothing, this call throws ArgumentNullException.
        Return GetNetworkTimeLocal(DEFAULT_NTP_SERVER)
    End Function

    ''' <summary>
    ''' Serverzeit über Angegebenen NTP Server holen
    ''' </summary>
    ''' <param name="ntpServer">NTP Server (Dns-Name oder IP-Adresse)</param>
    ''' <returns>Serverzeit in Lokaler Zeit</returns>
    Public Function GetNetworkTimeLocal(ntpServer As String) As DateTime
        Dim localTime As DateTime = GetNetworkTimeUtc(ntpServer)
        localTime = localTime.ToLocalTime()
        Return localTime
    End Function

    ''' <summary>
    ''' Serverzeit über Standard NTP Server holen
    ''' </summary>
    ''' <returns>Serverzeit in Universeller Zeit</returns>
    Public Function GetNetworkTimeUtc() As DateTime
        Return GetNetworkTimeUtc(DEFAULT_NTP_SERVER)
    End Function

    ''' <summary>
    ''' Serverzeit über Angegebenen NTP Server holen
    ''' </summary>
    ''' <param name="ntpServer">NTP Server (Dns-Name oder IP-Adresse)</param>
    ''' <returns>Serverzeit in Universeller Zeit</returns>
    Public Function GetNetworkTimeUtc(ntpServer As String) As DateTime
        Dim networkTimeStamp As TimeSpan = GetNetworkTimeStamp(ntpServer)
        ' NTP counts seconds from 1.1.1900 UTC, so the result has Kind Utc, which ToLocalTime
        ' relies on.
        Dim networkTime As DateTime = NTP_DATETIME.Add(networkTimeStamp)
        Return networkTime
    End Function

    ''' <summary>
    ''' Serverzeit Timestamp zwischen 01.01.1900 und dem Zeitpunkt laut Server
    ''' </summary>
    ''' <param name="ntpServer">Ntp server</param>
    ''' <returns>networkTimeStamp</returns>
    Private Function GetNetworkTimeStamp(ntpServer As String) As TimeSpan
        If String.IsNullOrEmpty(ntpServer) Then
            Throw New ArgumentNullException("ntpServer")
        End If

        Dim addresses As IPAddress() = Dns.GetHostEntry(ntpServer).AddressList
        If addresses Is Nothing OrElse addresses.Length = 0 Then
            Throw New ArgumentException("Could not resolve ip address.", "ntpServer")
        End If

        Dim ntpData As Byte() = New Byte(NTP_PAKETSIZE - 1) {}
        ' 0x1B sets leap indicator 0, version 3 and mode 3, which marks the packet as a client
        ' request.
        ntpData(0) = &H1B
        Array.Clear(ntpData, 1, 47)

        Dim endPoint As New IPEndPoint(addresses(0), NTP_PORT)

        Dim seconds As Long
        Dim seconds_fraction As Long
        Dim milliseconds As Long
        Dim networkTimeStamp As TimeSpan

        ' The socket is IPv4 only, so addresses(0) must be an IPv4 address.
        Using socket As New Socket(AddressFamily.InterNetwork, SocketType.Dgram, ProtocolType.Udp)
            socket.Connect(endPoint)
            socket.Send(ntpData)
            socket.Receive(ntpData)
        End Using

        seconds = 0
        seconds_fraction = 0

        ' Reads two big-endian 32-bit values at offset 40, the transmit timestamp: whole seconds
        ' first, then the fraction.
        For count As Integer = 0 To 3
            seconds = (seconds << 8) + ntpData(NTP_TRANSMIT_TS_OFFSET + count)
            seconds_fraction = (seconds_fraction << 8) + ntpData(NTP_TRANSMIT_TS_OFFSET + 4 + count)
        Next

        ' The fraction is in units of 1/2^32 second. For example, 0x80000000 gives 500 ms.
        milliseconds = (seconds * 1000) + ((seconds_fraction * 1000) \ &H100000000L)
        networkTimeStamp = TimeSpan.FromTicks(milliseconds * TimeSpan.TicksPerMillisecond)

        Return networkTimeStamp
    End Function

End Module
