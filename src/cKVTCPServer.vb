Imports System.Threading
Imports System.Net
Imports System.Net.Sockets
Imports System
Imports System.Text
Public Class cKVTCPServer
	Private m_bRunning As Boolean
	Private m_iPort As Integer
	Private m_Listener As TcpListener
	Private m_objQSR As cQSR
	Private m_szAppPath As String = String.Empty
	Private m_ListenThread As Thread
	Private m_arrSessions As New Hashtable
	Private m_objSessionLock As New Object
	Public Event Status(ByVal sender As Object, ByVal e As TCPServerEventArgs)
	Public Event OnConnect(ByVal sender As Object, ByVal e As TCPServerEventArgs)
	Public Event OnDisconnect(ByVal sender As Object, ByVal e As TCPServerEventArgs)
	Public Event OnPacketsRecieved(ByVal sender As Object, ByRef e As TCPServerEventArgs)
	Public Class TCPServerEventArgs
		Inherits EventArgs
		Private m_lThreadID As Long
		Private m_szMessage As String = String.Empty
		Private m_szClientIP As String = String.Empty
		Private m_bError As Boolean
		Private m_szReplyData As String
		Public Property ReplyData() As String
			Get
				If m_szReplyData Is Nothing Then
					ReplyData = String.Empty
				Else
					ReplyData = m_szReplyData
				End If
			End Get
			Set(Value As String)
				m_szReplyData = Value
			End Set
		End Property
		Public ReadOnly Property IsError() As Boolean
			Get
				IsError = m_bError
			End Get
		End Property

		Public ReadOnly Property ThreadID() As Long
			Get
				ThreadID = m_lThreadID
			End Get
		End Property
		Public ReadOnly Property ClientIP() As String
			Get
				If m_szClientIP Is Nothing Then
					ClientIP = String.Empty
				Else
					ClientIP = m_szClientIP
				End If
			End Get
		End Property
		Public ReadOnly Property Message() As String
			Get
				If m_szMessage Is Nothing Then
					Message = Nothing
				Else
					Message = m_szMessage
				End If
			End Get
		End Property
		Public Sub New(ByVal lThreadID As Long, ByVal szClientIP As String, ByVal szMessage As String, bError As Boolean)
			m_lThreadID = lThreadID
			m_szClientIP = szClientIP
			m_szMessage = szMessage
			m_bError = bError
		End Sub
	End Class
	Public Function StartServer(ByVal iPort As Integer, ByVal szAppPath As String, ByRef objQSR As cQSR) As Boolean
		m_iPort = iPort
		m_objQSR = objQSR
		m_szAppPath = szAppPath
		StopServer() ' Just to make sure it's all stopped.
		' The old accept loop ends before the server runs again, and a new port gets a new listener.
		If Not m_ListenThread Is Nothing Then m_ListenThread.Join()
		If m_Listener Is Nothing OrElse CType(m_Listener.LocalEndpoint, IPEndPoint).Port <> m_iPort Then
			m_Listener = New TcpListener(IPAddress.Any, m_iPort)
		End If
		Dim iThreadID As Integer = Thread.CurrentThread.ManagedThreadId
		Try
			m_Listener.Start()
			m_bRunning = True
		Catch ex As Exception
			RaiseEvent Status(Me, New TCPServerEventArgs(iThreadID, String.Empty, "Cannot Start Server", True))
			m_bRunning = False
		End Try
		If m_bRunning Then
			m_ListenThread = New Thread(AddressOf DoListen)
			m_ListenThread.Name = "TCP Listen Thread"
			Try
				m_ListenThread.Start()
			Catch ex As Exception
				m_ListenThread = Nothing
				RaiseEvent Status(Me, New TCPServerEventArgs(iThreadID, String.Empty, "Listen Thread Start Failed: " & ex.Message, True))
			End Try
			If Not m_ListenThread Is Nothing Then
				RaiseEvent Status(Me, New TCPServerEventArgs(iThreadID, String.Empty, "Server Started On Port: " & iPort, False))
			Else
				StopServer()
			End If
		End If
		StartServer = m_bRunning
	End Function
	Public Shared Function ConvertStringToByteArray(ByVal stringToConvert As String) As Byte()
		Return (System.Text.Encoding.Default.GetBytes(stringToConvert))
	End Function

	Private Sub DoListen()
		' This is the main server listening loop.
		' It spends all it's time processing
		' listen requests as they come in.
		Try ' Just for the listen thread.
			While m_bRunning
				Dim objClient As TcpClient
				Try
					objClient = m_Listener.AcceptTcpClient
				Catch ex As Exception
					If Not m_bRunning Then Exit While
					objClient = Nothing
				End Try
				If Not objClient Is Nothing Then
					' A client has connected, so 
					' we'll create a session and
					' add it to the list of
					' current sessions.
					Dim objSession As New cKVTCPSession(objClient)
					' Add handlers
					AddHandler objSession.OnDisconnect, AddressOf Session_OnDisconnect
					AddHandler objSession.OnPacketsRecieved, AddressOf Session_OnPacketsRecieved
					AddHandler objSession.Status, AddressOf Session_Status
					' Add to sessions list.
					SyncLock m_objSessionLock
						If Not m_arrSessions.ContainsKey(objSession.Key) Then
							m_arrSessions.Add(objSession.Key, objSession)
						End If
					End SyncLock
					RaiseEvent OnConnect(Me, New TCPServerEventArgs(Thread.CurrentThread.ManagedThreadId, objSession.ClientIP, "Connect: " & objSession.ClientIP, False))
					' Start it, so that it can do it's own thing.
					Try
						objSession.Start(m_szAppPath, m_objQSR)
					Catch ex As Exception

					End Try
				End If
			End While
		Catch ex As ThreadAbortException

		End Try
	End Sub

	Private Sub Session_OnDisconnect(ByVal sender As Object, e As TCPServerEventArgs)
		' A session has currently been disconnected,
		' so we update our lists if required and
		' unhook our events.
		Dim objSession As cKVTCPSession = sender
		RemoveHandler objSession.OnDisconnect, AddressOf Session_OnDisconnect
		RemoveHandler objSession.OnPacketsRecieved, AddressOf Session_OnPacketsRecieved
		RemoveHandler objSession.Status, AddressOf Session_Status

		RaiseEvent OnDisconnect(sender, e)
		' And remove it from the session list.
		SyncLock m_objSessionLock
			If m_arrSessions.ContainsKey(objSession.Key) Then
				m_arrSessions.Remove(objSession.Key)
			End If
		End SyncLock
	End Sub

	Private Sub Session_OnPacketsRecieved(ByVal sender As Object, ByRef e As TCPServerEventArgs)
		RaiseEvent OnPacketsRecieved(sender, e)
	End Sub
	Private Sub Session_Status(ByVal sender As Object, ByVal e As TCPServerEventArgs)
		RaiseEvent Status(sender, e)
	End Sub
	Public Sub CloseAllSessions()
		' Iterate through the sessions and
		' set their abort flag.
		' This will cause the next receive
		' to terminate with a timeout.
		SyncLock m_objSessionLock
			If Not m_arrSessions Is Nothing Then
				If m_arrSessions.Count > 0 Then
					For Each objSession As cKVTCPSession In m_arrSessions.Values
						objSession.AbortSessions = True
					Next
					m_arrSessions.Clear()
				End If
			End If
		End SyncLock
	End Sub

	Public Function StopServer() As Boolean
		Dim iThreadID As Integer = Thread.CurrentThread.ManagedThreadId
		m_bRunning = False
		RaiseEvent Status(Me, New TCPServerEventArgs(iThreadID, String.Empty, "Trying To Stop Server", False))
		CloseAllSessions()
		' Hard close the listener to prevent
		' any further connection requests.
		If Not m_Listener Is Nothing Then
			m_Listener.Stop()
			While m_Listener.Server.Connected
				Thread.Sleep(50)
			End While
		End If
		m_bRunning = False
		RaiseEvent Status(Me, New TCPServerEventArgs(iThreadID, String.Empty, "Server Stopped", False))
		StopServer = True
	End Function

End Class
