' Stand-in for the whois web sites that Whois.vb reads: IANA's ipv4-address-space list and the
' query pages of APNIC, ARIN, LACNIC, RIPE and JPNIC. The service reaches it as its HTTP proxy
' (http_proxy=http://127.0.0.1:PORT), so the URLs in Whois.vb stay as they are. Every answer is
' made from the data file: one range a line, with its first and last address, its registry and
' its record, separated by tabs.
' Run: mono WhoisStub.exe PORT whois-data.txt
Imports System.IO
Imports System.Net
Imports System.Text
Imports System.Threading

Public Module WhoisStub

    Sub Main(ByVal args() As String)
        Start(CInt(args(0)), args(1))
        Thread.Sleep(Timeout.Infinite)
    End Sub

    ''' <summary>
    ''' Listens on the port for every host name, since a proxied request keeps the site's name, and
    ''' answers on a background thread.
    ''' </summary>
    Public Sub Start(ByVal port As Integer, ByVal dataPath As String)
        Dim ranges() As String = File.ReadAllLines(dataPath, Encoding.UTF8)
        Dim listener As New HttpListener
        listener.Prefixes.Add("http://*:" & port & "/")
        listener.Start()
        Dim trd As New Thread(Sub()
                                  While True
                                      Answer(listener.GetContext(), ranges)
                                  End While
                              End Sub)
        trd.IsBackground = True
        trd.Start()
    End Sub

    Private Sub Answer(ByVal context As HttpListenerContext, ByVal ranges() As String)
        ' Through a proxy, RawUrl is the whole URL that Whois.vb asked for.
        Dim url As New Uri(context.Request.RawUrl)
        Dim text As String = ""
        Dim enc As Encoding = Encoding.UTF8
        If url.AbsolutePath.EndsWith("/ipv4-address-space") Then
            ' One line a range: its first octet, zero-padded to three digits, and its registry.
            For Each line As String In ranges
                Dim field() As String = line.Split(ControlChars.Tab)
                text &= CInt(field(0).Split("."c)(0)).ToString("000") & "/8" & ControlChars.Tab & field(2) & ControlChars.Lf
            Next
        Else
            ' APNIC and RIPE take searchtext, ARIN queryinput, LACNIC qr and JPNIC key.
            Dim address As String = ""
            For Each pair As String In url.Query.TrimStart("?"c).Split("&"c)
                Dim keyValue() As String = pair.Split("="c)
                If Array.IndexOf(New String() {"searchtext", "queryinput", "qr", "key"}, keyValue(0)) >= 0 Then address = keyValue(1)
            Next
            Dim record As String = "No match found for " & address
            Dim number As Long = ToNumber(address)
            For Each line As String In ranges
                Dim field() As String = line.Split(ControlChars.Tab)
                If number >= ToNumber(field(0)) AndAlso number <= ToNumber(field(1)) Then
                    record = field(3)
                    Exit For
                End If
            Next
            text = "<HTML><HEAD><TITLE>" & url.Host & " whois</TITLE></HEAD><BODY>" & _
                   "<A HREF=""" & url.PathAndQuery & """>" & address & "</A><PRE>" & record & "</PRE></BODY></HTML>"
            ' JPNIC's pages are in Shift-JIS, as Whois.WhoisJP reads them.
            If url.Host = "whois.nic.ad.jp" Then enc = Encoding.GetEncoding(932)
        End If
        Dim body() As Byte = enc.GetBytes(text)
        context.Response.OutputStream.Write(body, 0, body.Length)
        context.Response.Close()
    End Sub

    ''' <summary>
    ''' An IPv4 address as one number; anything else gives -1, which no range holds.
    ''' </summary>
    Private Function ToNumber(ByVal address As String) As Long
        Dim ip As IPAddress = Nothing
        If Not IPAddress.TryParse(address, ip) Then Return -1
        Dim number As Long = 0
        For Each part As Byte In ip.GetAddressBytes()
            number = number * 256 + part
        Next
        Return number
    End Function

End Module
