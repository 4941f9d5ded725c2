Imports System.IO
Imports System.Net
Imports System.Net.NetworkInformation
Imports System.Net.Sockets
Imports System.Text
Imports System.Threading
Imports Xunit

<Assembly: CollectionBehavior(DisableTestParallelization:=True)>

''' <summary>
''' Runs the real service in this process. A started service keeps its socket until the process
''' ends, so each test binds port 514 on a loopback address of its own.
''' </summary>
Public Class ServiceTests

    ''' <summary>
    ''' Exposes the protected OnStart and OnStop so tests can run the service without a service
    ''' controller.
    ''' </summary>
    Private Class TestService
        Inherits Syslog_D_Pro

        Public Sub Start()
            OnStart(Nothing)
        End Sub

        Public Sub Halt()
            OnStop()
        End Sub
    End Class

    ''' <summary>
    ''' The loopback address of the last StartService, and Send's destination.
    ''' </summary>
    Private LocalIP As String

    ' The path Config.Load_Conf opens.
    Private Shared ReadOnly SettingsPath As String = Environment.GetFolderPath(Environment.SpecialFolder.System) & "\Syslog_D_Pro設定ファイル.txt"

    ''' <summary>
    ''' Settings as Config.vb reads them: keyword 1 "Failed password", keyword 3 "segfault",
    ''' keyword 16 "error".
    ''' </summary>
    Friend Shared Sub WriteSettings(ByVal localIP As String, ByVal keyExistence As String, ByVal listPath As String, Optional ByVal count As Integer = 30)
        ' The array has 30 slots; unset slots are Nothing, which String.Join writes as empty
        ' lines.
        Dim lines(29) As String
        lines(0) = "0" : lines(1) = localIP : lines(2) = "1024" : lines(5) = listPath : lines(6) = keyExistence
        lines(10) = "Failed password" : lines(12) = "segfault" : lines(25) = "error"
        ' Take(count) cuts the file short; with 20 lines, index 25 ("error") and all later lines
        ' are dropped.
        File.WriteAllText(SettingsPath, String.Join(vbLf, lines.Take(count)) & vbLf)
    End Sub

    ''' <summary>
    ''' Points the event log at a new folder, writes the settings and starts the service; with
    ''' settings, it waits until the receive thread is bound.
    ''' </summary>
    Private Function StartService(ByVal localIP As String, ByVal keyExistence As String, Optional ByVal listPath As String = "") As TestService
        Me.LocalIP = localIP
        ' Mono's local event log goes to a fresh folder for each test, so Entries sees only this
        ' service's events; this must be set before the service starts.
        Environment.SetEnvironmentVariable("MONO_EVENTLOG_TYPE", "local:" & NewFolder())
        ' The file is deleted so that an empty localIP really starts the service without settings.
        File.Delete(SettingsPath)
        If localIP <> "" Then WriteSettings(localIP, keyExistence, listPath)
        Dim service As New TestService
        service.Start()
        Dim deadline As Date = Now.AddSeconds(10)
        ' Polls every 50 ms for a UDP listener on localIP:514 and fails after 10 seconds; skipped
        ' without settings because nothing is expected to bind.
        Do While localIP <> "" AndAlso Not IPGlobalProperties.GetIPGlobalProperties().GetActiveUdpListeners().Any(Function(ep) ep.Address.ToString() = localIP AndAlso ep.Port = 514)
            Assert.True(Now < deadline, "nothing bound to " & localIP & ":514")
            Thread.Sleep(50)
        Loop
        Return service
    End Function

    Friend Shared Function NewFolder() As String
        Dim folder As String = Path.Combine(Path.GetTempPath(), Guid.NewGuid().ToString())
        Directory.CreateDirectory(folder)
        Return folder
    End Function

    Private Sub Send(ByVal text As String)
        Using client As New UdpClient
            Dim data() As Byte = Encoding.ASCII.GetBytes(text)
            ' UDP gives no acknowledgement, so tests confirm delivery by waiting for an event
            ' entry.
            client.Send(data, data.Length, LocalIP, 514)
        End Using
    End Sub

    Private Function Entries() As List(Of EventLogEntry)
        Dim attempt As Integer = 0
        Do
            Try
                Return New EventLog("Syslog_D LOG").Entries.Cast(Of EventLogEntry)().ToList()
            Catch ex As NullReferenceException When attempt < 20
                ' Mono reads an entry that the service is still writing as Nothing; read again.
                attempt += 1
                ' After 20 retries (about one second), the exception is no longer caught and fails
                ' the test.
                Thread.Sleep(50)
            End Try
        Loop
    End Function

    ''' <summary>
    ''' Waits for the count-th entry with this id.
    ''' </summary>
    Private Function WaitFor(ByVal id As Long, Optional ByVal count As Integer = 1) As EventLogEntry
        ' Polls every 100 ms for up to 20 seconds; count is 1-based, so count 2 returns found(1).
        Dim deadline As Date = Now.AddSeconds(20)
        Do
            Dim found = Entries().Where(Function(e) e.InstanceId = id).ToList()
            If found.Count >= count Then Return found(count - 1)
            Thread.Sleep(100)
        Loop While Now < deadline
        ' The message lists every id seen, to show what the service logged instead.
        Throw New TimeoutException("no event " & id & " (" & count & ") in: " & String.Join(", ", Entries().Select(Function(e) e.InstanceId)))
    End Function

    <Fact>
    Public Sub StartWritesEvent1000AndBinds()
        StartService("127.0.0.11", "False")
        Assert.Equal(EventLogEntryType.Information, WaitFor(1000).EntryType)
    End Sub

    <Fact>
    Public Sub StartWithoutSettingsWritesEvent2001AndStillStarts()
        StartService("", "")
        ' WaitFor only checks that each id is present, not the order in which the ids were
        ' written.
        WaitFor(2001)
        WaitFor(1000)
        WaitFor(2002)
        WaitFor(2003)
    End Sub

    <Fact>
    Public Sub StopWritesEvent1001()
        StartService("127.0.0.12", "False").Halt()
        WaitFor(1001)
    End Sub

    <Fact>
    Public Sub MessageBecomesInformationEntryWithoutFinalLF()
        StartService("127.0.0.13", "False")
        Send("<13>plain message" & vbLf)
        ' Id 0 marks an ordinary message; both the text and the raw data lack the trailing LF.
        Dim entry As EventLogEntry = WaitFor(0)
        Assert.Equal(EventLogEntryType.Information, entry.EntryType)
        Assert.Equal("<13>plain message", entry.Message)
        Assert.Equal(Encoding.ASCII.GetBytes("<13>plain message"), entry.Data)
    End Sub

    <Fact>
    Public Sub KeywordsGiveWarnings()
        StartService("127.0.0.14", "False")
        Send("<13>Failed password for root" & vbLf)
        Assert.Equal(EventLogEntryType.Warning, WaitFor(4001).EntryType)
        Send("<13>disk error" & vbLf)
        ' "error" is keyword 16 and gives 5001 on its own, unlike keyword 3 below.
        WaitFor(5001)
        ' Unregistered, only keyword 1 of the first group is tried.
        Send("<13>kernel: segfault" & vbLf)
        WaitFor(0)
    End Sub

    <Fact>
    Public Sub RegisteredKeywordsGiveTheirOwnIds()
        StartService("127.0.0.15", "true")
        ' With keywords registered, one message matching both keywords gives two entries: 4003 for
        ' keyword 3 and 5001 for "error".
        Send("<13>kernel: segfault error" & vbLf)
        WaitFor(4003)
        WaitFor(5001)
    End Sub

    <Fact>
    Public Sub TrialEndsReceivingAfter30Days()
        StartService("127.0.0.16", "False")
        ' Substring(6) removes "local:" to get the log folder; 1.log holds the first entry.
        Dim firstEntry As String = Path.Combine(Environment.GetEnvironmentVariable("MONO_EVENTLOG_TYPE").Substring(6), "Syslog_D LOG", "1.log")
        ' Dating the first entry 31 days back puts the trial past 30 days.
        File.SetLastWriteTime(firstEntry, Now.AddDays(-31))
        Send("<13>after the trial" & vbLf)
        WaitFor(1003)
        Send("<13>not received" & vbLf)
        Thread.Sleep(500)
        ' Only "after the trial" is logged as id 0; the 500 ms wait gives the second message time
        ' to appear if it were still received.
        Assert.Single(Entries().Where(Function(e) e.InstanceId = 0))
    End Sub

    <Fact>
    Public Sub NewSourceAddressIsInvestigatedOnce()
        WhoisTests.UseStub()
        Dim folder As String = NewFolder()
        Dim list As String = Path.Combine(folder, "checkedIP.txt")
        Dim report As String = Path.Combine(folder, "127.0.0.9.html")
        StartService("127.0.0.17", "False", list)
        ' "Failed password" plus an address after "by" starts an investigation; the report is
        ' expected beside the address list, named after the address.
        Send("<13>sshd: Failed password; Connection closed by 127.0.0.9" & vbLf)
        Dim deadline As Date = Now.AddSeconds(30)
        Dim text As String = ""
        ' The report counts as finished only once it ends with "<BR>"; it is read as iso-2022-jp.
        Do Until text.EndsWith("<BR>")
            Assert.True(Now < deadline, "no report")
            Thread.Sleep(100)
            If File.Exists(report) Then text = File.ReadAllText(report, Encoding.GetEncoding("iso-2022-jp"))
        Loop
        Assert.Contains("[ Result of NSLookup ]", text)
        Assert.Contains("[ Result of Traceroute ]", text)
        Assert.Contains("／／／ Whois result ／／／", text)
        Assert.Contains("NetName: LOOPBACK", text)
        ' The address is appended to the list exactly once.
        Assert.Equal("127.0.0.9" & vbLf, File.ReadAllText(list))

        File.Delete(report)
        Send("<13>sshd: Failed password from 127.0.0.9 again" & vbLf)
        ' The second 4001 entry proves this message was processed before checking that no new
        ' report appears.
        WaitFor(4001, 2)
        Thread.Sleep(1000)
        ' An address already in the list is not investigated again, so no report is written.
        Assert.False(File.Exists(report))
        Assert.Equal("127.0.0.9" & vbLf, File.ReadAllText(list))
    End Sub

End Class
