' Records which sender addresses have been seen, in a text file with one address per
' line-feed-terminated line. Search scans the file for a line exactly equal to rIP; if none
' matches, it appends the address through WriteDB. So it returns False the first time an address
' arrives and True on every later call.
Imports System.IO
Public Class DBcheck
    Public Function Search(ByRef cDB As String, ByVal rIP As String, ByRef evtLog As EventLog) As Boolean
        Dim tmpFSR As StreamReader
        Dim tmpFST As Stream
        Dim ReadedStr As String
        Dim tmpStrArray As Array
        Dim exist As Boolean = False
        Dim ArrayPosit As Int32
        Try
            '#########exist_check#########
            tmpFST = File.Open(cDB, FileMode.Open, FileAccess.Read, FileShare.ReadWrite)
            tmpFSR = New StreamReader(tmpFST)
            ArrayPosit = 0
            ReadedStr = tmpFSR.ReadToEnd()
            tmpStrArray = ReadedStr.Split(ControlChars.Lf)
            Do Until tmpStrArray.GetLength(0) <= ArrayPosit
                If rIP = CStr(tmpStrArray.GetValue(ArrayPosit)) Then
                    exist = True
                    Exit Do
                End If
                ArrayPosit += 1
            Loop
            tmpFSR.Close()
            tmpFST.Close()
        Catch ex As Exception
            ' Read failures, such as a missing file, are logged as event 2004 and treated as not
            ' found, so WriteDB still runs and records the address.
            evtLog.WriteEntry(ex.ToString, EventLogEntryType.Error, 2004)
        End Try
        If exist = True Then
            Return True
        End If
        WriteDB(cDB, rIP, evtLog)
        Return False
    End Function
    Private Sub WriteDB(ByRef cDB As String, ByVal rIP As String, ByRef evtLog As EventLog)
        Dim tmpFST As Stream
        Dim tmpFSW As StreamWriter
        Try
            ' Append mode creates the file when it is absent, and FileShare.ReadWrite lets other
            ' readers and writers keep it open; any failure is logged as event 2005.
            tmpFST = File.Open(cDB, FileMode.Append, FileAccess.Write, FileShare.ReadWrite)
            tmpFSW = New StreamWriter(tmpFST)
            tmpFSW.Write(rIP & vbLf)
            tmpFSW.Close()
            tmpFST.Close()
        Catch ex As Exception
            evtLog.WriteEntry(ex.ToString, EventLogEntryType.Error, 2005)
        End Try
    End Sub

End Class
