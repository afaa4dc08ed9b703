''' <summary>
''' Encodes and decodes the protocol packets on top of NetCom and raises one event per recognised
''' request.
''' </summary>
Public Class ServerRPC

    'EMBED AN INSTANCE OF NETCOM
    Private WithEvents _NetCom As New NetCom

    'PUBLIC SCAN ADAPTER WILL EXPOSE AN INTERFACE TO CORRESPONDING NETCOM FUNCTION
    Friend Function ScanAdapters(ByVal LocalPort As Int32, ByVal RemotePort As Int32) As Int32
        Return _NetCom.ScanAdapters(LocalPort, RemotePort)
    End Function

    'PUBLIC GET CONNECTIONS STATS REQUIRES AN INTERFACING STRING INSTEAD OF AN IP OBJECT
    Friend Sub GetConnectionStats(ByVal SourceIP As String, ByRef RequestCounter As Int32, ByRef ReplyCounter As Int32)
        Dim DestIP As System.Net.IPAddress = Nothing
        ' If the string does not parse, the ByRef counters keep whatever the caller passed in.
        If System.Net.IPAddress.TryParse(SourceIP, DestIP) Then
            _NetCom.GetConnectionStats(DestIP, RequestCounter, ReplyCounter)
        End If
    End Sub

    Friend Sub GetTotalConnectionsStats(ByRef RequestCounter As Int32, ByRef ReplyCounter As Int32)
        _NetCom.GetTotalConnectionsStats(RequestCounter, ReplyCounter)
    End Sub

    Friend Sub ResetConnectionStats()
        _NetCom.ResetConnectionsStats()
    End Sub

    Friend Sub CloseAdapters()
        _NetCom.CloseAdapters()
    End Sub

    'OPEN ADAPTERS CAN BE EXPOSED WITHOUT WORRIES
    'TX PARSING REQUIRES LOW DOWN TO AN ENCODED BYTE ARRAY

    'SCAN FUNCTION IS SYNCHRONOUS, OPEN ADAPTER MUST BE CALLED PREVIOUSLY
    Friend Structure ScanServerReplyType
        Public IPAddr As System.Net.IPAddress
        Public FWVer As Int16
    End Structure

    Friend Sub ScanServerReply(ByVal ScanServerReplyData As ScanServerReplyType)
        ' Scan reply is 12 bytes: protocol 0-5, version 6-7, direction 8, firmware 9-10, function
        ' 11. BitConverter writes in host byte order.
        Dim SendBytes(11) As Byte
        Dim pos As Int32 = 0
        'COPY BYTES FROM OBJECT TO DATA VECTOR
        'COM PROTOCOL
        ' Exactly 6 bytes are copied, so the encoded protocol name must be at least 6 bytes long.
        Array.Copy(Text.Encoding.Default.GetBytes(_NetCom._ComProt), 0, SendBytes, pos, 6)
        pos += 6
        'COM PROTOCOL VER
        Array.Copy(System.BitConverter.GetBytes(_NetCom._ComProtVer), 0, SendBytes, pos, 2)
        pos += 2
        'DIRECTION IS SERVER TO CLIENT
        SendBytes(pos) = &H53
        ' &H53 marks server to client. The receive side accepts only &H43.
        pos += 1
        'FETCHFIRMWAREVER
        Array.Copy(BitConverter.GetBytes(_NetCom._FirmwareVer), 0, SendBytes, pos, 2)
        pos += 2
        'FUNCTION ID
        SendBytes(pos) = FuncId.SCAN
        pos += 1

        _NetCom.TX(ScanServerReplyData.IPAddr, SendBytes)
    End Sub

    'ID TABLE FOR FUNCTION ID BYTE INSIDE A PRIBEVEL PACKAGE
    Friend Enum FuncId As Byte
        SCAN = 0
        TRANSFER = 1
    End Enum

    'STANDARD TRANSFER FUNCTION
    Friend Structure TransferReplyType
        Public IPAddr As System.Net.IPAddress
        Public FWVer As Int16
        Public IndexValuePairList As List(Of Form1.SlotIndexValuePair)
    End Structure

    Friend Sub TransferReply(ByVal ServerIP As System.Net.IPAddress, ByVal TransferReplyData As TransferReplyType)
        ' Size is the 12-byte header plus a 2-byte count plus 6 bytes per pair. For example, 3
        ' pairs give 14 + 18 = 32 bytes. CShort throws OverflowException for more than 32767
        ' pairs.
        Dim SendBytes(14 + (TransferReplyData.IndexValuePairList.Count * 6) - 1) As Byte
        Dim pos As Int32 = 0
        'COPY BYTES FROM OBJECT TO DATA VECTOR
        'COM PROTOCOL
        Array.Copy(Text.Encoding.Default.GetBytes(_NetCom._ComProt), 0, SendBytes, pos, 6)
        pos += 6
        'COM PROTOCOL VER
        Array.Copy(System.BitConverter.GetBytes(_NetCom._ComProtVer), 0, SendBytes, pos, 2)
        pos += 2
        'DIRECTION IS SERVER TO CLIENT
        SendBytes(pos) = &H53
        pos += 1
        'FETCHFIRMWAREVER
        Array.Copy(BitConverter.GetBytes(_NetCom._FirmwareVer), 0, SendBytes, pos, 2)
        pos += 2
        'FUNCTION ID
        SendBytes(pos) = FuncId.TRANSFER
        pos += 1
        'WRITE SLOTVALUEPAIR IN LITTLE ENDIANS ORDER
        Array.Copy(BitConverter.GetBytes(CShort(TransferReplyData.IndexValuePairList.Count)), 0, SendBytes, pos, 2)
        pos += 2
        ' Each pair is written as a 2-byte index followed by a 4-byte value, matching the UInt16
        ' and Single that the receive side reads.
        For Each SlotIndexValuePair As Form1.SlotIndexValuePair In TransferReplyData.IndexValuePairList
            Array.Copy(BitConverter.GetBytes(SlotIndexValuePair.Index), 0, SendBytes, pos, 2)
            pos += 2
            Array.Copy(BitConverter.GetBytes(SlotIndexValuePair.Value), 0, SendBytes, pos, 4)
            pos += 4
        Next

        _NetCom.TX(ServerIP, SendBytes)
    End Sub

    Friend Sub TransferReply(ByVal TransferReplyTypeData As TransferReplyType)

    End Sub

    'NETCOM RX IS FILTERED HERE NOW TO ISOLATE THE SERVERRPC PACKAGES
    'OBVIOUSLY, USER MUST HAS BEEN WARRNED THAT SERVER ARE ASYNCHRONOUS AND CREATE AN ASYNCHRONOUS RX
    'A GENERIC NETCOM RX SIGNATURE WILL BE USED FOR RPC SPECIFIC TASK (SINCE IT USER WRITTEN)

    Private Sub RXEventHandler(ByVal IP As System.Net.IPAddress, ByVal Data As Byte()) Handles _NetCom.RXEvent
        'AS IN NETCOM, USE POINTER TO PARSE DATA ARRAY
        Dim pos As Int32 = 0
        'HEADER IS 12 BYTES LONG (PROTOCOL, VERSION, DIRECTION, FIRMWARE, FUNCTION ID)
        If Data Is Nothing OrElse Data.Length < 12 Then
            ' Anything shorter than the 12-byte header is dropped before any field is read.
            Exit Sub
        End If
        'COPY STRING BYTES FROM DATAVECTOR TO OBJECT
        'COM PROTOCOL
        Dim ComProtBytes(5) As Byte
        Array.Copy(Data, pos, ComProtBytes, 0, 6)
        pos += 6

        ' Packets from other protocols and packets with any other direction byte are ignored
        ' silently. Function ids other than SCAN and TRANSFER fall through the Select and raise
        ' nothing.
        If Text.Encoding.Default.GetString(ComProtBytes) = _NetCom._ComProt Then
            'COM PROTOCOL VER
            Dim ComProtVer As Int16 = System.BitConverter.ToInt16(Data, pos)
            pos += 2
            'DIRECTION MUST BE CLIENT TO SERVER (&H43)
            Dim CommDirection As Byte = Data(pos)
            pos += 1
            If CommDirection = &H43 Then
                'VER FW
                Dim FirmwareVer As Int16 = BitConverter.ToInt16(Data, pos)
                pos += 2
                'FUNCTION ID
                Dim FunctionId As ServerRPC.FuncId = CType(Data(pos), FuncId)
                pos += 1
                Select Case FunctionId
                    Case FuncId.SCAN
                        Dim ScanServerRequestData As ServerRPC.ScanServerRequestType
                        ScanServerRequestData.IPAddr = IP
                        ScanServerRequestData.FWVer = FirmwareVer
                        RaiseEvent ScanServerRequest(ScanServerRequestData)
                    Case FuncId.TRANSFER
                        Dim TransferRequestData As ServerRPC.TransferRequestType
                        TransferRequestData.IPAddr = IP
                        TransferRequestData.FWVer = FirmwareVer
                        TransferRequestData.IndexValuePairList = New List(Of Form1.SlotIndexValuePair)
                        ' Transfer body layout: pair count, pairs of 6 bytes, index count, then
                        ' indices of 2 bytes. For example, 1 pair and 2 indices make 12 + 2 + 6 +
                        ' 2 + 4 = 26 bytes. Any truncated section exits without raising
                        ' TransferRequest.
                        If Data.Length - pos < 2 Then
                            Exit Sub
                        End If
                        Dim IndexValuePairCount As UInt16 = BitConverter.ToUInt16(Data, pos)
                        pos += 2
                        ' CInt widens before multiplying, so 65535 * 6 cannot overflow UInt16.
                        If Data.Length - pos < CInt(IndexValuePairCount) * 6 Then
                            Exit Sub
                        End If
                        ' Without this check, a count of zero would make IndexValuePairCount - 1
                        ' underflow UInt16.
                        If IndexValuePairCount > 0 Then
                            For i As UInt16 = 0 To CUShort(IndexValuePairCount - 1)
                                Dim CurrentSlotIndexPair As New Form1.SlotIndexValuePair(0, 0)
                                CurrentSlotIndexPair.Index = BitConverter.ToUInt16(Data, pos)
                                pos += 2
                                CurrentSlotIndexPair.Value = BitConverter.ToSingle(Data, pos)
                                pos += 4
                                TransferRequestData.IndexValuePairList.Add(CurrentSlotIndexPair)
                            Next
                        End If
                        TransferRequestData.IndexList = New List(Of UInt16)
                        If Data.Length - pos < 2 Then
                            Exit Sub
                        End If
                        Dim IndexCount As UInt16 = BitConverter.ToUInt16(Data, pos)
                        pos += 2
                        If Data.Length - pos < CInt(IndexCount) * 2 Then
                            Exit Sub
                        End If
                        ' Same zero guard as above, because IndexCount - 1 is unsigned.
                        If IndexCount > 0 Then
                            For i As UInt16 = 0 To CUShort(IndexCount - 1)
                                TransferRequestData.IndexList.Add(BitConverter.ToUInt16(Data, pos))
                                pos += 2
                            Next
                        End If

                        ' The event fires only after the whole body has parsed, so handlers never
                        ' see a partially filled request.
                        RaiseEvent TransferRequest(IP, TransferRequestData)
                End Select
            End If
        End If
    End Sub

    'SCAN FUNCTION IS SYNCHRONOUS, OPEN ADAPTER MUST BE CALLED PREVIOUSLY
    Friend Structure ScanServerRequestType
        Public IPAddr As System.Net.IPAddress
        Public FWVer As Int16
    End Structure

    Friend Event ScanServerRequest(ByVal ScanServerRequestData As ScanServerRequestType)

    'STANDARD TRANSFER FUNCTION
    Friend Structure TransferRequestType
        Public IPAddr As System.Net.IPAddress
        Public FWVer As Int16
        Public IndexValuePairList As List(Of Form1.SlotIndexValuePair)
        Public IndexList As List(Of UInt16)
    End Structure

    Friend Event TransferRequest(ByVal IP As Net.IPAddress, ByVal TransferRequestData As TransferRequestType)

End Class
