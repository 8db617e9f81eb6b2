''' <summary>
''' Configures unhandled-exception handling, then shows frmMain minimized only when WindowOpen
''' reports no ValvoNia window; otherwise Main simply returns.
''' </summary>
Module modMain

    Public Const WM_COPYDATA As Integer = &H4A

    Public Structure COPYDATASTRUCT
        Dim dwData As IntPtr
        Dim cbData As Integer
        Dim lpData As IntPtr
    End Structure

    Public CommandLineArgs() As String = Nothing

    Sub Main()

        UnhandledExceptionManager.KillAppOnException = False
        UnhandledExceptionManager.AddHandler(False)

        Dim cSend As New cSendMessage
        ' Application.Run blocks until frmMain closes, so Main, and the process, ends at that
        ' point.
        If cSend.WindowOpen(cSendMessage.eApplication.ValvoNia) = False Then
            'load valvonia
            Application.Run(New frmMain With {.WindowState = FormWindowState.Minimized})
        End If

    End Sub

End Module
