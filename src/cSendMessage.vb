''' <summary>
''' Sends short ASCII text commands to other desktop applications through the Windows WM_COPYDATA
''' message, and checks whether those applications are running. Each public method maps an
''' eApplication value to a fixed window title, plus a process name for the instance check, and
''' finds the top-level window with FindWindow. It then either reports whether the window is there,
''' or copies the text into unmanaged memory, points a COPYDATASTRUCT at it and sends it
''' synchronously. No state is kept between calls, so the methods can be called in any order.
''' </summary>
Public Class cSendMessage
    ''' <summary>
    ''' Numeric value of WM_COPYDATA, which makes Windows copy the COPYDATASTRUCT's buffer into the
    ''' receiving process.
    ''' </summary>
    Public Const WM_COPYDATA As Integer = 74
    ''' <summary>
    ''' EposConfig, KVApplication, KVServerApplication and EFTConnect match no case in any method
    ''' below, so no window is ever looked up for them.
    ''' </summary>
    Public Enum eApplication
        PosLinkAPP = 1
        ServerAPP = 2
        EposConfig = 3
        PosLinkKVAPP = 4
        ClockOnOffApp = 5
        KVApplication = 6
        KVServerApplication = 7
        EFTConnect = 8
        ValvoNia = 9
    End Enum

    ''' <summary>
    ''' Auto together with LPTStr marshals both strings in the platform's native character set. A
    ''' Nothing class name lets the title alone pick the window, and a zero handle means nothing
    ''' matched.
    ''' </summary>
    Declare Auto Function FindWindow Lib "user32" (<System.Runtime.InteropServices.MarshalAs(System.Runtime.InteropServices.UnmanagedType.LPTStr)> ByVal lpClassName As String, <System.Runtime.InteropServices.MarshalAs(System.Runtime.InteropServices.UnmanagedType.LPTStr)> ByVal lpWindowName As String) As IntPtr
    ''' <summary>
    ''' lParam is passed ByRef so that the structure's address reaches the receiver. The call blocks
    ''' until the receiving window procedure returns, and its return value becomes iResult.
    ''' </summary>
    Declare Auto Function SendMessage Lib "user32" (ByVal hwnd As IntPtr, ByVal wMsg As Integer, ByVal wParam As Integer, ByRef lParam As COPYDATASTRUCT) As Integer

    ''' <summary>
    ''' Field order and types follow the native layout: dwData is a caller-defined tag (zero in
    ''' every send here), cbData is the byte count and lpData points to the bytes.
    ''' </summary>
    Public Structure COPYDATASTRUCT
        Dim dwData As IntPtr
        Dim cbData As Integer
        Dim lpData As IntPtr
    End Structure
    ''' <summary>
    ''' bCommOK is True only when the target window was found, and iResult is whatever the receiver
    ''' returned. Both stay False and 0 when nothing was sent.
    ''' </summary>
    Public Structure SENDMESSAGE_RESULT
        Dim bCommOK As Boolean
        Dim iResult As Integer
    End Structure

    ''' <summary>
    ''' Sends the fixed command REFRESHCONFIG and reports only whether a window was found,
    ''' discarding the receiver's reply.
    ''' </summary>
    Public Function RefreshConfig(eApp As eApplication) As Boolean
        Return SendMessage(eApp, "REFRESHCONFIG").bCommOK
    End Function

    ''' <summary>
    ''' Uses the same send path as SendMessage below, but the caller supplies the class name and
    ''' title directly, so any window can be targeted.
    ''' </summary>
    Public Function SendMessageToWindow(ByVal szClassName As String, ByVal szWindow As String, ByVal szMessage As String) As SENDMESSAGE_RESULT
        Dim SendMessageResult As New SENDMESSAGE_RESULT
        SendMessageResult.bCommOK = False
        SendMessageResult.iResult = 0

        Dim hwnd As System.IntPtr = FindWindow(szClassName, szWindow)
        ' Only a positive handle counts as found. A zero handle skips the send and returns the
        ' cleared result.
        If (hwnd.ToInt32 > 0) Then
            SendMessageResult.bCommOK = True


            ' ASCII gives one byte per character, so cbData equals the string length. No
            ' terminating zero byte is appended, so the receiver must rely on cbData to find the
            ' end.
            Dim md As Byte() = ConvertStringToByteArray(szMessage)

            'allocate memory to hold the message data
            Dim ptrMsg As System.IntPtr = System.Runtime.InteropServices.Marshal.AllocCoTaskMem(md.Length)
            'copy the message into the memory block
            System.Runtime.InteropServices.Marshal.Copy(md, 0, ptrMsg, md.Length)

            ' The buffer must stay allocated until SendMessage returns. Because the send is
            ' synchronous, it can be freed straight afterwards.
            Dim cds As New COPYDATASTRUCT
            cds.cbData = md.Length
            cds.dwData = IntPtr.Zero
            cds.lpData = ptrMsg

            ''use SendMessage interop to pass the message
            SendMessageResult.iResult = SendMessage(hwnd, cSendMessage.WM_COPYDATA, 0, cds)

            'free the allocated memory in the unmanaged memory
            System.Runtime.InteropServices.Marshal.FreeCoTaskMem(ptrMsg)

        Else
            SendMessageResult.bCommOK = False
            SendMessageResult.iResult = 0
        End If

        Return SendMessageResult
    End Function

    ''' <summary>
    ''' Looks up the application's window by title and sends szMessage to it as WM_COPYDATA.
    ''' </summary>
    Public Function SendMessage(ByVal Application As eApplication, ByVal szMessage As String) As SENDMESSAGE_RESULT
        Dim WindowTitle As String = ""
        ' Only PosLinkAPP, ServerAPP and ValvoNia have a window title here.
        Select Case Application
            Case eApplication.PosLinkAPP
                WindowTitle = "Epos Application"

            Case eApplication.ServerAPP
                WindowTitle = "Epos Server"

            Case eApplication.ValvoNia
                WindowTitle = "KV Connect"

        End Select

        ' Passing Nothing as the class matches a window of any class with this exact title. An
        ' application with no title here is not looked up, so no untitled window answers for it.
        Dim hwnd As System.IntPtr = If(WindowTitle.Length > 0, FindWindow(Nothing, WindowTitle), IntPtr.Zero)
        Dim SendMessageResult As New SENDMESSAGE_RESULT
        SendMessageResult.bCommOK = False
        SendMessageResult.iResult = 0

        If (hwnd.ToInt32 > 0) Then
            SendMessageResult.bCommOK = True

            Dim md As Byte() = ConvertStringToByteArray(szMessage)

            'allocate memory to hold the message data
            Dim ptrMsg As System.IntPtr = System.Runtime.InteropServices.Marshal.AllocCoTaskMem(md.Length)
            'copy the message into the memory block
            System.Runtime.InteropServices.Marshal.Copy(md, 0, ptrMsg, md.Length)

            Dim cds As New COPYDATASTRUCT
            cds.cbData = md.Length
            cds.dwData = IntPtr.Zero
            cds.lpData = ptrMsg

            ''use SendMessage interop to pass the message
            SendMessageResult.iResult = SendMessage(hwnd, cSendMessage.WM_COPYDATA, 0, cds)

            'free the allocated memory in the unmanaged memory
            System.Runtime.InteropServices.Marshal.FreeCoTaskMem(ptrMsg)

        Else
            SendMessageResult.bCommOK = False
            SendMessageResult.iResult = 0

        End If

        Return SendMessageResult
    End Function

    ''' <summary>
    ''' The window title is checked first, and processes are counted only when no window has that
    ''' title. An application with no title and process name here counts no process.
    ''' </summary>
    Public Function WindowOpen(ByVal Application As eApplication, ByVal iInstanceCount As Integer) As Boolean
        ' Process names are written in lower case because the comparison below lowercases only the
        ' running process's name.
        Dim WindowTitle As String = ""
        Dim ProcessName As String = String.Empty
        Dim bWindowOpen As Boolean = False
        Dim iOpenCount As Integer = 0
        Select Case Application
            Case eApplication.PosLinkAPP
                WindowTitle = "Epos Application"
                ProcessName = "poslink"

            Case eApplication.ServerAPP
                WindowTitle = "Epos Server"
                ProcessName = "eposserver"

            Case eApplication.PosLinkKVAPP
                WindowTitle = "KVMonitor"
                ProcessName = "poslinkkv"

            Case eApplication.ClockOnOffApp
                WindowTitle = "Time And Attendance"
                ProcessName = "clockonclockoff"

            Case eApplication.ValvoNia
                WindowTitle = "KV Connect"
                ProcessName = "valvonia"

        End Select

        Dim hwnd As System.IntPtr = If(WindowTitle.Length > 0, FindWindow(Nothing, WindowTitle), IntPtr.Zero)
        If (hwnd.ToInt32 > 0) Then
            bWindowOpen = True

        End If

        If hwnd.ToInt32 = 0 Then
            ' Counts each running process whose lower-cased name contains ProcessName as a
            ' substring, so poslinkkv also counts toward poslink. With two matches, an
            ' iInstanceCount of 2 gives True and 3 gives False.
            For Each _proc As Process In Process.GetProcesses
                Dim ProcessN As String

                Try
                    ' Reading ProcessName can throw for a process that has already exited. Such a
                    ' process gets an empty name and is skipped.
                    ProcessN = _proc.ProcessName
                Catch ex As Exception
                    ProcessN = String.Empty
                End Try
                If ProcessN IsNot Nothing AndAlso ProcessN.Length > 0 AndAlso ProcessName.Length > 0 Then
                    If ProcessN.ToLower.Contains(ProcessName) Then
                        iOpenCount += 1
                    End If
                End If
                ' Each Process object returned by GetProcesses is disposed inside the loop.
                _proc.Dispose()
            Next

            ' An iInstanceCount of zero or less makes this True even when no process matches.
            If iOpenCount >= iInstanceCount Then bWindowOpen = True
        End If


        Return bWindowOpen
    End Function

    ''' <summary>
    ''' Checks by title only and consults no process names, so only the three applications given a
    ''' title here can ever be reported open.
    ''' </summary>
    Public Function WindowOpen(ByVal Application As eApplication) As Boolean

        Dim WindowTitle As String = ""
        Select Case Application
            Case eApplication.PosLinkAPP
                WindowTitle = "Epos Application"

            Case eApplication.ServerAPP
                WindowTitle = "Epos Server"

            Case eApplication.ValvoNia
                WindowTitle = "KV Connect"
        End Select

        Dim hwnd As System.IntPtr = If(WindowTitle.Length > 0, FindWindow(Nothing, WindowTitle), IntPtr.Zero)
        Dim bWindowOpen As Boolean
        If (hwnd.ToInt32 > 0) Then
            bWindowOpen = True
        Else
            bWindowOpen = False

        End If
        Return bWindowOpen

    End Function

    ''' <summary>
    ''' ASCIIEncoding replaces characters outside ASCII with a fallback character, so non-ASCII text
    ''' does not arrive unchanged.
    ''' </summary>
    Private Function ConvertStringToByteArray(ByVal stringToConvert As String) As Byte()
        Return (New System.Text.ASCIIEncoding).GetBytes(stringToConvert)
    End Function


End Class
