Imports System.Net.Sockets
Imports System.Threading
''' <summary>
''' Wraps one connected TcpClient and reports each send, receive and close through events whose args
''' carry the calling thread id and the remote endpoint text.
''' </summary>
Public Class cKVTCPClient
	Private m_objTCPClient As TcpClient
	Public Event OnSendData(ByVal sender As Object, ByVal e As cKVTCPServer.TCPServerEventArgs)
	Public Event OnRecieveData(ByVal sender As Object, ByVal e As cKVTCPServer.TCPServerEventArgs)
	Public Event OnDisconnect(ByVal sender As Object, ByVal e As cKVTCPServer.TCPServerEventArgs)

	Public Sub New(ByVal objClient As TcpClient)
		m_objTCPClient = objClient
		' The field initialiser has already run, so a new client starts with a 30 ms socket
		' receive timeout, since TcpClient.ReceiveTimeout is in milliseconds.
		m_objTCPClient.ReceiveTimeout = m_iReceiveTimeout
	End Sub
	Public ReadOnly Property IPAddress() As String
		Get
			Dim szIPAddress As String = "0.0.0.0"
			If Not m_objTCPClient Is Nothing AndAlso Not m_objTCPClient.Client Is Nothing Then
				Try
					szIPAddress = m_objTCPClient.Client.RemoteEndPoint.ToString
				Catch ex As Exception

				End Try
			End If
			IPAddress = szIPAddress
		End Get
	End Property
	Public Enum eErrorCode As Integer
		eNone = 0
		eTimeOut = 1
		eDisconnected = 2
	End Enum
	''' <summary>
	''' Accumulates raw bytes for one reply until it ends in a line feed, then exposes the text and
	''' its Chr(4)-separated fields.
	''' </summary>
	Public Class cGetPacketResult
		Public m_eErrorCode As eErrorCode
		Public m_szData As String
		Private m_arrBytes() As Byte

		''' <summary>
		''' Fields are numbered from 1. For Data "A" &amp; Chr(4) &amp; "12", field 1 is "A" and
		''' field 2 is "12". Field 0 or any number past the end gives an empty string.
		''' </summary>
		Default Public ReadOnly Property ReplyString(iField As Integer) As String
			Get
				ReplyString = String.Empty
				Dim arrReply() As String = Data.Split(Chr(4))
				Try
					ReplyString = arrReply(iField - 1)
				Catch ex As Exception
					ReplyString = String.Empty
				End Try
			End Get
		End Property
		''' <summary>
		''' Uses Visual Basic's implicit string-to-Double conversion, so an empty or non-numeric
		''' field yields 0.
		''' </summary>
		Public ReadOnly Property ReplyDouble(iField As Integer) As Double
			Get
				ReplyDouble = 0
				Try
					ReplyDouble = ReplyString(iField)
				Catch ex As Exception
					ReplyDouble = 0
				End Try
			End Get
		End Property

		Public ReadOnly Property Data() As String
			Get
				If m_szData Is Nothing Then
					Data = String.Empty
				Else
					Data = m_szData
				End If
			End Get
		End Property
		Public Sub AddData(arrBytes() As Byte, lBytesToAdd As Integer)
			AddToArray(arrBytes, m_arrBytes, lBytesToAdd)
		End Sub
		''' <summary>
		''' Reading this property rebuilds m_szData, so Data is only filled after a check that
		''' returns True. The trailing line feed is dropped and each other byte becomes one
		''' character through Chr; a carriage return before the line feed is kept.
		''' </summary>
		Public ReadOnly Property PacketComplete() As Boolean
			Get
				m_szData = String.Empty
				If Not m_arrBytes Is Nothing AndAlso m_arrBytes.Length > 0 AndAlso m_arrBytes(m_arrBytes.Length - 1) = Asc(vbLf) Then
					For iL As Integer = 0 To m_arrBytes.Length - 2
						m_szData &= Chr(m_arrBytes(iL))
					Next
					PacketComplete = True
				Else
					PacketComplete = False
				End If
			End Get
		End Property

		''' <summary>
		''' Appends the first lBytesToAdd bytes of arrToAdd. For example, a 3-byte buffer plus 5 new
		''' bytes grows to 8, and the copy starts at index 3.
		''' </summary>
		Private Sub AddToArray(ByVal arrToAdd() As Byte, ByRef arrMain() As Byte, ByVal lBytesToAdd As Long)
			Dim lCurrent As Long
			If Not arrMain Is Nothing Then
				lCurrent = arrMain.Length
				ReDim Preserve arrMain(lCurrent + lBytesToAdd - 1)
			Else
				ReDim arrMain(lBytesToAdd - 1)
			End If
			System.Array.Copy(arrToAdd, 0, arrMain, lCurrent, lBytesToAdd)
		End Sub

	End Class
	''' <summary>
	''' Reads chunks until the buffered bytes end in a line feed. It returns early with
	''' eDisconnected or eTimeOut; a complete packet keeps the default eNone.
	''' </summary>
	Public Function GetPacket(ByVal iTimeOutSecs As Integer) As cGetPacketResult
		Dim iResult As Integer
		Dim objGetPacketResult As New cGetPacketResult
		Dim objWait As New cWaitTimer(0)
		Dim lRecvSoFar As Long = 0
		Dim arrData(1024) As Byte
		objGetPacketResult.m_szData = String.Empty
		While True
			If Not Connected Then
				objGetPacketResult.m_eErrorCode = eErrorCode.eDisconnected
				Return objGetPacketResult
			End If
			objWait.TimeOutSeconds = iTimeOutSecs
			arrData.Initialize()
			iResult = -1
			' A 10 ms socket timeout keeps each Receive call short, since Receive is only called
			' once Available reports data.
			ReceiveTimeOut = 10
			' Wait until data is available and
			' we've not run out of time.
			While iResult < 1 AndAlso Not objWait.TimerNowDue
				iResult = Available
				If iResult >= 1 Then
					Exit While
				End If
				If Not Connected Then
					objGetPacketResult.m_eErrorCode = eErrorCode.eDisconnected
					Return objGetPacketResult
				End If
				Thread.Sleep(10)
			End While
			If iResult < 1 Then
				objGetPacketResult.m_eErrorCode = eErrorCode.eTimeOut
				Return objGetPacketResult
			End If
			arrData.Initialize()
			Try
				iResult = Receive(arrData)
			Catch ex As Exception
				iResult = -1
				objGetPacketResult.m_eErrorCode = eErrorCode.eTimeOut
				Exit While
			End Try
			' Receive returns -1 on failure and 0 when the peer has closed; only real data reaches
			' AddData and the completeness check.
			If iResult <> -1 Then
				lRecvSoFar += iResult
				objGetPacketResult.AddData(arrData, iResult)
				If objGetPacketResult.PacketComplete Then
					Exit While
				End If
			End If
		End While
		Return objGetPacketResult
	End Function
	Public ReadOnly Property Connected() As Boolean
		Get
			Dim bConnected As Boolean = False
			Try
				' Socket.Connected reflects the state as of the last socket operation, and any
				' exception counts as not connected.
				bConnected = m_objTCPClient.Client.Connected
			Catch ex As Exception
				bConnected = False
			End Try
			Connected = bConnected
		End Get
	End Property
	Private Function ConvertStringToByteArray(ByVal stringToConvert As String) As Byte()
		Return (System.Text.Encoding.Default.GetBytes(stringToConvert))
	End Function
	''' <summary>
	''' OnSendData fires before the attempt. If the send throws, it fires a second time with the
	''' error flag set, and the method returns -1; otherwise it returns the byte count the socket
	''' accepted.
	''' </summary>
	Public Function Send(ByVal szData As String) As Integer
		Dim iResult As Integer
		Dim arrByteData() As Byte = ConvertStringToByteArray(szData)
		RaiseEvent OnSendData(Me, New cKVTCPServer.TCPServerEventArgs(Thread.CurrentThread.ManagedThreadId, IPAddress, "Sending: " & szData, False))
		Try
			iResult = m_objTCPClient.Client.Send(arrByteData, 0, arrByteData.Length, SocketFlags.None)
		Catch ex As Exception
			iResult = -1
			RaiseEvent OnSendData(Me, New cKVTCPServer.TCPServerEventArgs(Thread.CurrentThread.ManagedThreadId, IPAddress, "Failed To Send: " & szData & " Ex: " & ex.Message, True))
		End Try
		Send = iResult
	End Function
	Public Function SendAndGetReply(szData As String, iTimeout As Integer) As cGetPacketResult
		Send(szData)
		Return GetPacket(iTimeout)
	End Function
	Private m_iReceiveTimeout As Integer = 30
	Public Property ReceiveTimeOut() As Integer
		Get
			ReceiveTimeOut = m_iReceiveTimeout
		End Get
		Set(value As Integer)
			' The socket is only updated when the value changes, and any failure there is ignored,
			' leaving the stored value changed anyway.
			If m_iReceiveTimeout <> value Then
				m_iReceiveTimeout = value
				If Not m_objTCPClient Is Nothing Then
					Try
						m_objTCPClient.ReceiveTimeout = m_iReceiveTimeout
					Catch ex As Exception

					End Try
				End If
			End If
		End Set
	End Property

	Public Function Receive(ByRef bytes() As Byte) As Integer
		' This seems a nicer way to receive data
		' from the socket. bytes is preinitialised
		' to the largest number of bytes that may 
		' be received, so it should always be large 
		' enough to fit everything, but it may return 
		' less. If it returns -1, then the receive
		' failed.
		Dim iResult As Integer
		Try
			iResult = m_objTCPClient.Client.Receive(bytes, 0, bytes.Length, SocketFlags.None)
		Catch ex As Exception
			iResult = -1
		End Try
		' The event text is decoded with the system default encoding, the same one Send uses to
		' encode.
		If iResult > 0 Then
			Dim szBytes As String = System.Text.Encoding.Default.GetString(bytes, 0, iResult)
			RaiseEvent OnRecieveData(Me, New cKVTCPServer.TCPServerEventArgs(Thread.CurrentThread.ManagedThreadId, IPAddress, "Recv: " & szBytes, False))
		End If
		Receive = iResult
	End Function


	Public ReadOnly Property Available() As Integer
		Get
			Dim iResult As Integer = 0
			If Not m_objTCPClient Is Nothing AndAlso Not m_objTCPClient.Client Is Nothing Then
				Try
					iResult = m_objTCPClient.Client.Available
				Catch ex As Exception
					iResult = 0
				End Try
			End If
			Available = iResult
		End Get
	End Property

	Public Sub Close()
		If Not m_objTCPClient Is Nothing Then
			Try
				m_objTCPClient.Close()
			Catch ex As Exception
			End Try
		End If
		' OnDisconnect is raised even when there was no client or closing it threw.
		RaiseEvent OnDisconnect(Me, New cKVTCPServer.TCPServerEventArgs(Thread.CurrentThread.ManagedThreadId, IPAddress, "Disconnected", False))
	End Sub
End Class
