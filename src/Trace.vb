Imports System.Net
Imports System.Net.Sockets

''' <summary>
''' Sends a single ICMP echo request with a caller-chosen TTL over a raw socket and turns the first
''' reply into a line of text; callers set SourceIP, TTL and TimeOut before DoTrace, and
''' Whois.PreSearch creates a fresh instance for each hop.
''' </summary>
Public Class Trace

#Region "●ICMPヘッダー仕様"
    'ICMP Header Specifications
    '-----------------------------
    'ICMPType            AS Byte  0
    'ICMPCode            AS Byte  1
    'ICMPChecksum        AS Integer 2
    'ICMPEchoPacketID    AS Short
    'ICMPEchoPacketSeq   AS Short
    'PingData(255)       AS Byte
    '-----------------------------
    ''' <summary>
    ''' Enum of ICMPType
    ''' </summary>
    ''' <remarks></remarks>
    Enum ICMPType
        ''' <summary>
        ''' These values are the ICMP type numbers; Echo is written into byte 0 of the outgoing
        ''' packet, and the other three are matched against the type byte of the reply.
        ''' </summary>
        EchoReply = 0               ' 0000
        Unreachable = 3             ' 0011
        TimeExceeded = 11           ' 1011
        Echo = 8                    ' 1000
    End Enum
#End Region

#Region "●定数"
    ''' <summary>
    ''' ICMP carries no ports, so this number only fills the port slot that IPEndPoint requires.
    ''' </summary>
    Const portICMP = 7
    ''' <summary>
    ''' Size of the ICMP echo header (type, code, checksum, identifier, sequence); the payload
    ''' begins at this offset.
    ''' </summary>
    Const bufferHeaderSize = 8
    ''' <summary>
    ''' A 20-byte IP header plus the 8-byte ICMP header; it is subtracted from the received length
    ''' to report payload bytes.
    ''' </summary>
    Const packageHeaderSize = 28
#End Region

#Region "●プライベート変数"
    Private RespTimeout As Integer = 0
#End Region

#Region "●外部とのインターフエース変数"
    '-----( private変数 )----
    Private m_sourceIP As String
    Private m_sourceHOST As String
    Private m_TTL As Integer
    Private m_timeout As Integer

    '-----( PUblic Property )----
    Public Property SourceIP() As String

        '-----( Get' )-----
        Get
            Return m_sourceIP
        End Get

        '-----( Set )-----
        Set(ByVal Value As String)
            m_sourceIP = Value
        End Set
    End Property

    Public Property SourceHOST() As String

        '-----( Get )-----
        Get
            Return m_sourceHOST
        End Get

        '-----( Set )-----
        Set(ByVal Value As String)
            m_sourceHOST = Value
        End Set
    End Property

    ''' <summary>
    ''' Stored as Integer but exposed as String; CInt in the setter throws on non-numeric text.
    ''' </summary>
    Public Property TTL() As String

        '-----( Get )-----
        Get
            Return CStr(m_TTL)
        End Get

        '-----( Set )-----
        Set(ByVal Value As String)
            m_TTL = CInt(Value)
        End Set
    End Property

    ''' <summary>
    ''' Passed as the socket ReceiveTimeout, so the value is in milliseconds; the default of 0 makes
    ''' the receive wait without limit.
    ''' </summary>
    Public Property TimeOut() As String

        '-----( Get )-----
        Get
            Return CStr(m_timeout)
        End Get

        '-----( Set )-----
        Set(ByVal Value As String)
            m_timeout = CInt(Value)
        End Set
    End Property
#End Region


    ''' <summary>
    ''' Every outcome, failures included, comes back as a message; the hop loop in Whois keys on
    ''' whether the text starts with "Time" or "Request".
    ''' </summary>
    Public Function DoTrace() As String

        ' Stays Nothing until the constructor succeeds, which is why Finally checks for Nothing
        ' before closing.
        Dim pingSocket As Socket
        Dim intReturn As Integer
        Dim shtSeqNumber As Short = 0
        ' Starts as the payload size; adding the 8 header bytes gives a 40-byte packet.
        Dim byICMPSize As Byte = 32

        Dim byBuffer(255) As Byte
        Dim shtIdentifier As Short = 0

        Try

            '------------------------------------
            ' ソケット生成
            pingSocket = New Socket(AddressFamily.InterNetwork, SocketType.Raw, ProtocolType.Icmp)
            pingSocket.Blocking = True

            '------------------------------------
            ' オプション設定(TTLのセットに使用) 
            pingSocket.SetSocketOption(SocketOptionLevel.IP, SocketOptionName.IpTimeToLive, m_TTL)

            '------------------------------------
            ' オプション設定(タイムアウト) 
            pingSocket.SetSocketOption(SocketOptionLevel.Socket, SocketOptionName.ReceiveTimeout, m_timeout)

            '------------------------------------
            ' 通信の設定 
            Dim RemoteEndpoint As IPEndPoint = GetRemoteEndpoint(m_sourceIP)

            '------------------------------------
            ' パケット　サイズ算出 
            ' 文字列byte+Headerbyte = 実際のbyte(決め事) 
            byICMPSize = Convert.ToByte(byICMPSize + bufferHeaderSize)
            ' The checksum sums 16-bit words, so the length must be even; 40 already is, so no
            ' padding byte is added here.
            If byICMPSize Mod 2 = 1 Then
                byICMPSize = CType(byICMPSize + Convert.ToByte(1), Byte)
            End If
            Dim byData_Body(byICMPSize - 1) As Byte

            '------------------------------------
            ' パケットジェネレータ 
            byData_Body(0) = Convert.ToByte(ICMPType.Echo)      ' エコーリクエスト 
            ' Identifier and sequence are both 0, so the byte order used by BitConverter makes no
            ' difference to the packet.
            System.BitConverter.GetBytes(shtIdentifier).CopyTo(byData_Body, 4)  'パッケージ識別子 
            System.BitConverter.GetBytes(shtSeqNumber).CopyTo(byData_Body, 6)   'パッケージ連番 

            '------------------------------------
            ' データ部に適当なデータをコピー 
            Dim i As Integer
            ' Fills bytes 8 to 39 with the repeating pattern 0,1,...,7.
            For i = bufferHeaderSize To byICMPSize - 1
                byData_Body(i) = Convert.ToByte(i Mod 8)
            Next

            ' Runs while bytes 2 and 3 are still zero, because the checksum is computed over a
            ' zeroed checksum field; the result is written back into those two bytes through
            ' ByRef.
            CreateChecksum(byData_Body, byICMPSize, byData_Body(2), byData_Body(3))

            '------------------------------------
            ' Ping実行 
            pingSocket.SendTo(byData_Body, 0, byICMPSize, SocketFlags.None, RemoteEndpoint)
            ' A raw ICMP socket hands back the whole IP datagram, IP header first; a receive
            ' timeout raises an exception that lands in the outer Catch.
            intReturn = pingSocket.ReceiveFrom(byBuffer, SocketFlags.None, CType(RemoteEndpoint, EndPoint))

            If intReturn > 0 Then

                'ICMPヘッダ28バイト+不要な制御情報が返される 
                Select Case byBuffer(20)
                    Case Convert.ToByte(ICMPType.EchoReply)
                        ' For the 40-byte echo the reply is 60 bytes, and 60 - 28 reports 32
                        ' payload bytes.
                        Return "Remote host " & RemoteEndpoint.Address.ToString() & " responded. " & (intReturn - packageHeaderSize).ToString() & " bytes received."
                    Case Convert.ToByte(ICMPType.Unreachable)
                        Return "Remote endpoint unreachable."
                    Case Convert.ToByte(ICMPType.TimeExceeded)

                        '-------------------------------------
                        Dim TimeFromIP As String = ""
                        Dim StartBoundary As Integer

                        StartBoundary = 12          'string value: 12はIPの開始位置

                        Try
                            For i = StartBoundary To 15
                                TimeFromIP &= byBuffer(i)
                                If i < 15 Then TimeFromIP &= "."
                            Next

                        Catch exc As Exception
                        End Try

                        'HostName解釈
                        Dim nlTraceBack As New Nslook
                        nlTraceBack.SourceIP = TimeFromIP
                        Dim HostName As String = nlTraceBack.Nslookup3(TimeFromIP)

                        ' The lookup result is compared with this exact text to choose between
                        ' showing the raw address and showing the host name.
                        If HostName = "NSLookup3: (Error)" Then
                            Return "Time Exceeded! Reported from  " & _
                            vbTab & _
                            "Address: " & _
                            TimeFromIP & _
                            vbTab & _
                            "HostName: (failed or no name)"
                        Else
                            Return "Time Exceeded! Reported from  " & _
                            HostName
                        End If

                    Case Else
                        ' Unexpected data "..."
                        Return "Received unexpected data...  Failed!"
                End Select

            Else

                'RCV Timeout
                Return "No data Recved(TimeOut)"

            End If

        Catch exc As Exception
            ' Any failure, such as a receive timeout or a failed name resolution, yields this
            ' text; because it starts with "Request", the caller's hop loop keeps going.
            Return "Request timed out..."
        Finally
            If Not pingSocket Is Nothing Then pingSocket.Close()
        End Try

    End Function

    Public Function GetRemoteEndpoint(ByVal RemoteAddress As String) As IPEndPoint
        ' Takes the first address Dns.Resolve returns; a name that cannot be resolved throws, and
        ' DoTrace turns that into its timeout message.
        Return New IPEndPoint(System.Net.Dns.Resolve(RemoteAddress).AddressList(0), portICMP)
    End Function

    ''' <summary>
    ''' Computes the Internet checksum: a one's-complement sum of big-endian 16-bit words, folded to
    ''' 16 bits and inverted. Size must be even, or data(wk + 1) indexes past the end of a Size-byte
    ''' array.
    ''' </summary>
    Private Sub CreateChecksum(ByRef data() As Byte, ByVal Size As Integer, ByRef HiByte As Byte, ByRef LoByte As Byte)

        Dim wk As Integer
        Dim checksum As Integer = 0

        For wk = 0 To Size - 1 Step 2
            checksum += Convert.ToInt32(data(wk) * 256 + data(wk + 1))
        Next

        ' Adds the carries above bit 15 back into the low 16 bits; a sum of &H12345 becomes &H2345
        ' + 1 = &H2346.
        checksum = Convert.ToInt32((checksum And &HFFFF&) + _
            Fix(checksum / 65536))
        ' The first fold can itself carry past 16 bits, so the high part is added once more.
        checksum += Convert.ToInt32(Fix(checksum / 65536))

        ' Not inverts all 32 bits, but only the low 16 are used below; &H2346 yields &HDCB9,
        ' written as HiByte &HDC and LoByte &HB9.
        checksum = Not (checksum)

        HiByte = Convert.ToByte((checksum And &HFF00) / 256)
        LoByte = Convert.ToByte(checksum And &HFF)
    End Sub

    'ADD ENDTHREAD [2008/01/07]
    Public Sub dispose()
        Me.Finalize()
    End Sub

End Class
