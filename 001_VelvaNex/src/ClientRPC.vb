' Builds client request packets for scanning and slot transfer, sends them through the owned
' _NetCom, and turns validated server replies into events. Every packet starts with a 12-byte
' header: 6 bytes of protocol text, a 2-byte protocol version, a direction byte ('C' from the
' client, 'S' from a server), a 2-byte firmware version and a 1-byte FuncId. Scan requests go to
' the LAN or to one endpoint; transfer requests go to one server. Replies arrive on
' _NetCom.RXEvent, are checked against the same protocol text and version, and are raised as
' ScanServerReply or TransferReply. The stats and adapter methods pass straight through to
' _NetCom.
Imports System.Net

Public Class ClientRPC

    ''' <summary>
    ''' Declared WithEvents so that RXEventHandler receives this instance's RXEvent; replies are
    ''' only seen after adapters have been opened here.
    ''' </summary>
    Private WithEvents _NetCom As New NetCom


    Friend Function ScanAdapters(ByVal LocalPort As Integer, ByVal RemotePort As Integer) As Integer
        Return _NetCom.ScanAdapters(LocalPort, RemotePort)
    End Function

    ''' <summary>
    ''' If SourceIP does not parse as an address, nothing is called and the ByRef counters keep
    ''' whatever the caller passed in.
    ''' </summary>
    Friend Sub GetConnectionStats(ByVal SourceIP As String, ByRef RequestCounter As Integer, ByRef ReplyCounter As Integer)

        Dim ipIn As IPAddress = Nothing

        If IPAddress.TryParse(SourceIP, ipIn) Then
            _NetCom.GetConnectionStats(ipIn, RequestCounter, ReplyCounter)
        End If
  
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

#Region "Scanning"
   

    Friend Sub ScanLocalServerRequest()

        ' The array bound 11 gives exactly 12 bytes, the header alone. The writes below fill it as
        ' 6+2+1+2+1 bytes, so i ends at 12.
        Dim TxData(11) As Byte
        Dim i As Int32 = 0

        ' Exactly 6 bytes are copied, so the encoded _ComProt must be at least 6 bytes long or
        ' Array.Copy throws. Any longer tail is dropped. The numbers that follow use
        ' BitConverter's platform byte order.
        Array.Copy(Text.Encoding.Default.GetBytes(_NetCom._ComProt), 0, TxData, i, 6) : i += 6
        Array.Copy(BitConverter.GetBytes(_NetCom._ComProtVer), 0, TxData, i, 2) : i += 2
        TxData(i) = 67 : i += 1 ' "C" 
        Array.Copy(BitConverter.GetBytes(_NetCom._FirmwareVer), 0, TxData, i, 2) : i += 2
        TxData(i) = FuncId.SCAN : i += 1

        _NetCom.FirstTXToLAN(TxData)

    End Sub

    ''' <summary>
    ''' Writes the same header as the LAN scan, but sends it to a single endpoint through
    ''' FirstTXToWAN.
    ''' </summary>
    Friend Sub ScanRemoteServerRequest(ByVal IPEP As IPEndPoint)

        Dim TxData(11) As Byte
        Dim i As Int32 = 0

        Array.Copy(Text.Encoding.Default.GetBytes(_NetCom._ComProt), 0, TxData, i, 6) : i += 6
        Array.Copy(BitConverter.GetBytes(_NetCom._ComProtVer), 0, TxData, i, 2) : i += 2
        TxData(i) = 67 : i += 1 ' "C" 
        Array.Copy(BitConverter.GetBytes(_NetCom._FirmwareVer), 0, TxData, i, 2) : i += 2
        TxData(i) = FuncId.SCAN : i += 1

        _NetCom.FirstTXToWAN(IPEP, TxData)

    End Sub


#End Region

#Region "Reception"
    Friend Structure ScanServerReplyType
        Dim IPAddr As System.Net.IPAddress
        Dim FWVer As Int16
        Dim ServerUUID As Int32
    End Structure
    Friend Event ScanServerReply(ByVal ScanServerReplyData As ScanServerReplyType)

#End Region

    ''' <summary>
    ''' The underlying values are SCAN = 0 and TRANSFER = 1; this is the byte at header offset 11 in
    ''' both directions.
    ''' </summary>
    Friend Enum FuncId As Byte
        [SCAN]
        [TRANSFER]
    End Enum

    ' estructure used to request the transfer of some SLOTs
    Friend Structure TransferRequestType
        Dim IPAddr As System.Net.IPAddress
        Dim FWVer As Int16
        Dim SlotIndexValuePairList As List(Of TransferFunctions.SlotIndexValuePair)
        Dim SlotIndexIndexPairList As List(Of TransferFunctions.SlotIndexIndexPair)
    End Structure

    Friend Structure TransferReplyType
        Dim IPAddr As System.Net.IPAddress
        Dim FWVer As Int16
        Dim IndexValuePairList As List(Of TransferFunctions.SlotIndexValuePair)
    End Structure

    Friend Sub TransferRequest(ByVal ServerIP As Net.IPAddress, ByVal TransferRequestData As TransferRequestType)

        ' The size is 12 header bytes, a 2-byte count, 6 bytes per value pair, another 2-byte
        ' count and 4 bytes per index pair, minus 1 because VB takes the upper bound. For example,
        ' 3 value pairs and 2 index pairs give 12+2+18+2+8 = 42 bytes. Both lists must be
        ' non-null.
        Dim TxData(14 + TransferRequestData.SlotIndexValuePairList.Count * 6 + 2 + TransferRequestData.SlotIndexIndexPairList.Count * 4 - 1) As Byte
        Dim i As Int32 = 0

        Array.Copy(Text.Encoding.Default.GetBytes(_NetCom._ComProt), 0, TxData, i, 6) : i += 6
        Array.Copy(BitConverter.GetBytes(_NetCom._ComProtVer), 0, TxData, i, 2) : i += 2
        TxData(i) = 67 : i += 1 ' "C" 
        Array.Copy(BitConverter.GetBytes(_NetCom._FirmwareVer), 0, TxData, i, 2) : i += 2
        TxData(i) = FuncId.TRANSFER : i += 1

        ' CShort throws OverflowException when a list holds more than 32767 entries.
        Array.Copy(BitConverter.GetBytes(CShort(TransferRequestData.SlotIndexValuePairList.Count)), 0, TxData, i, 2) : i += 2

        Dim SingleSlotIndexValuePair As TransferFunctions.SlotIndexValuePair
        For Each SingleSlotIndexValuePair In TransferRequestData.SlotIndexValuePairList
            ' Each value pair takes 6 bytes, 2 from Index followed by 4 from Value, which matches
            ' the 6-per-pair sizing above.
            Array.Copy(BitConverter.GetBytes(SingleSlotIndexValuePair.Index), 0, TxData, i, 2) : i += 2
            Array.Copy(BitConverter.GetBytes(SingleSlotIndexValuePair.Value), 0, TxData, i, 4) : i += 4
        Next

        Array.Copy(BitConverter.GetBytes(CShort(TransferRequestData.SlotIndexIndexPairList.Count)), 0, TxData, i, 2) : i += 2

        Dim SingleSlotIndexIndexPair As TransferFunctions.SlotIndexIndexPair
        For Each SingleSlotIndexIndexPair In TransferRequestData.SlotIndexIndexPairList
            Array.Copy(BitConverter.GetBytes(SingleSlotIndexIndexPair.Left), 0, TxData, i, 2) : i += 2
            Array.Copy(BitConverter.GetBytes(SingleSlotIndexIndexPair.Right), 0, TxData, i, 2) : i += 2
        Next

        _NetCom.TX(ServerIP, TxData)

    End Sub

    Friend Event TransferReply(ByVal TransferReplyData As TransferReplyType)

    ''' <summary>
    ''' Replies shorter than 12 bytes, or with a different protocol text, a different version or a
    ''' direction byte other than 'S', are dropped silently with no event.
    ''' </summary>
    Private Sub RXEventHandler(ByVal IP As Net.IPAddress, ByVal Data() As Byte) Handles _NetCom.RXEvent

        Dim i As Int32 = 0
        Dim FirmwareVer As Int16
        Dim ComProt(5) As Byte
        Dim FunctionId As FuncId
        If Data Is Nothing OrElse Data.Length < 12 Then Exit Sub
        Array.Copy(Data, i, ComProt, 0, 6) : i += 6
        If Text.Encoding.Default.GetString(ComProt) <> _NetCom._ComProt Then Exit Sub
        Dim ProtVer As Int16 = BitConverter.ToInt16(Data, i) : i += 2
        If ProtVer <> _NetCom._ComProtVer Then Exit Sub
        Dim ServerFlag As Byte = Data(i) : i += 1
        If ServerFlag <> AscW("S") Then Exit Sub

        FirmwareVer = BitConverter.ToInt16(Data, i) : i += 2
        ' A function id outside FuncId matches no Case, so that reply is ignored.
        FunctionId = Data(i) : i += 1

        Select Case FunctionId

                Case FuncId.SCAN
                    Dim ScanServerReplyData As ScanServerReplyType
                    ScanServerReplyData.IPAddr = IP
                    ScanServerReplyData.FWVer = FirmwareVer
                    ' A scan reply needs 4 more bytes, 16 in total, for the UUID; a shorter one is
                    ' dropped.
                    If Data.Length < i + 4 Then Exit Sub
                    ScanServerReplyData.ServerUUID = BitConverter.ToInt32(Data, i) : i += 4
                    RaiseEvent ScanServerReply(ScanServerReplyData)


                Case FuncId.TRANSFER
                    Dim TransferReplyData As New TransferReplyType
                    TransferReplyData.IPAddr = IP
                    TransferReplyData.FWVer = FirmwareVer
                    TransferReplyData.IndexValuePairList = New List(Of TransferFunctions.SlotIndexValuePair)

                    ' Both the count and the whole entry block are length-checked before any read.
                    ' For example, a count of 2 needs at least 12+2+12 = 26 bytes, and a truncated
                    ' reply raises nothing.
                    If Data.Length < i + 2 Then Exit Sub
                    Dim ListCount As UInt16 = BitConverter.ToUInt16(Data, i) : i += 2
                    If Data.Length < i + CInt(ListCount) * 6 Then Exit Sub
                    If ListCount > 0 Then

                        Dim SingleEntryId As UInt16
                        Dim SlotIndex As UInt16
                        Dim SlotValue As Single
                        For SingleEntryId = 0 To (ListCount - 1)
                            SlotIndex = BitConverter.ToUInt16(Data, i) : i += 2
                            SlotValue = BitConverter.ToSingle(Data, i) : i += 4
                            TransferReplyData.IndexValuePairList.Add(New TransferFunctions.SlotIndexValuePair(SlotIndex, SlotValue))
                        Next

                    End If

                    ' The event is raised even when the count is zero, carrying an empty list.
                    RaiseEvent TransferReply(TransferReplyData)

        End Select

    End Sub

End Class
