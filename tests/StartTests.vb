''' <summary>
''' The start as a user makes it: ValvoNia.exe under Mono beside its stand-ins, on the test display.
''' </summary>
Public Class StartTests

    ''' <summary>
    ''' The test folder is also the program's folder, so both share IPConfig.txt and the daily log.
    ''' </summary>
    Private Shared ReadOnly m_szDir As String = cUtilities.CurrentDirectory()

    Private Shared Function LogText() As String
        Dim szFile As String = Path.Combine(m_szDir, "LogFiles", Date.Now.ToString("yyyyMMdd") & "ValvoNia.Log")
        Return If(File.Exists(szFile), File.ReadAllText(szFile), String.Empty)
    End Function

    Private Shared Function StartProgram() As Process
        ' The working directory is the folder of the cQSR assembly, so the program finds its files
        ' there.
        Dim objInfo As New ProcessStartInfo("mono", "ValvoNia.exe") With {.WorkingDirectory = Path.GetDirectoryName(GetType(cQSR).Assembly.Location), .UseShellExecute = False, .RedirectStandardOutput = True}
        ' Makes the runtime ignore case and accept "\" in file paths.
        objInfo.EnvironmentVariables("MONO_IOMAP") = "all"
        Return Process.Start(objInfo)
    End Function

    Friend Shared Function WaitFor(ByVal fnDone As Func(Of Boolean), ByVal iSeconds As Integer) As Boolean
        Dim dtEnd As Date = Date.Now.AddSeconds(iSeconds)
        ' Polls every 100 ms. The result is a final check, so it is True only if the condition
        ' holds when the wait ends.
        Do Until fnDone() OrElse Date.Now > dtEnd
            Threading.Thread.Sleep(100)
        Loop
        Return fnDone()
    End Function

    <Fact>
    Public Sub StartListensOnPort14000AndInitsFromIPConfig()
        ' Waits until no earlier instance's window remains, so port 14000 is free and the log is
        ' not shared with another run.
        Assert.True(WaitFor(Function() Not New cSendMessage().WindowOpen(cSendMessage.eApplication.ValvoNia), 10))
        File.WriteAllLines(m_szDir & "IPConfig.txt", {"IP=127.0.0.1", "PORT=9100", "TIMEOUT=5"})
        ' Only the text written after this length is searched, so earlier runs' entries cannot
        ' satisfy the checks.
        Dim iLogLength As Integer = LogText.Length
        Dim objProgram As Process = StartProgram()
        Try
            Assert.True(WaitFor(Function() LogText.Substring(iLogLength).Contains("Ping Return Code: 0 ThisIP = 127.0.0.1 Port = 9100"), 30))
            Dim szLog As String = LogText.Substring(iLogLength)
            Assert.Contains("Server Started On Port: 14000", szLog)
            Assert.Contains("Init Network Return Code: 0 ThisIP = 127.0.0.1 Port = 9100 TimeOut = 5", szLog)
            Using objClient As New TcpClient("127.0.0.1", 14000)
                Assert.True(objClient.Connected)
            End Using
        Finally
            objProgram.Kill()
            objProgram.WaitForExit()
        End Try
    End Sub

    <Fact>
    Public Sub SecondStartEndsWhileTheFirstRuns()
        Assert.True(WaitFor(Function() Not New cSendMessage().WindowOpen(cSendMessage.eApplication.ValvoNia), 10))
        Dim iLogLength As Integer = LogText.Length
        Dim objFirst As Process = StartProgram()
        Try
            ' Waits for both the server and the window, since the second start must find the
            ' window to end.
            Assert.True(WaitFor(Function() LogText.Substring(iLogLength).Contains("Server Started On Port: 14000") AndAlso New cSendMessage().WindowOpen(cSendMessage.eApplication.ValvoNia), 30))
            Dim objSecond As Process = StartProgram()
            ' The second start must exit within 20 seconds with code 0. If it hangs, it is killed
            ' so no stray process stays behind.
            Dim bEnded As Boolean = objSecond.WaitForExit(20000)
            If Not bEnded Then objSecond.Kill()
            Assert.True(bEnded)
            Assert.Equal(0, objSecond.ExitCode)
            Assert.False(objFirst.HasExited)
            Using objClient As New TcpClient("127.0.0.1", 14000)
                ' A ping packet on the first instance's port is still answered with "0" and US.
                Dim arrBytes() As Byte = Encoding.ASCII.GetBytes(TcpSessionTests.Head("03") & Chr(2) & vbLf)
                objClient.GetStream.Write(arrBytes, 0, arrBytes.Length)
                Assert.Equal("0" & Chr(31), New StreamReader(objClient.GetStream).ReadLine)
            End Using
        Finally
            objFirst.Kill()
            objFirst.WaitForExit()
        End Try
    End Sub

    <Fact>
    Public Sub UnhandledExceptionsAreLogged()
        ' With KillAppOnException False, the test process survives. OnThreadException raises the
        ' ThreadException event on this thread, so the log is written before the check.
        UnhandledExceptionManager.KillAppOnException = False
        UnhandledExceptionManager.AddHandler(False)
        Application.OnThreadException(New InvalidOperationException("till test failure"))
        Assert.Contains("Unhandled Exception: System.InvalidOperationException: till test failure", LogText)
    End Sub

End Class
