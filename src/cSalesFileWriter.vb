Imports System.IO
Imports System.Text

''' <summary>
''' Writes one outbox file at a time: lines go to a temporary file with the "{d}" extension, and
''' CloseFile renames it to the real extension. An ASCII copy of the lines written since the last
''' open is kept for GetByteArray.
''' </summary>
Public Class cSalesFileWriter

    Public Enum eNumType

        eUnknown
        eSalesDataToSend
        ePosLinkRoot
        eLoyaltyDataToSend
        eHandHeldSalesToSend
        eFailedTrackComms
        eClerkMessages
        eFailedWebVoucherRedeem
        ePlayLinkBookingUpdate
        eTransactionDataToSend
        eNoneRoomsSales
        eJournalDataToSend
        ePlayLinkCheckInOut
        eReportFilesToSend
    End Enum

    Private m_szAppPath As String = String.Empty
    Private m_dtBusDate As Date
    Private m_iTerminalNo As Integer
    Private m_szTempFileExt As String = String.Empty
    Private m_szRealFileExt As String = String.Empty
    Private m_szFileName As String = String.Empty
    Private m_objStreamWriter As StreamWriter = Nothing
    Private m_iLinesWritten As Integer = 0
    Private m_szFileNameUsed As String = String.Empty
    Private m_szFileNameNoExt As String = String.Empty
    Private m_eType As eNumType = eNumType.eUnknown


    Private m_arrBytes As Byte()


    Private m_bIncludeCRLFInByteStream As Boolean

    Public Property IncludeCRLFInByteStream() As Boolean
        Set(ByVal Value As Boolean)
            m_bIncludeCRLFInByteStream = Value
        End Set
        Get
            Return m_bIncludeCRLFInByteStream
        End Get
    End Property

    ''' <summary>
    ''' Pass szRealExt without the dot, because names are built as name &amp; "." &amp; extension.
    ''' Call OpenFile before WriteLine.
    ''' </summary>
    Public Sub New(ByVal eType As eNumType, ByVal szAppPath As String, ByVal dtBusDate As Date, ByVal iTerminalNo As Integer, ByVal szRealExt As String)

        m_szAppPath = szAppPath
        m_dtBusDate = dtBusDate
        m_iTerminalNo = iTerminalNo
        m_szTempFileExt = "{d}"
        m_szRealFileExt = szRealExt
        m_iLinesWritten = 0
        m_eType = eType

        cUtilities.CheckForLastSlash(m_szAppPath)
    End Sub

    ''' <summary>
    ''' If 5 bytes are held and 3 are added, arrMain grows to 8 and the new bytes land at offsets 5
    ''' to 7. A Nothing arrToAdd changes nothing.
    ''' </summary>
    Private Sub AddToArray(ByVal arrToAdd() As Byte, ByRef arrMain() As Byte)

        Dim lngMainLength As Long

        If arrToAdd IsNot Nothing Then

            If arrMain IsNot Nothing Then
                lngMainLength = arrMain.Length
                ReDim Preserve arrMain(lngMainLength + arrToAdd.Length - 1)
            Else
                ReDim arrMain(arrToAdd.Length - 1)
            End If

            ' Copy new bytes onto the end of the array
            Array.Copy(arrToAdd, 0, arrMain, lngMainLength, arrToAdd.Length)

        End If
    End Sub

    ''' <summary>
    ''' Returns False and records nothing when the line is Nothing, no file is open or the write
    ''' fails.
    ''' </summary>
    Public Function WriteLine(ByVal szLine As String) As Boolean

        ' Write Line To File
        Dim bReturn As Boolean = False
        Dim arrToAdd() As Byte


        ' Check data is there
        ' And stream writer open
        If szLine IsNot Nothing AndAlso m_objStreamWriter IsNot Nothing Then

            ' Actually write the line
            Try
                m_objStreamWriter.WriteLine(szLine)
                m_iLinesWritten += 1

                bReturn = True

            Catch ex As Exception
                cLog.Log(m_szAppPath, cLog.eLogType.eValvoNia, "Failed To Write File: " & m_szFileNameNoExt & " " & ex.Message)
            End Try

            ' The count is checked after the write, so each journal file holds at most 501 lines
            ' before it is renamed and a new one is opened. Reopening also clears the byte copy.
            If m_szRealFileExt.ToLower = "jnl" Then
                If m_iLinesWritten > 500 Then
                    'close and reopen to release file lock
                    CloseFile()
                    OpenFile()
                End If
            End If

            '==========

            ' vbNewLine is CR LF. Without the flag, lines are joined with no separator.
            ' Encoding.ASCII turns non-ASCII characters into "?".
            If IncludeCRLFInByteStream Then
                arrToAdd = Encoding.ASCII.GetBytes(szLine & vbNewLine)
            Else
                arrToAdd = Encoding.ASCII.GetBytes(szLine)
            End If

            ' Only a line that reached the file goes into the byte copy.
            If bReturn Then Me.AddToArray(arrToAdd, m_arrBytes)

            '==========


        End If

        Return bReturn
    End Function

    ''' <summary>
    ''' Tries up to 10 names and sleeps 200 ms after each failure. A failing call therefore takes
    ''' about 2 seconds before it logs and returns False.
    ''' </summary>
    Public Function OpenFile() As Boolean

        Dim bReturn As Boolean
        Dim iTry As Integer
        Dim szDir As String = String.Empty

        ' Called to try and open a file

        m_arrBytes = Nothing


        m_szFileName = String.Empty
        m_szFileNameUsed = String.Empty
        m_iLinesWritten = 0

        ' eUnknown has no case, so like ePosLinkRoot it writes into the application path itself.
        Select Case m_eType
            Case eNumType.eSalesDataToSend
                szDir = "SalesDataToSend\"
            Case eNumType.eReportFilesToSend
                szDir = "ReportDataToSend\"
            Case eNumType.eJournalDataToSend
                szDir = "JournalDataToSend\"
            Case eNumType.eTransactionDataToSend
                szDir = "TransactionsToSend\"
            Case eNumType.eNoneRoomsSales
                szDir = "NoneRoomsSales\"
            Case eNumType.eClerkMessages
                szDir = "ClerkMessagesToSend\"
            Case eNumType.eFailedWebVoucherRedeem
                szDir = "FailedWebVouchers\"

            Case eNumType.eLoyaltyDataToSend
                szDir = "LoyaltyDataToSend\"

            Case eNumType.ePlayLinkBookingUpdate
                szDir = "PlayLinkUpdates\"
            Case eNumType.ePlayLinkCheckInOut
                szDir = "PlayLinkUpdates\"
            Case eNumType.eFailedTrackComms
                szDir = "FailedTrackComms\"

            Case eNumType.ePosLinkRoot
                szDir = String.Empty
                cUtilities.CheckForLastSlash(m_szAppPath)
            Case eNumType.eHandHeldSalesToSend
                szDir = "HandHeldSalesToSend\"

        End Select


        ' Generate Unique File Name
        iTry = 1
        Do

            m_szFileName = String.Empty
            m_szFileName &= Me.m_dtBusDate.Year.ToString
            m_szFileName &= Me.m_dtBusDate.Month.ToString.PadLeft(2, "0")
            m_szFileName &= Me.m_dtBusDate.Day.ToString.PadLeft(2, "0")
            ' The name is yyyyMMdd, then the terminal padded to 3 digits (7 gives "007"; numbers
            ' above 999 are not cut), then a GUID.
            m_szFileName &= Me.m_iTerminalNo.ToString.PadLeft(3, "0")
            m_szFileName = m_szFileName & "-" & System.Guid.NewGuid.ToString

            m_szFileNameNoExt = Me.m_szAppPath & szDir & m_szFileName

            ' Check if final file name exists
            If cUtilities.FileExists(m_szFileNameNoExt & "." & Me.m_szTempFileExt) = False AndAlso
                cUtilities.FileExists(m_szFileNameNoExt & "." & Me.m_szRealFileExt) = False Then
                ' OK, no file so far, so try and open a temp version, if this succeeds we are done!
                Me.m_objStreamWriter = cUtilities.OpenStreamWriter(m_szFileNameNoExt & "." & Me.m_szTempFileExt, False, False)
                If Me.m_objStreamWriter IsNot Nothing Then
                    ' Success!!
                    bReturn = True
                    Exit Do
                End If
            End If

            ' Failure, sleep for while and then try again for X times


            Threading.Thread.Sleep(200)

            iTry += 1

        Loop Until iTry > 10

        If bReturn = False Then
            cLog.Log(m_szAppPath, cLog.eLogType.eValvoNia, "Failed To Open File: " & m_szFileNameNoExt)
        End If

        Return bReturn

    End Function

    Public Function GetByteArray() As Byte()
        Return m_arrBytes
    End Function

    ''' <summary>
    ''' Gives the file name only, with no folder. Before OpenFile it is just "." and the extension.
    ''' </summary>
    Public ReadOnly Property RealFileName() As String
        Get
            Return Path.GetFileName(m_szFileNameNoExt) & "." & m_szRealFileExt
        End Get
    End Property

    ''' <summary>
    ''' Returns True when the rename succeeded, or when nothing was written and the empty temp file
    ''' was deleted; in that case FileNameUsed stays empty. Returns False when no file was open or
    ''' the rename failed; a failed rename keeps the temp file with its lines.
    ''' </summary>
    Public Function CloseFile() As Boolean
        Dim bReturn As Boolean = False
        ' Close the current file here
        ' rename to real name
        m_arrBytes = Nothing
        If Me.m_objStreamWriter IsNot Nothing Then
            cUtilities.CloseStreamWriter(m_objStreamWriter)

            If m_iLinesWritten > 0 Then
                If cUtilities.MoveFileEx(m_szFileNameNoExt & "." & m_szTempFileExt, m_szFileNameNoExt & "." & m_szRealFileExt) Then
                    m_szFileNameUsed = m_szFileNameNoExt & "." & m_szRealFileExt
                    bReturn = True
                End If
            Else
                'delete blank file here rather than keeping it
                cUtilities.DeleteFile(m_szFileNameNoExt & "." & m_szTempFileExt)
                bReturn = True
            End If
        End If

        m_iLinesWritten = 0

        If bReturn Then cUtilities.DeleteFile(m_szFileNameNoExt & "." & m_szTempFileExt)

        Return bReturn
    End Function

    ''' <summary>
    ''' Deletes the temp file without renaming it. FileNameUsed keeps its previous value.
    ''' </summary>
    Public Sub CancelFile()

        m_arrBytes = Nothing
        ' Cancel the current file
        ' Delete actual file
        If m_objStreamWriter IsNot Nothing Then
            cUtilities.CloseStreamWriter(m_objStreamWriter)
        End If
        m_iLinesWritten = 0
        cUtilities.DeleteFile(m_szFileNameNoExt & "." & m_szTempFileExt)

    End Sub

    Public ReadOnly Property FileNameUsed() As String
        Get
            Return m_szFileNameUsed
        End Get
    End Property
End Class
