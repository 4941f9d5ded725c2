''' <summary>
''' Loads settings from a fixed file name in the Windows system folder into a string array and
''' exposes its slots through getters. Load_Conf must run first; until then the slot getters return
''' Nothing. It reads the whole file, splits it on line feeds and copies the first 30 lines into
''' slots 0 to 29. It then reuses slot 0 as a load status ("0" after success, "1" after failure), so
''' the file's first line is never readable. On failure slot 5 holds the exception text instead of a
''' path.
''' </summary>
Public Class Config

    '//////////////////////////////////////////////●Config//////////////////////////////////////////////////////////////
    '//////////////////////////////////////////////CLASS_VARIABLES//////////////////////////////////////////////////////
    '_____________________________________________Variables__________________________________________________________
    Private ConfArray(30) As String         'ConfArray(0) ConfigStatus_True_or_False
    'ConfArray(1) LocalIP
    'ConfArray(2) buffer size
    'ConfArray(3) BindIP
    'ConfArray(4) BindPort
    'ConfArray(5) checked IP DB path
    'ConfArray(6) KeyExistence
    '_____________________________________________Functions__________________________________________________________
    Public Sub Load_Conf(ByRef instance As Config)
        '___________________________________________LocalVariables_______________________________________________________
        Dim counter As Int16    'for loop's conter*DO_NOT_USE_AS_boolean_VAL
        Dim fileText As String
        Dim tmpFSR As System.IO.StreamReader
        Dim tmpFST As System.IO.Stream
        Dim ArrayTemp As System.Array
        Try
            tmpFST = System.IO.File.Open(System.Environment.GetFolderPath(System.Environment.SpecialFolder.System) & "\Syslog_D_Pro設定ファイル.txt", System.IO.FileMode.Open)
            tmpFSR = New System.IO.StreamReader(tmpFST)
            counter = 0
            fileText = tmpFSR.ReadToEnd()
            ArrayTemp = fileText.Split(ControlChars.Lf)
            ' The file must hold at least 30 line-feed-separated lines; with fewer,
            ' ArrayTemp(counter) throws, the Catch sets the failure status, and slots copied so
            ' far keep their values.
            Do Until counter >= 30
                ConfArray(counter) = ArrayTemp(counter)
                counter += 1
            Loop
            tmpFSR.Close()
            tmpFST.Close()
            ConfArray(0) = 0
        Catch ex As Exception
            ConfArray(0) = 1
            ConfArray(5) = ex.ToString()
            If tmpFST IsNot Nothing Then tmpFST.Close()
        End Try
    End Sub
    ''' <summary>
    ''' Hands back the array itself, so callers see later loads and can change the stored values.
    ''' </summary>
    Public Function Refer() As Object   '*Return_All_Configuration
        Return ConfArray
    End Function
    Public Function ConfigStat() As String
        Return ConfArray(0)
    End Function
    Public Function LocalIP() As String
        Return ConfArray(1)
    End Function
    Public Function bufSize() As String
        Return ConfArray(2)
    End Function
    Public Function BindIP() As String
        Return ConfArray(3)
    End Function
    Public Function BindPort() As String
        Return ConfArray(4)
    End Function
    Public Function checkedDBpath() As String
        Return ConfArray(5)
    End Function
    Public Function KeyExistence() As String
        Return ConfArray(6)
    End Function
    ''' <summary>
    ''' Index 0 reads slot 9 (the tenth line) and index 20 reads slot 29; index 21 reaches slot 30,
    ''' which is never filled, and larger indexes throw.
    ''' </summary>
    Public Function WarnStr(ByVal index As Integer) As String
        '===========NOTE=================
        '実際areaは8からはじまるのでindex + 9
        Return ConfArray(index + 9)
    End Function

    '//////////////////////////////////////////////◇Config//////////////////////////////////////////////////////////////
End Class
