''' <summary>
''' Writes any unhandled exception to the program's log and, where KillAppOnException is set, ends
''' the program.
''' </summary>
Public Class UnhandledExceptionManager

    Public Shared Property KillAppOnException As Boolean

    ''' <summary>
    ''' A console program has no Windows Forms message loop, so only the AppDomain event is hooked.
    ''' Each call subscribes again, so calling this twice logs every exception twice.
    ''' </summary>
    Public Shared Sub [AddHandler](ByVal bConsoleApp As Boolean)
        If Not bConsoleApp Then
            AddHandler Application.ThreadException, AddressOf ThreadExceptionHandler
        End If
        AddHandler AppDomain.CurrentDomain.UnhandledException, AddressOf UnhandledExceptionHandler
    End Sub

    Private Shared Sub ThreadExceptionHandler(ByVal sender As Object, ByVal e As System.Threading.ThreadExceptionEventArgs)
        HandleException(e.Exception)
    End Sub

    Private Shared Sub UnhandledExceptionHandler(ByVal sender As Object, ByVal e As UnhandledExceptionEventArgs)
        ' ExceptionObject need not be an Exception. TryCast then gives Nothing, which is logged as
        ' "Unknown".
        HandleException(TryCast(e.ExceptionObject, Exception))
    End Sub

    Private Shared Sub HandleException(ByVal objEx As Exception)
        Try
            ' A failing log write is swallowed so that the exit below still runs and the handler
            ' itself never throws.
            cLog.Log(cUtilities.CurrentDirectory(), cLog.eLogType.eValvoNia, "Unhandled Exception: " & If(objEx Is Nothing, "Unknown", objEx.ToString))
        Catch ex As Exception
        End Try
        ' Read at each exception. Left False, the handlers only log and the program keeps running.
        If KillAppOnException Then Environment.Exit(1)
    End Sub

End Class
