''' <summary>
''' The till jobs through the program's own server, as frmMain joins it: cKVTCPServer.StartServer
''' with a cQSR, the QSRPOSi stand-in behind it and a TCP client in front.
''' </summary>
Public Class TcpSessionTests
    Implements IClassFixture(Of TcpSessionTests.TillServer)

    ''' <summary>
    ''' US separates fields and STX separates records in every packet.
    ''' </summary>
    Private Shared ReadOnly US As String = Chr(31)
    Private Shared ReadOnly STX As String = Chr(2)
    Private ReadOnly m_objServer As TillServer

    ''' <summary>
    ''' One server for the class, on its own port, with the status lines it raises.
    ''' </summary>
    Public Class TillServer
        Implements IDisposable

        Public ReadOnly m_objQSR As New cQSR
        Public ReadOnly m_arrMessages As New List(Of String)
        ''' <summary>
        ''' Status, OnConnect and OnDisconnect all feed the one message list below.
        ''' </summary>
        Private ReadOnly m_objTCPServer As New cKVTCPServer
        Public ReadOnly m_iPort As Integer

        ''' <summary>
        ''' Each fixture and test server uses its own port, apart from the program's 14000.
        ''' </summary>
        Public Sub New()
            Me.New(14101, New cQSR)
        End Sub

        Friend Sub New(ByVal iPort As Integer, ByVal objQSR As cQSR)
            m_iPort = iPort
            m_objQSR = objQSR
            AddHandler m_objTCPServer.Status, AddressOf OnStatus
            AddHandler m_objTCPServer.OnConnect, AddressOf OnStatus
            AddHandler m_objTCPServer.OnDisconnect, AddressOf OnStatus
            Assert.True(m_objTCPServer.StartServer(iPort, cUtilities.CurrentDirectory(), m_objQSR))
        End Sub

        Private Sub OnStatus(ByVal sender As Object, ByVal e As cKVTCPServer.TCPServerEventArgs)
            ' Locked because the server raises its events from its own threads.
            SyncLock m_arrMessages
                m_arrMessages.Add(e.Message)
            End SyncLock
        End Sub

        Public Function Messages() As String
            SyncLock m_arrMessages
                Return String.Join(vbLf, m_arrMessages)
            End SyncLock
        End Function

        ''' <summary>
        ''' Sends each packet on one connection and returns the replies, without their LF.
        ''' </summary>
        Public Function Send(ParamArray arrPackets() As String) As List(Of String)
            Dim arrReplies As New List(Of String)
            ' Cleared before each exchange so the assertions see only its messages.
            SyncLock m_arrMessages
                m_arrMessages.Clear()
            End SyncLock
            Using objClient As New TcpClient("127.0.0.1", m_iPort)
                objClient.ReceiveTimeout = 20000
                Dim objStream As NetworkStream = objClient.GetStream
                ' Encoding.Default is used for both sending and reading, so the text round-trips
                ' the same way.
                Dim objReader As New StreamReader(objStream, Encoding.Default)
                For Each szPacket As String In arrPackets
                    Dim arrBytes() As Byte = Encoding.Default.GetBytes(szPacket & vbLf)
                    objStream.Write(arrBytes, 0, arrBytes.Length)
                    ' DISCONNECT gets no reply of its own. When it comes last, one more ReadLine
                    ' waits for the server to close, and Nothing then marks the closed stream.
                    If szPacket <> "DISCONNECT" Then arrReplies.Add(objReader.ReadLine)
                Next
                If arrPackets(arrPackets.Length - 1) = "DISCONNECT" Then arrReplies.Add(objReader.ReadLine)
            End Using
            Return arrReplies
        End Function

        Public Sub Dispose() Implements IDisposable.Dispose
            ' Stops the shared server once all of the class's tests are done.
            m_objTCPServer.StopServer()
        End Sub
    End Class

    ''' <summary>
    ''' xUnit builds a new instance for each test and passes in the one shared TillServer.
    ''' </summary>
    Public Sub New(ByVal objServer As TillServer)
        m_objServer = objServer
        ' The kitchen display is one per process, and other tests close it: each test's first
        ' packet inits it again.
        m_objServer.m_objQSR.IPAddress = String.Empty
    End Sub

    Friend Shared Function Head(ByVal szSource As String, Optional ByVal szIP As String = "127.0.0.1", Optional ByVal szPort As String = "9100", Optional ByVal szServer As String = "") As String
        ' Fields in order: source, IP, "1", port, "5", server. The "5" is the timeout that the
        ' ping log line reports. Source "01" is a ticket, "02" is status and "03" is a ping.
        Return String.Join(US, {szSource, szIP, "1", szPort, "5", szServer})
    End Function

    Private Shared Function Record(ByVal szType As String, ByVal iCount As Integer, ParamArray arrPairs() As Object) As String
        ' Builds a record of szType with iCount fields, filled from position and value pairs.
        Return String.Join(US, TicketDecodingTests.Fields(szType, iCount, arrPairs))
    End Function

    <Fact>
    Public Sub PingAnswersWithTheQSRResult()
        ' "0" followed by US is the success reply.
        Assert.Equal({"0" & US}, m_objServer.Send(Head("03") & STX))
        Assert.Contains("Start QSR.PingServer TimeOut = 5", m_objServer.Messages)
        Assert.Contains("End QSR.PingServer Result: 0", m_objServer.Messages)
    End Sub

    <Fact>
    Public Sub ChangedHeaderReinitsTheNetworkAndSavesIPConfig()
        Dim szConfig As String = cUtilities.CurrentDirectory() & "IPConfig.txt"
        m_objServer.Send(Head("03") & STX)
        ' A changed port re-inits the network and rewrites IPConfig.txt as three lines.
        Assert.Equal({"0" & US}, m_objServer.Send(Head("03", "127.0.0.1", "9102") & STX))
        Assert.Contains("Init Network Return Code: 0 IP = 127.0.0.1 Port = 9102", m_objServer.Messages)
        Assert.Equal({"IP=127.0.0.1", "PORT=9102", "TIMEOUT=5"}, File.ReadAllLines(szConfig))
        Assert.Equal(9102, m_objServer.m_objQSR.PortNo)

        ' The same header again leaves the network as it is.
        m_objServer.Send(Head("03", "127.0.0.1", "9102") & STX)
        Assert.DoesNotContain("InitNetwork", m_objServer.Messages)

        ' A new QSR server address is written into QsrSock.xml; "0.0.0.0" deletes the file.
        Dim szXML As String = Path.Combine("C:", "Documents and Settings", "All Users", "Application Data", "QSR Automations", "ConnectSmart", "QsrSock", "Data", "QsrSock.xml")
        m_objServer.Send(Head("03", "127.0.0.1", "9102", "127.0.0.5") & STX)
        Assert.Contains("<Server Port=""0x8000"" Secure=""false"">127.0.0.5</Server>", File.ReadAllText(szXML, Encoding.Unicode))
        m_objServer.Send(Head("03", "127.0.0.1", "9102", "0.0.0.0") & STX)
        Assert.False(File.Exists(szXML))
    End Sub

    <Fact>
    Public Sub NewTicketSendsTheCheckItsItemsAndTheCorrectedLine()
        ' Field 64 is "1" here, so a new check is made, while at "0" a course is added to an
        ' existing check. The third item has field 10 set, so it is cancelled instead of sent,
        ' which gives two NewItemEx calls.
        Dim szTicket As String = Head("01") & STX &
            Record("H", 70, 3, "2", 10, "12", 11, "2", 63, "1001", 64, "1", 65, "1", 66, "10.50", 67, "2.10", 68, "12.60") & STX &
            Record("D", 42, 4, "1", 12, "2", 13, "Burger", 15, "2.5", 35, "1", 37, "1001", 38, "1") & STX &
            Record("D", 42, 4, "1", 12, "1", 13, "Fries", 35, "2", 37, "1001", 38, "1") & STX &
            Record("D", 42, 4, "1", 10, "1", 12, "1", 13, "Cola", 35, "3", 37, "1001", 38, "1")
        Assert.Equal({"0" & US}, m_objServer.Send(szTicket))
        Dim szLog As String = m_objServer.Messages
        Assert.Contains("CheckNumber: 1001", szLog)
        Assert.Contains("TableName: 12", szLog)
        Assert.Contains("End QSR.NewCheckEx Result: 0", szLog)
        Assert.Equal(2, szLog.Split(vbLf).Count(Function(s) s = "End QSR.NewItemEx Result: 0"))
        Assert.Contains("End QSR.TotalCourse Result: 0", szLog)
        Assert.Contains("End QSR.CancelItem Result: 0", szLog)
        Assert.DoesNotContain("NewCourseEx", szLog)
    End Sub

    <Fact>
    Public Sub FollowingCourseSendsOnlyItemLines()
        Dim szTicket As String = Head("01") & STX &
            Record("H", 70, 63, "1001", 64, "0", 65, "2") & STX &
            Record("D", 42, 4, "4", 13, "Mains") & STX &
            Record("D", 42, 4, "1", 12, "1", 13, "Steak", 35, "4")
        Assert.Equal({"0" & US}, m_objServer.Send(szTicket))
        Dim szLog As String = m_objServer.Messages
        Assert.Contains("End QSR.NewCourseEx Result: 0", szLog)
        Assert.DoesNotContain("NewCheckEx", szLog)
        Assert.Equal(1, szLog.Split(vbLf).Count(Function(s) s = "Start QSR.NewItemEx"))

        ' Only corrected lines: no course is sent, the item is cancelled.
        Assert.Equal({"0" & US}, m_objServer.Send(Head("01") & STX & Record("D", 42, 4, "1", 10, "1", 12, "1", 35, "4", 37, "1001", 38, "2")))
        Assert.DoesNotContain("NewCourseEx", m_objServer.Messages)
        Assert.Contains("End QSR.CancelItem Result: 0", m_objServer.Messages)

        ' An item that the display refuses is answered as an error, though the total after it succeeds.
        Assert.Equal({"1" & US & "QSR INVALIDARGS"}, m_objServer.Send(Head("01") & STX & Record("H", 70, 63, "1001", 64, "0", 65, "3") & STX &
            Record("D", 42, 4, "1", 12, "0", 13, "Soup", 35, "5") & STX & Record("D", 42, 4, "1", 12, "1", 13, "Bread", 35, "6")))
        Assert.Contains("End QSR.TotalCourse Result: 0", m_objServer.Messages)
    End Sub

    <Fact>
    Public Sub StatusEventsCallTheirQSRMethods()
        ' Nine status records, numbered 1 to 9, give the ten QSR calls checked below.
        Dim szStatus As String = Head("02") & STX &
            String.Join(STX, {
                "1" & US & "1001" & US & "Table 12",
                "2" & US & "1001" & US & "10.50" & US & "0" & US & "0" & US & "0" & US & "1.50",
                "3" & US & "1001" & US & "Table 12",
                "4" & US & "1001",
                "5" & US & "Table 12" & US & "4",
                "6" & US & "1001" & US & "33",
                "7" & US & "1001" & US & "Bob",
                "8" & US & "1001" & US & "2" & US & "Takeaway",
                "9" & US & "1001" & US & "Table 14"})
        Assert.Equal({"0" & US}, m_objServer.Send(szStatus))
        For Each szCall As String In {"SetTableCheckPrintedEx", "TenderCheck", "SetTableCheckPaidEx", "SetTableDirtiedEx", "CancelCheck",
                                      "SetTableOpenedEx", "SetCheckPagerId", "SetCheckCustomerName", "SetCheckDestinationEx", "SetCheckTableName"}
            Assert.Contains("End QSR." & szCall & " Result: 0", m_objServer.Messages)
        Next
    End Sub

    <Fact>
    Public Sub RestartOnAnotherPortListensOnlyThere()
        Dim objTCPServer As New cKVTCPServer
        Try
            Assert.True(objTCPServer.StartServer(14103, cUtilities.CurrentDirectory(), New cQSR))
            ' Starting the same object again moves it to the new port, so the old port refuses
            ' connections.
            Assert.True(objTCPServer.StartServer(14104, cUtilities.CurrentDirectory(), New cQSR))
            Using objClient As New TcpClient("127.0.0.1", 14104)
            End Using
            Assert.Throws(Of SocketException)(Function() New TcpClient("127.0.0.1", 14103))
        Finally
            objTCPServer.StopServer()
        End Try
    End Sub

    <Fact>
    Public Sub BadPacketsAreAnsweredWithAnError()
        ' A header with no STX is too short. An unknown source such as "09" gets the generic
        ' error.
        Assert.Equal({"1" & US & "Invalid Packet Length"}, m_objServer.Send(Head("01")))
        Assert.Equal({"1" & US & "Unknown Error"}, m_objServer.Send(Head("09") & STX))
    End Sub

    <Fact>
    Public Sub ConnectAndDisconnectAreReported()
        Assert.Equal({"0" & US, Nothing}, m_objServer.Send(Head("03") & STX, "DISCONNECT"))
        ' StartsWith shows that Connect is the first message after the list was cleared.
        Assert.StartsWith("Connect: 127.0.0.1", m_objServer.Messages)
        Assert.Contains("Disconnect: 127.0.0.1", m_objServer.Messages)
    End Sub

    <Fact>
    Public Sub QSRErrorsAreAnsweredWithTheirText()
        ' A separate server on 14102 with its own cQSR, so that closing its network leaves the
        ' shared fixture alone.
        Dim objQSR As New cQSR With {.QSRServerIP = ""}
        Dim objServer As New TillServer(14102, objQSR)
        Try
            objQSR.CloseNetwork()
            ' An empty IP and port 0 leave the closed QSR uninitialised, and its error text
            ' becomes the reply.
            Assert.Equal({"1" & US & "QSR UNINITIALIZED"}, objServer.Send(Head("03", "", "0") & STX))
            objQSR.QSRServerIP = "0.0.0.0"
            ' With this server address, the init itself fails, and the reply prefixes the error
            ' with "QSR Init Error:".
            Assert.Equal({"1" & US & "QSR Init Error: QSR INVALIDARGS"}, objServer.Send(Head("03", "", "0") & STX))
        Finally
            ' Disposed in Finally so the port is freed even when an assertion fails.
            objServer.Dispose()
        End Try
    End Sub

End Class
