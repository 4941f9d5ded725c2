' Runs as a service that receives syslog datagrams on UDP port 514 and copies each one into its
' own event log. The constructor points EventLog1 at that log, OnStart loads Conf and then starts
' ThreadTask, and ThreadTask reads both until it ends. Messages that match a keyword become
' warning entries, and a keyword in the first group can start a SearchThread lookup for an unseen
' source address. All other messages become information entries.
Imports System.Net
Imports System.Net.Sockets
Imports System.Threading
Imports System.Text

Public Class Syslog_D_Pro
    Inherits System.ServiceProcess.ServiceBase

#Region " コンポーネント デザイナで生成されたコード "

    Public Sub New()
        MyBase.New()

        'この呼び出しは、コンポーネント デザイナで必要です。
        InitializeComponent()

        ' The source is registered in its own log on first run, so every WriteEntry below lands
        ' there, as do the entries from SearchThread and DBcheck that receive EventLog1.
        If System.Diagnostics.EventLog.SourceExists("Syslog_D_Source") = False Then
            System.Diagnostics.EventLog.CreateEventSource("Syslog_D_Source", "Syslog_D LOG")
        End If
        EventLog1.Source = "Syslog_D_Source"
        EventLog1.Log = "Syslog_D LOG"

    End Sub

    ' このプロセスのエントリ ポイントです。
    <STAThread()> _
    Shared Sub Main()
        Dim ServicesToRun() As System.ServiceProcess.ServiceBase

        ' ここに実行する 1 つまたは複数のサービスのための 
        ' ServiceBase クラスの新しいインスタンスを追加します。

        ServicesToRun = New System.ServiceProcess.ServiceBase() {New Syslog_D_Pro}

        System.ServiceProcess.ServiceBase.Run(ServicesToRun)
    End Sub

    'サービス コントロール マネージャに必要です。
    Private components As System.ComponentModel.Container

    Friend WithEvents EventLog1 As System.Diagnostics.EventLog

    <System.Diagnostics.DebuggerStepThrough()> Private Sub InitializeComponent()
        '
        'Syslog_D_Pro
        '
        Me.EventLog1 = New System.Diagnostics.EventLog
        CType(Me.EventLog1, System.ComponentModel.ISupportInitialize).BeginInit()
        Me.ServiceName = "Syslog_D_Pro"
        CType(Me.EventLog1, System.ComponentModel.ISupportInitialize).EndInit()

    End Sub

#End Region

    ''サービスを開始した際の処理
    Protected Overrides Sub OnStart(ByVal args() As String)

        'IniFileの読み込み処理
        Try
            ' A thrown error is logged as 2000 and a ConfigStat of "1" as 2001, but start-up goes
            ' on either way, and the listener runs with whatever values Conf holds.
            Conf.Load_Conf(Conf)
        Catch ex As Exception
            EventLog1.WriteEntry(ex.ToString, EventLogEntryType.Error, 2000)
        End Try

        '設定ファイルの読み込み結果を確認し、失敗していればエラーメッセージを出す。
        If Conf.ConfigStat = "1" Then EventLog1.WriteEntry("設定ファイルの読み込みに失敗しました。", EventLogEntryType.Error, 2001)

        EventLog1.WriteEntry("Syslog_D_Proのサービスを起動しました。", EventLogEntryType.Information, 1000)


        ' The thread starts after loading, so ThreadTask sees the loaded settings.
        trd = New Threading.Thread(AddressOf ThreadTask)
        trd.IsBackground = True
        trd.Start()

    End Sub

    Private trd As Threading.Thread

    ''サービスを停止した際の処理
    Protected Overrides Sub OnStop()
        EventLog1.WriteEntry("Syslog_D_Proのサービスを停止しました。", EventLogEntryType.Information, 1001)

    End Sub


    ''' <summary>
    ''' OnStart fills this, and ThreadTask then reads it from another thread.
    ''' </summary>
    Private Conf As New Config


    Private Sub ThreadTask()
        Dim timeOutSw As Boolean = True

        Dim usebufSize As Integer
        usebufSize = Conf.bufSize

        'バッファサイズ＋１のbyte型配列を定義してみる
        Dim ByteBuffer() As Byte = New Byte(usebufSize) {}
        Dim FirstBuffer(0) As Byte
        Dim ContentsBuffer As String
        Dim cDBpath As String
        cDBpath = Conf.checkedDBpath()

        ''ソケットを生成する
        Dim s As New Socket(AddressFamily.InterNetwork, SocketType.Dgram, ProtocolType.Udp)

        Dim localEndPoint As IPEndPoint
        '# 待ち受け用のローカルエンドポイントを設定する
        Try
            ' If this fails, localEndPoint stays Nothing. Bind then throws, which logs 2003 and ends
            ' the thread.
            localEndPoint = GetLocalEndpoint(Conf.LocalIP)
        Catch ex As Exception
            ' ネットワーク関連で例外発生
            EventLog1.WriteEntry("設定ファイルで指定されたIPアドレスを取得できませんでした。IPアドレスに誤りがないか確認してみてください" + ex.ToString, EventLogEntryType.Error, 2002)
        End Try

        '# ローカルエンドポイントにバインドする
        Try
            s.Bind(localEndPoint)
        Catch ex As Exception
            ' ネットワーク関連で例外発生
            EventLog1.WriteEntry("指定されたIPアドレスのSyslog受信用ポート（514番）を確保できませんでした。既に他のアプリケーションで使用されている可能性があります。" + ex.ToString, EventLogEntryType.Error, 2003)
            ' Without a bound socket the thread ends here. Nothing in this code stops the service
            ' itself.
            s.Close()
            Exit Sub
        End Try

        ' Each pass handles one datagram. Any exception is logged as 2010 and the loop goes on, so
        ' the trial check is the only way out.
        While (True)
            Dim j, n, k As Integer
            Dim Key_Existence As Boolean = False

            Try

                '' Udp 受信
                s.Receive(ByteBuffer, 0, ByteBuffer.Length, SocketFlags.None)

                '書式に則り切る場所を0バイト目から数える
                k = 0
                ' This scan goes back from the end to the last non-null byte to find the message
                ' length k. A trailing LF is dropped, and any other last byte is kept. Example:
                ' "ab\n" followed by zeros has its last non-null byte (the LF) at 2, so k = 2, and
                ' "ab" followed by zeros also gives k = 2. An all-zero buffer leaves k at 0.
                For n = ((ByteBuffer.Length) - 1) To 0 Step -1
                    If Chr(ByteBuffer(n)) <> ControlChars.NullChar Then
                        If Chr(ByteBuffer(n)) = ControlChars.Lf Then
                            k = n
                            Exit For
                        End If
                        k = n + 1
                        Exit For

                    End If
                Next n

                ' ReDim to k - 1 makes exactly k elements. With k = 0 the array is empty and the
                ' message is an empty string.
                ReDim FirstBuffer((k - 1))

                For n = 0 To k - 1
                    FirstBuffer(n) = ByteBuffer(n)
                Next

                ContentsBuffer = System.Text.Encoding.ASCII.GetString(FirstBuffer)

                'キーワード存在フラグをセット
                Key_Existence = False
                j = 1

                ' The full keyword set (slots 1 to 15 here and 16 to 20 below) is used only when
                ' the value is "true". Any other value limits matching to slots 1 and 16.
                If Conf.KeyExistence = "true" Then
                    For j = 1 To 15
                        If Conf.WarnStr(j) <> "" Then
                            ' Like treats *, ?, # and brackets inside a keyword as pattern
                            ' characters. Only the first matching slot is logged, with event ID
                            ' 4000 + j and category j, so slot 3 gives 4003.
                            If ContentsBuffer Like "*" & Conf.WarnStr(j) & "*" Then
                                EventLog1.WriteEntry(ContentsBuffer, EventLogEntryType.Warning, 4000 + j, CType(j, Int16), FirstBuffer)
                                Dim GetIPStr As New GetTEXT
                                Dim SourceIP As String = GetIPStr.rIP_GET(ContentsBuffer)

                                If SourceIP <> "" Then
                                    Dim chDB As New DBcheck
                                    ' A lookup starts only when Search returns False. SearchThread
                                    ' then takes its address from the database file, not from
                                    ' SourceIP.
                                    If chDB.Search(cDBpath, SourceIP, EventLog1) = False Then
                                        '' もし存在しないIPがキャプチャできたら、
                                        Dim StartSearch As New SearchThread
                                        StartSearch.IPSnake(cDBpath, EventLog1)
                                    Else
                                        ''すでに存在するのでなにもしない
                                    End If
                                End If
                                Key_Existence = True
                                Exit For
                            End If
                        End If
                    Next j
                Else
                    If Conf.WarnStr(1) <> "" Then
                        If ContentsBuffer Like "*" & Conf.WarnStr(1) & "*" Then
                            EventLog1.WriteEntry(ContentsBuffer, EventLogEntryType.Warning, 4001, CType(1, Int16), FirstBuffer)
                            Dim GetIPStr As New GetTEXT
                            Dim SourceIP As String = GetIPStr.rIP_GET(ContentsBuffer)

                            If SourceIP <> "" Then
                                Dim chDB As New DBcheck
                                If chDB.Search(cDBpath, SourceIP, EventLog1) = False Then
                                    '' もし存在しないIPがキャプチャできたら、
                                    Dim StartSearch As New SearchThread
                                    StartSearch.IPSnake(cDBpath, EventLog1)
                                Else
                                    ''すでに存在するのでなにもしない
                                End If
                            End If
                            Key_Existence = True
                        End If
                    End If
                End If


                ' This group is checked on its own, so one message can produce both a 4000-range
                ' and a 5000-range warning. Slot 17 gives 5000 + 17 - 15 = 5002. No lookup is
                ' started here.
                If Conf.KeyExistence = "true" Then
                    For j = 16 To 20
                        If Conf.WarnStr(j) <> "" Then
                            If ContentsBuffer Like "*" & Conf.WarnStr(j) & "*" Then
                                EventLog1.WriteEntry(ContentsBuffer, EventLogEntryType.Warning, 5000 + j - 15, CType(j, Int16), FirstBuffer)
                                Key_Existence = True
                                Exit For
                            End If
                        End If
                    Next j
                Else
                    If Conf.WarnStr(16) <> "" Then
                        If ContentsBuffer Like "*" & Conf.WarnStr(16) & "*" Then
                            EventLog1.WriteEntry(ContentsBuffer, EventLogEntryType.Warning, 5001, CType(16, Int16), FirstBuffer)
                            Key_Existence = True
                        End If
                    End If
                End If


                ' Messages that match no keyword are still kept, as information entries with ID 0.
                If Key_Existence = False Then
                    EventLog1.WriteEntry(ContentsBuffer, EventLogEntryType.Information, 0, 0, FirstBuffer)
                Else
                    Key_Existence = False
                End If

                ' The trim scan reads the whole buffer, so without this clear, bytes left from a
                ' longer earlier datagram would be added to a shorter one.
                Array.Clear(FirstBuffer, 0, FirstBuffer.Length)
                Array.Clear(ByteBuffer, 0, ByteBuffer.Length)

                'ライセンス認証失敗後30日のチェック
                If Conf.KeyExistence = "False" Then

                    ' Comparisons run left to right, so this means (Now >= oldest entry time + 30
                    ' days) = True. Entries(0) is the oldest entry still in the log.
                    If Now() >= EventLog1.Entries(0).TimeWritten.AddDays(30) = timeOutSw Then
                        Exit While
                    End If
                End If

            Catch ex As Exception


                '' Ex.ToStringが見える様にした
                Array.Clear(ByteBuffer, 0, ByteBuffer.Length)
                EventLog1.WriteEntry(ex.ToString, EventLogEntryType.Error, 2010)


            End Try
        End While

        s.Shutdown(SocketShutdown.Both)
        s.Close()

        EventLog1.WriteEntry("試用期間を過ぎているため、サービスを停止します。継続してご使用される場合は(株)ベクター様のサイトよりシェアウェアの送金手続きをくださいますようお願いいたします。手続きページへのリンクとこのソフトに関する詳しい情報が作者ホームページ http://www.shareware-author.example/ にございますので、ご覧ください。", EventLogEntryType.Warning, 1003)

        Me.Finalize()


    End Sub

    Function GetLocalEndpoint(ByVal LocalAddress As String) As IPEndPoint

        ' The first resolved address is used, with the port fixed at 514.
        Return New IPEndPoint(Dns.Resolve(LocalAddress).AddressList(0), 514)

    End Function

    Private Sub EventLog1_EntryWritten(ByVal sender As System.Object, ByVal e As System.Diagnostics.EntryWrittenEventArgs) Handles EventLog1.EntryWritten
    End Sub


End Class
