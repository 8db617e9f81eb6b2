Imports System.Globalization
Imports System.IO
Imports System.Text

Namespace Global.SharedComponents

    ''' <summary>
    ''' Conversion and file helpers shared by the program's classes. None of them throws: bad input
    ''' gives 0, "", False or Nothing. Numbers are read with "." decimals, whatever the culture.
    ''' </summary>
    Public Class cUtilities

        ''' <summary>
        ''' Uses the invariant culture, so "1.5" gives 1.5 on any machine. NumberStyles.Float allows
        ''' surrounding spaces, a sign and an exponent but no thousands separator, so "1,500" gives
        ''' 0, as do Nothing and plain text.
        ''' </summary>
        Public Shared Function StringToDouble(ByVal szValue As String) As Double
            Dim dValue As Double = 0
            If szValue Is Nothing OrElse Not Double.TryParse(szValue, NumberStyles.Float, CultureInfo.InvariantCulture, dValue) Then dValue = 0
            Return dValue
        End Function

        Public Shared Function StringToSingle(ByVal szValue As String) As Single
            Try
                ' Goes through StringToDouble, so it follows the same rules and a bad string is
                ' already 0 before the cast.
                Return CSng(StringToDouble(szValue))
            Catch ex As Exception
                Return 0
            End Try
        End Function

        Public Shared Function StringToInt(ByVal szValue As String) As Integer
            Try
                ' CInt rounds halves to the even number, so "2.5" gives 2 and "3.5" gives 4. A
                ' value beyond Integer's range throws OverflowException here, and the Catch turns
                ' it into 0.
                Return CInt(StringToDouble(szValue))
            Catch ex As Exception
                Return 0
            End Try
        End Function

        Public Shared Function StringToLong(ByVal szValue As String) As Long
            Dim lValue As Long = 0
            ' Whole numbers are parsed directly first because a Double keeps only 53 bits of
            ' mantissa: "9007199254740993" would come back one lower after passing through
            ' StringToDouble.
            If szValue IsNot Nothing AndAlso Long.TryParse(szValue, NumberStyles.Integer, CultureInfo.InvariantCulture, lValue) Then Return lValue
            Try
                ' Reached for text with a decimal part or an exponent, so "12.7" gives 13.
                ' Anything beyond Long's range throws in CLng and gives 0.
                Return CLng(StringToDouble(szValue))
            Catch ex As Exception
                Return 0
            End Try
        End Function

        Public Shared Function StringToString(ByVal szValue As String) As String
            Return If(szValue Is Nothing, String.Empty, szValue)
        End Function

        Public Shared Function StringToBoolean(ByVal szValue As String) As Boolean
            If szValue Is Nothing Then Return False
            ' "True" in any case and with spaces around it counts. Otherwise any non-zero number
            ' does, so "-1" and "0.5" give True, while "yes" and "False" parse to 0 and give
            ' False.
            If String.Compare(szValue.Trim, "True", StringComparison.OrdinalIgnoreCase) = 0 Then Return True
            Return StringToDouble(szValue) <> 0
        End Function

        ''' <summary>
        ''' The path with "\" turned into this system's separator, where System.IO does not map it;
        ''' the same path on Windows.
        ''' </summary>
        Private Shared Function LocalPath(ByVal szPath As String) As String
            ' On Windows the separator already is "\", so the path comes back unchanged. Nothing
            ' stays Nothing through the ?. operator.
            Return szPath?.Replace("\"c, Path.DirectorySeparatorChar)
        End Function

        Public Shared Function FileExists(ByVal szFile As String) As Boolean
            Try
                Return File.Exists(LocalPath(szFile))
            Catch ex As Exception
                Return False
            End Try
        End Function

        Public Shared Function DirectoryExists(ByVal szFolder As String) As Boolean
            Try
                Return Directory.Exists(szFolder)
            Catch ex As Exception
                Return False
            End Try
        End Function

        Public Shared Function CreateFolder(ByVal szFolder As String) As Boolean
            Try
                Directory.CreateDirectory(LocalPath(szFolder))
                Return True
            Catch ex As Exception
                Return False
            End Try
        End Function

        Public Shared Function DeleteFile(ByVal szFile As String) As Boolean
            Try
                Dim szLocal As String = LocalPath(szFile)
                ' A missing file is not an error: True is returned with nothing deleted.
                If File.Exists(szLocal) Then File.Delete(szLocal)
                Return True
            Catch ex As Exception
                Return False
            End Try
        End Function

        Public Shared Function MoveFileEx(ByVal szFrom As String, ByVal szTo As String) As Boolean
            Try
                ' An existing target is deleted first because File.Move does not overwrite. If the
                ' move then fails, the target is already gone and False is returned.
                If File.Exists(szTo) Then File.Delete(szTo)
                File.Move(szFrom, szTo)
                Return True
            Catch ex As Exception
                Return False
            End Try
        End Function

        Public Shared Sub CheckForLastSlash(ByRef szPath As String)
            If szPath Is Nothing Then szPath = String.Empty
            ' Nothing becomes "\". A path already ending in "\" or in this system's separator is
            ' left alone, so a base directory ending in "/" gets nothing added.
            If Not szPath.EndsWith("\") AndAlso Not szPath.EndsWith(Path.DirectorySeparatorChar) Then szPath &= "\"
        End Sub

        ''' <summary>
        ''' Deletes the files in szFolder that match szPattern and were last written more than iDays
        ''' days ago.
        ''' </summary>
        Public Shared Sub DeleteFilesFromFolder(ByVal szFolder As String, ByVal szPattern As String, ByVal iDays As Integer)
            Try
                ' The cutoff is now minus iDays, so with 40 a file qualifies once it is a moment
                ' over 40 days old. DeleteFile handles its own failures, so only an error from
                ' listing or from reading a time ends the loop early, keeping the files not yet
                ' reached.
                Dim dtOldest As Date = Date.Now.AddDays(-iDays)
                For Each szFile As String In Directory.GetFiles(szFolder, szPattern)
                    If File.GetLastWriteTime(szFile) < dtOldest Then DeleteFile(szFile)
                Next
            Catch ex As Exception
            End Try
        End Sub

        Public Shared Function CurrentDirectory() As String
            ' BaseDirectory is the folder the program was loaded from, not the working directory,
            ' so it does not move when the working directory changes.
            Dim szPath As String = AppDomain.CurrentDomain.BaseDirectory
            CheckForLastSlash(szPath)
            Return szPath
        End Function

        Public Shared Function OpenFileStreamReader(ByVal szFile As String) As StreamReader
            Try
                ' FileShare.ReadWrite lets this reader open a file that a writer from
                ' OpenStreamWriter still holds.
                Return New StreamReader(New FileStream(szFile, FileMode.Open, FileAccess.Read, FileShare.ReadWrite))
            Catch ex As Exception
                Return Nothing
            End Try
        End Function

        ''' <summary>
        ''' Creates the file's folder where it is missing. Returns Nothing where the file cannot be
        ''' opened.
        ''' </summary>
        Public Shared Function OpenStreamWriter(ByVal szFile As String, ByVal bAppend As Boolean, ByVal bAutoFlush As Boolean, Optional ByVal objEncoding As Encoding = Nothing) As StreamWriter
            Try
                Dim iSlash As Integer = szFile.LastIndexOfAny({"\"c, "/"c})
                ' Everything before the last slash is taken as the folder. iSlash > 0 skips a bare
                ' name or a slash only at the start, and a failed CreateFolder shows up only as
                ' the FileStream below failing and Nothing being returned.
                If iSlash > 0 Then CreateFolder(szFile.Substring(0, iSlash))
                Dim objStream As New FileStream(szFile, If(bAppend, FileMode.Append, FileMode.Create), FileAccess.Write, FileShare.ReadWrite)
                ' With no encoding given, the text is UTF-8 without a byte order mark.
                Dim objWriter As New StreamWriter(objStream, If(objEncoding, New UTF8Encoding(False)))
                objWriter.AutoFlush = bAutoFlush
                Return objWriter
            Catch ex As Exception
                Return Nothing
            End Try
        End Function

        Private Shared Sub CloseObject(ByVal objItem As IDisposable)
            Try
                If objItem IsNot Nothing Then objItem.Dispose()
            Catch ex As Exception
            End Try
        End Sub

        Public Shared Sub CloseStreamReader(ByRef objReader As StreamReader)
            ' The ByRef variable is set to Nothing so the caller's reference is cleared. Closing
            ' it a second time is harmless because CloseObject skips Nothing.
            CloseObject(objReader)
            objReader = Nothing
        End Sub

        Public Shared Sub CloseStreamWriter(ByRef objWriter As StreamWriter)
            CloseObject(objWriter)
            objWriter = Nothing
        End Sub

        Public Shared Sub CloseFileStream(ByRef objStream As FileStream)
            CloseObject(objStream)
            objStream = Nothing
        End Sub

        Public Shared Sub CloseMemoryStream(ByRef objStream As MemoryStream)
            CloseObject(objStream)
            objStream = Nothing
        End Sub

    End Class

End Namespace
