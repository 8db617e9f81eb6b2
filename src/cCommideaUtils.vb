Imports System.IO
Imports System.Data
Imports SharedComponents


Public Class cCommideaUtils
    ''' <summary>
    ''' Holds the last rate computed by CalcBps, in bytes per second.
    ''' </summary>
    Private lngSpeedbps As Long
    Private intPercent As Integer

    ''' <summary>
    ''' Returns the IntegrationVersion value from an encrypted XML settings file, or 0 when the file
    ''' is absent, cannot be decrypted or parsed, or has no such column; an empty szFile starts a
    ''' search of four fixed install folders.
    ''' </summary>
    Public Function GetIntegrationVersion(ByVal szFile As String) As Double

        Dim fsCCF As FileStream = Nothing
        Dim Encryptor As New clsEncryption
        Dim dIntegrationVersion As Double = 0

        Dim dsData As New DataSet
        Dim msDestination As New MemoryStream

        ' The folders are tried in order, and the first one that holds the settings file wins,
        ' because each later probe runs only while szFile is still empty.
        If szFile.Length = 0 Then
            Dim szSearchFilename As String = "PROGRAM.Settings.ccf"

            Dim szFolder As String = String.Empty
            If szFile.Length = 0 Then
                szFolder = "C:\Program Files\VeriFone\Ocius Sentinel\"
                If cUtilities.FileExists(szFolder & szSearchFilename) = True Then
                    szFile = szFolder & szSearchFilename
                End If
            End If
            If szFile.Length = 0 Then
                szFolder = "C:\Program Files\Commidea\Ocius Sentinel\"
                If cUtilities.FileExists(szFolder & szSearchFilename) = True Then
                    szFile = szFolder & szSearchFilename
                End If
            End If

            If szFile.Length = 0 Then
                szFolder = "C:\Program Files\VeriFone\Ocius For PC\"
                If cUtilities.FileExists(szFolder & szSearchFilename) = True Then
                    szFile = szFolder & szSearchFilename
                End If
            End If
            If szFile.Length = 0 Then
                szFolder = "C:\Program Files\Commidea\Ocius For PC\"
                If cUtilities.FileExists(szFolder & szSearchFilename) = True Then
                    szFile = szFolder & szSearchFilename
                End If
            End If
        End If

        Try
            If cUtilities.FileExists(szFile) = True Then

                ' FileShare.ReadWrite lets the file open even while another process has it open
                ' for writing.
                fsCCF = New FileStream(szFile, FileMode.Open, FileAccess.Read, FileShare.ReadWrite)

                Encryptor.DecryptStream(fsCCF, msDestination)

                ' DecryptStream rewinds msDestination to position 0, which ReadXml needs so it
                ' reads the whole document.
                dsData.ReadXml(msDestination)

                Dim dtData As DataTable = dsData.Tables(0)

                If dtData Is Nothing = False Then
                    ' Each row overwrites the result, so with several rows the last one wins; if a
                    ' row throws, the value set by earlier rows is kept.
                    For Each dataRow As DataRow In dtData.Rows
                        If dataRow Is Nothing = False Then
                            dIntegrationVersion = dataRow("IntegrationVersion")
                        End If
                    Next
                End If
            End If
        Catch ex As Exception
        End Try

        ' The streams are closed outside the Try so they are released after both success and
        ' failure.
        cUtilities.CloseFileStream(fsCCF)
        cUtilities.CloseMemoryStream(msDestination)

        dsData.Dispose()
        dsData = Nothing

        Return dIntegrationVersion

    End Function
    ''' <summary>
    ''' Bytes moved divided by elapsed seconds: 1,000,000 bytes over 20,000,000 ticks (2 s) gives
    ''' 500,000, which is also stored in lngSpeedbps.
    ''' </summary>
    Private Function CalcBps(ByVal TimeElapsed As Long, ByVal StartSize As Long, ByVal EndSize As Long) As Long
        Dim lngBps As Long
        lngBps = CLng(((EndSize - StartSize) / (TimeElapsed / TimeSpan.TicksPerSecond)))
        lngSpeedbps = lngBps
        Return lngBps
    End Function

End Class
