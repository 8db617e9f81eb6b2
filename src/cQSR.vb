' Wraps calls into the QsrPosi API so that each outcome comes back as a cResult object instead of
' a raw status code or an exception. Every wrapper makes one QsrPosi call. A nonzero return sets
' m_bError and gets a text from ErrorDesc, and any exception becomes return code -1 with the
' exception message. String arguments are converted to a null-terminated UTF-16 byte buffer before
' the call. InitNetwork records the IP and port in the class fields only when it succeeds, and the
' parameterless PingServer reads the TimeOut property. CreateXML writes or deletes a separate XML
' settings file that holds a server IP and a message timeout.
Imports System
Imports System.Xml
Imports System.Threading
Imports System.Net.Sockets
Imports System.Text
Imports System.IO

Public Class cQSR

#Region " Class Variables "
    ''' <summary>
    ''' Set only by InitNetwork after a successful initialize, or directly through IPAddress.
    ''' </summary>
    Private m_szIP As String
    Private m_szQSRServerIP As String = "0.0.0.0"
    ''' <summary>
    ''' Set by InitNetwork only when its call succeeds, so it reflects the last working port.
    ''' </summary>
    Private m_iPort As Integer
    ''' <summary>
    ''' Read by the parameterless PingServer. Values below 1 make that overload skip the ping
    ''' entirely.
    ''' </summary>
    Private m_iTimeOut As Integer
#End Region

#Region " Class Properties "
    Public Property IPAddress() As String
        Get
            ' Never hands back Nothing, so callers can test Length without a null check.
            Return If(m_szIP Is Nothing, String.Empty, m_szIP)
        End Get
        Set(ByVal value As String)
            m_szIP = value
        End Set
    End Property

    Public Property QSRServerIP() As String
        Get
            Return If(m_szQSRServerIP Is Nothing, String.Empty, m_szQSRServerIP)
        End Get
        Set(ByVal value As String)
            m_szQSRServerIP = value
        End Set
    End Property

    Public Property PortNo() As Integer
        Get
            Return m_iPort
        End Get
        Set(ByVal value As Integer)
            m_iPort = value
        End Set
    End Property

    Public Property TimeOut() As Integer
        Get
            Return m_iTimeOut
        End Get
        Set(ByVal value As Integer)
            m_iTimeOut = value
        End Set
    End Property
#End Region

#Region " Sock Functions "
    Public Function SetTableCheckPrintedEx(ByVal tableName As String, ByVal iCheckNo As Integer) As cResult
        Dim objRet As New cResult
        If (Not tableName Is Nothing AndAlso tableName.Length > 0) Then
            ' Unicode encoding yields two bytes per UTF-16 unit, and the appended vbNullChar adds
            ' a zero unit at the end. For example, "T1" becomes 6 bytes whose last two are zero.
            ' Only the first byte, bytes(0), is passed to the API.
            Dim bytes() As Byte = System.Text.Encoding.Unicode.GetBytes(tableName & vbNullChar)
            Try
                objRet.m_iRetCode = QsrPosi.SetTableCheckPrintedEx(bytes(0), iCheckNo)
                ' A zero return is left as the default cResult state, which reads as success.
                If (objRet.m_iRetCode <> 0) Then
                    objRet.m_bError = True
                    objRet.m_szError = ErrorDesc(objRet.m_iRetCode)
                End If
            Catch ex As Exception
                objRet.m_iRetCode = -1
                objRet.m_bError = True
                objRet.m_szError = ex.Message
            End Try
        End If
        ' An empty or Nothing table name skips the call and returns the default cResult, with
        ' m_bError False and code 0.
        Return objRet
    End Function

    Public Sub CreateXML(ByVal szQSRServerIP As String, ByVal iTimeoutSeconds As Integer)
        Dim xmlLines As String = String.Empty
        Dim dtCurDateTime As DateTime = DateTime.Now
        ' Builds the timestamp by hand in year-month-day T hour:minute:second form, padding each
        ' part to two digits. Month 3, day 7 and 9:05:03 give "03", "07" and "09:05:03". Hour is 0
        ' to 23, and the "-05:00" offset is a fixed literal whatever the local zone is.
        Dim szCurDateTime As String = dtCurDateTime.Year & "-" & dtCurDateTime.Month.ToString.PadLeft(2, "0"c) & "-" & dtCurDateTime.Day.ToString.PadLeft(2, "0"c) & "T" & dtCurDateTime.Hour.ToString.PadLeft(2, "0"c) & ":" & dtCurDateTime.Minute.ToString.PadLeft(2, "0"c) & ":" & dtCurDateTime.Second.ToString.PadLeft(2, "0"c) & "-05:00"

        ' The declaration says utf-16, which matches the Unicode encoding the writer is opened
        ' with below.
        xmlLines += "<?xml version=""1.0"" encoding=""utf-16"" standalone=""yes""?>" & ControlChars.NewLine
        xmlLines += "<QsrSock.xml>" & ControlChars.NewLine
        xmlLines += "    <Header>" & ControlChars.NewLine
        xmlLines += "        <FileVersion>12.0.4.0</FileVersion>" & ControlChars.NewLine
        xmlLines += "        <CreationDateTime>" & szCurDateTime & "</CreationDateTime>" & ControlChars.NewLine
        xmlLines += "        <ModifiedDateTime>" & szCurDateTime & "</ModifiedDateTime>" & ControlChars.NewLine
        xmlLines += "    </Header>" & ControlChars.NewLine
        xmlLines += "    <DetailData>" & ControlChars.NewLine
        xmlLines += "       <LogLevel>All</LogLevel>" & ControlChars.NewLine
        xmlLines += vbTab & vbTab & "<SendMessageDelay>0</SendMessageDelay>" & ControlChars.NewLine
        xmlLines += vbTab & vbTab & "<CaptureData>false</CaptureData>" & ControlChars.NewLine
        ' The timeout argument is inserted as its decimal text, so 30 gives
        ' MessageTimeoutSeconds="30".
        xmlLines += vbTab & vbTab & "<QsrSockWebServiceClient Enabled=""true"" MessageTimeoutSeconds=""" & iTimeoutSeconds & """>" & ControlChars.NewLine
        ' The server IP goes into the element text unescaped, so it must not contain XML markup
        ' characters.
        xmlLines += vbTab & vbTab & vbTab & "<Server Port=""0x8000"" Secure=""false"">" & szQSRServerIP & "</Server>" & ControlChars.NewLine
        xmlLines += vbTab & vbTab & "</QsrSockWebServiceClient>" & ControlChars.NewLine
        xmlLines += "    </DetailData>" & ControlChars.NewLine
        xmlLines += "</QsrSock.xml>" & ControlChars.NewLine

        Dim szFolder As String = String.Empty
        ' Prefers C:\ProgramData when that folder exists, and otherwise falls back to the older
        ' all-users application data path.
        If cUtilities.DirectoryExists("C:\ProgramData") Then
            szFolder = "C:\ProgramData"
        Else
            szFolder = "C:\Documents and Settings\All Users\Application Data"
        End If
        szFolder += "\QSR Automations"
        ' Creates each level of the path in turn, from the outer folder to the innermost Data
        ' folder.
        cUtilities.CreateFolder(szFolder)
        szFolder += "\ConnectSmart"
        cUtilities.CreateFolder(szFolder)
        szFolder += "\QsrSock"
        cUtilities.CreateFolder(szFolder)
        szFolder += "\Data"
        cUtilities.CreateFolder(szFolder)

        Dim szXML As String = szFolder & "\QsrSock.xml"
        If (szQSRServerIP = "0.0.0.0") Then
            szQSRServerIP = String.Empty
        End If
        ' With no server address, any existing settings file is deleted rather than written, so
        ' the file exists only while a server is configured.
        If szQSRServerIP.Length = 0 Then
            cUtilities.DeleteFile(szXML)
        Else
            ' Opened with the same Unicode encoding as the declared utf-16. If no writer comes
            ' back, nothing is written and no error is reported.
            Dim strOut As StreamWriter = cUtilities.OpenStreamWriter(szXML, False, False, System.Text.Encoding.Unicode)
            If Not strOut Is Nothing Then
                strOut.Write(xmlLines)
                cUtilities.CloseStreamWriter(strOut)
            End If
        End If
    End Sub

    ''' <summary>
    ''' Maps a QsrPosi status code to readable text. Any code not listed keeps the generic form, so
    ''' 42 gives "Error Code: 42".
    ''' </summary>
    Private Function ErrorDesc(ByVal iCode As Integer) As String
        Dim szDesc As String = "Error Code: " & iCode
        Select Case iCode
            ' The success code maps to an empty string. Callers only ask for a description when
            ' the return is nonzero.
            Case QsrPosi.QSRPOSI_STATUS_SUCCESS
                'no error
                szDesc = String.Empty
            Case QsrPosi.QSRPOSI_STATUS_NETWORKFAILURE
                'QSR errors
                szDesc = "QSR NETWORKFAILURE"
            Case QsrPosi.QSRPOSI_STATUS_INVALIDARGS
                'QSR errors
                szDesc = "QSR INVALIDARGS"
            Case QsrPosi.QSRPOSI_STATUS_TIMEOUT
                'QSR errors
                szDesc = "QSR TIMEOUT"
            Case QsrPosi.QSRPOSI_STATUS_UNINITIALIZED
                'QSR errors
                szDesc = "QSR UNINITIALIZED"
            Case QsrPosi.QSRPOSI_STATUS_NOTIMPLEMENTED
                'QSR errors
                szDesc = "QSR NOTIMPLEMENTED"
            Case QsrPosi.QSRPOSI_STATUS_EXCEPTION
                'QSR errors
                szDesc = "QSR EXCEPTION"
        End Select
        Return szDesc
    End Function

    Public Function PingServer() As cResult
        Dim objRet As New cResult
        ' A TimeOut of 0 or less reports success without contacting the server.
        If (TimeOut >= 1) Then
            Try
                ' Uses the TimeOut property, so it must be set before calling this overload.
                objRet.m_iRetCode = QsrPosi.PingServer(TimeOut)
                If (objRet.m_iRetCode <> 0) Then
                    objRet.m_bError = True
                    objRet.m_szError = ErrorDesc(objRet.m_iRetCode)
                End If
            Catch ex As Exception
                ' The value -1 marks a managed exception, such as a failed native call, as opposed
                ' to a status code returned by the API.
                objRet.m_iRetCode = -1
                objRet.m_bError = True
                objRet.m_szError = ex.Message
            End Try
        Else
            objRet.m_iRetCode = 0
            objRet.m_bError = False
            objRet.m_szError = String.Empty
        End If
        Return objRet
    End Function

    ''' <summary>
    ''' Same as the parameterless overload, but the timeout comes from the argument instead of the
    ''' TimeOut property.
    ''' </summary>
    Public Function PingServer(ByVal iTimeOut As Integer) As cResult
        Dim objRet As New cResult
        If (iTimeOut >= 1) Then
            Try
                objRet.m_iRetCode = QsrPosi.PingServer(iTimeOut)
                If (objRet.m_iRetCode <> 0) Then
                    objRet.m_bError = True
                    objRet.m_szError = ErrorDesc(objRet.m_iRetCode)
                End If
            Catch ex As Exception
                objRet.m_iRetCode = -1
                objRet.m_bError = True
                objRet.m_szError = ex.Message
            End Try
        Else
            ' A timeout below 1 is reported as success, with no ping made.
            objRet.m_iRetCode = 0
            objRet.m_bError = False
            objRet.m_szError = String.Empty
        End If
        Return objRet
    End Function

    Public Function TenderCheck(ByVal iCheckNo As Integer, ByVal dSubTotal As Double, ByVal dTaxTotal As Double, ByVal dTotal As Double, ByVal dTender As Double, ByVal dChange As Double) As cResult
        Dim objRet As New cResult
        Try
            ' The Double amounts are narrowed to Single, which keeps about seven significant
            ' digits. Very large or very precise values are rounded before they are sent.
            objRet.m_iRetCode = QsrPosi.TenderCheck(iCheckNo, CSng(dSubTotal), CSng(dTaxTotal), CSng(dTotal), CSng(dTender), CSng(dChange))
            If (objRet.m_iRetCode <> 0) Then
                objRet.m_bError = True
                objRet.m_szError = ErrorDesc(objRet.m_iRetCode)
            End If
        Catch ex As Exception
            objRet.m_iRetCode = -1
            objRet.m_bError = True
            objRet.m_szError = ex.Message
        End Try
        Return objRet
    End Function

    Public Function SetTableCheckPaidEx(ByVal tableName As String, ByVal iCheckNo As Integer) As cResult
        Dim objRet As New cResult
        If (Not tableName Is Nothing AndAlso tableName.Length > 0) Then
            Dim bytes() As Byte = System.Text.Encoding.Unicode.GetBytes(tableName & vbNullChar)
            Try
                ' The table name is sent as a null-terminated UTF-16 buffer, and only its first
                ' byte is passed.
                objRet.m_iRetCode = QsrPosi.SetTableCheckPaidEx(bytes(0), iCheckNo)
                If (objRet.m_iRetCode <> 0) Then
                    objRet.m_bError = True
                    objRet.m_szError = ErrorDesc(objRet.m_iRetCode)
                End If
            Catch ex As Exception
                objRet.m_iRetCode = -1
                objRet.m_bError = True
                objRet.m_szError = ex.Message
            End Try
        End If
        ' An empty or Nothing table name returns the default success result, and the table state
        ' is not changed.
        Return objRet
    End Function

    Public Function CancelCheck(ByVal iCheckNo As Integer) As cResult
        Dim objRet As New cResult
        Try
            objRet.m_iRetCode = QsrPosi.CancelCheck(iCheckNo)
            If (objRet.m_iRetCode <> 0) Then
                objRet.m_bError = True
                objRet.m_szError = ErrorDesc(objRet.m_iRetCode)
            End If
        Catch ex As Exception
            objRet.m_iRetCode = -1
            objRet.m_bError = True
            objRet.m_szError = ex.Message
        End Try
        Return objRet
    End Function

    Public Function SetTableOpenedEx(ByVal tableName As String, ByVal iCovers As Integer) As cResult
        Dim objRet As New cResult
        If (Not tableName Is Nothing AndAlso tableName.Length > 0) Then
            Dim bytes() As Byte = System.Text.Encoding.Unicode.GetBytes(tableName & vbNullChar)
            Try
                ' The covers count is passed as given, with no range check in this wrapper.
                objRet.m_iRetCode = QsrPosi.SetTableOpenedEx(bytes(0), iCovers)
                If (objRet.m_iRetCode <> 0) Then
                    objRet.m_bError = True
                    objRet.m_szError = ErrorDesc(objRet.m_iRetCode)
                End If
            Catch ex As Exception
                objRet.m_iRetCode = -1
                objRet.m_bError = True
                objRet.m_szError = ex.Message
            End Try
        End If
        ' An empty or Nothing table name returns success without opening anything.
        Return objRet
    End Function

    Public Function SetTableDirtiedEx(ByVal tableName As String) As cResult
        Dim objRet As New cResult
        If (Not tableName Is Nothing AndAlso tableName.Length > 0) Then
            Dim bytes() As Byte = System.Text.Encoding.Unicode.GetBytes(tableName & vbNullChar)
            Try
                objRet.m_iRetCode = QsrPosi.SetTableDirtiedEx(bytes(0))
                If (objRet.m_iRetCode <> 0) Then
                    objRet.m_bError = True
                    objRet.m_szError = ErrorDesc(objRet.m_iRetCode)
                End If
            Catch ex As Exception
                objRet.m_iRetCode = -1
                objRet.m_bError = True
                objRet.m_szError = ex.Message
            End Try
        End If
        ' An empty or Nothing table name returns success without making the call.
        Return objRet
    End Function

    ''' <summary>
    ''' The whole CheckEx value is passed as the caller built it. This wrapper does not read or
    ''' validate its fields.
    ''' </summary>
    Public Function NewCheckEx(ByVal objCheck As QsrPosi.CheckEx) As cResult
        Dim objRet As New cResult
        Try
            objRet.m_iRetCode = QsrPosi.NewCheckEx(objCheck)
            If (objRet.m_iRetCode <> 0) Then
                objRet.m_bError = True
                objRet.m_szError = ErrorDesc(objRet.m_iRetCode)
            End If
        Catch ex As Exception
            objRet.m_iRetCode = -1
            objRet.m_bError = True
            objRet.m_szError = ex.Message
        End Try
        Return objRet
    End Function

    Public Function SetCheckPagerId(ByVal iCheckNo As Integer, ByVal iPagerNo As Integer) As cResult
        Dim objRet As New cResult
        Try
            ' Both numbers go through unchecked, and any rejection shows up only as a nonzero
            ' return code.
            objRet.m_iRetCode = QsrPosi.SetCheckPagerId(iCheckNo, iPagerNo)
            If (objRet.m_iRetCode <> 0) Then
                objRet.m_bError = True
                objRet.m_szError = ErrorDesc(objRet.m_iRetCode)
            End If
        Catch ex As Exception
            objRet.m_iRetCode = -1
            objRet.m_bError = True
            objRet.m_szError = ex.Message
        End Try
        Return objRet
    End Function

    Public Function SetCheckCustomerName(ByVal iCheckNo As Integer, ByVal tableName As String) As cResult
        Dim objRet As New cResult
        ' The name is encoded like the table names, as UTF-16 with a zero terminator, before only
        ' bytes(0) is passed.
        If (Not tableName Is Nothing AndAlso tableName.Length > 0) Then
            Dim bytes() As Byte = System.Text.Encoding.Unicode.GetBytes(tableName & vbNullChar)
            Try
                objRet.m_iRetCode = QsrPosi.SetCheckCustomerName(iCheckNo, bytes(0))
                If (objRet.m_iRetCode <> 0) Then
                    objRet.m_bError = True
                    objRet.m_szError = ErrorDesc(objRet.m_iRetCode)
                End If
            Catch ex As Exception
                objRet.m_iRetCode = -1
                objRet.m_bError = True
                objRet.m_szError = ex.Message
            End Try
        End If
        ' An empty or Nothing name returns the default success result with no call made.
        Return objRet
    End Function

    Public Function SetCheckDestinationEx(ByVal iCheckNo As Integer, ByVal iDestID As Integer, ByVal szdestName As String) As cResult
        Dim objRet As New cResult
        ' The destination is sent only when its name is non-empty. Otherwise the destination ID is
        ' ignored and success is returned.
        If (Not szdestName Is Nothing AndAlso szdestName.Length > 0) Then
            Dim bytes() As Byte = System.Text.Encoding.Unicode.GetBytes(szdestName & vbNullChar)
            Try
                objRet.m_iRetCode = QsrPosi.SetCheckDestinationEx(iCheckNo, iDestID, bytes(0))
                If (objRet.m_iRetCode <> 0) Then
                    objRet.m_bError = True
                    objRet.m_szError = ErrorDesc(objRet.m_iRetCode)
                End If
            Catch ex As Exception
                objRet.m_iRetCode = -1
                objRet.m_bError = True
                objRet.m_szError = ex.Message
            End Try
        End If
        Return objRet
    End Function

    ''' <summary>
    ''' Encodes the name the same way as the other table-name wrappers.
    ''' </summary>
    Public Function SetCheckTableName(ByVal iCheckNo As Integer, ByVal tableName As String) As cResult
        Dim objRet As New cResult
        If (Not tableName Is Nothing AndAlso tableName.Length > 0) Then
            Dim bytes() As Byte = System.Text.Encoding.Unicode.GetBytes(tableName & vbNullChar)
            Try
                objRet.m_iRetCode = QsrPosi.SetCheckTableName(iCheckNo, bytes(0))
                If (objRet.m_iRetCode <> 0) Then
                    objRet.m_bError = True
                    objRet.m_szError = ErrorDesc(objRet.m_iRetCode)
                End If
            Catch ex As Exception
                objRet.m_iRetCode = -1
                objRet.m_bError = True
                objRet.m_szError = ex.Message
            End Try
        End If
        ' An empty or Nothing table name returns success without setting anything.
        Return objRet
    End Function

    ''' <summary>
    ''' Takes the whole CheckEx value, unlike TotalCourse and NewItemEx, which pass only its check
    ''' and course numbers.
    ''' </summary>
    Public Function NewCourseEx(ByVal objCheck As QsrPosi.CheckEx) As cResult
        Dim objRet As New cResult
        Try
            objRet.m_iRetCode = QsrPosi.NewCourseEx(objCheck)
            If (objRet.m_iRetCode <> 0) Then
                objRet.m_bError = True
                objRet.m_szError = ErrorDesc(objRet.m_iRetCode)
            End If
        Catch ex As Exception
            objRet.m_iRetCode = -1
            objRet.m_bError = True
            objRet.m_szError = ex.Message
        End Try
        Return objRet
    End Function

    Public Function TotalCourse(ByVal objCheck As QsrPosi.CheckEx, ByVal dSubTotal As Double, ByVal dTaxTotal As Double, ByVal dTotal As Double) As cResult
        Dim objRet As New cResult
        Try
            ' Only CheckNumber and CourseNumber are read from objCheck. The three totals are
            ' narrowed from Double to Single.
            objRet.m_iRetCode = QsrPosi.TotalCourse(objCheck.CheckNumber, objCheck.CourseNumber, CSng(dSubTotal), CSng(dTaxTotal), CSng(dTotal))
            If (objRet.m_iRetCode <> 0) Then
                objRet.m_bError = True
                objRet.m_szError = ErrorDesc(objRet.m_iRetCode)
            End If
        Catch ex As Exception
            objRet.m_iRetCode = -1
            objRet.m_bError = True
            objRet.m_szError = ex.Message
        End Try
        Return objRet
    End Function

    Public Function CancelItem(ByVal iCheckNumber As Integer, ByVal iCourseNumber As Integer, ByVal objItem As QsrPosi.ItemEx) As cResult
        Dim objRet As New cResult
        Try
            ' Only ItemNumber and Quantity are taken from the item, and the check and course
            ' numbers come from separate arguments.
            objRet.m_iRetCode = QsrPosi.CancelItem(iCheckNumber, iCourseNumber, objItem.ItemNumber, objItem.Quantity)
            If (objRet.m_iRetCode <> 0) Then
                objRet.m_bError = True
                objRet.m_szError = ErrorDesc(objRet.m_iRetCode)
            End If
        Catch ex As Exception
            objRet.m_iRetCode = -1
            objRet.m_bError = True
            objRet.m_szError = ex.Message
        End Try
        Return objRet
    End Function

    Public Function NewItemEx(ByVal objCheck As QsrPosi.CheckEx, ByVal objItem As QsrPosi.ItemEx) As cResult
        Dim objRet As New cResult
        Try
            ' The check and course numbers come from objCheck, and the full item value is passed
            ' on.
            objRet.m_iRetCode = QsrPosi.NewItemEx(objCheck.CheckNumber, objCheck.CourseNumber, objItem)
            If (objRet.m_iRetCode <> 0) Then
                objRet.m_bError = True
                objRet.m_szError = ErrorDesc(objRet.m_iRetCode)
            End If
        Catch ex As Exception
            objRet.m_iRetCode = -1
            objRet.m_bError = True
            objRet.m_szError = ex.Message
        End Try
        Return objRet
    End Function

    Public Function CloseNetwork() As cResult
        Dim objRet As New cResult
        Try
            ' Does not clear IPAddress or PortNo, so they still hold the last successful
            ' InitNetwork values afterwards.
            objRet.m_iRetCode = QsrPosi.CloseNetwork
            If (objRet.m_iRetCode <> 0) Then
                objRet.m_bError = True
                objRet.m_szError = ErrorDesc(objRet.m_iRetCode)
            End If
        Catch ex As Exception
            objRet.m_iRetCode = -1
            objRet.m_bError = True
            objRet.m_szError = ex.Message
        End Try
        Return objRet
    End Function

    Public Function InitNetwork(ByVal szIP As String, ByVal iPort As Int32) As cResult
        Dim objRet As New cResult
        Try
            ' CUShort runs inside the Try, so a port outside 0 to 65535, such as 70000 or -1,
            ' throws an OverflowException. That exception is reported as code -1.
            objRet.m_iRetCode = QsrPosi.InitializeNetwork(szIP, CUShort(iPort), QsrPosi.QSRPOSI_DEFAULT_KDS_PORT)
            If (objRet.m_iRetCode <> 0) Then
                objRet.m_bError = True
                objRet.m_szError = ErrorDesc(objRet.m_iRetCode)
            End If
        Catch ex As Exception
            objRet.m_iRetCode = -1
            objRet.m_bError = True
            objRet.m_szError = ex.Message
        End Try
        ' The IP and port are recorded only after a successful initialize, so a failed attempt
        ' leaves the previous values in place.
        If objRet.m_bError = False Then
            PortNo = iPort
            IPAddress = szIP
        End If
        Return objRet
    End Function
#End Region

#Region " cResult Class "
    ''' <summary>
    ''' Holds the outcome of one wrapper call. Its default state, with m_bError False, an empty
    ''' m_szError and code 0, is also what skipped calls return.
    ''' </summary>
    Public Class cResult
        Public m_bError As Boolean
        Public m_szError As String = String.Empty
        ''' <summary>
        ''' Holds the raw QsrPosi status on a completed call, or -1 when an exception was caught.
        ''' </summary>
        Public m_iRetCode As Integer
    End Class
#End Region

End Class
