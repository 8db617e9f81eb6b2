' Runs a tray-resident window that starts a TCP server on port 14000, optionally sets up a cQSR
' network link from IPConfig.txt, and shows each status line passed to DoStatus in a list view
' while also writing it to a log. Startup work runs on a background thread started from Load, and
' server events may arrive on other threads, so UI updates go through SafeSetIcon and
' AddListBoxItemServer, which move the call onto the form's thread with Invoke. The server and
' InitProc share one cQSR instance. Closing the window only hides it. The real exit path is
' Shutdown, reached from the menus, Button1, a QUIT_APP copy-data message or the end of the
' Windows session; it closes the network, removes the tray icon and stops the server.
Imports System.Threading
Imports System.Runtime.InteropServices

Public Class frmMain

    ''' <summary>
    ''' Its signature matches AddListBoxItemServer, so Invoke can call that method again on the UI
    ''' thread with the same three arguments.
    ''' </summary>
    Private Delegate Sub SetTextCallback(ByVal lThreadID As Long, ByVal szPort As String, ByVal szMessage As String)
    ''' <summary>
    ''' Its signature matches SafeSetIcon, so a call from a worker thread can be replayed on the
    ''' form's thread.
    ''' </summary>
    Private Delegate Sub SetIcon(ByVal objIcon As System.Drawing.Icon)
    Private Delegate Sub SetRemoveConnectionItemCallback(ByVal szGUID As String)
    Private Delegate Sub DelegateSafeAddMessage(ByVal szMessage As String)
    ''' <summary>
    ''' WithEvents ties the OnConnect, OnDisconnect and Status handlers below to whatever instance
    ''' is assigned here, so they are hooked up when LoadThread creates the server.
    ''' </summary>
    Private WithEvents m_objTCPServer As cKVTCPServer = Nothing
    Private m_objPopupMenu As ContextMenu = Nothing
    Private m_objCommsOnIcon As System.Drawing.Icon
    Private m_objCommsOffIcon As System.Drawing.Icon
    ''' <summary>
    ''' The same instance is handed to the TCP server in LoadThread and set up by InitProc, so both
    ''' work on one network link.
    ''' </summary>
    Private m_objQSR As New cQSR
    ''' <summary>
    ''' These are the standard Windows message numbers for the session-end query and the session-end
    ''' notice, checked in WndProc.
    ''' </summary>
    Private WM_QUERYENDSESSION As Integer = &H11
    Private WM_ENDSESSION As Integer = &H16
    ''' <summary>
    ''' Set once in the constructor. IPConfig.txt is appended to it directly with no separator
    ''' added, and the log call receives it as well.
    ''' </summary>
    Private m_szAppPath As String = String.Empty
    ''' <summary>
    ''' Holds the add, select, scroll and trim steps together as one unit for each new row.
    ''' </summary>
    Private m_objAddItemLock As New Object

    ' Added to deal with icon change.
    Public Sub SafeSetIcon(ByVal objIcon As System.Drawing.Icon)
        'If InvokeRequired then it runs on different thread.
        If Me.InvokeRequired Then
            'Create delegate to SetIcon sub.
            Dim d As New SetIcon(AddressOf SafeSetIcon)
            'Invoke Delegate 
            Try
                ' If the form's handle is gone, for example during shutdown, Invoke throws; the
                ' exception is swallowed so a late icon change from a worker thread cannot crash
                ' it.
                Me.Invoke(d, New Object() {objIcon})
            Catch ex As Exception

            End Try
        Else
            Try
                ' Only this branch touches the tray icon, and it runs on the form's own thread.
                NotifyIcon1.Icon = objIcon
            Catch ex As Exception

            End Try
        End If
    End Sub

    ''' <summary>
    ''' Builds one row of Date, Time, Thread, Port and Message columns. It is safe to call from any
    ''' thread, because a call from another thread re-enters itself through Invoke.
    ''' </summary>
    Public Sub AddListBoxItemServer(ByVal lThreadID As Long, ByVal szPort As String, ByVal szMessage As String)
        'This subroutine can be called from any thread if it's called from a thread other than this Form's thread
        'A thread synchronization process can be performed by creating a delegate
        'See if this call is from a different thread and if so, use the Invoke method to marshal the call to the proper thread
        If ListView1.InvokeRequired Then
            Dim d As New SetTextCallback(AddressOf AddListBoxItemServer)
            Try
                ' Invoke blocks the calling worker thread until the UI thread has added the row.
                ListView1.Invoke(d, New Object() {lThreadID, szPort, szMessage})
            Catch ex As Exception

            End Try
        Else
            ' Add date/time
            Dim lvLine As New ListViewItem()
            Dim lvSubItem As New ListViewItem.ListViewSubItem()
            Dim dtNow As Date = Date.Now

            lvLine.Text = dtNow.ToShortDateString

            ' Milliseconds are padded to four digits, so 7 ms shows as "…:05.0007" and 250 ms as
            ' "…:05.0250".
            lvSubItem.Text = dtNow.ToLongTimeString + "." + dtNow.Millisecond.ToString.PadLeft(4, "0"c)
            lvLine.SubItems.Add(lvSubItem)

            lvSubItem = New ListViewItem.ListViewSubItem()
            lvSubItem.Text = lThreadID.ToString
            lvLine.SubItems.Add(lvSubItem)

            lvSubItem = New ListViewItem.ListViewSubItem()
            lvSubItem.Text = szPort
            lvLine.SubItems.Add(lvSubItem)

            lvSubItem = New ListViewItem.ListViewSubItem()
            lvSubItem.Text = szMessage
            lvLine.SubItems.Add(lvSubItem)

            SyncLock (m_objAddItemLock)
                ListView1.Items.Add(lvLine)

                Try
                    ' Selecting, focusing and scrolling to the new row keeps the newest entry in
                    ' view; each step has its own Try so one failure does not skip the others.
                    lvLine.Selected = True
                Catch ex As Exception

                End Try

                Try
                    ListView1.FocusedItem = lvLine
                Catch ex As Exception

                End Try

                Try
                    lvLine.EnsureVisible()
                Catch ex As Exception

                End Try

                Try
                    ' The list is emptied all at once when it passes 1000 rows, so adding the
                    ' 1001st entry clears it, including the row just added. The log file keeps
                    ' everything.
                    If ListView1.Items.Count > 1000 Then
                        ListView1.Items.Clear()
                    End If
                Catch ex As Exception

                End Try
            End SyncLock
        End If

    End Sub

    Private Sub Shutdown()
        ExitApp(True)
    End Sub

    ''' <summary>
    ''' Reads the COPYDATASTRUCT that LParam points to, copies cbData bytes and decodes them as
    ''' ASCII. The text before the first comma, in any case, picks the command: "max_app,1" gives
    ''' MAX_APP. A read failure is turned into cbData = 0 so the message is answered with 0.
    ''' </summary>
    Private Sub HandleCopyDataMsg(ByRef m As System.Windows.Forms.Message)
        Dim cd As New COPYDATASTRUCT

        Try
            cd = CType(Marshal.PtrToStructure(m.LParam, cd.GetType), COPYDATASTRUCT)
        Catch ex As Exception
            cd.cbData = 0
        End Try

        If cd.cbData > 0 Then
            Dim msg(cd.cbData - 1) As Byte
            Try
                Marshal.Copy(cd.lpData, msg, 0, cd.cbData)
            Catch ex As Exception
                msg = Nothing
            End Try
            If msg Is Nothing = False Then
                Dim txt As String = (New System.Text.ASCIIEncoding).GetString(msg)
                Dim strings() As String
                strings = Split(txt, ",")
                Select Case strings(0).ToUpper
                    Case "QUIT_APP"
                        Try
                            Shutdown()
                        Catch ex As Exception
                        End Try
                    Case "MAX_APP"
                        Try
                            ' A visible window is maximised; a hidden one is shown as a tray click shows it.
                            If Me.Visible Then Me.WindowState = FormWindowState.Maximized Else OnDblClickIcon()
                        Catch ex As Exception
                        End Try
                End Select
                ' Any message whose bytes were copied returns 1, even when the command matches no
                ' case; only unreadable or empty data returns 0.
                m.Result = New IntPtr(1)
            Else
                m.Result = New IntPtr(0)
            End If
        Else
            m.Result = New IntPtr(0)
        End If
    End Sub

    Protected Overrides Sub WndProc(ByRef m As System.Windows.Forms.Message)
        ' Other programs use WM_COPYDATA to send a short ASCII command, and it is handled here
        ' without passing it to the base procedure.
        If m.Msg = WM_COPYDATA Then
            Try
                HandleCopyDataMsg(m)
            Catch ex As Exception
                m.Result = New IntPtr(0)
            End Try
        Else
            Try
                ' The base procedure runs first, so the form's default handling of the session
                ' messages happens before the overrides below set the result.
                MyBase.WndProc(m)
            Catch ex As Exception

            End Try

            ' Caught exit. A WParam of 0 means the session goes on, so only a real end shuts down.
            If m.Msg = WM_ENDSESSION AndAlso m.WParam <> IntPtr.Zero Then
                ' Shutdown calls ExitApp(True), which closes the network and stops the server
                ' before the session goes away.
                Shutdown()
                m.Result = New IntPtr(1)
            End If

            ' Caught exit.
            If m.Msg = WM_QUERYENDSESSION Then
                ' Returning 1 to WM_QUERYENDSESSION lets the Windows session end. Another program
                ' may still veto it, so the server is stopped only at WM_ENDSESSION.
                m.Result = New IntPtr(1)
            End If
        End If
    End Sub


    Private Sub frmMain_FormClosed(ByVal sender As Object, ByVal e As System.Windows.Forms.FormClosedEventArgs) Handles Me.FormClosed
        ' Close down network and server.
        ExitApp(False)
    End Sub

    Private Sub frmMain_FormClosing(ByVal sender As Object, ByVal e As System.Windows.Forms.FormClosingEventArgs) Handles Me.FormClosing
        ' Cancelling turns the window's close button into a hide or minimise, so the process stays
        ' in the tray; leaving goes through Shutdown instead.
        e.Cancel = True
        ' The menu label names the next action, and the form is about to be hidden.
        ShowToolStripMenuItem.Text = "Show"
        If (Me.Modal) Then
            Me.WindowState = FormWindowState.Minimized
        Else
            Me.Hide()
        End If
    End Sub

    Private Sub frmMain_Load(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles MyBase.Load
        Try
            ' A non-modal form starts hidden, so the app first appears only as a tray icon.
            If (Not Me.Modal) Then
                Me.Hide()
            End If
        Catch ex As Exception

        End Try

        ' Setup list box columns.
        ListView1.Columns.Clear()
        ' The column order here must match the order in which AddListBoxItemServer adds sub-items.
        ListView1.Columns.Add("Date", 75, HorizontalAlignment.Left)
        ListView1.Columns.Add("Time", 65, HorizontalAlignment.Left)
        ListView1.Columns.Add("Thread", 60, HorizontalAlignment.Left)
        ListView1.Columns.Add("Port", 90, HorizontalAlignment.Left)
        ListView1.Columns.Add("Message", 600, HorizontalAlignment.Left)
        ListView1.FullRowSelect = True
        ListView1.MultiSelect = False

        ' Setup popup menu.
        If m_objPopupMenu Is Nothing Then
            m_objPopupMenu = New ContextMenu
            m_objPopupMenu.MenuItems.Add(0, New System.Windows.Forms.MenuItem("Show", New System.EventHandler(AddressOf Show_Click)))
            m_objPopupMenu.MenuItems.Add(1, New System.Windows.Forms.MenuItem("Hide", New System.EventHandler(AddressOf Hide_Click)))
            m_objPopupMenu.MenuItems.Add(2, New System.Windows.Forms.MenuItem("Exit", New System.EventHandler(AddressOf Exit_Click)))
        End If

        ' Create Load Thead.
        Dim objSetupThread As Thread = New Thread(AddressOf LoadThread)
        ' Server startup and network set-up run off the UI thread, so the form stays responsive
        ' while they run. Their status output comes back through DoStatus, which marshals it.
        objSetupThread.Start()
    End Sub

    ''' <summary>
    ''' The network set-up in InitProc happens only when StartServer returns True. An exception from
    ''' StartServer is logged and leaves bStartServer False. The icon is set to the off state at the
    ''' end either way.
    ''' </summary>
    Private Sub LoadThread()
        Dim bStartServer As Boolean = False
        DoStatus(0, "0", "App Path = " & m_szAppPath)

        ' Start up server.
        m_objTCPServer = New cKVTCPServer
        Try
            If Not m_objTCPServer Is Nothing Then
                ' The server listens on the fixed port 14000 and gets the app path and the shared
                ' cQSR object.
                bStartServer = m_objTCPServer.StartServer(14000, m_szAppPath, m_objQSR)
            End If
        Catch ex As Exception
            DoStatus(0, "0", "StartServer Exception: " & ex.Message)
        End Try

        If bStartServer Then
            InitProc()
        End If

        SafeSetIcon(m_objCommsOffIcon)

        DoStatus(0, "0", "Out LoadThread")
    End Sub

    ''' <summary>
    ''' Reads KEY=VALUE lines from IPConfig.txt with keys in any case; for example "PORT=5000" sets
    ''' nPort to 5000. A line must split into exactly two parts, so a value that contains "=" is
    ''' skipped. It also runs from Button3 on the UI thread, where the 500 ms sleep pauses the form.
    ''' </summary>
    Private Sub InitProc()
        Dim szMyIP As String = String.Empty
        Dim nPort As Integer = 0
        Dim nTimeOut As Integer = 0
        Dim szConfigFile As String = m_szAppPath + "IPConfig.txt"
        ' With no config file, szMyIP stays empty and the network step below is skipped.
        If (cUtilities.FileExists(szConfigFile)) Then
            DoStatus(0, "0", "Load Config " & szConfigFile)
            Dim srReader As System.IO.StreamReader = cUtilities.OpenFileStreamReader(szConfigFile)
            Dim szText As String = String.Empty
            If Not (srReader Is Nothing) Then
                ' szText starts as an empty string so the loop is entered; ReadLine returns
                ' Nothing at end of file, which ends it.
                While szText IsNot Nothing
                    szText = srReader.ReadLine
                    If (szText IsNot Nothing) Then
                        If szText.Length > 0 Then
                            Dim tokens() As String = szText.Split("="c)
                            If tokens.Length = 2 Then
                                Dim szKey As String = tokens(0)
                                Dim szValue As String = tokens(1)
                                If szValue IsNot Nothing Then
                                    If szKey IsNot Nothing Then
                                        Select Case szKey.ToUpper
                                            Case "IP"
                                                szMyIP = szValue
                                            Case "PORT"
                                                nPort = cUtilities.StringToInt(szValue)
                                            Case "TIMEOUT"
                                                nTimeOut = cUtilities.StringToInt(szValue)
                                        End Select
                                    End If
                                End If
                            End If
                        End If
                    End If
                End While
                cUtilities.CloseStreamReader(srReader)
            End If
        End If

        ' The network is set up only when both an IP and a positive port were read; TIMEOUT
        ' defaults to 0 if it is absent.
        If (szMyIP.Length > 0) Then
            If nPort > 0 Then
                ' Closing first lets a second call, for example from Button3, set the link up
                ' again from a fresh state.
                m_objQSR.CloseNetwork()
                m_objQSR.TimeOut = nTimeOut
                Dim objInitResult As cQSR.cResult = m_objQSR.InitNetwork(szMyIP, nPort)
                If Not objInitResult.m_bError Then
                    DoStatus(0, "0", "Init Network Return Code: " & objInitResult.m_iRetCode & " ThisIP = " & szMyIP & " Port = " & nPort & " TimeOut = " & nTimeOut)
                    ' The ping is sent only after a successful init and a short pause, and its
                    ' result is only logged.
                    Thread.Sleep(500)
                    Dim objPingResult As cQSR.cResult = m_objQSR.PingServer()

                    If Not objPingResult.m_bError Then
                        DoStatus(0, "0", "Ping Return Code: " & objPingResult.m_iRetCode & " ThisIP = " & szMyIP & " Port = " & nPort & " TimeOut = " & nTimeOut)
                    Else
                        DoStatus(0, "0", "Ping Return Code: " & objPingResult.m_iRetCode & " ThisIP = " & szMyIP & " Port = " & nPort & " Error = " & objPingResult.m_szError & " TimeOut = " & nTimeOut)
                    End If
                Else
                    DoStatus(0, "0", "Init Network Return Code: " & objInitResult.m_iRetCode & " ThisIP = " & szMyIP & " Port = " & nPort & " Error: " & objInitResult.m_szError)
                End If
            End If
        End If
    End Sub

    ''' <summary>
    ''' Shared by both exit paths: Shutdown passes True to close the form and end the message loop,
    ''' and FormClosed passes False to release resources only.
    ''' </summary>
    Private Sub ExitApp(ByVal bCloseForm As Boolean)

        ' Close the client network connection.
        If Not (m_objQSR Is Nothing) Then
            ' The link is closed only when an IP address has been set on it.
            If (m_objQSR.IPAddress.Length > 0) Then
                m_objQSR.CloseNetwork()
            End If
        End If

        Try
            ' Disposing the tray icon removes it from the notification area; otherwise it could
            ' stay there after the process ends.
            NotifyIcon1.Dispose()
        Catch ex As Exception

        End Try

        ' Stop TCP Server.
        If Not m_objTCPServer Is Nothing Then
            m_objTCPServer.StopServer()
        End If

        If (bCloseForm) Then
            ' Close raises FormClosing, which cancels and hides the form. The application is then
            ' ended through ExitThread and Exit.
            Me.Close()
            Application.ExitThread()
            Application.Exit()
        End If
    End Sub

    Private Sub Exit_Click(ByVal sender As Object, ByVal e As System.EventArgs)
        Me.Shutdown()
    End Sub

    Private Sub Hide_Click(ByVal sender As Object, ByVal e As System.EventArgs)
        Me.Hide()
    End Sub

    Private Sub Show_Click(ByVal sender As Object, ByVal e As System.EventArgs)
        Me.Show()
    End Sub

    ''' <summary>
    ''' Each status line goes both to the on-screen list and to the log file. Any exception is
    ''' swallowed so that status reporting cannot break the caller.
    ''' </summary>
    Private Sub DoStatus(ByVal lThreadID As Long, ByVal szPort As String, ByVal szMessage As String)
        Try
            AddListBoxItemServer(lThreadID, szPort, szMessage)
            LogEntry(lThreadID, szPort, szMessage)
        Catch ex As Exception

        End Try
    End Sub

    Private Sub LogEntry(ByVal lThreadID As Long, ByVal szPort As String, ByVal szMessage As String)
        Dim szLogLine As String = String.Empty
        Dim dtNow As Date = Date.Now

        ' Time
        szLogLine += dtNow.ToShortDateString & "|"
        ' The log uses a fixed 24-hour hh:mm:ss time, for example 09:05:03, separate from the list
        ' view's locale time format.
        szLogLine += dtNow.Hour.ToString.PadLeft(2, "0"c) & ":" + dtNow.Minute.ToString.PadLeft(2, "0"c) & ":" & dtNow.Second.ToString.PadLeft(2, "0"c) & "|"
        ' The thread ID is padded to ten digits and the port to 26 characters, so thread 42 gives
        ' "0000000042" and the pipe-separated fields line up in the file.
        szLogLine += lThreadID.ToString.PadLeft(10, "0"c) & "|"
        szLogLine += szPort.PadLeft(26) & "|"
        szLogLine += szMessage


        cLog.Log(m_szAppPath, cLog.eLogType.eValvoNia, szLogLine)
    End Sub

    Private Sub Button1_Click(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles Button1.Click
        Me.Shutdown()
    End Sub

    Private Sub Button2_Click(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles Button2.Click
        ' This clears only the on-screen list; lines already written to the log are kept.
        ListView1.Items.Clear()
    End Sub

    Private Sub ExitToolStripMenuItem_Click(ByVal sender As Object, ByVal e As System.EventArgs) Handles ExitToolStripMenuItem.Click
        Me.Shutdown()
    End Sub

    Private Sub ShowToolStripMenuItem_Click(ByVal sender As Object, ByVal e As System.EventArgs) Handles ShowToolStripMenuItem.Click
        ' Toggles visibility, and the label always names the action the next click will take.
        If (Me.Visible) Then
            ShowToolStripMenuItem.Text = "Show"
            Me.Hide()
        Else
            ShowToolStripMenuItem.Text = "Hide"
            Me.Show()
            Me.WindowState = FormWindowState.Maximized
        End If
    End Sub

    ''' <summary>
    ''' Icons are loaded once here and reused by SafeSetIcon for the on and off states.
    ''' </summary>
    Public Sub New()

        ' This call is required by the Windows Form Designer.
        InitializeComponent()

        ' Add any initialization after the InitializeComponent() call.
        m_objCommsOffIcon = My.Resources.NetOff
        m_objCommsOnIcon = My.Resources.NETHOOD
        m_szAppPath = cUtilities.CurrentDirectory()
    End Sub

    ''' <summary>
    ''' A single click on the tray icon toggles the window through the same routine that MAX_APP
    ''' uses.
    ''' </summary>
    Private Sub NotifyIcon1_Click(ByVal sender As Object, ByVal e As System.EventArgs) Handles NotifyIcon1.Click
        OnDblClickIcon()
    End Sub

    ''' <summary>
    ''' This is used by a single tray click and by MAX_APP on a hidden form. It toggles visibility:
    ''' a non-modal form is hidden, and a modal one switches between minimised and maximised.
    ''' </summary>
    Private Sub OnDblClickIcon()
        If (Me.Visible) Then
            ShowToolStripMenuItem.Text = "Show"
            If (Me.Modal) Then
                If (Me.WindowState = FormWindowState.Minimized) Then
                    Me.WindowState = FormWindowState.Maximized
                Else
                    Me.WindowState = FormWindowState.Minimized
                End If
            Else
                ' TopMost is cleared before hiding, because showing sets it to True and it would
                ' otherwise remain set.
                Me.TopMost = False
                Me.SendToBack()
                Me.Hide()
            End If
        Else
            ShowToolStripMenuItem.Text = "Hide"
            Me.Show()
            Me.BringToFront()
            Me.WindowState = FormWindowState.Maximized
            ' Setting TopMost keeps the restored window above others until it is next hidden.
            Me.TopMost = True
        End If
    End Sub

    Private Sub m_objTCPServer_OnConnect(ByVal sender As Object, ByVal e As cKVTCPServer.TCPServerEventArgs) Handles m_objTCPServer.OnConnect
        ' Server events can come from its own threads, so the icon change goes through the
        ' marshalling SafeSetIcon.
        SafeSetIcon(m_objCommsOnIcon)
    End Sub

    Private Sub m_objTCPServer_OnDisconnect(ByVal sender As Object, ByVal e As cKVTCPServer.TCPServerEventArgs) Handles m_objTCPServer.OnDisconnect
        SafeSetIcon(m_objCommsOffIcon)
        ' The client IP is shown in the Port column, and the server's message appears as a normal
        ' status line.
        DoStatus(e.ThreadID, e.ClientIP, e.Message)
    End Sub

    Private Sub m_objTCPServer_Status(ByVal sender As Object, ByVal e As cKVTCPServer.TCPServerEventArgs) Handles m_objTCPServer.Status
        DoStatus(e.ThreadID, e.ClientIP, e.Message)
    End Sub

    Private Sub Button3_Click(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles Button3.Click
        InitProc()
    End Sub
End Class
