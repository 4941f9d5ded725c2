''' <summary>
''' Extracts the first dotted IPv4-like address from received text by scanning it one character at a
''' time. Digits and dots build a candidate in the field result, while any other character ends it.
''' The candidate is returned if it reached four counted parts; otherwise it is discarded and
''' scanning goes on. The small is-functions classify single characters for rIP_GET. Only the digit
''' count per group (at most three) and the number of dots are checked, not the group values.
''' </summary>
Public Class GetTEXT
    '###################CLASS_VARIABLES############################
    Dim result As String = ""

    '###################FUNCTIONS##################################
    'rIP_=should Be Return IP
    Public Function rIP_GET(ByRef rcvStr As String) As String   'assetion = true
        '==============================local_ variables==========
        Dim tmpChr() As Char = rcvStr.ToCharArray()
        Dim y As Integer
        ' beatZero is True only right after a non-IP character, so a candidate can start only at a
        ' digit that follows one; an address at the very start of the text is skipped.
        Dim beatZero As Boolean = False
        Dim dotcounter As Integer = 0
        Dim valid As Boolean = False
        ' bcounter counts dots since the last separator, and NumCounter counts digits in the
        ' current group.
        Dim bcounter As Integer = 0
        Dim NumCounter As Integer = 0
        '==============================charactor_ checker========
        For y = 0 To tmpChr.Length - 1
            If isNotIP(tmpChr(y)) = True Then
                NumCounter = 0
                ' A candidate is accepted when a separator follows it, or at the end of the text
                ' (checked after the loop).
                If dotcounter = 4 Then
                    valid = True
                    Exit For
                Else
                    ' Otherwise the separator drops the candidate and arms beatZero, so the next
                    ' digit may open a new one.
                    beatZero = True
                    bcounter = 0
                    result = result.Remove(0, result.Length)
                    NumCounter = 0
                    dotcounter = 0
                End If
            ElseIf isNum(tmpChr(y)) = True Then
                If beatZero = True Then
                    result += tmpChr(y)
                    dotcounter += 1
                    NumCounter += 1
                    If NumCounter > 3 Then
                        result = result.Remove(0, result.Length)
                        NumCounter = 0
                        dotcounter = 0
                    End If
                    beatZero = False
                Else
                    If result.Length > 0 Then
                        result += tmpChr(y)
                        NumCounter += 1
                        ' A fourth digit in a group, as in 1234, drops the candidate; later digits
                        ' are ignored until a separator arms beatZero again.
                        If NumCounter > 3 Then
                            result = result.Remove(0, result.Length)
                            NumCounter = 0
                            dotcounter = 0
                        End If
                    End If
                End If
            ElseIf isDot(tmpChr(y)) = True Then
                If result.Length > 0 Then
                    dotcounter += 1
                    result += tmpChr(y)
                    bcounter += 1
                    ' A fourth dot, as in 1.2.3.4.5, drops the candidate, and the trailing 5 is
                    ' then ignored.
                    If bcounter > 3 Then
                        result = result.Remove(0, result.Length)
                        NumCounter = 0
                        dotcounter = 0
                    End If
                    beatZero = False
                    NumCounter = 0
                Else
                    ' A dot with no open candidate also clears beatZero, so in "x.5" the 5 cannot
                    ' start an address.
                    result = result.Remove(0, result.Length)
                    NumCounter = 0
                    dotcounter = 0
                    beatZero = False
                End If
            End If
        Next y
        If valid = True OrElse dotcounter = 4 Then
            Return result
        End If
        result = ""
        Return result
    End Function
    'isSpace()_is_space?
    Private Function isSpace(ByRef chr As Char) As Boolean
        If chr = " " Then
            Return True
        End If
        Return False
    End Function
    'isNum()_is_Number?
    Private Function isNum(ByRef chr As Char) As Boolean
        If chr = "0" Then
            Return True
        ElseIf chr = "1" Then
            Return True
        ElseIf chr = "2" Then
            Return True
        ElseIf chr = "3" Then
            Return True
        ElseIf chr = "4" Then
            Return True
        ElseIf chr = "5" Then
            Return True
        ElseIf chr = "6" Then
            Return True
        ElseIf chr = "7" Then
            Return True
        ElseIf chr = "8" Then
            Return True
        ElseIf chr = "9" Then
            Return True
        End If
        Return False
    End Function
    'isDot()_is_dot?
    Private Function isDot(ByRef chr As Char) As Boolean
        If chr = "." Then
            Return True
        End If
        Return False
    End Function
    'isColon()_is_colon?
    Private Function isColon(ByRef chr As Char) As Boolean
        If chr = ":" Then
            Return True
        End If
        Return False
    End Function
    'isNotIP()_is_not_IPaddress_String
    Private Function isNotIP(ByRef chr As Char) As Boolean
        If chr <> "0" Then
            If chr <> "1" Then
                If chr <> "2" Then
                    If chr <> "3" Then
                        If chr <> "4" Then
                            If chr <> "5" Then
                                If chr <> "6" Then
                                    If chr <> "7" Then
                                        If chr <> "8" Then
                                            If chr <> "9" Then
                                                If chr <> "." Then
                                                    Return True
                                                End If
                                            End If
                                        End If
                                    End If
                                End If
                            End If
                        End If
                    End If
                End If
            End If
        End If
        Return False
    End Function
End Class
