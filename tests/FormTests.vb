''' <summary>
''' The window jobs of frmMain that a test can drive: WM_COPYDATA, the buttons and the Server Log
''' list.
''' </summary>
Public Class FormTests

    ''' <summary>
    ''' DoEvents lets work posted to the form's thread run while waiting. After 30 seconds it
    ''' returns without failing, and the caller's assertions then decide.
    ''' </summary>
    Private Shared Sub Pump(ByVal fnDone As Func(Of Boolean))
        Dim dtEnd As Date = Date.Now.AddSeconds(30)
        Do Until fnDone() OrElse Date.Now > dtEnd
            Application.DoEvents()
            Threading.Thread.Sleep(20)
        Loop
    End Sub

    Private Shared Function ListText(ByVal objForm As frmMain) As String
        ' Column 4 holds the message text of each Server Log row.
        Return String.Join(vbLf, objForm.ListView1.Items.Cast(Of ListViewItem).Select(Function(i) i.SubItems(4).Text))
    End Function

    ''' <summary>
    ''' Shows the form, which starts the server and reads IPConfig.txt, and waits for the load to end.
    ''' </summary>
    Private Shared Function OpenForm() As frmMain
        Dim objForm As New frmMain
        objForm.Show()
        ' "Out LoadThread" is the entry that marks the end of the form's load work.
        Pump(Function() ListText(objForm).Contains("Out LoadThread"))
        Return objForm
    End Function

    Private Shared Sub CloseForm(ByVal objForm As frmMain)
        ' ExitApp is private, so it is reached by reflection. The form is disposed after it
        ' returns.
        GetType(frmMain).GetMethod("ExitApp", BindingFlags.NonPublic Or BindingFlags.Instance).Invoke(objForm, {False})
        objForm.Dispose()
    End Sub

    ''' <summary>
    ''' Hands a message to frmMain.WndProc, as Windows would, and returns the answer.
    ''' </summary>
    Private Shared Function WndProc(ByVal objForm As frmMain, ByVal iMsg As Integer, ByVal ptrWParam As IntPtr, ByVal ptrLParam As IntPtr) As Integer
        ' The Message goes into an array because WndProc takes it ByRef. Invoke writes the changed
        ' value back into arrArgs, which is where its Result is read.
        Dim arrArgs() As Object = {Message.Create(objForm.Handle, iMsg, ptrWParam, ptrLParam)}
        GetType(frmMain).GetMethod("WndProc", BindingFlags.NonPublic Or BindingFlags.Instance).Invoke(objForm, arrArgs)
        Return CType(arrArgs(0), Message).Result.ToInt32
    End Function

    ''' <summary>
    ''' Hands WM_COPYDATA with the payload to frmMain.WndProc, as another program's SendMessage
    ''' would, and returns the answer.
    ''' </summary>
    Private Shared Function CopyData(ByVal objForm As frmMain, ByVal szCommand As String) As Integer
        Dim arrBytes() As Byte = Encoding.ASCII.GetBytes(szCommand)
        ' At least one byte is allocated, so an empty command still has a valid pointer while
        ' cbData says 0.
        Dim ptrData As IntPtr = Marshal.AllocHGlobal(Math.Max(arrBytes.Length, 1))
        Dim ptrStruct As IntPtr = Marshal.AllocHGlobal(Marshal.SizeOf(GetType(COPYDATASTRUCT)))
        Try
            Marshal.Copy(arrBytes, 0, ptrData, arrBytes.Length)
            ' ASCII uses one byte per character, so cbData equals the command's length.
            Marshal.StructureToPtr(New COPYDATASTRUCT With {.cbData = arrBytes.Length, .lpData = ptrData}, ptrStruct, False)
            Return WndProc(objForm, WM_COPYDATA, IntPtr.Zero, ptrStruct)
        Finally
            ' Freed only after WndProc has returned, because the form reads both blocks during
            ' that call.
            Marshal.FreeHGlobal(ptrStruct)
            Marshal.FreeHGlobal(ptrData)
        End Try
    End Function

    <Fact>
    Public Sub CopyDataMaxAppShowsTheWindow()
        ' Written before the form is created, because the load reads this file.
        File.WriteAllLines(cUtilities.CurrentDirectory() & "IPConfig.txt", {"IP=127.0.0.1", "PORT=9100", "TIMEOUT=5"})
        Dim objForm As New frmMain
        Try
            ' An empty payload is answered with 0 and any other with 1. Only "max_app" shows the
            ' window and turns the menu text to "Hide".
            Assert.Equal(0, CopyData(objForm, ""))
            Assert.Equal(1, CopyData(objForm, "HELLO"))
            Assert.False(objForm.Visible)
            Assert.Equal(1, CopyData(objForm, "max_app,now"))
            Assert.True(objForm.Visible)
            Assert.Equal("Hide", objForm.ShowToolStripMenuItem.Text)
            ' Waits for the load to end so it does not run on after the form is closed.
            Pump(Function() ListText(objForm).Contains("Out LoadThread"))
        Finally
            CloseForm(objForm)
        End Try
    End Sub

    <Fact>
    Public Sub SessionEndThatMayBeVetoedKeepsTheServer()
        Dim objForm As frmMain = OpenForm()
        Try
            ' Cleared first so that only entries made after the two messages are checked.
            objForm.ListView1.Items.Clear()
            ' The first message is answered with 1. After the second, the log must not show the
            ' server stopping.
            Assert.Equal(1, WndProc(objForm, &H11, IntPtr.Zero, IntPtr.Zero))
            WndProc(objForm, &H16, IntPtr.Zero, IntPtr.Zero)
            Assert.DoesNotContain("Server Stopped", ListText(objForm))
        Finally
            CloseForm(objForm)
        End Try
    End Sub

    <Fact>
    Public Sub TrayMenuShowTogglesTheWindow()
        Dim objForm As New frmMain
        Try
            ' The tray icon carries the form's context menu, which holds the Show item.
            Assert.Same(objForm.ContextMenuStrip1, objForm.NotifyIcon1.ContextMenuStrip)
            objForm.ShowToolStripMenuItem.PerformClick()
            Assert.True(objForm.Visible)
            Assert.Equal("Hide", objForm.ShowToolStripMenuItem.Text)
            Pump(Function() ListText(objForm).Contains("Out LoadThread"))
            objForm.ShowToolStripMenuItem.PerformClick()
            Assert.False(objForm.Visible)
            Assert.Equal("Show", objForm.ShowToolStripMenuItem.Text)
        Finally
            CloseForm(objForm)
        End Try
    End Sub

    <Fact>
    Public Sub ClearMessagesEmptiesTheServerLog()
        Dim objForm As frmMain = OpenForm()
        Try
            Assert.NotEmpty(objForm.ListView1.Items)
            ' Button2 empties the Server Log list.
            objForm.Button2.PerformClick()
            Assert.Empty(objForm.ListView1.Items)
        Finally
            CloseForm(objForm)
        End Try
    End Sub

    <Fact>
    Public Sub PingReadsIPConfigAgain()
        Dim szConfig As String = cUtilities.CurrentDirectory() & "IPConfig.txt"
        File.WriteAllLines(szConfig, {"IP=127.0.0.1", "PORT=9100", "TIMEOUT=5"})
        Dim objForm As frmMain = OpenForm()
        Try
            Assert.Contains("Init Network Return Code: 0 ThisIP = 127.0.0.1 Port = 9100 TimeOut = 5", ListText(objForm))
            ' The address line written with spaces around "=" is not taken, and a timeout with a
            ' second "=" gives 0.
            File.WriteAllLines(szConfig, {"ip=127.0.0.1", "PORT=9300", "IP = 10.0.0.1", "TIMEOUT=2=3"})
            ' Button3 reads IPConfig.txt again and re-inits the network before the ping, as both
            ' log lines show.
            objForm.Button3.PerformClick()
            Assert.Contains("Init Network Return Code: 0 ThisIP = 127.0.0.1 Port = 9300 TimeOut = 0", ListText(objForm))
            Assert.Contains("Ping Return Code: 0 ThisIP = 127.0.0.1 Port = 9300 TimeOut = 0", ListText(objForm))
        Finally
            CloseForm(objForm)
        End Try
    End Sub

    <Fact>
    Public Sub ServerLogIsEmptiedWhenItPasses1000Lines()
        Using objForm As New frmMain
            For n As Integer = 1 To 1000
                objForm.AddListBoxItemServer(n, "127.0.0.1", "line " & n)
            Next
            Assert.Equal(1000, objForm.ListView1.Items.Count)
            Assert.Equal("line 1000", objForm.ListView1.Items(999).SubItems(4).Text)
            ' The list holds 1000 rows, and the 1001st empties it rather than being added.
            objForm.AddListBoxItemServer(1001, "127.0.0.1", "line 1001")
            Assert.Empty(objForm.ListView1.Items)
        End Using
    End Sub

End Class
