Option Explicit On
Option Strict On
Option Infer Off

Imports System.Net
Imports System.Net.Sockets

''' <summary>
''' Owns one socket per opened IPv4 adapter, which both receives and sends, plus one transaction
''' record per remote IP that has sent a packet. Those records hold the reply endpoint and the
''' per-device counters.
''' </summary>
Public Class NetCom

    'VALUES ON INSTANTIATION OF A NETCOM OBJECT, DO NOT MODIFY
    Friend _ComProt As String = "TH-NET"
    ''' <summary>
    ''' These values are written into every outgoing header. The receive filter compares against
    ''' _ComProt, so changing it changes which packets are accepted.
    ''' </summary>
    Friend _ComProtVer As Int16 = 1
    Friend _FirmwareVer As Int16 = 1

    'DATA STRUCTURE USED BY NETCOM
    Private _TransactionsDataDict As New Dictionary(Of System.Net.IPAddress, TransactionData)
    ''' <summary>
    ''' Guards the dictionaries in TX, DataReceived and CloseCom. Only one holder at a time.
    ''' </summary>
    Private _Semaphore1 As New Threading.Semaphore(1, 1)
    Private _AdaptersDataDict As New Dictionary(Of System.Net.IPAddress, AdapterData)
    Private _TotalRequestCounter As Int32
    Private _TotalReplyCounter As Int32
    Private _TotalReceivedPacketsCounter As Int32

    'LOCAL VARIABLES USED BY NETCOM
    Private _LocalPort As Int32
    Private _RemotePort As Int32

    'TX FUNCTION, SEND A PACKET TO ONE DEVICE
    Friend Sub TX(ByVal IP As System.Net.IPAddress, ByVal Data As Byte())

        'LOCK THE SEMAPHORE SO DATARECEIVED AND CLOSECOM CANNOT CHANGE THE DICTIONARIES MEANWHILE
        _Semaphore1.WaitOne()
        Try

            ' A device can be addressed only after a packet from it has arrived, because
            ' DataReceived creates the record that holds its adapter and endpoint. For an unknown
            ' IP nothing is sent and nothing is counted.
            If _TransactionsDataDict.ContainsKey(IP) Then
                'UPDATE REQUEST COUNTERS
                RequestTrans(IP)
                'TRANSMIT PACKET READY  
                _AdaptersDataDict.Item(_TransactionsDataDict.Item(IP).AdapterIP).LocalUDPSocketTX.SendTo(Data, Data.Length, Net.Sockets.SocketFlags.None, _TransactionsDataDict.Item(IP).RemoteIPEndPoint)
            End If
        Catch ex1 As ArgumentNullException
        Catch ex2 As KeyNotFoundException
        Catch ex As Exception
            ShowException(ex)
        Finally
            _Semaphore1.Release()
        End Try
    End Sub

    'DEDICATED TX FUNCTIONS FOR WAN AND LAN
    Friend Sub FirstTXToWAN(ByVal IP As System.Net.IPAddress, ByVal Port As Int32, ByVal Data As Byte())
        ' The same packet goes out through every adapter's send socket to one fixed endpoint. The
        ' OS route decides which copy actually leaves.
        Dim RemoteEndPoint As New IPEndPoint(IP, Port)
        For Each Adapter As KeyValuePair(Of System.Net.IPAddress, AdapterData) In _AdaptersDataDict
            Try
                'TRANSMIT PACKET READY  
                Adapter.Value.LocalUDPSocketTX.SendTo(Data, Data.Length, Net.Sockets.SocketFlags.None, RemoteEndPoint)
            Catch ex1 As ArgumentNullException
            Catch ex2 As KeyNotFoundException
            Catch ex As Exception
                ShowException(ex)
            End Try
        Next
    End Sub

    ''' <summary>
    ''' Each adapter broadcasts on its own subnet at _RemotePort, which is the remote port from the
    ''' last successful OpenCom. A failing adapter does not stop the others.
    ''' </summary>
    Friend Sub FirstTXToLAN(ByVal Data As Byte())
        For Each Adapter As KeyValuePair(Of System.Net.IPAddress, AdapterData) In _AdaptersDataDict
            'CHOOSE IP ADDRESS AND PORT FOR TRANSACTION
            Dim RemoteEndPoint As New IPEndPoint(Adapter.Value.BroadcastAddress, _RemotePort)
            Try
                'TRANSMIT PACKET READY  
                Adapter.Value.LocalUDPSocketTX.SendTo(Data, Data.Length, Net.Sockets.SocketFlags.None, RemoteEndPoint)
            Catch ex1 As ArgumentNullException
            Catch ex2 As KeyNotFoundException
            Catch ex As Exception
                ShowException(ex)
            End Try
        Next
    End Sub

    'ADAPTERS DATA WILL BE SET IN OPEN FUNCTION AND FREED IN CLOSE FUNCTION
    Private Class UdpState
        Friend udps As System.Net.Sockets.Socket
        Friend adapter As IPAddress
        Friend ep As EndPoint
    End Class

    Private Class TransactionData
        Friend RequestCounter As Int32
        Friend ReplyCounter As Int32
        Friend AdapterIP As IPAddress
        Friend RemoteIPEndPoint As IPEndPoint
    End Class

    Private Class AdapterData
        Friend LocalUDPSocketRX As Net.Sockets.Socket
        Friend LocalUDPSocketTX As Net.Sockets.Socket
        ''' <summary>
        ''' The upper bound is 1416, so the buffer is 1417 bytes. A longer datagram does not fit in
        ''' one receive.
        ''' </summary>
        Friend LocalUDPSocketBuffer(1416) As Byte
        Friend BroadcastAddress As IPAddress
    End Class

    'RX FUNCTIONS
    Friend Event RXEvent(ByVal IP As IPAddress, ByVal Data As Byte())

    'CALLED BY SERVER OR CLIENT OBJECT AFTER A SCAN OR NEW TX
    Friend Sub GetConnectionStats(ByVal IP As IPAddress, ByRef RequestCounter As Int32, ByRef ReplyCounter As Int32)
        RequestCounter = 0
        ReplyCounter = 0
        ' An IP never seen reports 0 for both counters.
        If _TransactionsDataDict.ContainsKey(IP) Then
            RequestCounter = _TransactionsDataDict.Item(IP).RequestCounter
            ReplyCounter = _TransactionsDataDict.Item(IP).ReplyCounter
        End If
    End Sub

    'CALLED ONLY BY NETCOM
    Friend Sub RequestTrans(ByVal IP As IPAddress)
        If Not _TransactionsDataDict.ContainsKey(IP) Then
            Dim NewTransactionData As New TransactionData
            NewTransactionData.AdapterIP = _TransactionsDataDict.Item(IP).AdapterIP
            _TransactionsDataDict.Add(IP, NewTransactionData)
        End If
        _TransactionsDataDict.Item(IP).RequestCounter += 1
        _TotalRequestCounter += 1
    End Sub


    'ONLY CALLED BY NETCOM
    Friend Sub ReplyTrans(ByVal IP As IPAddress)
        If _TransactionsDataDict.ContainsKey(IP) Then
            _TransactionsDataDict.Item(IP).ReplyCounter += 1
            _TotalReplyCounter += 1
        End If
    End Sub

    'ONLY CALLED BY CLIENTS
    Friend Sub GetTotalConnectionsStats(ByRef RequestCounter As Int32, ByRef ReplyCounter As Int32)
        RequestCounter = _TotalRequestCounter
        ReplyCounter = _TotalReplyCounter
    End Sub

    'ONLY CALLED BY CLIENTS
    Friend Sub ResetConnectionsStats()
        ' Counters are zeroed but transaction entries are kept, so known devices stay addressable.
        For Each ConnectionTransaction As KeyValuePair(Of IPAddress, TransactionData) In _TransactionsDataDict
            ConnectionTransaction.Value.RequestCounter = 0
            ConnectionTransaction.Value.ReplyCounter = 0
        Next
        _TotalRequestCounter = 0
        _TotalReplyCounter = 0
        _TotalReceivedPacketsCounter = 0
    End Sub

    'OPEN ADAPTERS CALLS A DEDICATED SUBFUNCTION FOR EACH ADAPTER
    'IDEALLY SOCKETS WOULD BE SET TO EXCLUSIVE AUTOBINDED ENDPOINT BUT
    'BROADCAST ADDRESS MUST BE USED OUTSIDE NETCOM CLASS
    'SO I DECIDED TO USE ROUND ROBIN PORT ASSIGNEMENT TO AVOID WINDOWS AUTOMATIC SOCKET ASSIGNMENT
    Private Function OpenCom(ByVal IPv4UnicastAddress As IPAddress, ByVal IPv4BroadcastAddress As IPAddress, ByVal IPv4NetworkMask As IPAddress, ByVal LocalPort As Int32, ByVal RemotePort As Int32) As Boolean
        'BY DEFAULT ASSUME OPEN FAILED, IN CASE A TRAGEDY OCCUR, THE CURRENT ADAPTER COMMUNICATION WON'T BE KILLED
        Dim OpenSuccess As Boolean = False

        'IF THIS IP COM OBJECT DOES NOT EXISTS
        If Not _AdaptersDataDict.ContainsKey(IPv4UnicastAddress) Then
            Dim RXUdpSocket As Net.Sockets.Socket = Nothing
            Try
                Dim LocalEndPoint As New IPEndPoint(IPAddress.Any, LocalPort)
                'SPECIAL ENDPOINT RX ASYNC MUST BE SET ANY IP AND ANY PORT
                'ANY IP  ANY PORT ARE SET BY 0 ON THE IP AND ON THE PORT
                ' The any-address endpoint is a placeholder. EndReceiveFrom replaces it with the
                ' real sender.
                Dim EpAsync As EndPoint = New IPEndPoint(0, 0)

                'CREATE HIGH PERFORMANCE UDP BINDED SOCKETS
                RXUdpSocket = New Net.Sockets.Socket(Net.Sockets.AddressFamily.InterNetwork, Net.Sockets.SocketType.Dgram, Net.Sockets.ProtocolType.Udp)

                'INITIALIZE UDP STATE PER EACH OPENED INTERFACE
                Dim UdpStateStructure As New UdpState

                Dim NewAdapter As New AdapterData
                ' One socket both receives and sends, so replies come back to the socket that
                ' reads. It binds the wildcard address, as Linux delivers broadcasts only there,
                ' and may send to the broadcast address. ReuseAddress lets every adapter bind the
                ' same port.
                RXUdpSocket.SetSocketOption(Net.Sockets.SocketOptionLevel.Socket, Net.Sockets.SocketOptionName.ReuseAddress, True)
                RXUdpSocket.SetSocketOption(Net.Sockets.SocketOptionLevel.Socket, Net.Sockets.SocketOptionName.Broadcast, True)
                RXUdpSocket.Bind(LocalEndPoint)

                ' This state object travels with every receive on this adapter, so DataReceived
                ' knows which adapter and buffer the packet used.
                UdpStateStructure.udps = RXUdpSocket
                UdpStateStructure.adapter = IPv4UnicastAddress
                UdpStateStructure.ep = EpAsync

                'SET THE ASYNCHRONOUS RECEIVE DELEGATE BEGIN RECEIVE
                RXUdpSocket.BeginReceiveFrom(NewAdapter.LocalUDPSocketBuffer, 0, NewAdapter.LocalUDPSocketBuffer.Length, SocketFlags.None, EpAsync, AddressOf DataReceived, UdpStateStructure)

                'ADD THE ADAPTER DATA OBJECTS AS NEW ENTRY IN THE DICTIONARY
                _AdaptersDataDict.Add(IPv4UnicastAddress, NewAdapter)
                ' Returns False without touching anything if the address is already open. A rescan
                ' therefore opens only new adapters and leaves running ones alone.
                _AdaptersDataDict.Item(IPv4UnicastAddress).LocalUDPSocketRX = RXUdpSocket
                _AdaptersDataDict.Item(IPv4UnicastAddress).LocalUDPSocketTX = RXUdpSocket
                _LocalPort = LocalPort
                _RemotePort = RemotePort

                _AdaptersDataDict.Item(IPv4UnicastAddress).BroadcastAddress = IPv4BroadcastAddress

                'SET OPEN SUCCESS
                OpenSuccess = True
            Catch ex As Net.Sockets.SocketException
                If RXUdpSocket IsNot Nothing Then RXUdpSocket.Close()
            Catch ex As Exception
                ShowException(ex)
            End Try
        End If

        'RETURN IF STARTED OR NOT
        Return OpenSuccess
    End Function

    Private Sub CloseCom()
        'LOCK THE SEMAPHORE FOR THREAD SAFETY
        _Semaphore1.WaitOne()

        'CLOSE ALL UDP SOCKETS
        For Each Adapter As KeyValuePair(Of IPAddress, AdapterData) In _AdaptersDataDict
            Adapter.Value.LocalUDPSocketRX.Close()
        Next

        'CLEANUP ALL TRANSACTION AND ADAPTER DATABASES
        _AdaptersDataDict.Clear()
        _TransactionsDataDict.Clear()

        'RELEASE THE SEMAPHORE
        _Semaphore1.Release()

        _TotalRequestCounter = 0
        _TotalReplyCounter = 0
        _TotalReceivedPacketsCounter = 0
    End Sub

    'DATA RECEIVED IS CALLED AT EACH PACKET RECEIVED (ON MULTIPLE INTERFACES)
    Private Sub DataReceived(ByVal ar As IAsyncResult)
        'ADD A TRY BLOCK FOR CONTINUOUS SAFE RECEIVE OF UDP PACKETS WITHOUT APPLICATION CRASH
        Try
            'THE STATE UDP STRUCTURE MUST BE RETRIVED AS AR ASYNCSTATE WITH A CAST
            Dim s As Socket = CType(ar.AsyncState, UdpState).udps
            ' This runs on a socket callback thread, not the UI thread, and so do the RXEvent
            ' handlers. ReDim Preserve allocates a new array, so the received bytes are copied out
            ' before receive is re-armed on the shared buffer. Swapping those two steps would let
            ' the next packet overwrite the one being parsed. A zero-length datagram gives an
            ' empty array.
            Dim Adapter As IPAddress = CType(ar.AsyncState, UdpState).adapter
            Dim sender As EndPoint = CType(ar.AsyncState, UdpState).ep

            'INITIALIZE THE END POINT THAT'LL GUIDE THE TRANSACTION
            Dim Len As Int32 = s.EndReceiveFrom(ar, sender)

            'READ LENGTH BYTES INTO AN ARRAY OF 'RECIEVEDBYTES'
            Dim ReceivedBytes() As Byte = _AdaptersDataDict.Item(Adapter).LocalUDPSocketBuffer

            'REDUCE THE ARRAY TO ITS RECEIVED LENGHT
            ReDim Preserve ReceivedBytes(0 To Len - 1)

            'NOW THAT THE PACKET HAS BEEN COPIED ALL THE RIGHTS ON THE UDPSTATE BUILT-IN BUFFER
            'CALL AGAIN ASYNC RECEIVE FUNCTION
            _AdaptersDataDict.Item(Adapter).LocalUDPSocketRX.BeginReceiveFrom(_AdaptersDataDict.Item(Adapter).LocalUDPSocketBuffer, 0, _AdaptersDataDict.Item(Adapter).LocalUDPSocketBuffer.Length, SocketFlags.None, sender, AddressOf DataReceived, ar.AsyncState)

            'UPDATE TRANSACTIONS WITH SEMAPHORE
            _Semaphore1.WaitOne()

            'GET IPADDRESS FROM ENDPOINT
            Dim SrcIP As System.Net.IPAddress = DirectCast(sender, IPEndPoint).Address

            'SEARCH PRIOR CONNECTION WITH SRCIP OBJECT ARRIVED
            If Not _TransactionsDataDict.ContainsKey(SrcIP) Then
                'IF IT DOES NOT EXIST CREATE ONE
                Dim NewTransactionData As New TransactionData

                'DEFINE DATA TO START A NEW TRANSACTION
                NewTransactionData.RemoteIPEndPoint = DirectCast(sender, IPEndPoint)

                'DEFINE ADAPTER IP
                NewTransactionData.AdapterIP = Adapter

                'SET COMMUNICATION STATISTICS
                NewTransactionData.ReplyCounter = 0
                NewTransactionData.RequestCounter = 0

                'ADD A NEW TRANSACTION WITH SRCIP ADDRESS
                _TransactionsDataDict.Add(SrcIP, NewTransactionData)
            End If
            'UPDATE IP ENDPOINT FOR SUBSEQUENT RESPONSE TX 
            _TransactionsDataDict.Item(SrcIP).RemoteIPEndPoint = DirectCast(sender, IPEndPoint)
            ' The endpoint is overwritten on every packet, so replies go to the sender's latest
            ' address and port.
            ReplyTrans(SrcIP)
            _Semaphore1.Release()
            _TotalReceivedPacketsCounter += 1

            'RAISE RX EVENT TO CALL PACKET PARSERS
            RaiseEvent RXEvent(SrcIP, ReceivedBytes)

        Catch ex1 As Net.Sockets.SocketException
            ' Any socket error tears down every adapter and reopens all of them with the last
            ' ports used. Transaction records and counters are lost.
            CloseAdapters()
            ScanAdapters(_LocalPort, _RemotePort)
        Catch ex2 As ObjectDisposedException
        Catch ex As Exception
            ' Closing a socket completes its pending receive, and EndReceiveFrom then throws
            ' ObjectDisposedException. It is ignored so a normal close stays quiet.
            ShowException(ex)
        End Try
    End Sub

    'OPEN ADAPTERS CALLS THE ACTUAL OPEN COM WITH ADAPTER SPECIFIC VALUES
    Private Function OpenAdapters(ByVal LocalPort As Int32, ByVal RemotePort As Int32) As Int32
        'INITIALIZE RETURN VALUE
        Dim OpenAdapterResult As Int32
        Dim NetworkInterfaces() As NetworkInformation.NetworkInterface = NetworkInformation.NetworkInterface.GetAllNetworkInterfaces()
        ' Only interfaces that are up and are Ethernet, Gigabit Ethernet or Wi-Fi are opened. The
        ' return value counts only adapters newly opened in this call, not those already open.
        For Each netInterface As NetworkInformation.NetworkInterface In NetworkInterfaces
            'ONLY ACTIVE ETHERNET AND WIRELESS ADAPTERS ARE OPENED
            If netInterface.OperationalStatus = NetworkInformation.OperationalStatus.Up And (netInterface.NetworkInterfaceType = NetworkInformation.NetworkInterfaceType.Ethernet Or netInterface.NetworkInterfaceType = NetworkInformation.NetworkInterfaceType.GigabitEthernet Or netInterface.NetworkInterfaceType = NetworkInformation.NetworkInterfaceType.Wireless80211) Then
                'FETCH THE IPv4 UNICAST ADDRESS AND MASK OF THE ADAPTER
                Dim UnicastIPv4Address As IPAddress = IPAddress.Loopback
                ' If an interface has several IPv4 addresses, the last one listed wins. An
                ' interface with none falls back to loopback for both address and mask.
                Dim UnicastIPv4Mask As IPAddress = IPAddress.Loopback
                For Each UnicastAddress As NetworkInformation.UnicastIPAddressInformation In netInterface.GetIPProperties().UnicastAddresses
                    If UnicastAddress.Address.AddressFamily = Net.Sockets.AddressFamily.InterNetwork Then
                        UnicastIPv4Address = UnicastAddress.Address
                        UnicastIPv4Mask = UnicastAddress.IPv4Mask
                    End If
                Next

                'CALCULATE BROADCAST IPv4ADDRESS
                Dim IPv4Address() As Byte = UnicastIPv4Address.GetAddressBytes
                Dim IPv4NetworkMask() As Byte = UnicastIPv4Mask.GetAddressBytes
                Dim IPv4BroadCastAddress() As Byte = UnicastIPv4Address.GetAddressBytes
                For i As Integer = 0 To 3
                    IPv4BroadCastAddress(i) = IPv4Address(i) Or Not (IPv4NetworkMask(i))
                Next
                Dim ByteConvertedIPv4BroadcastAddress As New IPAddress(IPv4BroadCastAddress)

                If OpenCom(UnicastIPv4Address, ByteConvertedIPv4BroadcastAddress, UnicastIPv4Mask, LocalPort, RemotePort) Then
                    'INCREMENT ADAPTERS OPENED COUNTER
                    OpenAdapterResult += 1
                End If
            End If
        Next
        'RETURN SUCCESS
        Return OpenAdapterResult
    End Function

    Friend Sub CloseAdapters()
        CloseCom()
    End Sub

    Friend Function ScanAdapters(ByVal LocalPort As Int32, ByVal RemotePort As Int32) As Int32
        Return OpenAdapters(LocalPort, RemotePort)
    End Function

    Friend Function GetAdapterFromIP(ByVal IP As IPAddress) As IPAddress
        Dim AdapterIP As IPAddress = Nothing
        ' Returns Nothing for an IP that has not sent a packet yet.
        If _TransactionsDataDict.ContainsKey(IP) Then
            AdapterIP = _TransactionsDataDict.Item(IP).AdapterIP
        End If
        Return AdapterIP
    End Function

    Friend Sub ShowException(ByVal ex As Exception)
    End Sub

End Class
