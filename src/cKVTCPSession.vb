Imports QsrPosi
Imports System.Net.Sockets
Imports System.Text
Imports System.Threading

''' <summary>
''' Serves one connected TCP client on its own worker thread. Start launches DoWork, which reads
''' line-feed-terminated packets through GetClientPacket and makes sure the QSR link matches the
''' packet header through Init. It then sends the records to HandleNewTicket, HandleStatus or
''' HandlePing and writes a one-line reply with SendReply. The loop ends on a DISCONNECT packet, a
''' read timeout or error, a dropped connection or AbortSessions, and CloseConnection then runs.
''' Every Status and OnDisconnect handler runs synchronously on the worker thread.
''' </summary>
Public Class cKVTCPSession
#Region "Class Variables"
    ''' <summary>
    ''' Result of Init. DoWork reads only m_szError, and an empty string there means the QSR link is
    ''' ready.
    ''' </summary>
    Private Class cInitResult
        Public m_szError As String = ""
        Public m_bError As Boolean = False
    End Class

    ''' <summary>
    ''' Collects the bytes of one inbound packet across several socket reads and reports whether the
    ''' terminating byte has arrived, along with the connection and error state that DoWork uses to
    ''' decide whether to continue.
    ''' </summary>
    Private Class cGetClientPacketResult
        Public m_bError As Boolean
        Public m_szError As String
        Public m_bConnected As Boolean

        'Stores the raw data
        Private m_szData As String
        ''' <summary>
        ''' Holds every byte received so far for this packet, including the terminator and anything
        ''' read after it.
        ''' </summary>
        Public m_arrBytes As Byte()

        'Holds the data value when expected (CB, Void etc)
        Public m_dValue As Double
        Public m_bPromptForCashBack As Boolean
        Public m_bPromptForGratuity As Boolean
        Public m_dCashBackValue As Double
        Public m_bCustomerNotPresent As Boolean
        Private m_bPrintEnabled As Boolean = True

        ''' <summary>
        ''' Set by AddData once a byte of value 10 is seen. It is never cleared, so one instance
        ''' serves exactly one packet.
        ''' </summary>
        Private m_bPacketComplete As Boolean
        Private m_eTerminalType As eTerminalType
        Private m_szPortName As String
        Private m_eGetReportType As eGetReportType

        Public Enum eJobCode
            eNone = 0
            eSendTransaction = 1
            eGetReport = 2
            eCancelTrans = 3
            eDISCONNECT = 4
        End Enum

        Public Enum eTerminalType
            Ingenico_CA_005 = 1
            Ingenico_CA_005_RemoteSettle = 2
            Ingenico_TLV_16 = 0
            Spire_EFT_16_1 = 3
        End Enum

        Public Enum eGetReportType
            eBanking = 0
            eEod = 1
            eXbal = 2
            eZbal = 3
        End Enum

        ''' <summary>
        ''' Returns an empty string rather than Nothing before a complete packet has been decoded,
        ''' so callers can compare and Split without a null check.
        ''' </summary>
        Public Property DataString() As String
            Get
                If m_szData Is Nothing Then Return String.Empty Else Return m_szData
            End Get
            Set(ByVal Value As String)
                m_szData = Value
            End Set
        End Property
        Public Property PrintEnabled() As Boolean
            Get
                Return m_bPrintEnabled
            End Get
            Set(ByVal Value As Boolean)
                m_bPrintEnabled = Value
            End Set
        End Property

        Public Property PortName() As String
            Get
                If m_szPortName Is Nothing Then Return String.Empty Else Return m_szPortName
            End Get
            Set(ByVal Value As String)
                m_szPortName = Value
            End Set
        End Property

        Public Property GetReportType() As eGetReportType
            Get
                Return m_eGetReportType
            End Get
            Set(ByVal Value As eGetReportType)
                m_eGetReportType = Value
            End Set
        End Property

        ''' <summary>
        ''' Appends the new bytes, then rescans the whole buffer from index 0 for the first byte of
        ''' value 10. Only the bytes before that terminator are decoded, using the system default
        ''' ANSI code page. For example, after reads of "DISCON" and "NECT" + LF, the second call
        ''' finds the terminator at index 10 and DataString becomes "DISCONNECT".
        ''' </summary>
        Public Sub AddData(ByVal arrBytes() As Byte, ByVal lBytesToAdd As Integer)

            ' lBytesToAdd limits the copy to the bytes actually received, because the read buffer
            ' is larger than most reads.
            AddToArray(arrBytes, m_arrBytes, lBytesToAdd)

            'Look to see if we have an ETX
            If Not m_arrBytes Is Nothing AndAlso m_arrBytes.Length > 0 Then
                ' Stays -1 when no terminator is found, which leaves DataString and PacketComplete
                ' unchanged until a later read completes the packet.
                Dim lEtx As Integer = -1
                For n As Integer = 0 To m_arrBytes.Length - 1
                    If m_arrBytes(n) = 10 Then
                        m_bPacketComplete = True
                        lEtx = n 'Don't unpack the ETX 
                        Exit For
                    End If
                Next
                ' The decode length equals the terminator's index, so the line feed itself is
                ' never part of DataString.
                If lEtx <> -1 Then
                    m_szData = Encoding.Default.GetString(m_arrBytes, 0, lEtx)
                End If
            End If

        End Sub

        Public ReadOnly Property PacketComplete() As Boolean
            Get
                Return m_bPacketComplete
            End Get
        End Property

        ''' <summary>
        ''' Grows arrMain by lBytesToAdd and copies that many bytes from the start of arrToAdd onto
        ''' its end. For example, a 5-byte buffer plus 3 new bytes becomes 8 bytes, with the copy
        ''' landing at indices 5 to 7. arrMain is ByRef because ReDim replaces the array object.
        ''' </summary>
        Private Sub AddToArray(ByVal arrToAdd() As Byte, ByRef arrMain() As Byte, ByVal lBytesToAdd As Long)

            Dim lOldMainArrayLen As Long

            'Resize the source array
            If Not arrMain Is Nothing Then
                lOldMainArrayLen = arrMain.Length
                ' ReDim takes an upper bound, so the new length is the old length plus
                ' lBytesToAdd, and Preserve keeps the earlier bytes.
                ReDim Preserve arrMain(lOldMainArrayLen + lBytesToAdd - 1)
            Else
                ' On the first read lOldMainArrayLen stays 0, so the copy below starts at index 0.
                ReDim arrMain(lBytesToAdd - 1)
            End If

            'Add the values
            Array.Copy(arrToAdd, 0, arrMain, lOldMainArrayLen, lBytesToAdd)

        End Sub

    End Class

    ''' <summary>
    ''' Set through AbortSessions, normally from another thread. The polling loop in GetClientPacket
    ''' checks it every 10 ms, and DoWork checks it after each packet.
    ''' </summary>
    Private m_bEndSessions As Boolean
    Private m_objClient As cKVTCPClient = Nothing

    ''' <summary>
    ''' A GUID string created once per instance and exposed through Key.
    ''' </summary>
    Private m_szKey As String = ""

    Private m_objDoWorkThread As Threading.Thread
    Private m_lThreadID As Integer

    ''' <summary>
    ''' The QSR interface supplied to Start. Init reconfigures it, and each handler calls it.
    ''' </summary>
    Private m_objQSR As cQSR

    ''' <summary>
    ''' Prefix for IPConfig.txt. It is joined to the file name with no separator added, so it must
    ''' already end in a path separator.
    ''' </summary>
    Private m_szAppPath As String = String.Empty
#End Region

    Private Const FIELD_SEP As Char = Chr(4)

#Region "Events"
    ''' <summary>
    ''' Raised from the worker thread for progress and error logging. A slow handler delays packet
    ''' processing.
    ''' </summary>
    Public Event Status(ByVal sender As Object, ByVal e As cKVTCPServer.TCPServerEventArgs)
    Public Event OnDisconnect(ByVal sender As Object, ByVal e As cKVTCPServer.TCPServerEventArgs)
    Public Event OnPacketsRecieved(ByVal sender As Object, ByRef e As cKVTCPServer.TCPServerEventArgs)
    ''' <summary>
    ''' Shared, so Init runs one at a time across every session instance in the process, not just
    ''' within this one.
    ''' </summary>
    Private Shared m_objInitLock As New Object
#End Region

    ''' <summary>
    ''' Records the QSR object and application path before starting the thread, because DoWork uses
    ''' both straight away. Returns False only if Thread.Start throws, in which case no worker
    ''' exists.
    ''' </summary>
    Public Function Start(ByVal szAppPath As String, ByVal objQSR As cQSR) As Boolean

        m_objQSR = objQSR
        m_szAppPath = szAppPath
        ' Runs DoWork on a dedicated thread. That thread owns the socket reads and the replies
        ' until the session ends.
        m_objDoWorkThread = New System.Threading.Thread(AddressOf DoWork)
        m_objDoWorkThread.Name = "TCPSession Start"
        Try
            m_objDoWorkThread.Start()
        Catch ex As Exception
            m_objDoWorkThread = Nothing
        End Try

        ' The thread reference is cleared only in the catch block, so a non-Nothing reference
        ' means the thread started.
        If Not m_objDoWorkThread Is Nothing Then
            Start = True
        Else
            Start = False
        End If

    End Function

#Region "Only Init Once"
    Public ReadOnly Property ClientIP() As String
        Get
            Dim szIP As String = "0.0.0.0"
            If Not m_objClient Is Nothing Then
                Try
                    szIP = m_objClient.IPAddress
                Catch ex As Exception
                End Try
            End If
            Return szIP
        End Get
    End Property

    ''' <summary>
    ''' Rewrites IPConfig.txt under the application path with IP=, PORT= and TIMEOUT= lines. The old
    ''' file is deleted first, so a failed open leaves no file at all. Called only after a
    ''' successful InitNetwork.
    ''' </summary>
    Private Sub SaveConfig(ByVal szIP As String, ByVal iPort As Integer, ByVal iTimeOut As Integer)
        ' The file name is appended directly to m_szAppPath, so an application path without a
        ' trailing separator produces a sibling file name.
        Dim szConfigPath As String = m_szAppPath & "IPConfig.txt"
        'Save the config
        cUtilities.DeleteFile(szConfigPath)
        RaiseEvent Status(Me, New cKVTCPServer.TCPServerEventArgs(m_lThreadID, ClientIP, "In SaveConfig: " & szConfigPath, False))
        ' When this returns Nothing, only a Status message records the failure, and the caller is
        ' not told.
        Dim objSW As IO.StreamWriter = cUtilities.OpenStreamWriter(szConfigPath, False, False)
        If Not objSW Is Nothing Then
            objSW.WriteLine("IP=" & szIP)
            objSW.WriteLine("PORT=" & iPort)
            objSW.WriteLine("TIMEOUT=" & iTimeOut)
        Else
            RaiseEvent Status(Me, New cKVTCPServer.TCPServerEventArgs(m_lThreadID, ClientIP, "Failed To Save: " & szConfigPath, False))
        End If
        ' Called on both branches so the writer is closed whenever one was opened.
        cUtilities.CloseStreamWriter(objSW)

    End Sub

    ''' <summary>
    ''' Brings the QSR connection in line with the settings carried in a packet header, inside the
    ''' shared lock. The network is re-initialised only when the target IP, server IP or port differ
    ''' from the current values, or when bForce is set. The timeout is always applied. A failed
    ''' InitNetwork is reported through m_bError and m_szError, and IPConfig.txt is left untouched
    ''' in that case.
    ''' </summary>
    Private Function Init(ByVal szQSRIP As String, ByVal szQSRServerIP As String, ByVal iQSRPort As Integer, ByVal iTimeOut As Integer, ByVal bForce As Boolean) As cInitResult

        Dim objInitResult As New cInitResult

        ' Without this lock, two sessions with different headers could interleave CloseNetwork and
        ' InitNetwork on the QSR object.
        SyncLock m_objInitLock
            Dim bReset As Boolean = False
            '[== Update the QSR Settings if required ==]
            '--[Check that the IP and port settings are the same]--
            If m_objQSR.IPAddress <> szQSRIP Then bReset = True
            ' A new server IP is stored and written through CreateXML right away, even before the
            ' reset below decides whether to reconnect.
            If m_objQSR.QSRServerIP <> szQSRServerIP Then
                m_objQSR.QSRServerIP = szQSRServerIP
                m_objQSR.CreateXML(szQSRServerIP, 0)
                bReset = True
            End If
            If m_objQSR.PortNo <> iQSRPort Then bReset = True
            ' Forcing a reset lets a caller re-create the connection even when every setting
            ' already matches.
            If bForce = True Then bReset = True
            ' Applied on every call, so each packet header's timeout takes effect without a
            ' reconnect.
            m_objQSR.TimeOut = iTimeOut
            ' Only a changed setting or bForce reaches the close and re-initialise steps.
            ' Otherwise, repeated packets with the same header reuse the open link.
            If bReset Then
                'Close the existing connection
                Dim objRes As cQSR.cResult
                ' An empty current IP means there is no earlier connection to close, unless bForce
                ' asks for a close anyway.
                If m_objQSR.IPAddress.Length > 0 Then
                    RaiseEvent Status(Me, New cKVTCPServer.TCPServerEventArgs(m_lThreadID, ClientIP, "Start QSR.CloseNetwork", False))
                    objRes = m_objQSR.CloseNetwork
                    HandleQSRResut(objRes, "CloseNetwork")
                ElseIf bForce Then
                    RaiseEvent Status(Me, New cKVTCPServer.TCPServerEventArgs(m_lThreadID, ClientIP, "Start QSR.CloseNetwork", False))
                    objRes = m_objQSR.CloseNetwork
                    HandleQSRResut(objRes, "CloseNetwork")
                End If
                '--[Set up the connection]---
                RaiseEvent Status(Me, New cKVTCPServer.TCPServerEventArgs(m_lThreadID, ClientIP, "Start QSR.InitNetwork", False))
                ' Connects using the IP and port from the header. Its cResult decides both whether
                ' the config file is saved and whether Init reports an error.
                Dim objInitRes As cQSR.cResult = m_objQSR.InitNetwork(szQSRIP, iQSRPort)
                'Handle result
                HandleQSRResut(objInitRes, "InitNetwork")
                ' The settings are saved only after a successful connect, so IPConfig.txt reflects
                ' the last configuration that worked.
                If objInitRes.m_bError = False Then
                    SaveConfig(szQSRIP, iQSRPort, iTimeOut)
                Else
                    objInitResult.m_szError = "QSR Init Error: " & objInitRes.m_szError
                    objInitResult.m_bError = True
                End If

                RaiseEvent Status(Me, New cKVTCPServer.TCPServerEventArgs(m_lThreadID, ClientIP, "Init Network Return Code: " & objInitRes.m_iRetCode & " IP = " & szQSRIP & " Port = " & iQSRPort, False))

            End If
        End SyncLock

        Return objInitResult

    End Function
#End Region

    ''' <summary>
    ''' Worker loop for one client. It waits up to 60 seconds per packet and then answers each
    ''' command packet with exactly one reply line. Packets are Chr(2)-separated records whose first
    ''' record is a Chr(31)-separated header. For example, "03" &amp; Chr(31) &amp; host &amp;
    ''' Chr(31) &amp; "1" &amp; Chr(31) &amp; "9000" &amp; Chr(31) &amp; "5" &amp; Chr(2) passes the
    ''' two-record check, runs Init, then HandlePing, and replies "0" &amp; Chr(31) &amp; message.
    ''' </summary>
    Private Sub DoWork()

        '=[Do work runs on a thread]=
        Dim objPacket As cGetClientPacketResult
        Dim bEndSession As Boolean

        ' Captured before any Status event, so every message from this session carries the
        ' worker's thread ID.
        m_lThreadID = Thread.CurrentThread.ManagedThreadId
        RaiseEvent Status(Me, New cKVTCPServer.TCPServerEventArgs(m_lThreadID, ClientIP, "New Client Connected: " & ClientIP, False))

        bEndSession = False
        ' The loop ends on a DISCONNECT packet, on a read error or timeout, when the connection
        ' drops, or when AbortSessions is set. All of these lead to CloseConnection.
        Do While Not bEndSession

            ' Blocks for up to 60 seconds. A timeout comes back with m_bError set and no complete
            ' packet, which ends the session.
            objPacket = GetClientPacket(60)
            If objPacket.PacketComplete Then
                Dim objEventArgs As New cKVTCPServer.TCPServerEventArgs(m_lThreadID, ClientIP, objPacket.DataString, False)
                ' Compared against the whole decoded line, so DISCONNECT with any extra characters
                ' is treated as an ordinary command packet. A DISCONNECT packet gets no reply.
                If objPacket.DataString = "DISCONNECT" Then
                    'We are finished - just disconnect
                    bEndSession = True
                Else
                    '=[Service command loop]=
                    Dim szError As String = String.Empty
                    Dim szQSRIP As String = String.Empty
                    Dim szSource As String = String.Empty
                    Dim szVersion As String = String.Empty
                    Dim lQSRPort As Integer = 0
                    Dim arrPackets As New ArrayList
                    Dim szReplyErr As String = String.Empty
                    Dim lTimeOutSecs As Integer = 0
                    Dim szQsrServerIP As String = String.Empty

                    ' Chr(2) separates the records. A packet with no Chr(2) yields one part and is
                    ' rejected below as "Invalid Packet Length".
                    Dim arrMainParts() As String = objPacket.DataString.Split(Chr(2))
                    'The first record should be the header
                    If arrMainParts.Length >= 2 Then
                        'Parse the header
                        Dim arrParts() As String = arrMainParts(0).Split(Chr(31))

                        ' Header fields are read by position. Missing trailing fields keep their
                        ' defaults of empty or 0, and fields beyond the sixth are ignored.
                        For n As Integer = 0 To arrParts.Length - 1
                            Select Case n
                                Case 0 : szSource = cUtilities.StringToString(arrParts(n))
                                Case 1 : szQSRIP = cUtilities.StringToString(arrParts(n))
                                Case 2 : szVersion = cUtilities.StringToString(arrParts(n)) 'We ignore the version for now
                                Case 3 : lQSRPort = cUtilities.StringToInt(arrParts(n))
                                Case 4 : lTimeOutSecs = cUtilities.StringToInt(arrParts(n))
                                Case 5 : szQsrServerIP = cUtilities.StringToString(arrParts(n))
                            End Select
                        Next

                        'Init
                        szReplyErr = Init(szQSRIP, szQsrServerIP, lQSRPort, lTimeOutSecs, False).m_szError

                        ' A failed Init skips command handling entirely. Its message is sent as
                        ' the single reply further down, so the client never gets two replies.
                        If szReplyErr.Length = 0 Then

                            '--[Handle the records]--
                            RaiseEvent Status(Me, New cKVTCPServer.TCPServerEventArgs(m_lThreadID, ClientIP, "Handle Data Code: " & szSource, False))

                            ' Logs every non-empty record, including the header, before any of
                            ' them is processed.
                            For n As Integer = 0 To arrMainParts.Length - 1
                                If Not arrMainParts(n) Is Nothing AndAlso arrMainParts(n).Length > 0 Then
                                    RaiseEvent Status(Me, New cKVTCPServer.TCPServerEventArgs(m_lThreadID, ClientIP, "DATA: " & arrMainParts(n), False))
                                End If
                            Next

                            ' Index 0 is the header, so only the records after it are passed to
                            ' the handlers. Empty records, such as the one after a trailing
                            ' Chr(2), are dropped.
                            For n As Integer = 1 To arrMainParts.Length - 1
                                If Not arrMainParts(n) Is Nothing AndAlso arrMainParts(n).Length > 0 Then
                                    arrPackets.Add(arrMainParts(n))
                                End If
                            Next
                            Dim objRes As cQSR.cResult = Nothing
                            ' The source code in the first header field picks the handler. Any
                            ' other value leaves objRes as Nothing and produces the "Unknown
                            ' Error" reply.
                            Select Case szSource
                                Case "01" : objRes = HandleNewTicket(arrPackets)
                                Case "02" : objRes = HandleStatus(arrPackets)
                                Case "03" : objRes = HandlePing()
                            End Select
                            ' The reply's first field is "1" for failure and "0" for success,
                            ' followed by Chr(31) and the QSR message text. Replies are sent
                            ' without waiting for an acknowledgement.
                            If Not objRes Is Nothing Then
                                If objRes.m_bError Then
                                    SendReply("1" & Chr(31) & objRes.m_szError, False)
                                Else
                                    SendReply("0" & Chr(31) & objRes.m_szError, False)
                                End If
                            Else
                                ' Also reached when a handler had nothing to process. For example,
                                ' a ticket with no lines, or status records that carry only
                                ' unknown event numbers, make the handler return Nothing.
                                SendReply("1" & Chr(31) & "Unknown Error", False)
                            End If
                        End If
                    Else
                        ' Only a header with no following Chr(2) record gets here, and the error
                        ' is sent by the check just below.
                        szReplyErr = "Invalid Packet Length"
                    End If
                    ' szReplyErr is non-empty only for the Init failure and invalid-length cases.
                    ' Successful command packets were already answered above.
                    If szReplyErr.Length > 0 Then
                        SendReply("1" & Chr(31) & szReplyErr, False)
                    End If
                End If 'If Data = DISCONNECT
            Else
                ' An incomplete packet with no error means the wait was cut short by a disconnect
                ' or an abort, and the checks below handle those cases.
                If objPacket.m_bError Then
                    bEndSession = True
                End If
            End If

            ' Lets another thread end this session through AbortSessions even after a packet was
            ' processed normally.
            If m_bEndSessions Then bEndSession = True
            ' m_bConnected is False when GetClientPacket saw the connection drop before a packet
            ' was completed.
            If Not objPacket.m_bConnected Then bEndSession = True

            If bEndSession Then
                Exit Do
            End If

        Loop

        ' Runs once on every exit path of the loop, so OnDisconnect is always raised before the
        ' socket is released.
        CloseConnection()

    End Sub

    ''' <summary>
    ''' Pings the QSR server using the timeout that Init last stored in m_objQSR.TimeOut, and logs
    ''' the outcome through HandleQSRResut.
    ''' </summary>
    Private Function HandlePing() As cQSR.cResult

        Dim objRes As cQSR.cResult
        RaiseEvent Status(Me, New cKVTCPServer.TCPServerEventArgs(m_lThreadID, ClientIP, "Start QSR.PingServer TimeOut = " & m_objQSR.TimeOut, False))
        objRes = m_objQSR.PingServer
        'Handle result
        HandleQSRResut(objRes, "PingServer")
        '-------------------
        Return objRes

    End Function

    ''' <summary>
    ''' Same as the parameterless overload, but passes iTimeOut to PingServer. The status line still
    ''' shows m_objQSR.TimeOut.
    ''' </summary>
    Private Function HandlePing(ByVal iTimeOut As Integer) As cQSR.cResult

        Dim objRes As cQSR.cResult
        RaiseEvent Status(Me, New cKVTCPServer.TCPServerEventArgs(m_lThreadID, ClientIP, "Start QSR.PingServer TimeOut = " & m_objQSR.TimeOut, False))
        objRes = m_objQSR.PingServer(iTimeOut)
        'Handle result
        HandleQSRResut(objRes, "PingServer")
        '-------------------
        Return objRes

    End Function

    ''' <summary>
    ''' Turns a QSR call result into one Status line carrying the return code and any error text. A
    ''' Nothing result is logged as NO RESULT rather than dereferenced.
    ''' </summary>
    Private Sub HandleQSRResut(ByVal objRes As cQSR.cResult, ByVal szMethod As String)
        If Not objRes Is Nothing Then
            If objRes.m_bError Then
                RaiseEvent Status(Me, New cKVTCPServer.TCPServerEventArgs(m_lThreadID, ClientIP, "End QSR." & szMethod & " Error: " & objRes.m_szError & " Result: " & objRes.m_iRetCode, False))
            Else
                RaiseEvent Status(Me, New cKVTCPServer.TCPServerEventArgs(m_lThreadID, ClientIP, "End QSR." & szMethod & " Result: " & objRes.m_iRetCode, False))
            End If
        Else
            RaiseEvent Status(Me, New cKVTCPServer.TCPServerEventArgs(m_lThreadID, ClientIP, "End QSR." & szMethod & " NO RESULT", False))
        End If
    End Sub

    ''' <summary>
    ''' Applies status records in order, one QSR call per record, except event 3, which makes two
    ''' calls. Each record is Chr(31)-separated: the event number followed by up to six fields. For
    ''' example, "6" &amp; Chr(31) &amp; "42" &amp; Chr(31) &amp; "7" calls SetCheckPagerId(42, 7).
    ''' The return value is the last failed result if any call failed, otherwise the last result. It
    ''' is Nothing when no known event ran.
    ''' </summary>
    Private Function HandleStatus(ByVal arrPackets As ArrayList) As cQSR.cResult

        Dim objRes As cQSR.cResult = Nothing
        Dim objErr As cQSR.cResult = Nothing
        If Not arrPackets Is Nothing Then
            For Each szPacket As String In arrPackets
                ' Skips records equal to "02", the same value as this command's source code, so
                ' such a record is never parsed as an event.
                If Not szPacket Is Nothing AndAlso szPacket.Length > 0 AndAlso szPacket <> "02" Then
                    ' Fields are not validated. A missing field stays empty, and the StringToInt
                    ' and StringToSingle conversions then supply whatever value they return for an
                    ' empty string.
                    Dim arrParts() As String = szPacket.Split(Chr(31))
                    'EvtNo	Description	            Mandatory parms
                    '1	SetTableCheckPrinted	    CheckNo, TableName
                    '2	TenderCheck	                CheckNo, Amount, AmountLeft, EwalletAmount, AltPayAmount, Change
                    '3	SetTableCheckPaid	        CheckNo, TableName
                    '4	CancelCheck	                CheckNo
                    '5	SetTableOpened	            TableName, EcrNo
                    '6	SetCheckPagerId	            CheckNo, PagerId
                    '7	SetCheckCustomerName	    CheckNo, CustomerName
                    '8	SetCheckDestination	        CheckNo, DestinationId, DestinationName
                    '9	SetCheckTableName/Course	CheckNo, TableName
                    Dim lEvtNo As Integer = 0
                    ' Field meanings depend on the event number. The per-event table above gives
                    ' the order, for example CheckNo then TableName for event 1.
                    Dim szField1 As String = String.Empty
                    Dim szField2 As String = String.Empty
                    Dim szField3 As String = String.Empty
                    Dim szField4 As String = String.Empty
                    Dim szField5 As String = String.Empty
                    Dim szField6 As String = String.Empty
                    ' Only the first seven parts are read. Extra parts in a record are ignored.
                    For n As Integer = 0 To arrParts.Length - 1
                        Select Case n
                            Case 0 : lEvtNo = cUtilities.StringToInt(arrParts(n))
                            Case 1 : szField1 = arrParts(n)
                            Case 2 : szField2 = arrParts(n)
                            Case 3 : szField3 = arrParts(n)
                            Case 4 : szField4 = arrParts(n)
                            Case 5 : szField5 = arrParts(n)
                            Case 6 : szField6 = arrParts(n)
                        End Select
                    Next

                    ' An event number outside 1 to 9 makes no call. objRes keeps the result of the
                    ' previous record, or Nothing if this is the first record.
                    Select Case lEvtNo

                        Case 1 'SetTableCheckPrinted
                            Dim iCheckNo As Integer = cUtilities.StringToInt(szField1)
                            RaiseEvent Status(Me, New cKVTCPServer.TCPServerEventArgs(m_lThreadID, ClientIP, "Start QSR.SetTableCheckPrintedEx", False))
                            objRes = m_objQSR.SetTableCheckPrintedEx(szField2, iCheckNo)
                            HandleQSRResut(objRes, "SetTableCheckPrintedEx")

                        Case 2 'TenderCheck

                            Dim iCheckNo As Integer = cUtilities.StringToInt(szField1)
                            Dim dAmount As Double = cUtilities.StringToSingle(szField2)
                            Dim dAmountLeft As Double = cUtilities.StringToSingle(szField3)
                            Dim dEwalletAmount As Double = cUtilities.StringToSingle(szField4)
                            Dim dAltPayAmount As Double = cUtilities.StringToSingle(szField5)

                            Dim dChange As Double = cUtilities.StringToSingle(szField6)
                            RaiseEvent Status(Me, New cKVTCPServer.TCPServerEventArgs(m_lThreadID, ClientIP, "Start QSR.TenderCheck", False))
                            objRes = m_objQSR.TenderCheck(iCheckNo, dAmount, dAmountLeft, dEwalletAmount, dAltPayAmount, dChange)
                            HandleQSRResut(objRes, "TenderCheck")

                        Case 3 'SetTableCheckPaid
                            Dim iCheckNo As Integer = cUtilities.StringToInt(szField1)
                            RaiseEvent Status(Me, New cKVTCPServer.TCPServerEventArgs(m_lThreadID, ClientIP, "Start QSR.SetTableCheckPaidEx", False))
                            objRes = m_objQSR.SetTableCheckPaidEx(szField2, iCheckNo)
                            HandleQSRResut(objRes, "SetTableCheckPaidEx")
                            ' Keeps the SetTableCheckPaidEx failure, because the SetTableDirtiedEx
                            ' call below overwrites objRes. Otherwise a successful dirtied call
                            ' would hide a failed paid call.
                            If objRes.m_bError Then objErr = objRes
                            RaiseEvent Status(Me, New cKVTCPServer.TCPServerEventArgs(m_lThreadID, ClientIP, "Start QSR.SetTableDirtiedEx", False))
                            objRes = m_objQSR.SetTableDirtiedEx(szField2)
                            HandleQSRResut(objRes, "SetTableDirtiedEx")

                        Case 4 'CancelCheck
                            Dim iCheckNo As Integer = cUtilities.StringToInt(szField1)
                            RaiseEvent Status(Me, New cKVTCPServer.TCPServerEventArgs(m_lThreadID, ClientIP, "Start QSR.CancelCheck", False))
                            objRes = m_objQSR.CancelCheck(iCheckNo)
                            HandleQSRResut(objRes, "CancelCheck")

                        Case 5 'SetTableOpened
                            Dim iTerminal As Integer = cUtilities.StringToInt(szField2)
                            RaiseEvent Status(Me, New cKVTCPServer.TCPServerEventArgs(m_lThreadID, ClientIP, "Start QSR.SetTableOpenedEx", False))
                            objRes = m_objQSR.SetTableOpenedEx(szField1, iTerminal)
                            HandleQSRResut(objRes, "SetTableOpenedEx")

                        Case 6 'SetCheckPagerId
                            Dim iCheckNo As Integer = cUtilities.StringToInt(szField1)
                            Dim iPagerId As Integer = cUtilities.StringToInt(szField2)
                            RaiseEvent Status(Me, New cKVTCPServer.TCPServerEventArgs(m_lThreadID, ClientIP, "Start QSR.SetCheckPagerId", False))
                            objRes = m_objQSR.SetCheckPagerId(iCheckNo, iPagerId)
                            HandleQSRResut(objRes, "SetCheckPagerId")

                        Case 7 'SetCheckCustomerName
                            Dim iCheckNo As Integer = cUtilities.StringToInt(szField1)
                            RaiseEvent Status(Me, New cKVTCPServer.TCPServerEventArgs(m_lThreadID, ClientIP, "Start QSR.SetCheckCustomerName", False))
                            objRes = m_objQSR.SetCheckCustomerName(iCheckNo, szField2)
                            HandleQSRResut(objRes, "SetCheckCustomerName")

                        Case 8 'SetCheckDestination
                            Dim iCheckNo As Integer = cUtilities.StringToInt(szField1)
                            Dim iDestinationId As Integer = cUtilities.StringToInt(szField2)
                            RaiseEvent Status(Me, New cKVTCPServer.TCPServerEventArgs(m_lThreadID, ClientIP, "Start QSR.SetCheckDestinationEx", False))
                            objRes = m_objQSR.SetCheckDestinationEx(iCheckNo, iDestinationId, szField3)
                            HandleQSRResut(objRes, "SetCheckDestinationEx")

                        Case 9 'SetCheckTableName
                            Dim iCheckNo As Integer = cUtilities.StringToInt(szField1)
                            RaiseEvent Status(Me, New cKVTCPServer.TCPServerEventArgs(m_lThreadID, ClientIP, "Start QSR.SetCheckTableName", False))
                            objRes = m_objQSR.SetCheckTableName(iCheckNo, szField2)
                            HandleQSRResut(objRes, "SetCheckTableName")

                    End Select
                    ' Overwritten on each failure, so when several records fail, the error of the
                    ' last failing record is returned.
                    If Not objRes Is Nothing AndAlso objRes.m_bError Then objErr = objRes

                End If 'If Not szPacket is nothing
            Next
        End If

        ' A failed call is the answer even when a later call succeeds.
        If Not objErr Is Nothing Then objRes = objErr
        ' When no call failed, this is the result of the last event that ran.
        Return objRes

    End Function

    ''' <summary>
    ''' Builds a cKVTicket from "H" header and "D" detail records, then copies its header values
    ''' into a CheckEx. Uncorrected line items are sent after opening a new check or course.
    ''' Corrected line items are cancelled. The result is the last failed QSR call if any failed,
    ''' otherwise the last call made. It is Nothing when there are no packets, no lines or no
    ''' line-type details.
    ''' </summary>
    Private Function HandleNewTicket(ByVal arrPackets As ArrayList) As cQSR.cResult

        Dim objKVTicket As New cKVTicket
        Dim objRes As cQSR.cResult = Nothing

        '=[Add the lines]=
        If Not arrPackets Is Nothing Then

            For Each szPacket As String In arrPackets

                'A line packet
                '  RecordType      ASCII             1  "H" for header, "D" for detail
                Dim arrRecordParts() As String
                ' Records equal to "01", the source code, are skipped. Other record types are
                ' ignored by the Select below.
                If Not szPacket Is Nothing AndAlso szPacket.Length > 0 Then
                    If szPacket <> "01" Then
                        arrRecordParts = szPacket.Split(Chr(31))
                        If arrRecordParts.Length >= 1 Then
                            Dim szRecordType As String
                            szRecordType = arrRecordParts(0)
                            ' The record type is matched case-insensitively, and the whole split
                            ' record, type included, is passed on to cKVTicket.
                            Select Case szRecordType.ToUpper
                                Case "H" : objKVTicket.AddHeader(arrRecordParts)
                                Case "D" : objKVTicket.AddDetail(arrRecordParts)
                            End Select
                        End If
                    End If

                End If

            Next

            ' A ticket without lines makes no QSR call, and Nothing is returned.
            If objKVTicket.Lines.Count > 0 Then

                ' Every QSR call for this ticket, including TotalCourse, uses this one CheckEx.
                Dim objCheck As New QsrPosi.CheckEx
                objCheck.CheckNumber = objKVTicket.QSRCheckNo
                objCheck.Terminal = objKVTicket.EcrNo
                objCheck.DestinationId = objKVTicket.SeatingArea
                objCheck.ServerId = objKVTicket.ClerkID
                objCheck.TentNumber = objKVTicket.TrackNumber
                objCheck.Training = objKVTicket.Training
                objCheck.GuestCount = objKVTicket.Covers
                objCheck.CourseNumber = objKVTicket.CourseNumber
                objCheck.PagerId = objKVTicket.PagerID
                objCheck.TableName = objKVTicket.TableName
                objCheck.ServerName = objKVTicket.ClerkName
                objCheck.DestinationName = objKVTicket.SeatingAreaDescription
                objCheck.CustomerName = objKVTicket.TrackName
                objCheck.CourseName = objKVTicket.QSRCourseName

                Dim objItem As QsrPosi.ItemEx
                Dim objINeedSendQSR As New ArrayList
                Dim objINeedCancelQSR As New ArrayList
                Dim objErr As cQSR.cResult = Nothing

                RaiseEvent Status(Me, New cKVTCPServer.TCPServerEventArgs(m_lThreadID, ClientIP, "CheckNumber: " & objCheck.CheckNumber, False))
                RaiseEvent Status(Me, New cKVTCPServer.TCPServerEventArgs(m_lThreadID, ClientIP, "Terminal: " & objCheck.Terminal, False))
                RaiseEvent Status(Me, New cKVTCPServer.TCPServerEventArgs(m_lThreadID, ClientIP, "DestinationId: " & objCheck.DestinationId, False))
                RaiseEvent Status(Me, New cKVTCPServer.TCPServerEventArgs(m_lThreadID, ClientIP, "ServerId: " & objCheck.ServerId, False))
                RaiseEvent Status(Me, New cKVTCPServer.TCPServerEventArgs(m_lThreadID, ClientIP, "TentNumber: " & objCheck.TentNumber, False))
                RaiseEvent Status(Me, New cKVTCPServer.TCPServerEventArgs(m_lThreadID, ClientIP, "TableName: " & objCheck.TableName, False))
                RaiseEvent Status(Me, New cKVTCPServer.TCPServerEventArgs(m_lThreadID, ClientIP, "DestinationName: " & objCheck.DestinationName, False))
                RaiseEvent Status(Me, New cKVTCPServer.TCPServerEventArgs(m_lThreadID, ClientIP, "CustomerName: " & objCheck.CustomerName, False))
                RaiseEvent Status(Me, New cKVTCPServer.TCPServerEventArgs(m_lThreadID, ClientIP, "PagerId: " & objCheck.PagerId, False))
                RaiseEvent Status(Me, New cKVTCPServer.TCPServerEventArgs(m_lThreadID, ClientIP, "Covers: " & objCheck.GuestCount, False))

                ' Only eLine details are sent or cancelled. Corrected lines go to the cancel list
                ' and all other lines to the send list, so every line goes to exactly one list.
                For Each objDet As cKVTicket.cKVTicketDet In objKVTicket.Lines
                    If objDet.LineType = cKVTicket.cKVTicketDet.eNumKV2LineType.eLine Then
                        If objDet.Corrected Then
                            objINeedCancelQSR.Add(objDet)
                        Else
                            objINeedSendQSR.Add(objDet)
                        End If
                    End If
                Next

                ' The check or course is opened only when there is something to send, so a ticket
                ' that contains only corrections skips straight to the cancels.
                If objINeedSendQSR.Count > 0 Then
                    '=[Add the check]=
                    If objKVTicket.NewQSRCheck Then
                        RaiseEvent Status(Me, New cKVTCPServer.TCPServerEventArgs(m_lThreadID, ClientIP, "Start QSR.NewCheckEx", False))
                        ' NewQSRCheck decides between opening a fresh check here and adding a
                        ' course to an existing one below.
                        objRes = m_objQSR.NewCheckEx(objCheck)
                        HandleQSRResut(objRes, "NewCheckEx")
                    Else
                        RaiseEvent Status(Me, New cKVTCPServer.TCPServerEventArgs(m_lThreadID, ClientIP, "Start QSR.NewCourseEx", False))
                        objRes = m_objQSR.NewCourseEx(objCheck)
                        HandleQSRResut(objRes, "NewCourseEx")
                    End If
                    'Add the items if the header worked and we have new ( to add ) items
                    If objRes.m_bError = False Then

                        ' Items are added only after the check or course call succeeded. One
                        ' failed item does not stop the rest, and its result is kept in objErr.
                        For Each objDet As cKVTicket.cKVTicketDet In objINeedSendQSR
                            objItem = New QsrPosi.ItemEx
                            InitItem(objKVTicket, objDet, objItem)
                            RaiseEvent Status(Me, New cKVTCPServer.TCPServerEventArgs(m_lThreadID, ClientIP, "Start QSR.NewItemEx", False))
                            objRes = m_objQSR.NewItemEx(objCheck, objItem)
                            HandleQSRResut(objRes, "NewItemEx")
                            ' Needed because the TotalCourse call below overwrites objRes.
                            If objRes.m_bError Then objErr = objRes
                        Next

                        ' Totals the course even if some items failed, using the ticket's
                        ' subtotal, tax and total.
                        RaiseEvent Status(Me, New cKVTCPServer.TCPServerEventArgs(m_lThreadID, ClientIP, "Start QSR.TotalCourse", False))
                        objRes = m_objQSR.TotalCourse(objCheck, objKVTicket.SubTotal, objKVTicket.TaxTotal, objKVTicket.Total)
                        HandleQSRResut(objRes, "TotalCourse")

                    End If
                    ' Catches a failed NewCheckEx or NewCourseEx, or a failed TotalCourse,
                    ' whichever result objRes now holds.
                    If objRes.m_bError Then objErr = objRes
                End If

                ' Cancels run whether or not the send path succeeded. Each one uses the detail's
                ' own QSR check and course numbers, not those on objCheck.
                If objINeedCancelQSR.Count > 0 Then

                    For Each objDet As cKVTicket.cKVTicketDet In objINeedCancelQSR
                        objItem = New QsrPosi.ItemEx
                        InitItem(objKVTicket, objDet, objItem)
                        RaiseEvent Status(Me, New cKVTCPServer.TCPServerEventArgs(m_lThreadID, ClientIP, "Start QSR.CancelItem", False))
                        ' Each corrected line is rebuilt through InitItem, so the cancelled item
                        ' matches the fields it would have been sent with.
                        objRes = m_objQSR.CancelItem(objDet.QsrCheckNo, objDet.QsrCourseNo, objItem)
                        HandleQSRResut(objRes, "CancelItem")
                        If objRes.m_bError Then objErr = objRes
                    Next

                End If

                ' A failed call is the answer even when a later call succeeds.
                If Not objErr Is Nothing Then objRes = objErr

            End If

        End If

        ' With no failures this is the last QSR call made: TotalCourse, or the last CancelItem
        ' when there were cancels.
        Return objRes

    End Function

    ''' <summary>
    ''' Fills objItem from a ticket detail. When the detail has no QSR item type, the type is chosen
    ''' from SoldAsCondiment, otherwise the detail's own type is cast to the QSR enum. A priority
    ''' ticket sets PriorityValue to 1, and a non-zero cooking time fills only the first slot of a
    ''' new IdealCookTimes array.
    ''' </summary>
    Private Sub InitItem(ByVal objKVTicket As cKVTicket, ByVal objDet As cKVTicket.cKVTicketDet, ByRef objItem As QsrPosi.ItemEx)

        ' eNone means no type was given, so SoldAsCondiment picks between Condiment and FoodItem.
        If objDet.QsrItemType = cKVTicket.cKVTicketDet.eNumItemTypes.eNone Then
            If objDet.SoldAsCondiment Then
                objItem.Type = ItemTypes.Condiment
            Else
                objItem.Type = ItemTypes.FoodItem
            End If
        Else
            objItem.Type = CType(objDet.QsrItemType, QsrPosi.ItemTypes)
        End If

        objItem.ItemNumber = objDet.QsrItemNumber
        objItem.ParentItemNumber = objDet.QsrParentItemNumber
        objItem.ItemId = objDet.Offset
        objItem.Department = objDet.SalesGroup
        objItem.Category = objDet.PrintGroup
        objItem.Seat = objDet.SeatNo
        objItem.Quantity = objDet.Qty
        objItem.UnitPrice = objDet.ItemPrice
        objItem.Description = objDet.Description
        'Priority Value
        If objKVTicket.PriorityOrder Then objItem.PriorityValue = 1
        'Cooking time
        If objDet.CookingTime <> 0 Then
            ' The array holds MAX_COOK_TIMES entries. Slots after the first keep their default of
            ' 0.
            objItem.IdealCookTimes = New Integer(MAX_COOK_TIMES - 1) {}
            objItem.IdealCookTimes(0) = objDet.CookingTime
        End If

    End Sub

    ''' <summary>
    ''' Raises OnDisconnect while the client is still held, so ClientIP still reports the real
    ''' address. It then closes the client and sets the field to Nothing, which makes ClientIP and
    ''' IsConnected report the disconnected state.
    ''' </summary>
    Private Sub CloseConnection()

        ' Raised on the worker thread before the socket closes.
        RaiseEvent OnDisconnect(Me, New cKVTCPServer.TCPServerEventArgs(m_lThreadID, ClientIP, "Disconnect: " & ClientIP, False))

        ' The Nothing check lets this run safely more than once.
        If Not m_objClient Is Nothing Then
            m_objClient.Close()
            m_objClient = Nothing
        End If

    End Sub

    ''' <summary>
    ''' Sends one line-feed-terminated reply, matching the byte-10 terminator that GetClientPacket
    ''' expects on input. Success means Send returned the same count as the string length. For
    ''' example, "0" &amp; Chr(31) plus the LF is 3 characters, so Send must return 3. With
    ''' bWaitForACK set, the next packet must be exactly Chr(6) within 60 seconds.
    ''' </summary>
    Public Function SendReply(ByVal szData As String, ByVal bWaitForACK As Boolean) As Boolean

        ' The terminator is added here, so callers pass the reply text without it.
        szData = szData & Chr(10)

        '[===========================]
        If m_objClient.Send(szData) = szData.Length Then
            ' DoWork always passes False, so its replies do not wait for an acknowledgement.
            If bWaitForACK Then
                '[==================================================]
                If m_objClient.GetPacket(60).Data = Chr(6) Then
                    SendReply = True
                Else
                    SendReply = False
                End If
            Else
                SendReply = True
            End If
        Else
            ' A short or failed send is flagged as an error in the Status event. The session keeps
            ' running.
            RaiseEvent Status(Me, New cKVTCPServer.TCPServerEventArgs(m_lThreadID, ClientIP, "FAILED TO SEND " & szData.Length & " Bytes", True))
            SendReply = False
        End If

    End Function

    ''' <summary>
    ''' Returns 0 when no client is held instead of throwing.
    ''' </summary>
    Private ReadOnly Property BytesAvailable() As Integer
        Get
            Dim lBytes As Integer = 0
            If Not m_objClient Is Nothing Then
                lBytes = m_objClient.Available
            End If
            Return lBytes
        End Get
    End Property

    ''' <summary>
    ''' Treats any exception as disconnected. That includes m_objClient being Nothing after
    ''' CloseConnection.
    ''' </summary>
    Public ReadOnly Property IsConnected() As Boolean
        Get

            Dim bResult As Boolean = False

            Try
                bResult = m_objClient.Connected
            Catch ex As Exception
                bResult = False
            End Try

            ' A client that still claims to be connected is also probed through Available. A throw
            ' there marks the connection as lost.
            If bResult Then
                Try
                    Dim lAvail As Integer = m_objClient.Available
                Catch ex As Exception
                    bResult = False
                End Try
            End If

            Return bResult

        End Get
    End Property

    ''' <summary>
    ''' Reads socket data into one cGetClientPacketResult until a byte-10 terminator arrives. Each
    ''' wait polls Available every 10 ms until data arrives or iTimeOutSecs passes. A timeout sets
    ''' m_bError with "Timeout", and a failed Receive sets m_bError. A dropped connection or
    ''' AbortSessions returns with the packet still incomplete and m_bError clear.
    ''' </summary>
    Private Function GetClientPacket(ByVal iTimeOutSecs As Integer) As cGetClientPacketResult

        Const cBUFFER_SIZE_BYTES As Integer = 1024
        Dim objResult As New cGetClientPacketResult
        Dim lResult As Integer
        Dim objTimer As New cWaitTimer(0)
        Dim lTotalBytesRead As Long = 0
        ' VB array bounds are inclusive, so this buffer holds 1025 bytes. AddData copies only the
        ' count that Receive returns.
        Dim bytBuffer(cBUFFER_SIZE_BYTES) As Byte


        objResult.DataString = String.Empty
        objResult.m_szError = String.Empty
        '[== Get How many bytes are actually ready for us ==]
        Do
            ' Checked before every read, so a connection that drops between reads is reported with
            ' m_bConnected False and no error.
            objResult.m_bConnected = Me.IsConnected
            If Not objResult.m_bConnected Then
                '[== Lost Connection ==]
                RaiseEvent Status(Me, New cKVTCPServer.TCPServerEventArgs(m_lThreadID, ClientIP, "Client Disconnected In GetClientPacket (1)", True))
                Return objResult
            End If
            ' Set again on each pass of the outer loop, before the polling loop for the next
            ' chunk.
            objTimer.TimeOutSeconds = iTimeOutSecs
            'Wait for 10 seconds (to check to allow time to host the objects)
            m_objClient.ReceiveTimeOut = 10
            ' -1 makes the polling loop below run at least once.
            lResult = -1
            bytBuffer.Initialize()
            'Look to see if we have bytes available
            Do While lResult < 1 AndAlso Not objTimer.TimerNowDue
                lResult = m_objClient.Available
                If lResult >= 1 Then Exit Do

                '---------------
                objResult.m_bConnected = m_objClient.Connected
                If Not objResult.m_bConnected Then
                    '[== Lost Connection ==]
                    RaiseEvent Status(Me, New cKVTCPServer.TCPServerEventArgs(m_lThreadID, ClientIP, "Client Disconnected In GetClientPacket (2)", True))
                    Return objResult
                End If
                ' The 10 ms sleep keeps the polling from spinning the CPU while no data is
                ' waiting.
                System.Threading.Thread.Sleep(10)
                ' An abort returns with m_bError clear and no packet, so DoWork ends the session
                ' through its own m_bEndSessions check.
                If m_bEndSessions Then
                    'This means we need to end the session from a different thread
                    RaiseEvent Status(Me, New cKVTCPServer.TCPServerEventArgs(m_lThreadID, ClientIP, "Failed To Get Any Bytes - End Sessions", True))
                    Return objResult
                End If
            Loop

            ' Reached only when the timer expired before any byte became available.
            If lResult < 1 Then
                'We have a timeout
                RaiseEvent Status(Me, New cKVTCPServer.TCPServerEventArgs(m_lThreadID, ClientIP, "Failed To Get Bytes - TimeOut In GetClientPacket Total Bytes Read = " & lTotalBytesRead, True))
                objResult.m_bError = True
                objResult.m_szError = "Timeout"
                Return objResult
            End If

            'Read the bytes
            bytBuffer.Initialize()
            ' A Receive exception sets m_bError and leaves the loop, and DoWork then ends the
            ' session.
            Try
                lResult = m_objClient.Receive(bytBuffer)
            Catch ex As Exception
                lResult = -1
                objResult.m_bError = True
                Exit Do
            End Try

            ' A zero-byte read adds nothing, and the next pass's connection check decides whether
            ' to stop.
            If lResult <> -1 Then
                lTotalBytesRead = lTotalBytesRead + lResult
                objResult.AddData(bytBuffer, lResult)
                ' Stops at the first terminator. Bytes after it stay in m_arrBytes but are not
                ' decoded.
                If objResult.PacketComplete Then
                    Exit Do
                End If
            End If

        Loop

        ' Reached after a complete packet or a failed Receive.
        Return objResult

    End Function

    ''' <summary>
    ''' Setting this to True asks the worker to stop. GetClientPacket returns within about 10 ms
    ''' while it is waiting, and DoWork exits after it finishes handling the current packet.
    ''' </summary>
    Public Property AbortSessions() As Boolean
        Get
            Return m_bEndSessions
        End Get
        Set(ByVal value As Boolean)
            m_bEndSessions = value
        End Set
    End Property

    ''' <summary>
    ''' Fixed at construction, so it stays the same for the whole life of the session.
    ''' </summary>
    Public ReadOnly Property Key() As String
        Get

            Return m_szKey

        End Get
    End Property

    ''' <summary>
    ''' Wraps the accepted TcpClient and assigns a new GUID key. No thread runs until Start is
    ''' called.
    ''' </summary>
    Public Sub New(ByVal objClient As TcpClient)
        m_objClient = New cKVTCPClient(objClient)
        m_szKey = Guid.NewGuid.ToString
    End Sub

End Class
