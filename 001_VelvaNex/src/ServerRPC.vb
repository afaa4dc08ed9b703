Imports System.Net

''' <summary>
''' Server side of the shared header format: turns client requests into ScanServerRequest and
''' TransferRequest events and builds the replies that ClientRPC parses; all numbers use the
''' machine byte order of BitConverter.
''' </summary>
Public Class ServerRPC

    Private WithEvents _NetCom As New NetCom

    Friend Function ScanAdapters(ByVal LocalPort As Integer, ByVal RemotePort As Integer) As Integer
        Return _NetCom.ScanAdapters(LocalPort, RemotePort)
    End Function

    Friend Sub CloseAdapters()
        _NetCom.CloseAdapters()
    End Sub

    Friend Enum FuncId As Byte
        [SCAN]
        [TRANSFER]
    End Enum

    ' Header is 6 bytes of protocol tag, 2 of protocol version, 1 role byte ("S" on replies), 2 of
    ' firmware version and 1 function id, 12 bytes in all; the body follows it.
    Private Function ReplyHeader(ByVal FunctionId As FuncId, ByVal BodyLength As Int32) As Byte()
        Dim TxData(12 + BodyLength - 1) As Byte
        Array.Copy(Text.Encoding.Default.GetBytes(_NetCom._ComProt), 0, TxData, 0, 6)
        Array.Copy(BitConverter.GetBytes(_NetCom._ComProtVer), 0, TxData, 6, 2)
        TxData(8) = 83 ' "S"
        Array.Copy(BitConverter.GetBytes(_NetCom._FirmwareVer), 0, TxData, 9, 2)
        TxData(11) = FunctionId
        Return TxData
    End Function

#Region "Scanning"
    Friend Structure ScanServerRequestType
        Dim IPAddr As System.Net.IPAddress
        Dim FWVer As Int16
    End Structure
    Friend Event ScanServerRequest(ByVal ScanServerRequestData As ScanServerRequestType)

    Friend Structure ScanServerReplyType
        Dim IPAddr As System.Net.IPAddress
        Dim FWVer As Int16
        Dim ServerUUID As Int32
    End Structure

    Friend Sub ScanServerReply(ByVal ScanServerReplyData As ScanServerReplyType)
        ' The server id follows the header.
        Dim TxData() As Byte = ReplyHeader(FuncId.SCAN, 4)
        Array.Copy(BitConverter.GetBytes(ScanServerReplyData.ServerUUID), 0, TxData, 12, 4)
        _NetCom.TX(ScanServerReplyData.IPAddr, TxData)
    End Sub
#End Region

#Region "Transfer"
    Friend Structure TransferRequestType
        Dim IndexValuePairList As List(Of TransferFunctions.SlotIndexValuePair)
        Dim SlotIndexIndexPairList As List(Of TransferFunctions.SlotIndexIndexPair)
    End Structure
    Friend Event TransferRequest(ByVal IP As IPAddress, ByVal TransferRequestData As TransferRequestType)

    Friend Structure TransferReplyType
        Dim IndexValuePairList As List(Of TransferFunctions.SlotIndexValuePair)
    End Structure

    Friend Sub TransferReply(ByVal IP As IPAddress, ByVal TransferReplyData As TransferReplyType)
        ' Body is the pair count, then 2 bytes of index and 4 of value per pair.
        Dim TxData() As Byte = ReplyHeader(FuncId.TRANSFER, 2 + TransferReplyData.IndexValuePairList.Count * 6)
        Dim i As Int32 = 12
        Array.Copy(BitConverter.GetBytes(CShort(TransferReplyData.IndexValuePairList.Count)), 0, TxData, i, 2) : i += 2
        For Each Pair As TransferFunctions.SlotIndexValuePair In TransferReplyData.IndexValuePairList
            Array.Copy(BitConverter.GetBytes(Pair.Index), 0, TxData, i, 2) : i += 2
            Array.Copy(BitConverter.GetBytes(Pair.Value), 0, TxData, i, 4) : i += 4
        Next
        _NetCom.TX(IP, TxData)
    End Sub
#End Region

#Region "Reception"
    Private Sub RXEventHandler(ByVal IP As IPAddress, ByVal Data() As Byte) Handles _NetCom.RXEvent
        ' Packets shorter than the header, of another protocol or version, or not marked "C" as
        ' requests are, are dropped silently.
        If Data Is Nothing OrElse Data.Length < 12 Then Exit Sub
        If Text.Encoding.Default.GetString(Data, 0, 6) <> _NetCom._ComProt Then Exit Sub
        If BitConverter.ToInt16(Data, 6) <> _NetCom._ComProtVer Then Exit Sub
        If Data(8) <> AscW("C") Then Exit Sub
        Dim FirmwareVer As Int16 = BitConverter.ToInt16(Data, 9)
        Dim i As Int32 = 12

        ' Unknown function ids raise no event.
        Select Case Data(11)
            Case FuncId.SCAN
                Dim ScanServerRequestData As ScanServerRequestType
                ScanServerRequestData.IPAddr = IP
                ScanServerRequestData.FWVer = FirmwareVer
                RaiseEvent ScanServerRequest(ScanServerRequestData)

            Case FuncId.TRANSFER
                ' Value-pair count and (index, value) pairs, then index-pair count and (Left,
                ' Right) pairs. Each part is checked whole before it is read, and a truncated one
                ' drops the request without an event.
                Dim TransferRequestData As New TransferRequestType
                TransferRequestData.IndexValuePairList = New List(Of TransferFunctions.SlotIndexValuePair)
                TransferRequestData.SlotIndexIndexPairList = New List(Of TransferFunctions.SlotIndexIndexPair)

                If Data.Length < i + 2 Then Exit Sub
                Dim ListCount As Int32 = BitConverter.ToUInt16(Data, i) : i += 2
                If Data.Length < i + ListCount * 6 Then Exit Sub
                For n As Int32 = 1 To ListCount
                    TransferRequestData.IndexValuePairList.Add(New TransferFunctions.SlotIndexValuePair(BitConverter.ToUInt16(Data, i), BitConverter.ToSingle(Data, i + 2))) : i += 6
                Next

                If Data.Length < i + 2 Then Exit Sub
                ListCount = BitConverter.ToUInt16(Data, i) : i += 2
                If Data.Length < i + ListCount * 4 Then Exit Sub
                For n As Int32 = 1 To ListCount
                    TransferRequestData.SlotIndexIndexPairList.Add(New TransferFunctions.SlotIndexIndexPair(BitConverter.ToUInt16(Data, i), BitConverter.ToUInt16(Data, i + 2))) : i += 4
                Next

                RaiseEvent TransferRequest(IP, TransferRequestData)
        End Select
    End Sub
#End Region

End Class
