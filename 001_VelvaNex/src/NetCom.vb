Imports System.Net
Imports System.Net.Sockets
Imports System.Threading

' ============================================================       NetCom
Public Class NetCom

	Friend _ComProt As String = "TH-NET"
	Friend _ComProtVer As Int16 = 2
	Friend _FirmwareVer As Int16 = 1

	' ====================================== Variables
	Private _TransactionsDataDict As New Dictionary(Of IPAddress, TransactionData)
	Private _Semaphore1 As New Semaphore(1, 1)
	Private _AdaptersDataDict As New Dictionary(Of IPAddress, AdapterData)

	' The counters
	Private _TotalRequestCounter As Integer
	Private _TotalReplyCounter As Integer
	Private _TotalReceivedPacketsCounter As Integer

	' The ports
	Private _LocalPort As Integer
	Private _RemotePort As Integer

	' ====================================== Delegates
	' Incoming DATA
	Friend Event RXEvent(ByVal IP As IPAddress, ByVal Data() As Byte)

	' ====================================== Subs and Functions

	' sub to send answer
	Friend Sub TX(ByVal IP As IPAddress, ByVal Data() As Byte)
		' Held so DataReceived and CloseCom cannot change the dictionaries meanwhile.
		_Semaphore1.WaitOne()
		Try

			' Sends to the IP that sent the request/command from the adapter
			' that has received the request/command but only if the IP is known
			If _TransactionsDataDict.ContainsKey(IP) = True Then
				RequestTrans(IP)
				_AdaptersDataDict(_TransactionsDataDict(IP).AdapterIP).LocalUDPSocketTX.SendTo(Data, Data.Length, SocketFlags.None, _TransactionsDataDict(IP).RemoteIPEndPoint)

			End If

		Catch ex As ArgumentNullException
			Debug.Print("IP value or _TransactionDataDict(IP).Adapter is NULL in Class_NetCom.TX")
		Catch ex As KeyNotFoundException
			Debug.Print("IP value not handled")
		Catch ex As Exception
			ShowException(ex)
		Finally
			_Semaphore1.Release()
		End Try
	End Sub

	' sub to send a message to all broadcast addresses with Directed Broadcasting method
	' the main objective of this is, while in WAN, to send a request of join 
	' to a TH_Host of the LAN to which the node is connected
	Friend Sub FirstTXToWAN(ByVal IPEP As IPEndPoint, ByVal Data() As Byte)

		Try
			' SEND to every broadcast adresses
			For Each p As KeyValuePair(Of System.Net.IPAddress, AdapterData) In _AdaptersDataDict
				' Each adapter has its own Try, so a failure on one still lets the others
				' send.
				Try
					p.Value.LocalUDPSocketTX.SendTo(Data, Data.Length, SocketFlags.None, IPEP)
				Catch ex As ArgumentNullException
					Debug.Print("IP value or _TransactionDataDict(IP).Adapter is NULL in Class_NetCom.TX")
				Catch ex As KeyNotFoundException
					Debug.Print("IP value not handled")
				Catch ex As Exception
					ShowException(ex)
				End Try
			Next
		Catch ex As Exception
			ShowException(ex)
		End Try
	End Sub

	' sub to send a message to all broadcast addresses with Limited Broadcasting method
	' the main objective of this is, while in LAN, to send a request of join 
	' to a TH_Host of the LAN to which the node is connected
	Friend Sub FirstTXToLAN(ByVal Data() As Byte)
		Dim remoteIPEndPoint As IPEndPoint

		Try
			' SEND to every broadcast adresses
			For Each p As KeyValuePair(Of System.Net.IPAddress, AdapterData) In _AdaptersDataDict
				' strange that using an IPEndPoint variable instead of getting it
				' directly from _Adapters results in much less CPU on the audio thread
				' weird.
				remoteIPEndPoint = New IPEndPoint(p.Value.BroadcastAddress, _RemotePort)
				Try
					p.Value.LocalUDPSocketTX.SendTo(Data, Data.Length, SocketFlags.None, remoteIPEndPoint)
				Catch ex As ArgumentNullException
					Debug.Print("IP value or _TransactionDataDict(IP).Adapter is NULL in Class_NetCom.TX")
				Catch ex As KeyNotFoundException
					Debug.Print("IP value not handled")
				Catch ex As Exception
					ShowException(ex)
				End Try
			Next
		Catch ex As Exception
			ShowException(ex)
		End Try
	End Sub

	' Counters management
	Friend Sub GetConnectionStats(ByVal IP As IPAddress, ByRef RequestCounter As Integer, ByRef ReplyCounter As Integer)
		' An unknown address reports zero for both counters.
		If _TransactionsDataDict.ContainsKey(IP) = True Then
			RequestCounter = _TransactionsDataDict(IP).RequestCounter
			ReplyCounter = _TransactionsDataDict(IP).ReplyCounter
		Else
			RequestCounter = 0
			ReplyCounter = 0
		End If
	End Sub

	Friend Sub RequestTrans(ByVal IP As IPAddress)
		Dim NewTransactionData As TransactionData

		If _TransactionsDataDict.ContainsKey(IP) = False Then
			NewTransactionData = New TransactionData
			NewTransactionData.AdapterIP = _TransactionsDataDict(IP).AdapterIP
			_TransactionsDataDict.Add(IP, NewTransactionData)
		End If

		_TransactionsDataDict(IP).RequestCounter += 1
		_TotalRequestCounter += 1
	End Sub

	Friend Sub ReplyTrans(ByVal IP As IPAddress)
		If _TransactionsDataDict.ContainsKey(IP) = True Then
			' Counts only for known addresses. Unknown ones are ignored.
			_TransactionsDataDict(IP).ReplyCounter += 1
			_TotalReplyCounter += 1
		End If
	End Sub

	Friend Sub GetTotalConnectionsStats(ByRef RequestCounter As Integer, ByRef ReplyCounter As Integer)
		RequestCounter = _TotalRequestCounter
		ReplyCounter = _TotalReplyCounter
	End Sub

	Friend Sub ResetConnectionsStats()
		' Entries are kept and only zeroed, so known senders can still be replied to.
		For Each p As KeyValuePair(Of IPAddress, TransactionData) In _TransactionsDataDict
			p.Value.RequestCounter = 0
			p.Value.ReplyCounter = 0
		Next

		_TotalRequestCounter = 0
		_TotalReplyCounter = 0
		_TotalReceivedPacketsCounter = 0
	End Sub

	' Opens communication port
	Private Function OpenCom(ByVal IPv4UnicastAddress As IPAddress, ByVal IPv4BroadcastAddress As IPAddress, ByVal IPv4NetworkMask As IPAddress, ByVal LocalPort As Integer, ByVal RemotePort As Integer) As Boolean
		Dim result As Boolean = False

		' An address that is already open is skipped and returns False, so a rescan opens only
		' new adapters.
		If _AdaptersDataDict.ContainsKey(IPv4UnicastAddress) = False Then
			Dim LocalUDPSocketRX As Sockets.Socket = Nothing
			Try
				' open the adapter
				Dim localIPEndPoint As New IPEndPoint(IPAddress.Any, LocalPort)
				Dim SenderRemote As EndPoint = New IPEndPoint(0, 0)

				LocalUDPSocketRX = New Sockets.Socket(Sockets.AddressFamily.InterNetwork, Sockets.SocketType.Dgram, Sockets.ProtocolType.Udp)
				Dim MyUdpState As New UdpState
				Dim AdapterData As New AdapterData
				' One socket both receives and sends, so replies come back to the socket that
				' reads. It binds the wildcard address, as Linux delivers broadcasts only there,
				' and may send to the broadcast address. ReuseAddress lets every adapter bind the
				' same port.
				LocalUDPSocketRX.SetSocketOption(SocketOptionLevel.Socket, SocketOptionName.ReuseAddress, True)
				LocalUDPSocketRX.SetSocketOption(SocketOptionLevel.Socket, SocketOptionName.Broadcast, True)
				LocalUDPSocketRX.Bind(localIPEndPoint)
				MyUdpState.udps = LocalUDPSocketRX
				MyUdpState.adapter = IPv4UnicastAddress
				MyUdpState.ep = SenderRemote
				LocalUDPSocketRX.BeginReceiveFrom(AdapterData.LocalUDPSocketBuffer, 0, AdapterData.LocalUDPSocketBuffer.Length, SocketFlags.None, SenderRemote, AddressOf DataReceived, MyUdpState)
				_AdaptersDataDict.Add(IPv4UnicastAddress, AdapterData)
				_AdaptersDataDict(IPv4UnicastAddress).LocalUDPSocketRX = LocalUDPSocketRX
				_AdaptersDataDict(IPv4UnicastAddress).LocalUDPSocketTX = LocalUDPSocketRX
				' Shared by all adapters, so the last adapter opened sets the ports used for
				' LAN broadcasts and for reopening.
				_LocalPort = LocalPort
				_RemotePort = RemotePort
				_AdaptersDataDict(IPv4UnicastAddress).BroadcastAddress = IPv4BroadcastAddress
				result = True

			Catch ex As SocketException
				Debug.Print("UDP port" & LocalPort.ToString & " already used on adapter " & IPv4UnicastAddress.ToString)
				If LocalUDPSocketRX IsNot Nothing Then LocalUDPSocketRX.Close()
			Catch ex As Exception
				ShowException(ex)
			End Try
		End If
		Return (result)
	End Function

	' Closes initialized ports
	Private Sub CloseCom()

		' Held while closing and clearing so DataReceived cannot be inside its dictionary update.
		' Closing makes pending receives complete, and DataReceived handles the resulting
		' ObjectDisposedException.
		_Semaphore1.WaitOne()

		For Each p As KeyValuePair(Of IPAddress, AdapterData) In _AdaptersDataDict
			p.Value.LocalUDPSocketRX.Close()
		Next

		_AdaptersDataDict.Clear()
		_TransactionsDataDict.Clear()

		'the semaphore needs to be released in the close down routine
		'in order to allow all the waiting threads to wakeup and re-cycle to their end
		_Semaphore1.Release()

		_TotalRequestCounter = 0
		_TotalReplyCounter = 0
		_TotalReceivedPacketsCounter = 0

	End Sub

	' Receives data
	Private Sub DataReceived(ByVal ar As IAsyncResult)

		Try

			' get UDP state
			Dim udps As Socket = CType(ar.AsyncState, UdpState).udps
			Dim adapter As IPAddress = CType(ar.AsyncState, UdpState).adapter
			Dim ep As EndPoint = CType(ar.AsyncState, UdpState).ep

			' Get the received data
			Dim BytesReceived As Integer = udps.EndReceiveFrom(ar, ep)

			' copy the received data to a buffer which will be passed to the RX event,
			' so that the original one may be re-used for subsequent receive
			Dim data() As Byte = _AdaptersDataDict(adapter).LocalUDPSocketBuffer
			' ReDim Preserve allocates a new array of BytesReceived bytes and copies into it,
			' so data no longer shares the adapter buffer. This must happen before the receive
			' is re-armed below, because the next packet overwrites that buffer. A 0-byte
			' datagram gives ReDim data(-1), an empty array.
			ReDim Preserve data(BytesReceived - 1)

			' call again the class assync function of received data
			_AdaptersDataDict(adapter).LocalUDPSocketRX.BeginReceiveFrom(_AdaptersDataDict(adapter).LocalUDPSocketBuffer, 0, _AdaptersDataDict(adapter).LocalUDPSocketBuffer.Length, SocketFlags.None, ep, AddressOf DataReceived, ar.AsyncState)

			' avoid many messages at the same time if waht precedes is in some how time consuming
			_Semaphore1.WaitOne()

			' get the IP adress of the received packet from the IP end point
			Dim IP As IPAddress = CType(ep, IPEndPoint).Address

			' Only the first packet from an address records the receiving adapter. Later
			' packets from the same address on another adapter keep the first one.
			If _TransactionsDataDict.ContainsKey(IP) = False Then
				Dim NewTransactionData As New TransactionData
				NewTransactionData.RemoteIPEndPoint = CType(ep, IPEndPoint)
				NewTransactionData.AdapterIP = adapter
				NewTransactionData.ReplyCounter = 0
				NewTransactionData.RequestCounter = 0
				_TransactionsDataDict.Add(IP, NewTransactionData)
			End If

			' Refreshed on every packet, so replies go to the port the sender used last, not
			' the one from its first packet.
			_TransactionsDataDict(IP).RemoteIPEndPoint = CType(ep, IPEndPoint)
			ReplyTrans(IP)

			_Semaphore1.Release()

			_TotalReceivedPacketsCounter += 1

			RaiseEvent RXEvent(IP, data)

		Catch ex As SocketException
			' A socket error drops every adapter and reopens them with the ports stored by the
			' last successful OpenCom.
			CloseAdapters()
			ScanAdapters(_LocalPort, _RemotePort)
		Catch ex As ObjectDisposedException
			Debug.Print("socket EndReceiveFrom() is called after socket Close() but too late because the latter already disposes all socket resources")
		Catch ex As Exception
			ShowException(ex)
		End Try

	End Sub

	Private Class UdpState
		Friend udps As Socket
		Friend adapter As IPAddress
		Friend ep As EndPoint
	End Class

	' Class to associate and store counters
	Private Class TransactionData
		Friend RequestCounter As Integer
		Friend ReplyCounter As Integer
		Friend AdapterIP As IPAddress
		Friend RemoteIPEndPoint As IPEndPoint
	End Class

	' Class to associate ports with adapters
	Private Class AdapterData
		Friend LocalUDPSocketRX As Socket
		Friend LocalUDPSocketTX As Socket
		''' <summary>
		''' Upper bound 65507 gives 65508 bytes, enough for the largest IPv4 UDP payload of
		''' 65507 bytes.
		''' </summary>
		Friend LocalUDPSocketBuffer(65507) As Byte
		Friend BroadcastAddress As IPAddress
	End Class

	' Function to open all communication ports
	Private Function OpenAdapters(ByVal LocalPort As Integer, ByVal RemotePort As Integer) As Integer
		Dim adapters() As System.Net.NetworkInformation.NetworkInterface = NetworkInformation.NetworkInterface.GetAllNetworkInterfaces()
		Dim Count As Integer
		For Each a As System.Net.NetworkInformation.NetworkInterface In adapters
			' Only adapters that are up and are Ethernet, Gigabit Ethernet or 802.11 are
			' considered.
			If a.OperationalStatus = NetworkInformation.OperationalStatus.Up And (a.NetworkInterfaceType = NetworkInformation.NetworkInterfaceType.Ethernet Or a.NetworkInterfaceType = NetworkInformation.NetworkInterfaceType.GigabitEthernet Or a.NetworkInterfaceType = NetworkInformation.NetworkInterfaceType.Wireless80211) Then
				' Extracts IP address and mask
				Dim sourceAddress As IPAddress = IPAddress.Loopback
				Dim sourceMask As IPAddress = IPAddress.Loopback
				For Each u As System.Net.NetworkInformation.UnicastIPAddressInformation In a.GetIPProperties.UnicastAddresses
					' If an adapter has several IPv4 addresses, the last one listed wins.
					If u.Address.AddressFamily = Sockets.AddressFamily.InterNetwork Then
						sourceAddress = u.Address
						sourceMask = u.IPv4Mask
					End If
				Next
				' Calculates broadcast
				Dim ipb() As Byte = sourceAddress.GetAddressBytes
				Dim ipm() As Byte = sourceMask.GetAddressBytes
				Dim ipo() As Byte = sourceAddress.GetAddressBytes
				For i As Integer = 0 To 3
					ipo(i) = ipb(i) Or (Not ipm(i))
				Next
				Dim ipa As New IPAddress(ipo)
				' Opens the adapter
				If OpenCom(sourceAddress, ipa, sourceMask, LocalPort, RemotePort) Then Count += 1
			End If
		Next
		' Counts only adapters opened by this call, not those already open.
		Return Count
	End Function

	' Closes all communication ports
	Friend Sub CloseAdapters()
		CloseCom()
	End Sub

	' Opens all communication ports
	Friend Function ScanAdapters(ByVal LocalPort As Integer, ByVal RemotePort As Integer) As Integer
		Return OpenAdapters(LocalPort, RemotePort)
	End Function

	' Returns the adapter from which the data of an IP address was received
	Friend Function GetAdapterFromIP(ByVal IP As IPAddress) As IPAddress
		Dim result As IPAddress = Nothing
		' Nothing when no packet from IP has been received.
		If _TransactionsDataDict.ContainsKey(IP) = True Then result = _TransactionsDataDict(IP).AdapterIP
		Return result
	End Function

	Friend Sub ShowException(ByVal ex As Exception)
		Debug.Print(ex.StackTrace)
		Debug.Print(ex.Message)
	End Sub

End Class
