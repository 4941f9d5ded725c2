Imports System.Net
Imports System.Text

''' <summary>
'''   WhoisSearch 機能を含む class Whois
''' </summary>
''' <remarks>
'''   NSLookup + Traceroute + whois / whois-jp
''' </remarks>
Public Class Whois

#Region "●Whois情報を取得するサイト情報"
    ''' <summary>
    ''' Registry lookup addresses. The IANA page is read by search; the other sites get the address
    ''' appended, and APNIC's address is placed between APNIC1 and APNIC2.
    ''' </summary>
    Private IANA As String = "http://www.iana.org/assignments/ipv4-address-space"
    Private APNIC1 As String = "http://www.apnic.net/apnic-bin/whois.pl?searchtext="
    Private APNIC2 As String = "&form_type=advanced"
    Private ARIN As String = "http://ws.arin.net/cgi-bin/whois.pl?queryinput="
    Private LACNIC As String = "http://lacnic.net/cgi-bin/lacnic/whois?lg=EN&qr="
    Private RIPE As String = "http://www.ripe.net/perl/whois?form_type=simple&full_query_string=&searchtext="
    Private JPNIC As String = "http://whois.nic.ad.jp/cgi-bin/whois_gw?key="
#End Region

#Region "●private変数"
    ''' <summary>
    ''' Written by checkInput: 1 when the last input looked like a numeric address, 0 for a host
    ''' name. Callers read it right after each call, since another checkInput in between would
    ''' replace it.
    ''' </summary>
    Private inputData As Integer = 0
    ''' <summary>
    ''' HOSTNAME and HOSTAddress are filled by PreSearch and read later by WhoisSearch to decide on
    ''' and run the JPNIC query, so PreSearch must run first.
    ''' </summary>
    Private HOSTNAME As String
    Private HOSTAddress As String    'HOSTADDRESS --> HOSTAddress
    Private m_page As String
    Private m_range As String
    Private m_whoisPage As String
    'private variables for whois
    Private url As String
#End Region

#Region "●外部とのインターフェース変数"
    Private m_destinationIP As String
    Private Shared exit_Flag As Boolean = False             'ADD ENDTHREAD [2008/01/07]
#End Region

#Region "●DestinationIP Property"
    ''' <summary>
    ''' The backing field is also overwritten by search with the resolved address.
    ''' </summary>
    Public Property DestinationIP() As String

        '-----( Get )-----
        Get
            Return m_destinationIP
        End Get

        '-----( Set )-----
        Set(ByVal Value As String)
            m_destinationIP = Value
        End Set

    End Property
#End Region


#Region "●Whois関連処理を結合及び出力"

    ''' <summary>
    ''' Builds one HTML report in a fixed order: PreSearch runs NSLookup and traceroute, Whois adds
    ''' the registry result, and WhoisJP is added only when the looked-up host name contains ".jp".
    ''' </summary>
    Public Function WhoisSearch _
    (ByVal m_destinationIP As String, ByRef evtLog As EventLog) As String

        Dim TimeOut As Integer
        Dim HopNumber As Integer
        Dim strResult_Pre As String
        Dim strResult As String

        ' At most five hops are traced, each waiting 30 for a reply; Trace passes this value as a
        ' millisecond receive timeout.
        HopNumber = 5

        TimeOut = 30

        strResult_Pre = PreSearch(m_destinationIP, evtLog, TimeOut, HopNumber)
        ' Encoding comes before the line breaks are swapped for <BR>; otherwise the tags
        ' themselves would be escaped into visible text.
        strResult_Pre = WebUtility.HtmlEncode(strResult_Pre)
        strResult_Pre = strResult_Pre.Replace(vbCrLf, "<BR>")
        ' The Whois section is inserted as returned, since it is already an HTML page.
        strResult = "<HTML>" & _
                    "<HEAD><TITLE>Syslog_D Pro  Result</TITLE>" & _
                    "<META http-equiv=" & _
                    Chr(34) & "Content-Type" & _
                    Chr(34) & _
                    "content=" & _
                    Chr(34) & "text/html; charset=ISO-2022-JP" & _
                    Chr(34) & _
                    "></HEAD>" & _
                    "<FONT COLOR=" & _
                    """DarkOrange" & _
                    """>" & _
                    "<STRONG>" & _
                    "－－－－－－－－－－－－－－－－－－－－－－－－－－－－－－－－－－－－－－－－－－－－－" & _
                    "<BR>" & _
                    "／／／ Nslookup & Traceroute result ／／／" & _
                    "<BR>" & _
                    "－－－－－－－－－－－－－－－－－－－－－－－－－－－－－－－－－－－－－－－－－－－－－" & _
                    "<BR>" & _
                    "</FONT>" & _
                    "</STRONG>" & _
                    "<PRE>" & _
                    strResult_Pre & _
                    "</PRE>" & _
                    "<FONT COLOR=" & _
                    Chr(34) & _
                    "DarkOrange" & _
                    Chr(34) & _
                    ">" & _
                    "<STRONG>" & _
                    "－－－－－－－－－－－－－－－－－－－－－－－－－－－－－－－－－－－－－－－－－－－－－" & _
                    "<BR>" & _
                    "／／／ Whois result ／／／" & _
                    "<BR>" & _
                    "－－－－－－－－－－－－－－－－－－－－－－－－－－－－－－－－－－－－－－－－－－－－－" & _
                    "<BR>" & _
                    "</FONT>" & _
                    "</STRONG>" & _
                    Whois(m_destinationIP, evtLog) & _
                    "<BR>" & _
                    "<BR>" & _
                    "<BR>"

        ' HOSTNAME stays Nothing when PreSearch's lookup failed; Like treats Nothing as an empty
        ' string, so the JPNIC section is skipped. The pattern also matches names such as
        ' "a.jp.example.com".
        If HOSTNAME Like "*.jp*" Then
            strResult = strResult & _
                        "<FONT COLOR=" & _
                        Chr(34) & _
                        "DarkOrange" & _
                        Chr(34) & _
                        ">" & _
                        "<STRONG>" & _
                        "－－－－－－－－－－－－－－－－－－－－－－－－－－－－－－－－－－－－－－－－－－－－－" & _
                        "<BR>" & _
                        "／／／ Whois result（JPNIC） ／／／" & _
                        "<BR>" & _
                        "－－－－－－－－－－－－－－－－－－－－－－－－－－－－－－－－－－－－－－－－－－－－－" & _
                        "<BR>" & _
                        "</FONT>" & _
                        "</STRONG>" & _
                        WhoisJP(HOSTAddress, evtLog)
        End If

        Return strResult

    End Function

#End Region

#Region "●NSLookup + Traceroute 対応処理"
    ''' <summary>
    ''' Returns plain text with a vbCrLf-separated line per result. Exceptions from either stage are
    ''' appended to the text instead of thrown, so the trace still runs after a failed lookup.
    ''' </summary>
    Private Function PreSearch _
    (ByVal m_sourceIP As String, ByRef evtLog As EventLog, ByVal TimeOut As Integer, ByVal Limit As Integer) As String
                        'RESULTSEARCH --> PreSearch　NSLookup + Traceroute対応処理

        Dim ip As String
        Dim report As String
        Dim strTracer As Trace     'TR --> strTracer
        Dim strNslook As Nslook         'NSLOOK --> strNslook　nslookモジュール

        strNslook = New Nslook

        '---------------------------------------
        'NSLOOKコール
        report = "[ Result of NSLookup ]" & vbCrLf

        Try
            checkInput(m_sourceIP)
            If inputData = 0 Then
                ip = Host2Ip(m_sourceIP)
            Else
                ip = m_sourceIP
            End If

            ' Set before Nslookup3 runs, so the address is kept for WhoisJP even if the name
            ' lookup throws.
            HOSTAddress = ip '成功したIP
            strNslook.SourceIP = ip
            HOSTNAME = strNslook.Nslookup3(ip)
            report = report & vbCrLf + HOSTNAME + vbCrLf

        Catch ex As Exception
            report = report & ex.ToString
        End Try
        '---------------------------------------

        '---------------------------------------
        'TRACEROUTEコール
        report = report + vbCrLf + "[ Result of Traceroute ]" & vbCrLf

        ' Seeded with "Time" so the first pass enters the loop.
        Dim tempStr As String = "Time"  'tempstr --> tempStr　文字列として

        Dim i As Integer = 1
        Dim k As Integer = 0

        Try
            ' Keeps going after a Time Exceeded ("Time...") or a failed hop ("Request..."). An
            ' echo reply, an unreachable report, unexpected data or an empty receive ends the
            ' trace.
            While tempStr Like "Time*" OrElse tempStr Like "Request*"
                ' k counts hops sent. With Limit 5, TTLs 1 to 5 are tried, and the message is
                ' added only if the fifth hop would still have continued.
                If k > Limit - 1 Then
                    report = report & "----- Interrupted by Limit of Hops -----"
                    Exit While
                End If

                strTracer = New Trace       'TR --> strTracer
                strTracer.SourceIP = ip
                ' i is the TTL, so pass n asks the n-th router on the path to answer.
                strTracer.TTL = CStr(i)   ' Increment TTL each time
                strTracer.TimeOut = CStr(TimeOut)

                tempStr = strTracer.DoTrace
                ' Pads one-digit hop numbers with a space so " 9)" lines up with "10)".
                If i < 10 Then
                    report = report & " " & i & ") " & tempStr & vbCrLf
                Else
                    report = report & i & ") " & tempStr & vbCrLf
                End If

                strTracer.dispose()
                i = i + 1
                k = k + 1
            End While
        Catch ex As Exception
            report = report & ex.ToString
        End Try
        '---------------------------------------

        Return report

    End Function
#End Region

#Region "●whois再帰処理"

    ''' <summary>
    ''' Resolves the input if needed, pads its first octet to three digits, downloads the IANA page
    ''' and returns the first line beginning with that octet, or "" when none does. Whois uses this
    ''' line to pick a registry.
    ''' </summary>
    Private Function search _
    (ByVal m_input As String) As String

        Dim index As Integer
        Dim firstOctet As String = ""
        Dim x As Integer = 0
        Dim list As Array

        '変数初期化
        Dim ianaLine As String = ""

        checkInput(m_input)

        If inputData = 0 Then
            m_destinationIP = Host2Ip(m_input)
        Else
            m_destinationIP = m_input
        End If

        index = 0

        Dim str As String = m_destinationIP

        '先頭オクテット切り出し
        While True

            ' Scans characters up to the first dot, so the text is expected to be a dotted
            ' address; input with no dot makes Substring throw once index passes the end.
            If str.Substring(index, 1) = "." Then
                If firstOctet.Length = 1 Then
                    firstOctet = firstOctet.Insert(0, "00")
                ElseIf firstOctet.Length = 2 Then
                    firstOctet = firstOctet.Insert(0, "0")
                End If
                Exit While
            End If

            firstOctet = firstOctet & str.Substring(index, 1)
            index = index + 1

        End While


        Dim Sendwhois As System.Net.WebRequest
        Dim Gwhois As String

        'webへのリクエストを生成
        Sendwhois = Net.WebRequest.Create(IANA)
        'webへのレスポンスを生成
        Dim objStream As System.IO.StreamReader
        Dim objResponse As WebResponse
        objResponse = Sendwhois.GetResponse()
        objStream = New System.IO.StreamReader _
            (objResponse.GetResponseStream)
        Gwhois = objStream.ReadToEnd
        objStream.Close()

        'レスポンスよりwhoisを抜き出す

        Dim tmpline As String
        ' Splitting on LF can leave a trailing CR on each line; this does not matter, because only
        ' the start of each line is matched.
        list = Gwhois.Split(ControlChars.Lf)

        Do While x < list.Length
            tmpline = CStr(list.GetValue(x))
            ' The first line that starts with the padded octet is taken, e.g. the pattern "008*".
            If tmpline Like firstOctet & "*" Then
                ianaLine = tmpline
                Exit Do
            End If
            x = x + 1

        Loop

        Return ianaLine

    End Function

    ''' <summary>
    ''' The registry name found in the IANA line picks the query URL. ARIN is the default, and it is
    ''' also used when search found no line.
    ''' </summary>
    Public Function Whois _
    (ByVal m_destinationIP As String, ByRef evtlog As EventLog) As String

        Dim urlwhois As String

        Dim Sendwhois As System.Net.WebRequest

        Dim getResultofURL As String = ""

        Dim result As String

        ' Converting here lets the registry URLs carry an address even when a host name was
        ' passed.
        checkInput(m_destinationIP)

        If inputData = 0 Then
            m_destinationIP = Host2Ip(m_destinationIP)
        End If

        result = search(m_destinationIP)

        Try
            If result Like "*APNIC*" Then
                urlwhois = APNIC1 & m_destinationIP & APNIC2
            ElseIf result Like "*LACNIC*" Then
                urlwhois = LACNIC & m_destinationIP
            ElseIf result Like "*RIPE*" Then
                urlwhois = RIPE & m_destinationIP
            Else
                urlwhois = ARIN & m_destinationIP
            End If

        Catch Exc As Exception
            ' Event IDs 2007, 2008 and 2009 tell apart the three places this class logs a failure.
            evtlog.WriteEntry(Exc.ToString, EventLogEntryType.Error, 2007)
        End Try

        'webへのリクエストを生成
        Sendwhois = Net.WebRequest.Create(urlwhois)

        Try
            Dim objStream As System.IO.StreamReader
            Dim objResponse As WebResponse
            'webへのレスポンスを生成
            objResponse = Sendwhois.GetResponse()
            'レスポンスよりstreamを生成
            objStream = New System.IO.StreamReader _
                (objResponse.GetResponseStream())
            'streamよりwhoisを取得
            getResultofURL = objStream.ReadToEnd
            objStream.Close()
        Catch Exc As Exception
            ' On failure getResultofURL keeps its initial "", so an empty section is returned.
            evtlog.WriteEntry(Exc.ToString, EventLogEntryType.Error, 2008)
        End Try

        If result Like "*APNIC*" Then

            ' Turns site-relative links into absolute ones for the registry that was queried, so
            ' they still work inside the report. The match is case-sensitive and only touches
            ' upper-case <A HREF="/ forms.
            getResultofURL = getResultofURL.Replace("<A HREF=" & Chr(34) & "/", "<A HREF=" & Chr(34) & "http://www.apnic.net/")

        ElseIf result Like "*LACNIC*" Then

            getResultofURL = getResultofURL.Replace("<A HREF=" & Chr(34) & "/", "<A HREF=" & Chr(34) & "http://lacnic.net/")

        ElseIf result Like "*RIPE*" Then

            getResultofURL = getResultofURL.Replace("<A HREF=" & Chr(34) & "/", "<A HREF=" & Chr(34) & "http://www.ripe.net/")

        Else

            getResultofURL = getResultofURL.Replace("<A HREF=" & Chr(34) & "/", "<A HREF=" & Chr(34) & "http://ws.arin.net/")

        End If

        Return getResultofURL

    End Function

    ''' <summary>
    ''' Always queries JPNIC and decodes the reply with code page 932 (Shift_JIS); failures are
    ''' logged and give an empty string.
    ''' </summary>
    Public Function WhoisJP _
    (ByVal m_destinationIP As String, ByRef evtLog As EventLog) As String

        Dim urlwhois As String

        Dim SendwhoisJP As System.Net.WebRequest
        Dim resultJP As String = ""

        checkInput(m_destinationIP)

        If inputData = 0 Then
            m_destinationIP = Host2Ip(m_destinationIP)
        End If

        urlwhois = JPNIC & m_destinationIP

        'webへのリクエストを生成
        SendwhoisJP = Net.WebRequest.Create(urlwhois)

        Try
            Dim objStream As System.IO.StreamReader
            Dim objResponse As WebResponse
            'webへのレスポンスを生成

            objResponse = SendwhoisJP.GetResponse()
            'レスポンスよりstreamを生成

            objStream = New System.IO.StreamReader(objResponse.GetResponseStream(), Encoding.GetEncoding(932))

            'streamよりwhoisを取得
            resultJP = objStream.ReadToEnd
            objStream.Close()
        Catch Exc As Exception
            evtLog.WriteEntry(Exc.ToString, EventLogEntryType.Error, 2009)
        End Try


        ' Same link rewriting as in Whois, pointed at the JPNIC host.
        resultJP = resultJP.Replace("<A HREF=" & Chr(34) & "/", "<A HREF=" & Chr(34) & "http://whois.nic.ad.jp/")

        Return resultJP

    End Function

#End Region

#Region "●ウェブページを取ってくる"
    ''' <summary>
    ''' Downloads the whole page at the address held in the url field and returns it as text.
    ''' </summary>
    Private Function GetPage _
    (ByVal m_whoisPage As String, ByVal m_sourceIP As String) As String

        Dim request As WebRequest
        Dim response As WebResponse
        Dim objStream As System.IO.StreamReader

        request = WebRequest.Create(url)
        response = request.GetResponse()
        objStream = New System.IO.StreamReader(response.GetResponseStream())
        Dim pageContents As String = objStream.ReadToEnd
        objStream.Close()

        Return pageContents

    End Function
#End Region

#Region "●入力文字チェック(Private)"

    Private Sub checkInput(ByVal input As String)

        Try
            inputData = 0

            Dim k As Integer = 0
            Do
                If input Like "*" & CStr(k) AndAlso Not input Like "*[!.0-9]*" Then
                    inputData = 1
                End If
                k = k + 1
            Loop While k <= 9

        Catch Exc As Exception
        End Try
    End Sub

#End Region

#Region "●ｈｏｓｔ名→IPアドレスに変換(Private)"
    'Rev.2.0 変数名ミスを修正（ADDRESS --> ADDRESSLIST）

    Private Function Host2Ip(ByVal m_hostname As String) As String

        Dim hostentry As IPHostEntry
        Dim ipaddressLIST As IPAddress                  'ipaddressADDRESS → ipaddressLIST
        Dim Returnip As String

        Try
            hostentry = Dns.GetHostByName(m_hostname)

            Try
                ' Returns the first resolved address as text. An empty list makes AddressList(0)
                ' throw, and every exception is rethrown to the caller.
                If hostentry.AddressList IsNot Nothing Then
                    'Rev.2.0
                    ipaddressLIST = hostentry.AddressList(0)
                    Returnip = ipaddressLIST.ToString
                ElseIf hostentry.AddressList Is Nothing Then
                End If

            Catch Exc As Exception
                Throw
            End Try

        Catch Exc As Exception
            Throw
        End Try

        ' Returnip is Nothing if no address was assigned.
        Return Returnip

    End Function

#End Region

End Class
