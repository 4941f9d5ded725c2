' Runs a whois lookup on a background thread and saves the reply as an HTML file. IPSnake stores
' the database path and event log in fields and then starts ThreadTask, which reads an address
' from the database file, queries Whois, and writes the reply next to the database. Errors are
' written to the event log, not thrown.
Imports System.IO

Public Class SearchThread
    Dim trd As Threading.Thread
    Dim cDBpath As String
    Dim evtLog As EventLog

    Public Sub New()
        '初期化は関数に任せる
    End Sub

    Public Sub IPSnake(ByRef Recv_cDBpath As String, ByRef Recv_evtLog As EventLog)
        cDBpath = Recv_cDBpath
        evtLog = Recv_evtLog
        trd = New Threading.Thread(AddressOf ThreadTask)
        trd.IsBackground = True
        trd.Start()

    End Sub


    Private Sub ThreadTask()
        Dim errFlag As Boolean = False
        Dim Broken_IP As String
        Try

            Dim fs As Stream = System.IO.File.Open(cDBpath, FileMode.Open, FileAccess.Read, FileShare.ReadWrite)
            Dim sr As New StreamReader(fs)
            Dim listText As String
            listText = sr.ReadToEnd
            sr.Close()
            fs.Close()

            Dim lines() As String = listText.Split(ControlChars.Lf)
            ' The next-to-last LF-separated piece is the final line when the file ends with LF:
            ' "a\nb\n" splits into a, b and an empty piece, so index 1 gives b. With fewer than
            ' two pieces this throws, and the error is logged as 2006.
            Broken_IP = lines.GetValue(lines.Length - 2)


            Dim whoisSearcher As Whois
            Dim whoisData As String

            whoisSearcher = New Whois

            whoisData = whoisSearcher.WhoisSearch(Broken_IP, evtLog)

            Try

                ' The output name is the database path without its last 13 characters, then the
                ' address, then .html. An address with invalid file-name characters is rejected
                ' and logged as 2010.
                Dim toFileName As String = cDBpath.Remove(cDBpath.Length - 13, 13)

                If Broken_IP.IndexOfAny(Path.GetInvalidFileNameChars()) >= 0 Then
                    Throw New ArgumentException("Invalid file name: " & Broken_IP)
                End If


                Dim fs2 As Stream = System.IO.File.Open(toFileName & Broken_IP & ".html", FileMode.Create)
                Dim sw As New StreamWriter(fs2, System.Text.Encoding.GetEncoding("iso-2022-jp"))

                sw.Write(whoisData)
                sw.Close()
                fs2.Close()
            Catch ex As Exception
                evtLog.WriteEntry(ex.ToString, EventLogEntryType.Error, 2010)

            End Try
        Catch ex As Exception
            evtLog.WriteEntry("調査スレッドがリモートIPアドレスの取得に失敗しました。" & vbCrLf & Broken_IP & vbCrLf & ex.ToString, EventLogEntryType.Error, 2006)
            Exit Sub
        End Try

    End Sub
End Class
