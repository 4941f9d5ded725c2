Imports System.Net
Imports System.Net.Sockets


Public Class Nslook
    ''' <summary>
    ''' Backing field for SourceIP. Nslookup and Nslookup3 declare a parameter of the same name,
    ''' which hides this field inside them, so setting the property does not change what they look
    ''' up.
    ''' </summary>
    Private m_sourceIP As String
    ''' <summary>
    ''' Backing field for SourceHOST. Inside Nslookup2 it is hidden the same way by the parameter,
    ''' so it is only read back through the property.
    ''' </summary>
    Private m_sourceHOST As String

    ''' <summary>
    ''' Reverse lookup of a dotted address. The report has a HostName line, then one AddressList
    ''' line per address, then one Aliases line per alias, each ending in CRLF. Lookup failures
    ''' come back as text and are not rethrown.
    ''' </summary>
    Public Function Nslookup(ByVal m_sourceIP As String) As String

        ' tempstring collects the report section by section, and resultstring receives either that
        ' report or an error text. Only resultstring is returned.
        Dim Address As IPAddress
        Dim [Alias] As String
        Dim index As Integer
        Dim entryIP As IPHostEntry
        Dim tempstring As String
        Dim resultstring As String

        tempstring = ""

        ' A failed lookup is caught by this outer Try, and its text replaces the whole report. A
        ' failure while reading a field of the returned entry is handled by that section's own
        ' inner Try instead.
        Try
            'HOST名の取得
            entryIP = System.Net.Dns.GetHostByAddress(m_sourceIP)

            'HOST名の取得
            Try
                ' The HostName section runs first and assigns rather than appends, so it starts
                ' the report. The ElseIf repeats the negated test, so exactly one branch runs.
                If entryIP.HostName IsNot Nothing Then
                    tempstring = "HostName: " + entryIP.HostName + Microsoft.VisualBasic.vbCrLf
                ElseIf entryIP.HostName Is Nothing Then
                    tempstring = "HostName: (failed or no existence)" + Microsoft.VisualBasic.vbCrLf
                End If
            Catch ex As Exception
                tempstring = "HostName: (Failed)" + Microsoft.VisualBasic.vbCrLf
            End Try

            ''IPアドレスの取得
            Try
                If entryIP.AddressList IsNot Nothing Then
                    ' An empty array gives GetLength(0) = 0, so the loop adds no line.
                    For index = 0 To entryIP.AddressList.GetLength(0) - 1
                        ' GetValue returns Object, and assigning it to an IPAddress relies on an
                        ' implicit narrowing conversion, which compiles only with Option Strict
                        ' Off.
                        Address = entryIP.AddressList.GetValue(index)
                        tempstring += "AddressList: " + Address.ToString() + Microsoft.VisualBasic.vbCrLf
                    Next
                ElseIf entryIP.AddressList Is Nothing Then
                    tempstring += "AddressList: (failed or no existence)" + Microsoft.VisualBasic.vbCrLf
                End If
            Catch ex As Exception
                tempstring = "AddressList: (Failed)" + Microsoft.VisualBasic.vbCrLf
            End Try

            ''Aliasの取得
            Try
                If entryIP.Aliases IsNot Nothing Then
                    ' An empty Aliases array adds no line, just as with addresses, so a report can
                    ' end right after its last AddressList line.
                    For index = 0 To entryIP.Aliases.GetLength(0) - 1
                        [Alias] = entryIP.Aliases.GetValue(index)
                        tempstring += "Aliases: " + [Alias] + Microsoft.VisualBasic.vbCrLf
                    Next
                ElseIf entryIP.Aliases Is Nothing Then
                    tempstring += "Aliases: (failed or no existence)" + Microsoft.VisualBasic.vbCrLf
                End If
            Catch ex As Exception
                tempstring = "Aliases: (Failed)" + Microsoft.VisualBasic.vbCrLf
            End Try

            resultstring = tempstring


        Catch se As System.Net.Sockets.SocketException

            ' A SocketException from the lookup is reported as a non-existent domain. Unlike the
            ' general error text below, this one has no trailing CRLF.
            resultstring = "NSLookup: (Non-existent domain)"

        Catch ex As Exception

            resultstring = "NSLookup: (Error has occurred by the reason of except for SocketExceptioon)" + Microsoft.VisualBasic.vbCrLf

        End Try

        ' Lookup failures come back as text, so callers tell success from failure by inspecting
        ' the string, for example by its "NSLookup:" prefix.
        Return resultstring

    End Function

    ''' <summary>
    ''' Forward lookup by host name. The report format and the error texts are the same as in
    ''' Nslookup.
    ''' </summary>
    Public Function Nslookup2(ByVal m_sourceHOST As String) As String

        ' The layout matches Nslookup, and only the lookup call differs. A change to the report
        ' format has to be repeated here and, in tab form, in Nslookup3.
        Dim Address As IPAddress
        Dim [Alias] As String
        Dim index As Integer
        Dim entryIP As IPHostEntry
        Dim tempstring As String
        Dim resultstring As String

        tempstring = ""

        Try
            ' An unknown name raises SocketException and yields the "Non-existent domain"
            ' text.
            entryIP = System.Net.Dns.GetHostByName(m_sourceHOST)

            'HOST名の取得
            Try
                ' The HostName line is taken from the returned entry, not copied from the
                ' argument.
                If entryIP.HostName IsNot Nothing Then
                    tempstring = "HostName: " + entryIP.HostName + Microsoft.VisualBasic.vbCrLf
                ElseIf entryIP.HostName Is Nothing Then
                    tempstring = "HostName: (failed or no existence)" + Microsoft.VisualBasic.vbCrLf
                End If
            Catch ex As Exception
                tempstring = "HostName: (Failed)" + Microsoft.VisualBasic.vbCrLf
            End Try

            ''IPアドレスの取得
            Try
                If entryIP.AddressList IsNot Nothing Then
                    For index = 0 To entryIP.AddressList.GetLength(0) - 1
                        Address = entryIP.AddressList.GetValue(index)
                        tempstring += "AddressList: " + Address.ToString() + Microsoft.VisualBasic.vbCrLf
                    Next
                ElseIf entryIP.AddressList Is Nothing Then
                    tempstring += "AddressList: (failed or no existence)" + Microsoft.VisualBasic.vbCrLf
                End If
            Catch ex As Exception
                tempstring = "AddressList: (Failed)" + Microsoft.VisualBasic.vbCrLf
            End Try

            ''Aliasの取得
            Try
                If entryIP.Aliases IsNot Nothing Then
                    For index = 0 To entryIP.Aliases.GetLength(0) - 1
                        [Alias] = entryIP.Aliases.GetValue(index)
                        tempstring += "Aliases: " + [Alias] + Microsoft.VisualBasic.vbCrLf
                    Next
                ElseIf entryIP.Aliases Is Nothing Then
                    tempstring += "Aliases: (failed or no existence)" + Microsoft.VisualBasic.vbCrLf
                End If
            Catch ex As Exception
                tempstring = "Aliases: (Failed)" + Microsoft.VisualBasic.vbCrLf
            End Try

            resultstring = tempstring


        Catch se As System.Net.Sockets.SocketException

            ' The text is the same as in Nslookup, so the result alone does not show which
            ' direction of lookup failed.
            resultstring = "NSLookup: (Non-existent domain)"

        Catch ex As Exception

            resultstring = "NSLookup: (Error has occurred by the reason of except for SocketExceptioon)" + Microsoft.VisualBasic.vbCrLf

        End Try

        Return resultstring

    End Function

    ''' <summary>
    ''' This is a reverse lookup like Nslookup, but it returns one line of tab-prefixed fields:
    ''' addresses first, then the host name, then aliases, with no CRLF. The result therefore begins
    ''' with a tab.
    ''' </summary>
    Public Function Nslookup3(ByVal m_sourceIP As String) As String

        Dim Address As IPAddress
        Dim [Alias] As String
        Dim index As Integer
        Dim entryIP As IPHostEntry
        Dim tempstring As String
        Dim resultstring As String

        tempstring = ""

        Try
            ' Any exception from this lookup, SocketException included, gives the same "NSLookup3:
            ' (Error)" text.
            entryIP = System.Net.Dns.GetHostByAddress(m_sourceIP)

            'IPアドレスの取得
            Try
                If entryIP.AddressList IsNot Nothing Then
                    For index = 0 To entryIP.AddressList.GetLength(0) - 1
                        Address = entryIP.AddressList.GetValue(index)
                        ' No line breaks are added, so several addresses stay on one line.
                        tempstring += vbTab + "Address: " + Address.ToString()
                    Next
                ElseIf entryIP.AddressList Is Nothing Then
                    ' tempstring is still empty at this point, so assigning instead of appending
                    ' loses nothing.
                    tempstring = vbTab + "Address: (failed or no existence)"
                End If
            Catch ex As Exception
                tempstring = vbTab + "Address: (Failed)"
            End Try

            'HOST名の取得
            Try
                ' In this layout the host name is appended after whatever the address section
                ' produced.
                If entryIP.HostName IsNot Nothing Then
                    tempstring += vbTab + "HostName: " + entryIP.HostName
                ElseIf entryIP.HostName Is Nothing Then
                    tempstring += vbTab + "HostName: (failed or no existence)"
                End If
            Catch ex As Exception
                tempstring += vbTab + "HostName: (Failed)"
            End Try

            ''Aliasの取得
            Try
                ' Each alias adds one more tab-prefixed field, and an empty array adds none.
                If entryIP.Aliases IsNot Nothing Then
                    For index = 0 To entryIP.Aliases.GetLength(0) - 1
                        [Alias] = entryIP.Aliases.GetValue(index)
                        tempstring += vbTab + "Aliases: " + [Alias]
                    Next
                ElseIf entryIP.Aliases Is Nothing Then
                    tempstring += vbTab + "Aliases: (failed or no existence)"
                End If
            Catch ex As Exception
                tempstring += vbTab + "Aliases: (Failed)"
            End Try

            resultstring = tempstring


        Catch ex As Exception

            ' This error text has no leading tab, and its prefix differs from the "NSLookup:"
            ' texts of the other two functions.
            resultstring = "NSLookup3: (Error)"

        End Try

        Return resultstring

    End Function

    ''' <summary>
    ''' The property gets and sets m_sourceIP with no validation. The lookup functions take their
    ''' target as an argument instead of reading this value.
    ''' </summary>
    Public Property SourceIP() As String
        Get
            Return m_sourceIP
        End Get
        Set(ByVal Value As String)
            m_sourceIP = Value
        End Set
    End Property
    ''' <summary>
    ''' The property stores the host name as given. Nslookup2 uses its own argument and does not
    ''' read this value.
    ''' </summary>
    Public Property SourceHOST() As String
        Get
            Return m_sourceHOST
        End Get
        Set(ByVal Value As String)
            m_sourceHOST = Value
        End Set
    End Property

End Class
