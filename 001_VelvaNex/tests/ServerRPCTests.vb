Imports System.Net
Imports System.Net.Sockets
Imports VelvaNex

Public Class ServerRPCTests

    ' A request header as ClientRPC writes it, with its parts changeable.
    Private Shared Function Header(functionId As Byte, Optional protocol As String = "TH-NET", Optional version As Short = 2, Optional role As Char = "C"c) As List(Of Byte)
        ' The result is the 12-byte header that ServerRPC checks: 6 tag bytes, Int16 version, role
        ' byte, Int16 firmware 1 and the function id; with the defaults it is accepted, and each
        ' malformed packet changes one part.
        Dim bytes As New List(Of Byte)(Text.Encoding.Default.GetBytes(protocol))
        bytes.AddRange(BitConverter.GetBytes(version))
        bytes.Add(CByte(AscW(role)))
        bytes.AddRange(BitConverter.GetBytes(1S))
        bytes.Add(functionId)
        Return bytes
    End Function

    ''' <summary>
    ''' Function id 1 is FuncId.TRANSFER; the counts are written as given, so they can claim more
    ''' pairs than the bytes hold.
    ''' </summary>
    Private Shared Function Transfer(valueCount As UShort, values As Byte(), indexCount As UShort, indexes As Byte()) As Byte()
        Dim bytes As List(Of Byte) = Header(1)
        bytes.AddRange(BitConverter.GetBytes(valueCount))
        bytes.AddRange(values)
        bytes.AddRange(BitConverter.GetBytes(indexCount))
        bytes.AddRange(indexes)
        Return bytes.ToArray()
    End Function

    <Fact>
    Public Sub MalformedRequestsRaiseNoEvent()
        Dim server As New ServerRPC
        Dim scans As Integer = 0
        Dim transfers As New List(Of ServerRPC.TransferRequestType)
        AddHandler server.ScanServerRequest, Sub(r) scans += 1
        AddHandler server.TransferRequest, Sub(ip, r) transfers.Add(r)
        ' 6 bytes per value pair (UInt16 index 3, Single 1.5) and 4 per index pair (4, 6), as
        ' ServerRPC reads them.
        Dim pair As Byte() = BitConverter.GetBytes(3US).Concat(BitConverter.GetBytes(1.5F)).ToArray()
        Dim indexPair As Byte() = BitConverter.GetBytes(4US).Concat(BitConverter.GetBytes(6US)).ToArray()
        Try
            ' The server listens on 49155, and its replies would go to 49154.
            server.ScanAdapters(49155, 49154)
            Using sender As New UdpClient()
                For Each packet As Byte() In {
                        Header(0).Take(11).ToArray(),
                        Header(0, protocol:="XX-NET").ToArray(),
                        Header(0, version:=1).ToArray(),
                        Header(0, role:="S"c).ToArray(),
                        Transfer(2, pair, 0, {}),
                        Transfer(1, pair, 1, indexPair.Take(2).ToArray()),
                        Transfer(1, pair, 1, indexPair)}
                    ' The fifth packet claims two value pairs but holds one, 22 bytes against the
                    ' 26 needed; the sixth holds 2 of the 4 index-pair bytes, 24 against 26; only
                    ' the last, 26 bytes, is whole.
                    sender.Send(packet, packet.Length, New IPEndPoint(IPAddress.Loopback, 49155))
                Next
            End Using
            Assert.True(PumpUntil(Function() transfers.Count > 0), "the whole request raised no event")
            ' An extra wait, so that a late malformed packet would still have time to show up as
            ' an event.
            Pump(300)
        Finally
            server.CloseAdapters()
        End Try

        ' The four header-only packets carry function 0, SCAN, but each breaks one header rule, so
        ' none raises a scan event.
        Assert.Equal(0, scans)
        Dim request As ServerRPC.TransferRequestType = Assert.Single(transfers)
        Assert.Equal(3, CInt(request.IndexValuePairList.Single().Index))
        Assert.Equal(1.5F, request.IndexValuePairList.Single().Value)
        Assert.Equal(4, CInt(request.SlotIndexIndexPairList.Single().Left))
        Assert.Equal(6, CInt(request.SlotIndexIndexPairList.Single().Right))
    End Sub

End Class
