''' <summary>
''' The public calls of the classes that the program carries beside its own jobs.
''' </summary>
Public Class BesideClassesTests

    Private Shared Function NewFolder() As String
        ' A fresh GUID in "N" form gives each test its own folder. The trailing "/" lets plain
        ' string joins build file paths inside it.
        Dim szFolder As String = Path.Combine(Path.GetTempPath(), "ValvoNia" & Guid.NewGuid.ToString("N")) & "/"
        Directory.CreateDirectory(szFolder)
        Return szFolder
    End Function

    Private Shared Function LogFile(ByVal szFolder As String) As String
        ' The log path the program is expected to use: a LogFiles folder, with the file named by
        ' today's date in yyyyMMdd form followed by a fixed name.
        Return Path.Combine(szFolder, "LogFiles", Date.Now.ToString("yyyyMMdd") & "ValvoNia.Log")
    End Function

    <Fact>
    Public Sub LogWritesOneLinePerMessageInTheDailyFile()
        Dim szFolder As String = NewFolder()
        ' The line break inside the message is removed, so one call still writes one line. The
        ' Nothing message writes no line at all, which is why only two lines are expected.
        cLog.Log(szFolder, cLog.eLogType.eValvoNia, "first" & vbCrLf & "part")
        cLog.Log(szFolder, cLog.eLogType.eValvoNia, "second")
        cLog.Log(szFolder, cLog.eLogType.eValvoNia, Nothing)
        Dim arrLines() As String = File.ReadAllLines(LogFile(szFolder))
        Assert.Equal(2, arrLines.Length)
        ' Each line ends with "|" and the message, so whatever comes before the message sits ahead
        ' of that separator.
        Assert.EndsWith("|firstpart", arrLines(0))
        Assert.EndsWith("|second", arrLines(1))
    End Sub

    <Fact>
    Public Sub ClearOldLogFilesDeletesOnlyLogsOlderThan40Days()
        Dim szFolder As String = NewFolder()
        cLog.Log(szFolder, cLog.eLogType.eValvoNia, "today")
        ' All three files are backdated to 41 days, and then the second is brought back to 39.
        ' Only the old file with the log name pattern is removed, while the file with another
        ' pattern and today's log stay.
        Dim szOld As String = Path.Combine(szFolder, "LogFiles", "20200101ValvoNia.Log")
        Dim szRecent As String = Path.Combine(szFolder, "LogFiles", "20200102ValvoNia.Log")
        Dim szOther As String = Path.Combine(szFolder, "LogFiles", "20200101Other.txt")
        For Each szFile As String In {szOld, szRecent, szOther}
            File.WriteAllText(szFile, "x")
            File.SetLastWriteTime(szFile, Date.Now.AddDays(-41))
        Next
        File.SetLastWriteTime(szRecent, Date.Now.AddDays(-39))
        cLog.ClearOldLogFiles(szFolder)
        Assert.False(File.Exists(szOld))
        Assert.True(File.Exists(szRecent))
        Assert.True(File.Exists(szOther))
        Assert.True(File.Exists(LogFile(szFolder)))
    End Sub

    <Fact>
    Public Sub LogToIPAddressSendsOneAlarmDatagramToPort6000()
        ' The listener is bound before the send so the datagram waits in its buffer. The 5000 ms
        ' timeout makes Receive throw instead of hanging when nothing arrives.
        Using objListener As New UdpClient(New Net.IPEndPoint(Net.IPAddress.Loopback, 6000))
            objListener.Client.ReceiveTimeout = 5000
            cLog.LogToIP = "127.0.0.1"
            Try
                cLog.LogToIPAddress("Kitchen" & Chr(31) & "down")
            Finally
                ' Emptied in Finally so that no later test sends datagrams, even when the send
                ' throws.
                cLog.LogToIP = String.Empty
            End Try
            Dim objFrom As Net.IPEndPoint = Nothing
            ' The datagram splits on Chr(31) into ten fields: the first is "7", the sixth holds
            ' the message with its own Chr(31) turned into a comma, and the last is empty.
            Dim arrFields() As String = Encoding.ASCII.GetString(objListener.Receive(objFrom)).Split(Chr(31))
            Assert.Equal(10, arrFields.Length)
            Assert.Equal("7", arrFields(0))
            Assert.Equal("Kitchen,down", arrFields(5))
            Assert.Equal("", arrFields(9))

            ' With LogToIP empty, nothing is sent. Available is checked at once, so any datagram
            ' would already be waiting on the loopback.
            cLog.LogToIPAddress("not sent")
            Assert.Equal(0, objListener.Available)
        End Using
    End Sub

    <Fact>
    Public Sub SalesFileIsWrittenUnderATempNameAndRenamedOnClose()
        Dim szFolder As String = NewFolder()
        ' IncludeCRLFInByteStream makes GetByteArray keep a CRLF after each line, as the check on
        ' "a" and "b" below shows.
        Dim objWriter As New cSalesFileWriter(cSalesFileWriter.eNumType.eSalesDataToSend, szFolder, New Date(2026, 3, 7), 7, "txt") With {.IncludeCRLFInByteStream = True}
        ' A write before OpenFile is refused with False.
        Assert.False(objWriter.WriteLine("before open"))
        Assert.True(objWriter.OpenFile())
        Dim arrTemp() As String = Directory.GetFiles(Path.Combine(szFolder, "SalesDataToSend"))
        Assert.Single(arrTemp)
        ' The temp name is the date in yyyyMMdd form, the number padded to three digits (7 becomes
        ' "007"), a dash, a 36-character GUID and the extension ".{d}".
        Assert.Matches("^20260307007-[0-9a-f-]{36}\.\{d\}$", Path.GetFileName(arrTemp(0)))
        Assert.True(objWriter.WriteLine("a"))
        Assert.True(objWriter.WriteLine("b"))
        Assert.Equal("a" & vbCrLf & "b" & vbCrLf, Encoding.ASCII.GetString(objWriter.GetByteArray))
        Assert.True(objWriter.CloseFile())
        ' Closing renames the temp file to the same base name with the extension given to the
        ' constructor, leaving it as the folder's only file.
        Assert.EndsWith(Path.GetFileNameWithoutExtension(arrTemp(0)) & ".txt", objWriter.FileNameUsed)
        Assert.Equal({Path.ChangeExtension(arrTemp(0), "txt")}, Directory.GetFiles(Path.Combine(szFolder, "SalesDataToSend")))
        Assert.Equal({"a", "b"}, File.ReadAllLines(objWriter.FileNameUsed))
        ' A second close with no file open returns False.
        Assert.False(objWriter.CloseFile())

        ' A rename that fails keeps the temp file and its lines.
        Assert.True(objWriter.OpenFile())
        Assert.True(objWriter.WriteLine("kept"))
        Dim szTemp As String = Directory.GetFiles(Path.Combine(szFolder, "SalesDataToSend"), "*.{d}").Single
        ' A directory with the target's name makes the rename fail, so CloseFile returns False and
        ' the temp file keeps the written line.
        Directory.CreateDirectory(Path.ChangeExtension(szTemp, "txt"))
        Assert.False(objWriter.CloseFile())
        Assert.Equal({"kept"}, File.ReadAllLines(szTemp))
    End Sub

    <Fact>
    Public Sub EmptyOrCancelledSalesFilesAreDeleted()
        Dim szFolder As String = NewFolder()
        Dim objWriter As New cSalesFileWriter(cSalesFileWriter.eNumType.eClerkMessages, szFolder, Date.Today, 1, "msg")
        Assert.True(objWriter.OpenFile())
        ' Closing a file with no lines returns True, but no file is kept and FileNameUsed stays
        ' empty.
        Assert.True(objWriter.CloseFile())
        Assert.Equal("", objWriter.FileNameUsed)
        Assert.True(objWriter.OpenFile())
        objWriter.WriteLine("dropped")
        ' CancelFile drops the file even after a line was written. The folder name here follows
        ' the enum value, just as SalesDataToSend does above.
        objWriter.CancelFile()
        Assert.Empty(Directory.GetFiles(Path.Combine(szFolder, "ClerkMessagesToSend")))
    End Sub

    <Fact>
    Public Sub JournalFileRollsOverAfter500Lines()
        Dim szFolder As String = NewFolder()
        Dim objWriter As New cSalesFileWriter(cSalesFileWriter.eNumType.eJournalDataToSend, szFolder, Date.Today, 2, "jnl")
        objWriter.OpenFile()
        For n As Integer = 1 To 502
            objWriter.WriteLine("line " & n)
        Next
        objWriter.CloseFile()
        Dim arrCounts = Directory.GetFiles(Path.Combine(szFolder, "JournalDataToSend"), "*.jnl").Select(Function(f) File.ReadAllLines(f).Length).OrderBy(Function(i) i)
        ' 502 lines end up in two files of 501 lines and 1 line. The counts are sorted, so the
        ' order of the file names does not matter.
        Assert.Equal({1, 501}, arrCounts)
    End Sub

    <Fact>
    Public Sub JSONDecoderReadsRecordsAndObjectPaths()
        Dim objJSON As New cJSONDecoderEx("{""shop"":""Main, North"",""order"":{""id"":12,""items"":[{""code"":""A1"",""qty"":2,""price"":1.5},{""code"":""B2"",""qty"":3,""price"":2.25}]}}")
        Assert.True(objJSON.Decode())
        ' Key lookup ignores case, and a key is found without a path wherever it sits in the
        ' current record.
        Assert.Equal("Main, North", objJSON.GetString("SHOP"))
        Assert.Equal(12, objJSON.GetLong("id"))
        Assert.Equal("A1", objJSON.GetString("code"))
        Assert.Equal(2, objJSON.GetInteger("qty"))
        Assert.Equal(1.5, objJSON.GetDouble("price"))
        ' Counts the objects holding the key: two items have "code", and an absent key gives 0.
        Assert.Equal(2, objJSON.MaxObjects("code"))
        Assert.Equal(0, objJSON.MaxObjects("missing"))
        Assert.False(objJSON.EOF)
        objJSON.MoveNext()
        Assert.Equal("B2", objJSON.GetString("code"))
        ' After MoveNext the record is the second item, and the top-level "shop" is no longer in
        ' reach without a path.
        Assert.Equal("", objJSON.GetString("shop"))
        objJSON.MoveNext()
        Assert.True(objJSON.EOF)
        ' In a path the array index counts from 1, so "items.2" is the second item. A path still
        ' works after EOF.
        Assert.Equal("B2", objJSON.GetString("code", "order.items.2"))
        Assert.Equal(3, objJSON.GetLong("qty", "order.items.2"))
        Assert.Equal(1.5, objJSON.GetDouble("price", "order.items.1"))
        Assert.Equal(12, objJSON.GetLong("id", "order"))
        ' A path to "order" reads only that object's own keys, so "code" inside its items is not
        ' found.
        Assert.Equal("", objJSON.GetString("code", "order"))

        ' An escaped quote inside a text, an array of plain values inside an object, a path three times.
        objJSON = New cJSONDecoderEx("{""note"":""say \""hi\"", then {go}"",""o"":{""tags"":[1,2],""x"":5},""a"":1,""a"":2,""a"":3}")
        Assert.True(objJSON.Decode())
        ' The escaped quotes come back with their backslashes, and the braces inside the text are
        ' not taken as structure.
        Assert.Equal("say \""hi\"", then {go}", objJSON.GetString("note"))
        Assert.Equal(5, objJSON.GetLong("x", "o"))
        ' The path ".3" picks the third of three top-level "a" keys.
        Assert.Equal(3, objJSON.GetLong("a", ".3"))
    End Sub

    <Fact>
    Public Sub CompareFileInfoSortsByLastWriteTime()
        Dim szFolder As String = NewFolder()
        Dim arrFiles As New ArrayList
        For n As Integer = 0 To 2
            Dim szFile As String = szFolder & "f" & n & ".txt"
            File.WriteAllText(szFile, "x")
            ' The offsets of 5, 1 and 3 minutes make f1 the oldest, then f2, then f0.
            File.SetLastWriteTime(szFile, New Date(2026, 1, 1).AddMinutes({5, 1, 3}(n)))
            arrFiles.Add(New FileInfo(szFile))
        Next
        arrFiles.Sort(New clsCompareFileInfo)
        Assert.Equal({"f1.txt", "f2.txt", "f0.txt"}, arrFiles.Cast(Of FileInfo).Select(Function(f) f.Name))
        ' eLatestFirst reverses the order, so the newest file comes first.
        arrFiles.Sort(New clsCompareFileInfo With {.SortOrder = clsCompareFileInfo.eSortOrder.eLatestFirst})
        Assert.Equal({"f0.txt", "f2.txt", "f1.txt"}, arrFiles.Cast(Of FileInfo).Select(Function(f) f.Name))
    End Sub

    <Fact>
    Public Sub SendMessageFindsTheWindowByTitle()
        Dim objSend As New cSendMessage
        ' With no window bearing the application's title, the send, the refresh and a one-second
        ' wait all report failure.
        Assert.False(objSend.SendMessage(cSendMessage.eApplication.ValvoNia, "REFRESHCONFIG").bCommOK)
        Assert.False(objSend.SendMessageToWindow(Nothing, "KV Connect", "REFRESHCONFIG").bCommOK)
        Assert.False(objSend.RefreshConfig(cSendMessage.eApplication.ValvoNia))
        Assert.False(objSend.WindowOpen(cSendMessage.eApplication.ValvoNia, 1))
        Assert.True(objSend.WindowOpen(cSendMessage.eApplication.ValvoNia, 0))
        ' Opens a separate window whose title is the one the lookup searches for.
        Dim objWindow As Process = Process.Start(New ProcessStartInfo("xmessage", "-title ""KV Connect"" open") With {.UseShellExecute = False})
        Try
            ' The window appears some time after the process starts, so the check is polled for up
            ' to 10 seconds.
            Assert.True(StartTests.WaitFor(Function() objSend.WindowOpen(cSendMessage.eApplication.ValvoNia), 10))
            Dim objResult As cSendMessage.SENDMESSAGE_RESULT = objSend.SendMessage(cSendMessage.eApplication.ValvoNia, "REFRESHCONFIG")
            Assert.True(objResult.bCommOK)
            Assert.Equal(0, objResult.iResult)
            Assert.True(objSend.SendMessageToWindow(Nothing, "KV Connect", "REFRESHCONFIG").bCommOK)
            Assert.True(objSend.RefreshConfig(cSendMessage.eApplication.ValvoNia))
            Assert.True(objSend.WindowOpen(cSendMessage.eApplication.ValvoNia, 5))
        Finally
            ' Killed in Finally and waited for, so the window never outlives the test, even when
            ' an assertion fails.
            objWindow.Kill()
            objWindow.WaitForExit()
        End Try

        ' An application with no title here is found neither by an untitled window nor by any process.
        Using objUntitled As New Form
            objUntitled.Show()
            Assert.False(objSend.WindowOpen(cSendMessage.eApplication.EposConfig))
            Assert.False(objSend.WindowOpen(cSendMessage.eApplication.EposConfig, 1))
            Assert.False(objSend.RefreshConfig(cSendMessage.eApplication.EposConfig))
        End Using
    End Sub

    <Fact>
    Public Sub HiddenKeyClassesFailAtNewClsEncryption()
        ' ThrowsAny also accepts types derived from FormatException. Both constructions are
        ' expected to fail that way.
        Assert.ThrowsAny(Of FormatException)(Function() New clsEncryption)
        Assert.ThrowsAny(Of FormatException)(Function() New cCommideaUtils().GetIntegrationVersion(""))
    End Sub

End Class
