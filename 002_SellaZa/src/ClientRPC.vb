''' <summary>
''' Builds binary request messages for a server, hands them to a NetCom instance to send, and turns
''' the messages NetCom receives back into typed events. Every message starts with a 12-byte header:
''' a 6-byte protocol tag, a 2-byte protocol version, a sender byte ('C' going out, 'S' expected
''' coming in), a 2-byte firmware version and a 1-byte function id. A scan request goes out through
''' FirstTXToLAN, and a transfer request goes to one server address through TX. Replies come back
''' through RXEventHandler, which checks the header and raises ScanServerReply or TransferReply, so
''' callers must attach handlers to both events.
''' </summary>
Public Class ClientRPC

    Public Sub New()
        'NOTE. To use the class in the solution
        'it is required to add the following event handlers
        '  AddHandler <instance>.ScanServerReply, AddressOf ScanServerReplyHandler
        '  AddHandler <instance>.TransferReply, AddressOf TransferReplyHandler
    End Sub

    Private WithEvents _NetCom As New NetCom

    ''' <summary>
    ''' Passes the ports to NetCom and returns its result unchanged.
    ''' </summary>
    Friend Function ScanAdapters(LocalPort As Integer, RemotePort As Integer) As Integer
        Return _NetCom.ScanAdapters(LocalPort, RemotePort)
    End Function

    Friend Sub GetConnectionStats(SourceIP As String, ByRef RequestCounter As Integer, ByRef ReplyCounter As Integer)
        Dim ip As Net.IPAddress = Nothing
        ' If SourceIP does not parse, NetCom is not called and the ByRef counters keep the values
        ' the caller passed in.
        If Net.IPAddress.TryParse(SourceIP, ip) Then _NetCom.GetConnectionStats(ip, RequestCounter, ReplyCounter)
    End Sub

    Friend Sub GetTotalConnectionsStats(ByRef RequestCounter As Integer, ByRef ReplyCounter As Integer)
        _NetCom.GetTotalConnectionsStats(RequestCounter, ReplyCounter)
    End Sub

    Friend Sub ResetConnectionStats()
        _NetCom.ResetConnectionsStats()
    End Sub

    Friend Sub CloseAdapters()
        _NetCom.CloseAdapters()
    End Sub

    Friend Enum FuncId As Byte
        SCAN = 0
        TRANSFER = 1
    End Enum

    Friend Sub ScanServerRequest()
        ' The header is 6+2+1+2+1 = 12 bytes; the -1 is needed because a VB array bound is the
        ' last index, not the length.
        Dim buff(6 + 2 + 1 + 2 + 1 - 1) As Byte

        Dim indx As Integer = 0
        ' Exactly 6 bytes of the encoded tag are copied, so a longer tag is cut short and a
        ' shorter one makes Array.Copy throw.
        Array.Copy(Text.Encoding.Default.GetBytes(_NetCom._ComProt), 0, buff, indx, 6) : indx += 6 'Com Protocol
        ' BitConverter writes in machine byte order, and RXEventHandler reads replies in that same
        ' order.
        Array.Copy(BitConverter.GetBytes(_NetCom._ComProtVer), 0, buff, indx, 2) : indx += 2 'Com Version
        buff(indx) = Asc("C") : indx += 1 'Message sender
        Array.Copy(BitConverter.GetBytes(_NetCom._FirmwareVer), 0, buff, indx, 2) : indx += 2 'Sender's FW version
        buff(indx) = FuncId.SCAN : indx += 1 'Func Id

        _NetCom.FirstTXToLAN(buff)
    End Sub

    Friend Delegate Sub ScanServerReplyHandler(ScanServerReplyData As ScanServerReplyType)
    Friend Event ScanServerReply As ScanServerReplyHandler
    Friend Structure ScanServerReplyType
        Public IPAddr As Net.IPAddress
        Public FWVer As Int16
    End Structure

    Friend Sub TransferRequest(ServerIP As Net.IPAddress, TransferRequestData As TransferRequestType)
        ' For example, 2 pairs and 3 indices give 12 + 2 + 2*6 + 2 + 3*2 = 34 bytes; a list left
        ' as Nothing throws here.
        Dim buff(6 + 2 + 1 + 2 + 1 + 2 + TransferRequestData.SlotIndexValuePairList.Count * (2 + 4) + 2 + TransferRequestData.SlotIndexList.Count * 2 - 1) As Byte

        Dim indx As Integer = 0
        Array.Copy(Text.Encoding.Default.GetBytes(_NetCom._ComProt), 0, buff, indx, 6) : indx += 6 'Com Protocol
        Array.Copy(BitConverter.GetBytes(_NetCom._ComProtVer), 0, buff, indx, 2) : indx += 2 'Com Version
        buff(indx) = Asc("C") : indx += 1 'Message sender
        Array.Copy(BitConverter.GetBytes(_NetCom._FirmwareVer), 0, buff, indx, 2) : indx += 2 'Sender's FW version
        buff(indx) = FuncId.TRANSFER : indx += 1 'Func Id
        ' The count is narrowed with CShort, so more than 32767 pairs throws an OverflowException.
        Array.Copy(BitConverter.GetBytes(CShort(TransferRequestData.SlotIndexValuePairList.Count)), 0, buff, indx, 2) : indx += 2 'Number of Index/value pairs

        For Each ivp As Form1.SlotIndexValuePair In TransferRequestData.SlotIndexValuePairList
            Array.Copy(BitConverter.GetBytes(ivp.Index), 0, buff, indx, 2) : indx += 2
            ' Each pair takes 6 bytes: a 2-byte index, then a 4-byte value, which is the layout
            ' the reply parser reads back.
            Array.Copy(BitConverter.GetBytes(ivp.Value), 0, buff, indx, 4) : indx += 4
        Next

        Array.Copy(BitConverter.GetBytes(CShort(TransferRequestData.SlotIndexList.Count)), 0, buff, indx, 2) : indx += 2 'Number of Index
        Dim sl As UShort
        For Each sl In TransferRequestData.SlotIndexList
            Array.Copy(BitConverter.GetBytes(sl), 0, buff, indx, 2) : indx += 2
        Next

        ' When both lists are empty, the buffer is built but nothing is sent.
        If TransferRequestData.SlotIndexValuePairList.Count + TransferRequestData.SlotIndexList.Count > 0 Then _NetCom.TX(ServerIP, buff)
    End Sub

    Friend Structure TransferRequestType
        Public IPAddr As Net.IPAddress
        Public FWVer As Int16
        Public SlotIndexValuePairList As List(Of Form1.SlotIndexValuePair)
        Public SlotIndexList As List(Of UShort)
    End Structure

    Friend Delegate Sub TransferReplyHandler(TransferReplyData As TransferReplyType)
    Friend Event TransferReply As TransferReplyHandler
    Friend Structure TransferReplyType
        Public IPAddr As Net.IPAddress
        Public FWVer As Int16
        Public IndexValuePairList As List(Of Form1.SlotIndexValuePair)
    End Structure

    Private Sub RXEventHandler(IP As Net.IPAddress, Data() As Byte) Handles _NetCom.RXEvent
        'ComProt
        Dim indx As Integer = 0
        ' Anything shorter than the 12-byte header is dropped before any field is read.
        If Data Is Nothing OrElse Data.Length < 6 + 2 + 1 + 2 + 1 Then Exit Sub 'Incomplete header
        Dim ComProtStr(5) As Byte : Array.Copy(Data, indx, ComProtStr, 0, 6) : indx += 6 : 'Message Id
        If Text.Encoding.Default.GetString(ComProtStr) <> _NetCom._ComProt Then Exit Sub 'Wrong Message Id

        Dim CompatibilityVer As Int16 = BitConverter.ToInt16(Data, indx) : indx += 2
        Dim MessageSender As Byte = Data(indx) : indx += 1
        ' Echoes of this client's own 'C' messages and other non-server traffic are ignored here.
        If MessageSender <> Asc("S") Then Exit Sub 'Only the server can reply or publish
        Dim FWVer As Int16 = BitConverter.ToInt16(Data, indx) : indx += 2
        ' A function id other than SCAN or TRANSFER matches no case, so no event is raised.
        Dim fnId As FuncId = CType(Data(indx), FuncId) : indx += 1

        Select Case fnId
            Case FuncId.SCAN
                Dim ScanServerReplyData As ScanServerReplyType
                ScanServerReplyData.IPAddr = IP
                ScanServerReplyData.FWVer = FWVer
                RaiseEvent ScanServerReply(ScanServerReplyData)
            Case FuncId.TRANSFER
                Dim TransferReplyData As New TransferReplyType
                TransferReplyData.IPAddr = IP
                TransferReplyData.FWVer = FWVer
                TransferReplyData.IndexValuePairList = New List(Of Form1.SlotIndexValuePair)
                ' A transfer body is a 2-byte pair count followed by 6 bytes per pair; a truncated
                ' body is dropped silently, with no event.
                If Data.Length - indx < 2 Then Exit Sub 'Incomplete message
                Dim numOfIndexVals As UInt16 = BitConverter.ToUInt16(Data, indx) : indx += 2
                ' For example, a count of 3 needs at least 18 bytes after the count.
                If Data.Length - indx < CInt(numOfIndexVals) * (2 + 4) Then Exit Sub 'Incomplete message
                ' Without this check, a count of 0 would make CUShort(0 - 1) overflow.
                If numOfIndexVals > 0 Then
                    For i As UInt16 = 0 To CUShort(numOfIndexVals - 1)
                        Dim iv As New Form1.SlotIndexValuePair(0, 0)
                        iv.Index = BitConverter.ToUInt16(Data, indx) : indx += 2
                        iv.Value = BitConverter.ToSingle(Data, indx) : indx += 4
                        TransferReplyData.IndexValuePairList.Add(iv)
                    Next
                End If
                ' A count of 0 still raises the event, with an empty list.
                RaiseEvent TransferReply(TransferReplyData)
        End Select

    End Sub

End Class
