Imports System.Net
Imports Pribevel

''' <summary>
''' Fields here hold settings that ReinitLists sets from text lines. LoopTimeMillisec paces the
''' transfer thread and is kept within 1 to 100. The two ports are the local UDP-style endpoints
''' passed to ScanAdapters. An empty WanIP skips the remote scan. FirstSlot and LastSlot bound which
''' indices may touch the real Pribevel slots.
''' </summary>
Module TransferFunctions
#Region " API"
    Private Declare Function timeBeginPeriod Lib "winmm.dll" (ByVal uPeriod As Integer) As Integer
    Private Declare Function timeEndPeriod Lib "winmm.dll" (ByVal uPeriod As Integer) As Integer
#End Region

#Region " Common"
    Friend LoopTimeMillisec As Int32 = 1
    Friend ClientLocalPort As Int32 = 49154
    Friend ServerLocalPort As Int32 = 49155
    Friend WanIP As String = ""
    Friend WanPort As Integer = 0
    Friend ServerMode As ServerModes = ServerModes.ClientOnly
    Friend FirstSlot As UShort = 1
    Friend LastSlot As UShort = 999

    Friend Enum ServerModes
        ClientOnly
        ClientServer
        ServerOnly
    End Enum

    ''' <summary>
    ''' WithEvents lets the Handles clauses below bind ScanServerReply, TransferReply,
    ''' ScanServerRequest and TransferRequest to these instances.
    ''' </summary>
    Private WithEvents ClientRPC1 As New ClientRPC
    Private WithEvents ServerRPC1 As New ServerRPC

    ''' <summary>
    ''' In ClientServerList, Left is the local slot and Right is the server index it is sent to. In
    ''' ServerClientList, Left is the server index and Right is the local slot that receives it.
    ''' </summary>
    Friend Class SlotIndexIndexPair
        Public Left, Right As UShort
        Public Sub New(Left As UShort, Right As UShort)
            Me.Left = Left : Me.Right = Right
        End Sub
    End Class
    Friend Class SlotIndexValuePair
        Public Index As UShort
        Public Value As Single
        Public Sub New(Index As UShort, Value As Single)
            Me.Index = Index : Me.Value = Value
        End Sub
    End Class

    Private ServerIP As IPAddress
    ''' <summary>
    ''' Server-side store used when ServerMode is not ServerOnly. It is keyed by the index a client
    ''' names and filled lazily with 0 for unknown reads.
    ''' </summary>
    Private ServerVirtualSlots As New Dictionary(Of UShort, Single)
    Private ClientServerList As New List(Of SlotIndexIndexPair)
    Private ServerClientList As New List(Of SlotIndexIndexPair)

    Friend SentPackets As Int32
    Friend ReceivedPackets As Int32

    ''' <summary>
    ''' UUIDs from scan replies collect here under ServerUUIDLock, and Statistics_Update drains them
    ''' to count distinct servers per window.
    ''' </summary>
    Private ServerUUIDList As New List(Of Int32)
    Private ServerUUID_Generator As New Random
    Private ServerUUID As Int32

    Private ClientTransferLock As New Object
    Private ServerTransferLock As New Object
    Private ServerUUIDLock As New Object

#End Region

#Region " Client Open, Close, Scan"
    ''' <summary>
    ''' Scanning must start after ScanAdapters opens the adapters. The fast timer then starts
    ''' pushing transfer requests, which stay idle until a scan reply supplies ServerIP.
    ''' </summary>
    Friend Sub Client_Open()
        ClientRPC1.ScanAdapters(ClientLocalPort, ServerLocalPort)
        ClientRPC1.ScanLocalServerRequest()

        If (WanIP Is Nothing OrElse WanIP = "") = False Then
            Dim WanIPaddress As System.Net.IPAddress = Nothing
            If System.Net.IPAddress.TryParse(WanIP, WanIPaddress) Then
                Dim WanIPEndpoint As New System.Net.IPEndPoint(WanIPaddress, WanPort)
                ClientRPC1.ScanRemoteServerRequest(WanIPEndpoint)
            End If
        End If

        FastTimer_Start()
    End Sub
    Friend Sub Client_Close()
        ClientRPC1.CloseAdapters()

        FastTimer_Stop()
    End Sub

    ''' <summary>
    ''' The delay stopwatch restarts before the requests go out, so ScanServerReply measures elapsed
    ''' time from this send.
    ''' </summary>
    Friend Sub Client_ScanServers()
        SyncLock ClientTransferLock
            Stat_DelayStopWatch.Reset()
            Stat_DelayStopWatch.Start()

            ClientRPC1.ScanLocalServerRequest()
            If (WanIP Is Nothing OrElse WanIP = "") = False Then
                Dim WanIPaddress As System.Net.IPAddress = Nothing
                If System.Net.IPAddress.TryParse(WanIP, WanIPaddress) Then
                    Dim WanIPEndpoint As New System.Net.IPEndPoint(WanIPaddress, WanPort)
                    ClientRPC1.ScanRemoteServerRequest(WanIPEndpoint)
                End If
            End If

        End SyncLock
    End Sub

#End Region


#Region " Server Open, Close"
    ''' <summary>
    ''' Each open draws a fresh random UUID. Clients count servers by distinct UUID, so a reopened
    ''' server looks like a new one.
    ''' </summary>
    Friend Sub Server_Open()
        ServerUUID = ServerUUID_Generator.Next

        ' Open Scan adapters
        ServerRPC1.ScanAdapters(ServerLocalPort, ClientLocalPort)

        ' Scan Server request
        ClientRPC1.ScanLocalServerRequest()
    End Sub
    Friend Sub Server_Close()
        ServerRPC1.CloseAdapters()
    End Sub

#End Region

#Region " Load / Save reset communication"
    ''' <summary>
    ''' Settings revert to defaults before parsing, so a key missing from the text falls back rather
    ''' than keeping its old value. Lines are lowercased and whitespace-collapsed, so keywords match
    ''' case-insensitively and words split on single spaces. Dispatch is by word count.
    ''' </summary>
    Friend Sub ReinitLists(la As String())
        SyncLock ClientTransferLock
            ' Set default values
            LoopTimeMillisec = 1
            ClientLocalPort = 49154
            ServerLocalPort = 49155
            WanIP = ""
            WanPort = 0

            ClientServerList.Clear()
            ServerClientList.Clear()

            For Each l As String In la
                Form1.RTB.RemoveComments(l)
                l = ReplaceMultipleSpacesAndTabAndTrim(l).ToLower
                Dim w() As String = l.Split(" ")

                Select Case w.Length
                    Case 2
                        Select Case w(0)
                            ' An invalid port leaves the default already set above.
                            Case "clientlocalport" : If IsValidPort(w(1)) Then ClientLocalPort = StringToInt32(w(1))
                            Case "serverlocalport" : If IsValidPort(w(1)) Then ServerLocalPort = StringToInt32(w(1))
                            Case "looptimemillisec" : LoopTimeMillisec = LimitLoopTime(StringToInt32(w(1)))
                        End Select
                    Case 3
                        Select Case w(0)
                            Case "wanipinfo" : If IsValidIP(w(1)) AndAlso IsValidPort(w(2)) Then WanIP = w(1) : WanPort = StringToInt32(w(2))
                        End Select

                    ' Five words map one pair. In "slot 12 x server 7", GetNumberAfterWord gives
                    ' slot 12 and server 7, which adds client-to-server pair (12, 7). A line
                    ' starting with "server" instead adds a server-to-client pair.
                    Case 5
                        If l.StartsWith("slot") AndAlso l.Contains("server") Then
                            Dim slot As UShort = GetNumberAfterWord(l, "slot")
                            Dim server As UShort = GetNumberAfterWord(l, "server")
                            ClientServerList.Add(New SlotIndexIndexPair(slot, server))
                        ElseIf l.StartsWith("server") AndAlso l.Contains("slot") Then
                            Dim server As UShort = GetNumberAfterWord(l, "server")
                            Dim slot As UShort = GetNumberAfterWord(l, "slot")
                            ServerClientList.Add(New SlotIndexIndexPair(server, slot))
                        End If

                    ' Six words map a range. In "slot 1 x server 10 15", server1=10 and
                    ' server2=15, which adds (1,10) through (6,15), six pairs. When the second
                    ' number is not greater than the first, nothing is added.
                    Case 6
                        If l.StartsWith("slot") AndAlso l.Contains("server") Then
                            Dim slot1, server1, server2 As UShort
                            slot1 = GetNumberAfterWord(l, "slot")
                            server1 = GetNumberAfterWord(l, "server")
                            server2 = GetSecondNumberAfterWord(l, "server")
                            If server2 > server1 Then
                                For offset As UShort = 0 To server2 - server1
                                    ClientServerList.Add(New SlotIndexIndexPair(slot1 + offset, server1 + offset))
                                Next
                            End If

                        ElseIf l.StartsWith("server") AndAlso l.Contains("slot") Then
                            Dim server1, slot1, slot2 As UShort
                            server1 = GetNumberAfterWord(l, "server")
                            slot1 = GetNumberAfterWord(l, "slot")
                            slot2 = GetSecondNumberAfterWord(l, "slot")
                            If slot2 > slot1 Then
                                For offset As UShort = 0 To slot2 - slot1
                                    ServerClientList.Add(New SlotIndexIndexPair(server1 + offset, slot1 + offset))
                                Next
                            End If
                        End If

                End Select
            Next


        End SyncLock


        ' The statics keep the last applied values across calls. Because they start at 0 and the
        ' ports are always nonzero, the first call always resets. When both the ports and the WAN
        ' settings change, ResetServerAndClient runs twice.
        Static pClientLocalPort As Int32 = 0
        Static pServerLocalPort As Int32 = 0
        If ClientLocalPort <> pClientLocalPort Or ServerLocalPort <> pServerLocalPort Then
            pClientLocalPort = ClientLocalPort : pServerLocalPort = ServerLocalPort
            Form1.ResetServerAndClient()
        End If

        Static pWanIP As String = ""
        Static pWanPort As Integer = 0
        If WanIP <> pWanIP Or WanPort <> pWanPort Then
            pWanIP = WanIP : pWanPort = WanPort
            Form1.ResetServerAndClient()
        End If
    End Sub

    ''' <summary>
    ''' The number is read from the character after the word and its following space. The token is
    ''' taken up to the next space. Tokens longer than three characters, or a word at the end of the
    ''' line, give 0. Since IndexOf finds the first match, a word such as "server" is located at its
    ''' first occurrence.
    ''' </summary>
    Friend Function GetNumberAfterWord(l As String, word As String) As UShort
        Dim i As Integer = l.IndexOf(word) + word.Length + 1
        If i >= l.Length Then Return 0
        Dim w() As String = l.Substring(i).Split(" ")
        If w(0).Length > 3 Then Return 0
        Return StringToUInt16(w(0))
    End Function
    ''' <summary>
    ''' This reads the token after the first number. In "slot 1 x server 10 15" with word "server",
    ''' the tokens are "10" and "15", so it returns 15. It returns 0 when there is no second token.
    ''' </summary>
    Friend Function GetSecondNumberAfterWord(l As String, word As String) As UShort
        Dim i As Integer = l.IndexOf(word) + word.Length + 1
        If i >= l.Length Then Return 0
        Dim w() As String = l.Substring(i).Split(" ")
        If w.Length < 2 Then Return 0
        If w(1).Length > 3 Then Return 0
        Return StringToUInt16(w(1))
    End Function

    Friend Function LimitLoopTime(n As Int32) As Int32
        If n < 1 Then n = 1
        If n > 100 Then n = 100
        Return n
    End Function

#End Region

#Region " Client and Server functions for transfer request and reply"
    ''' <summary>
    ''' Nothing is sent until a scan reply has set ServerIP. Each local slot in ClientServerList is
    ''' read and tagged with its server index. The ServerClientList pairs are forwarded unchanged,
    ''' so the server replies with values already keyed by local slot, which TransferReply writes
    ''' directly.
    ''' </summary>
    Friend Sub ClientTransferDataRequest()
        If ServerIP Is Nothing Then Return

        SyncLock ClientTransferLock
            Dim ClientTransferData As New ClientRPC.TransferRequestType

            '----------------------------------------------------- Send Slots values to the server
            ClientTransferData.SlotIndexValuePairList = New List(Of SlotIndexValuePair)
            For Each e As SlotIndexIndexPair In ClientServerList
                ClientTransferData.SlotIndexValuePairList.Add( _
                                                  New SlotIndexValuePair( _
                                                  e.Right, _
                                                  Pribevel.Slots.ReadSlot(e.Left) _
                                                  ))
            Next

            '----------------------------------------------------- Ask for some server Slots
            ClientTransferData.SlotIndexIndexPairList = New List(Of SlotIndexIndexPair)
            For Each e As SlotIndexIndexPair In ServerClientList
                ClientTransferData.SlotIndexIndexPairList.Add( _
                                                    New SlotIndexIndexPair( _
                                                    e.Left, _
                                                    e.Right _
                                                    ))
            Next
            ' send data to the server
            ClientRPC1.TransferRequest(ServerIP, ClientTransferData)
            ' SentPackets counts one request per call. Statistics_Update uses it as the quality
            ' denominator.
            SentPackets += 1
        End SyncLock
    End Sub

#End Region

#Region " Statistics update"

    ''' <summary>
    ''' Each statistic is an exponential moving average with weight 0.1, applied once per
    ''' Statistics_Update call.
    ''' </summary>
    Friend Stat_Quality, Stat_FPS, Stat_Servers, Stat_DelayMS As Double
    Friend Stat_DelayStopWatch As New Stopwatch
    Friend Stat_DelayMS_Timeout As Double = 2000

    Friend Sub Statistics_Update()
        Static sw As New Stopwatch

        ' On the first call the stopwatch has not run, so ms is 0 and 100 is used instead.
        ' SentPackets is forced to at least 1 to avoid dividing by zero.
        Dim ms As Double = sw.Elapsed.TotalMilliseconds
        sw.Reset() : sw.Start()
        If ms = 0 Then ms = 100
        If SentPackets = 0 Then SentPackets = 1

        ' Take 45 replies to 50 requests: newQuality is 90, so a previous 80 moves to 81. Values
        ' above 98.5 snap to 100.
        Dim newQuality As Double = (100 * ReceivedPackets) / SentPackets
        Stat_Quality += (newQuality - Stat_Quality) * 0.1
        If Stat_Quality > 99 - 0.5 Then Stat_Quality = 100.0

        ' Rate is replies per second over the window. For example, 45 replies in 500 ms gives 90,
        ' and the average moves a tenth of the way toward it.
        Stat_FPS += (ReceivedPackets * 1000 / ms - Stat_FPS) * 0.1

        Dim uuiddict As New Dictionary(Of Int32, Int32)
        SyncLock ServerUUIDLock
            For Each uuid As Int32 In ServerUUIDList
                If uuiddict.ContainsKey(uuid) = False Then uuiddict(uuid) = 1
            Next
            ServerUUIDList.Clear()
        End SyncLock
        Dim newservers As Int32 = uuiddict.Count
        Stat_Servers += (newservers - Stat_Servers) * 0.1

        ' Counters are zeroed so each call measures only the window since the previous call.
        SentPackets = 0
        ReceivedPackets = 0
    End Sub

#End Region

#Region " Client Reply support functions"
    ''' <summary>
    ''' Latency is half the time since the last Client_ScanServers send, taken as one-way. Samples
    ''' at or over the 2000 ms timeout are ignored. A 40 ms round trip gives 20, moving a previous
    ''' 10 to 13 with the 0.3 filter. ServerIP takes the address of whichever server replied last.
    ''' </summary>
    Private Sub ScanServerReply(ScanServerReplyData As ClientRPC.ScanServerReplyType) Handles ClientRPC1.ScanServerReply
        Const LatencyFilter As Double = 0.3

        Dim ms As Double = Stat_DelayStopWatch.Elapsed.TotalMilliseconds
        If ms < Stat_DelayMS_Timeout Then Stat_DelayMS += (ms / 2 - Stat_DelayMS) * LatencyFilter
        ServerIP = ScanServerReplyData.IPAddr

        SyncLock ServerUUIDLock
            ServerUUIDList.Add(ScanServerReplyData.ServerUUID)
        End SyncLock

    End Sub

    Private Sub TransferReply(TransferReplyData As ClientRPC.TransferReplyType) Handles ClientRPC1.TransferReply
        For Each e As SlotIndexValuePair In TransferReplyData.IndexValuePairList
            ' Only indices 1 to 999 reach the real slots. Other indices in a reply are dropped.
            If e.Index >= FirstSlot And e.Index <= LastSlot Then Pribevel.Slots.WriteSlot(e.Index, e.Value)
        Next

        ReceivedPackets += 1
    End Sub

#End Region

#Region " Server Request Reply support functions"
    ''' <summary>
    ''' The request's IP and FWVer are echoed back. This server's UUID is added so clients can tell
    ''' servers apart.
    ''' </summary>
    Private Sub ScanServerRequestHandler(ScanServerRequestData As ServerRPC.ScanServerRequestType) Handles ServerRPC1.ScanServerRequest
        Dim ScanServerReplyData As ServerRPC.ScanServerReplyType
        ScanServerReplyData.IPAddr = ScanServerRequestData.IPAddr
        ScanServerReplyData.FWVer = ScanServerRequestData.FWVer
        ScanServerReplyData.ServerUUID = ServerUUID

        ServerRPC1.ScanServerReply(ScanServerReplyData)
    End Sub

    ''' <summary>
    ''' The reply is keyed by each pair's Right index and valued from its Left index, matching how
    ''' ClientTransferDataRequest builds the pairs. ServerTransferLock serializes concurrent
    ''' requests.
    ''' </summary>
    Private Sub TransferRequest(IP As IPAddress, TransferRequestData As ServerRPC.TransferRequestType) Handles ServerRPC1.TransferRequest
        SyncLock ServerTransferLock
            Dim TransferReplyData As New ServerRPC.TransferReplyType
            TransferReplyData.IndexValuePairList = New List(Of SlotIndexValuePair)

            ' In ServerOnly mode, client values go to the real slots within FirstSlot to LastSlot.
            ' In other modes they go to the ServerVirtualSlots dictionary with no range check,
            ' leaving local slots untouched.
            If ServerMode = ServerModes.ServerOnly Then
                '-------------------------------------------------- Write client slots on the server slots list
                For Each e As SlotIndexValuePair In TransferRequestData.IndexValuePairList
                    If e.Index >= FirstSlot And e.Index <= LastSlot Then Pribevel.Slots.WriteSlot(e.Index, e.Value)
                Next

                '-------------------------------------------------- Send requested slots to the client
                For Each e As SlotIndexIndexPair In TransferRequestData.SlotIndexIndexPairList
                    If e.Left < FirstSlot Or e.Left > LastSlot Then Continue For
                    TransferReplyData.IndexValuePairList.Add(New SlotIndexValuePair(e.Right, Pribevel.Slots.ReadSlot(e.Left)))
                Next


            Else
                '-------------------------------------------------- Write client slots on the server virtual slots dictionary
                For Each e As SlotIndexValuePair In TransferRequestData.IndexValuePairList
                    ServerVirtualSlots(e.Index) = e.Value
                Next

                '-------------------------------------------------- Send requested slots to the client
                For Each e As SlotIndexIndexPair In TransferRequestData.SlotIndexIndexPairList
                    ' Reading an index no client has written creates it with 0, so the reply
                    ' always carries one value per requested pair.
                    If Not ServerVirtualSlots.ContainsKey(e.Left) Then ServerVirtualSlots.Add(e.Left, 0.0!)
                    TransferReplyData.IndexValuePairList.Add(New SlotIndexValuePair(e.Right, ServerVirtualSlots(e.Left)))
                Next
            End If

            ServerRPC1.TransferReply(IP, TransferReplyData)
        End SyncLock
    End Sub

#End Region

#Region " SuperFast Timer"
    Private FastTimerThread As Threading.Thread
    Private FastTimerThreadStop As Boolean
    ''' <summary>
    ''' Stopping first ensures only one loop thread runs. The timer resolution is raised before the
    ''' thread starts, so Sleep(1) can approach 1 ms on Windows.
    ''' </summary>
    Friend Sub FastTimer_Start()
        FastTimer_Stop()
        SchedulerMaxPrecision()

        FastTimerThread = New System.Threading.Thread(AddressOf FastThread_Execute)
        FastTimerThread.IsBackground = True
        FastTimerThread.Priority = Threading.ThreadPriority.AboveNormal
        FastTimerThreadStop = False
        FastTimerThread.Start()
    End Sub
    ''' <summary>
    ''' The stop flag is checked only after each send and sleep. Waiting 100 ms covers the longest
    ''' LoopTimeMillisec sleep before the thread is aborted. timeEndPeriod undoes the
    ''' timeBeginPeriod(1) from Start, since the two calls must be paired.
    ''' </summary>
    Friend Sub FastTimer_Stop()
        If FastTimerThread Is Nothing Then Return
        If FastTimerThread.IsAlive = False Then Return
        FastTimerThreadStop = True
        FastTimerThread.Join(100)
        If FastTimerThread.IsAlive Then FastTimerThread.Abort()
        SchedulerDefaultPrecision()
    End Sub
    ''' <summary>
    ''' The loop runs at least once. Its period is the send time plus LoopTimeMillisec.
    ''' </summary>
    Private Sub FastThread_Execute()
        Do
            ClientTransferDataRequest()
            Threading.Thread.Sleep(TransferFunctions.LoopTimeMillisec)
        Loop Until FastTimerThreadStop
    End Sub
    Private Sub SchedulerMaxPrecision()
        If OperatingSystemIsWindows Then timeBeginPeriod(1)
    End Sub
    Private Sub SchedulerDefaultPrecision()
        If OperatingSystemIsWindows Then timeEndPeriod(1)
    End Sub
#End Region
End Module
