Imports System.IO
Imports System.Net
Imports System.ServiceProcess
Imports Xunit

Public Class WhoisTests

    ''' <summary>
    ''' Shared by WhoisTests and ServiceTests, which also calls UseStub, so the stub's listener on
    ''' port 18631 is started only once per process.
    ''' </summary>
    Private Shared started As Boolean

    ''' <summary>
    ''' Starts the whois stand-in in this process and makes it the proxy, so no request leaves
    ''' the machine.
    ''' </summary>
    Friend Shared Sub UseStub()
        If started Then Return
        ' The data file is read from the test output folder, and the port must match the proxy
        ' address on the next line.
        WhoisStub.Start(18631, Path.Combine(AppDomain.CurrentDomain.BaseDirectory, "whois-data.txt"))
        ' DefaultWebProxy is process-wide, so the service's own whois requests in ServiceTests
        ' also go to the stub.
        WebRequest.DefaultWebProxy = New WebProxy("http://127.0.0.1:18631")
        started = True
    End Sub

    ''' <summary>
    ''' The ARIN case expects the stub's default record, which it returns when no line of the data
    ''' file covers the address.
    ''' </summary>
    <Theory>
    <InlineData("202.12.29.1", "http://www.apnic.net/", "netname: EXAMPLE-AP-NET")>
    <InlineData("193.0.0.5", "http://www.ripe.net/", "netname: EXAMPLE-RIPE-NET")>
    <InlineData("200.3.12.7", "http://lacnic.net/", "owner: Example LACNIC Net")>
    <InlineData("10.0.0.1", "http://ws.arin.net/", "No match found for 10.0.0.1")>
    Public Sub WhoisReadsTheRegistryThatIanaNames(ByVal address As String, ByVal site As String, ByVal record As String)
        UseStub()
        Dim page As String = New Whois().Whois(address, Nothing)
        Assert.Contains("<A HREF=""" & site, page)
        Assert.Contains(record, page)
    End Sub

    <Fact>
    Public Sub WhoisJPDecodesShiftJIS()
        ' The stub encodes answers for whois.nic.ad.jp with code page 932, so the Japanese record
        ' only matches if WhoisJP decodes them with that same encoding.
        UseStub()
        Dim page As String = New Whois().WhoisJP("202.11.16.5", Nothing)
        Assert.Contains("<A HREF=""http://whois.nic.ad.jp/", page)
        Assert.Contains("[組織名] 例示ネットワーク株式会社", page)
    End Sub

End Class

Public Class PartsTests

    <Fact>
    Public Sub InstallerInstallsTheServiceByItsRunningName()
        ' Single fails if ProjectInstaller holds no ServiceInstaller or more than one.
        Dim installer As ServiceInstaller = New ProjectInstaller().Installers.OfType(Of ServiceInstaller)().Single()
        Assert.Equal(New Syslog_D_Pro().ServiceName, installer.ServiceName)
        Assert.Equal(ServiceStartMode.Automatic, installer.StartType)
    End Sub

    <Fact>
    Public Sub NslookupReportsLookups()
        Dim look As New Nslook
        Assert.Contains("AddressList: 127.0.0.1" & vbCrLf, look.Nslookup("127.0.0.1"))
        Assert.Contains("HostName: localhost" & vbCrLf, look.Nslookup2("localhost"))
        ' The .invalid name never resolves, so this checks the exact string returned for a failed
        ' lookup.
        Assert.Equal("NSLookup: (Non-existent domain)", look.Nslookup2("no-such-host.invalid"))
    End Sub

    <Fact>
    Public Sub GetTEXTFindsTheFirstAddress()
        ' The address is found after either "from" or "by"; 1234.5.6.7 has a four-digit octet, so
        ' it yields an empty string.
        Assert.Equal("127.0.0.9", New GetTEXT().rIP_GET("<13>from 127.0.0.9 port 22"))
        Assert.Equal("127.0.0.9", New GetTEXT().rIP_GET("<13>closed by 127.0.0.9"))
        Assert.Equal("", New GetTEXT().rIP_GET("<13>no address 1234.5.6.7 here"))
    End Sub

    <Fact>
    Public Sub DBcheckAppendsANewAddressOnce()
        Dim list As String = Path.Combine(ServiceTests.NewFolder(), "checkedIP.txt")
        File.WriteAllText(list, "127.0.0.4" & vbLf)
        ' The first Search returns False and appends the address with a LF; the second returns
        ' True and leaves the file unchanged.
        Assert.False(New DBcheck().Search(list, "127.0.0.5", Nothing))
        Assert.True(New DBcheck().Search(list, "127.0.0.5", Nothing))
        Assert.Equal("127.0.0.4" & vbLf & "127.0.0.5" & vbLf, File.ReadAllText(list))
    End Sub

    <Fact>
    Public Sub ConfigReadsLinesInOrderAndFailsOnAShortFile()
        Dim conf As New Config
        ' The file has 30 lines, and WarnStr(n) comes from line index 9+n: keyword 1 from index
        ' 10, keyword 16 from index 25.
        ServiceTests.WriteSettings("127.0.0.2", "False", "/tmp/checkedIP.txt")
        conf.Load_Conf(conf)
        Assert.Equal({"0", "127.0.0.2", "1024", "/tmp/checkedIP.txt", "False", "Failed password", "segfault", "error"},
                     {conf.ConfigStat, conf.LocalIP, conf.bufSize, conf.checkedDBpath, conf.KeyExistence, conf.WarnStr(1), conf.WarnStr(3), conf.WarnStr(16)})
        ' With only 20 lines, the file is too short for Load_Conf, which reports it by setting
        ' ConfigStat to "1".
        ServiceTests.WriteSettings("127.0.0.2", "False", "/tmp/checkedIP.txt", 20)
        conf.Load_Conf(conf)
        Assert.Equal("1", conf.ConfigStat)
    End Sub

End Class
