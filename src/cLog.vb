' Writes timestamped, thread-tagged lines to a per-day log file in a LogFiles folder under the
' application path, and deletes older files that match a log type's name. It can also send a
' message as one UDP datagram to an IP address. LogToIPAddress builds a record of fields separated
' by Chr(31) and wraps it in a cLogToIP object, whose Start sends it on the calling thread under a
' shared lock. Log and ClearOldLogFiles both take their name suffix from GetLogFileName, so the
' cleanup pattern matches the files Log creates. While the shared LogToIP value is empty, network
' logging is skipped.
Option Strict On
Option Explicit On

Imports System.Text
Imports System.Net.Sockets
Imports System.Net

Public Class cLog
    Public Enum eLogType As Byte
        eNone
        eValvoNia
    End Enum

    ''' <summary>
    ''' Shared by every caller; an empty value turns LogToIPAddress into a no-op.
    ''' </summary>
    Private Shared m_szLogToIP As String = String.Empty

    Private Class cLogToIP
        Private m_szMessage As String
        Private m_szIP As String
        ''' <summary>
        ''' Shared by all instances, so only one datagram is being sent at any moment across
        ''' threads.
        ''' </summary>
        Public Shared m_objLock As New Object

        ''' <summary>
        ''' Returns True only when SendTo reports more than zero bytes. Encoding, socket, parse and
        ''' send failures are caught and lead to False rather than an exception, and DoWork ignores
        ''' the result anyway.
        ''' </summary>
        Private Function DataTransmit(ByVal szText As String, ByVal IP As String) As Boolean
            Dim ByteArray As Byte()
            Dim dwBytesSent As Integer
            Dim dwTotalBytesSent As Integer = 0
            ' This value only serves as a greater-than-zero guard below; the datagram goes to
            ' iBroadcastPort.
            Dim iExceptionReceivingPortNum As Integer = 6001
            Dim iBroadcastPort As Integer = 6000
            Dim Receiver As System.Net.IPEndPoint
            Dim Socket As Socket
            Try
                ByteArray = cLog.ConvertStringToByteArray(szText)
            Catch ex As Exception
                ByteArray = Nothing
            End Try
            If ByteArray Is Nothing = False Then
                Try
                    Socket = New Socket(System.Net.Sockets.AddressFamily.InterNetwork, System.Net.Sockets.SocketType.Dgram, System.Net.Sockets.ProtocolType.Udp)
                    ' Both timeouts are in milliseconds, so a blocked send gives up after 2
                    ' seconds.
                    Socket.SetSocketOption(SocketOptionLevel.Socket, SocketOptionName.ReceiveTimeout, 2000)
                    Socket.SetSocketOption(SocketOptionLevel.Socket, SocketOptionName.SendTimeout, 2000)
                Catch ex As Exception
                    Socket = Nothing
                End Try
                If Socket Is Nothing = False Then
                    If iExceptionReceivingPortNum > 0 Then
                        Socket.EnableBroadcast = True
                        Socket.SendBufferSize = 65010
                        Socket.ReceiveBufferSize = 65010
                        Try
                            ' A failed permission demand is swallowed, so the send is still
                            ' attempted.
                            Dim clientPermission As New System.Net.SocketPermission(System.Security.Permissions.PermissionState.Unrestricted)
                            clientPermission.Demand()
                        Catch ex As Exception
                        End Try
                        Try
                            ' IPAddress.Parse accepts only a literal address, not a host name; if
                            ' it fails, Receiver stays Nothing and nothing is sent.
                            Receiver = New System.Net.IPEndPoint(IPAddress.Parse(IP), iBroadcastPort)
                        Catch ex As Exception
                            Receiver = Nothing
                        End Try
                        If Receiver Is Nothing = False Then
                            Try
                                dwBytesSent = Socket.SendTo(ByteArray, 0, ByteArray.Length, SocketFlags.None, Receiver)
                            Catch
                                ' Marks a failed send, so the greater-than-zero test below leaves
                                ' the total at zero.
                                dwBytesSent = -99
                            End Try
                            If dwBytesSent > 0 Then
                                dwTotalBytesSent = dwTotalBytesSent + dwBytesSent
                            End If
                        End If
                    End If
                    ' The socket is closed whether or not the send succeeded.
                    Try
                        Socket.Close()
                    Catch ex As Exception
                    End Try
                End If
            End If
            If dwTotalBytesSent > 0 Then
                DataTransmit = True
            Else
                DataTransmit = False
            End If
        End Function

        Public Sub Start()
            DoWork()
        End Sub

        Private Sub DoWork()

            SyncLock m_objLock
                DataTransmit(m_szMessage, m_szIP)
            End SyncLock

        End Sub

        Public Sub New(ByVal szMessage As String, ByVal szIP As String)
            m_szMessage = szMessage
            m_szIP = szIP
        End Sub
    End Class


    Public Shared Property LogToIP() As String
        Get
            Return m_szLogToIP
        End Get
        Set(ByVal Value As String)
            m_szLogToIP = Value
        End Set
    End Property

    Public Shared Sub ClearOldLogFiles(ByVal szAppPath As String)
        ClearOldLogFiles(szAppPath, eLogType.eValvoNia)
    End Sub

    Public Shared Sub ClearOldLogFiles(ByVal szAppPath As String, ByVal eLogFile As eLogType)
        Dim szFileName As String

        ' For eValvoNia this gives "*ValvoNia.Log", which matches every dated file that Log writes
        ' for that type.
        szFileName = "*" & GetLogFileName(eLogFile) & ".Log"
        ' The folder is appended directly, so szAppPath must already end with a backslash here,
        ' unlike in Log, which adds one.
        cUtilities.DeleteFilesFromFolder(szAppPath & "LogFiles\", szFileName, 40)
    End Sub

    Private Shared Function ConvertStringToByteArray(ByVal stringToConvert As String) As Byte()
        ' ASCII encoding turns any non-ASCII character into '?', so the datagram carries only
        ' 7-bit text.
        Dim enc As New ASCIIEncoding()
        Return enc.GetBytes(stringToConvert)
    End Function

    Public Shared Sub LogToIPAddress(ByVal szLogMessage As String)
        If LogToIP.Length = 0 Then Exit Sub

        Dim szTempMessage As String = String.Empty
        ' Chr(31) is the field separator, so any Chr(31) inside the text becomes a comma and the
        ' record keeps its nine fields.
        Dim szMessage As String = szLogMessage.Replace(Chr(31), ",")

        ' Every field, the last one included, is followed by Chr(31), so the record ends with a
        ' separator.
        szTempMessage = szTempMessage & "7" & Chr(31)                               'Message Type
        ' The timestamp is formatted according to the current culture.
        szTempMessage = szTempMessage & DateTime.Now & Chr(31)                      'Date and time
        szTempMessage = szTempMessage & "XXXXX" & Chr(31)                           'Equipement ID
        szTempMessage = szTempMessage & "XXXX" & Chr(31)                            'System ID
        szTempMessage = szTempMessage & "0" & Chr(31)                               'Alarm Number
        szTempMessage = szTempMessage & szMessage & Chr(31)                         'Alarm Text
        szTempMessage = szTempMessage & String.Empty & Chr(31)                      'Reserved field
        szTempMessage = szTempMessage & "0" & Chr(31)                               'Alarm State
        szTempMessage = szTempMessage & "0" & Chr(31)                               'This is the severity

        ' The address is read once here, so a later change to LogToIP does not affect this send.
        Dim objLogToIP As New cLogToIP(szTempMessage, LogToIP)
        objLogToIP.Start()
    End Sub

    Private Shared Function GetLogFileName(ByVal eLogFile As eLogType) As String
        Dim szFile As String = String.Empty

        ' eNone matches no case and yields an empty suffix, so its file is named only by the date
        ' plus ".Log", and its cleanup pattern becomes "*.Log".
        Select Case eLogFile
            Case eLogType.eValvoNia
                szFile = "ValvoNia"
        End Select

        Return szFile
    End Function

    Public Shared Sub Log(ByVal szAppPath As String, _
                          ByVal eLogFile As eLogType, _
                          ByVal szMessage As String)
        ' A Nothing message is ignored, but a Nothing szAppPath would throw on EndsWith.
        If szMessage Is Nothing Then Exit Sub

        If szAppPath.EndsWith("\") = False Then szAppPath = szAppPath & "\"
        Dim mfsWriteStream As System.IO.StreamWriter = Nothing
        Dim szLogMessage As String = String.Empty
        Dim szLogFileName As String = String.Empty
        Dim iThreadID As Integer
        ' One reading of the clock serves the file name and the stamp.
        Dim dtNow As Date = DateTime.Now

        iThreadID = System.Threading.Thread.CurrentThread.ManagedThreadId
        ' The date is zero-padded to a sortable name: month 3 and day 5 become "03" and "05",
        ' followed by the type suffix and ".Log".
        szLogFileName = CStr(dtNow.Year) & _
            dtNow.Month.ToString.PadLeft(2, "0"c) & _
            dtNow.Day.ToString.PadLeft(2, "0"c) & _
            GetLogFileName(eLogFile) & _
            ".Log"

        ' If no writer is returned, the message is dropped without any error.
        mfsWriteStream = cUtilities.OpenStreamWriter(szAppPath & "LogFiles\" & szLogFileName, True, False)

        If mfsWriteStream Is Nothing = False Then
            'When you buffer to a log file it is possible that some data can contain CR or LF
            'If this is not stripped we create more than one line
            'It is apparent with parts of XML data (especially when pulled from websites)
            szMessage = szMessage.Replace(vbLf, "")
            szMessage = szMessage.Replace(vbCr, "")
            ' Each line reads short date|HH:mm:ss|thread id|message; for example, thread 7 is
            ' written as 0000000007.
            szLogMessage = szLogMessage & dtNow.ToShortDateString & "|"
            szLogMessage = szLogMessage & _
                            dtNow.Hour.ToString.PadLeft(2, "0"c) & ":" & _
                            dtNow.Minute.ToString.PadLeft(2, "0"c) & ":" & _
                            dtNow.Second.ToString.PadLeft(2, "0"c) & "|"
            szLogMessage = szLogMessage & iThreadID.ToString.PadLeft(10, "0"c) & "|"
            szLogMessage = szLogMessage & szMessage
            Try
                mfsWriteStream.WriteLine(szLogMessage)
            Catch ex As Exception
                'Actually an error may have been thrown, but we don't have a way
                'to handle it on the log file!
            End Try
            ' The writer is closed after the attempt, even when WriteLine failed.
            cUtilities.CloseStreamWriter(mfsWriteStream)
        End If
    End Sub

End Class
