Imports System.IO
Imports System.Net
Imports System.Net.Sockets
Imports System.Reflection
Imports Pribevel

<Assembly: CollectionBehavior(DisableTestParallelization:=True)>

' Each test drives the real Form1 in a working folder of its own, inside stubs/lan.sh.
Public Class Form1Tests

    ''' <summary>
    ''' A new instance each time, not the default one; Show runs the form's load against the list
    ''' files in the current folder.
    ''' </summary>
    Private Shared Function OpenForm() As SellaZa.Form1
        Dim form As New SellaZa.Form1
        form.Show()
        Pump(200)
        Return form
    End Function

    ' A value that no earlier run left in a slot.
    Private Shared Function FreshValue() As Single
        Return CSng(New Random().Next(1, 1000000))
    End Function

    <Fact>
    Public Sub StartLoadsTheListsAndCloseWritesThemBack()
        NewWorkFolder()
        ' The server list has an unparsable line x, and the server-to-client list has a line
        ' without a semicolon.
        File.WriteAllLines("ClientList.cfg", {"3", "7", "9"})
        File.WriteAllLines("ServerList.cfg", {"4", "x"})
        File.WriteAllLines("ClientServerList.cfg", {"2;4", "6;8"})
        File.WriteAllLines("ServerClientList.cfg", {"5"})

        OpenForm().Close()

        Assert.Equal({"3", "7", "9"}, File.ReadAllLines("ClientList.cfg"))
        ' The test expects the line x to make the whole server list fall back to slots 1 to 999,
        ' the pair line without a semicolon to be dropped, and the valid lists to be written back
        ' unchanged.
        Assert.Equal(Enumerable.Range(1, 999).Select(Function(n) n.ToString()), File.ReadAllLines("ServerList.cfg"))
        Assert.Equal({"2;4", "6;8"}, File.ReadAllLines("ClientServerList.cfg"))
        Assert.Empty(File.ReadAllLines("ServerClientList.cfg"))
    End Sub

    <Fact>
    Public Sub ServerModeAnswersCatchServerAndTheClientPair()
        NewWorkFolder()
        File.WriteAllLines("ClientList.cfg", {"1"})
        File.WriteAllLines("ServerList.cfg", {"5"})
        File.WriteAllLines("ServerClientList.cfg", {"5;5"})
        Dim form As SellaZa.Form1 = OpenForm()
        Try
            ' Catch Server sends a LAN scan to the server port.
            Using listener As New UdpClient(New IPEndPoint(IPAddress.Any, 49155))
                ' Listening on the server port catches the scan: byte 8 must be the request role C
                ' and byte 11 function 0, the scan id.
                form.Button_CatchServer.PerformClick()
                Dim from As New IPEndPoint(IPAddress.Any, 0)
                Dim scan As Byte() = listener.Receive(from)
                Assert.Equal(AscW("C"), CInt(scan(8)))
                Assert.Equal(0, CInt(scan(11)))
            End Using

            ' Double-clicking the client row at y 160 pairs client slot 1 with server slot 5, the
            ' only server row; with pair 5;5 and server mode ticked, slot 1 must come back in slot
            ' 5.
            Raise(form.PictureBox_Client, "OnMouseDoubleClick", Mouse(MouseButtons.Left, 160))
            Raise(form.CheckBox_ServerMode, "OnClick", EventArgs.Empty)
            Dim value As Single = FreshValue()
            Slots.WriteSlot(1, value)
            Assert.True(PumpUntil(Function() Slots.ReadSlot(5) = value), "client slot 1 did not come back in slot 5")
            Dim requests, replies As Integer
            ' The non-public _ClientRPC property is read by reflection to get the client's request
            ' and reply counts.
            CType(GetType(SellaZa.Form1).GetProperty("_ClientRPC", BindingFlags.Instance Or BindingFlags.NonPublic).GetValue(form), SellaZa.ClientRPC).GetTotalConnectionsStats(requests, replies)
            Assert.True(requests > 0 AndAlso replies > 0, requests & " requests, " & replies & " replies counted")

            ' Unticked, the server stops answering.
            Raise(form.CheckBox_ServerMode, "OnClick", EventArgs.Empty)
            Pump(300)
            ' value + 1 is a new number, so if slot 5 keeps value, no transfer ran after
            ' unticking.
            Slots.WriteSlot(1, value + 1)
            Pump(1000)
            Assert.Equal(value, Slots.ReadSlot(5))
        Finally
            form.Close()
        End Try
    End Sub

    <Fact>
    Public Sub ServerPairWritesThePairedClientSlotAndListsPairScrollAndUnpair()
        NewWorkFolder()
        File.WriteAllLines("ClientList.cfg", {"10", "11", "12", "13", "14"})
        File.WriteAllLines("ServerList.cfg", {"20", "21", "22", "23", "24"})
        File.WriteAllLines("ClientServerList.cfg", {"1;5"})
        ' Server slot 40000 is past the signed 16-bit range.
        File.WriteAllLines("ServerClientList.cfg", {"5;2", "40000;3"})
        Dim form As SellaZa.Form1 = OpenForm()
        Try
            ' Client pair 1;5 and server pair 5;2 carry slot 1 through server slot 5 into client
            ' slot 2, and local slot 5 must stay as it was.
            Raise(form.CheckBox_ServerMode, "OnClick", EventArgs.Empty)
            Dim value As Single = FreshValue()
            Dim before As Single = Slots.ReadSlot(5)
            Slots.WriteSlot(1, value)
            Assert.True(PumpUntil(Function() Slots.ReadSlot(2) = value), "server slot 5 did not reach client slot 2")
            Assert.Equal(before, Slots.ReadSlot(5))

            ' The wheel stops at the first slot; a 15-pixel drag down moves one row.
            For i As Integer = 1 To 4
                ' Four steps up with delta 120 leave client slot 10 on the top row, which the
                ' pairing below uses.
                Raise(form.PictureBox_Client, "OnMouseWheel", Mouse(MouseButtons.None, 160, 120))
            Next
            Raise(form.PictureBox_Server, "OnMouseDown", Mouse(MouseButtons.Left, 100))
            Raise(form.PictureBox_Server, "OnMouseMove", Mouse(MouseButtons.Left, 115))
            Raise(form.PictureBox_Server, "OnMouseUp", Mouse(MouseButtons.Left, 115))
            ' After the one-row drag, the server row at y 160 is slot 21, and it is paired with
            ' client slot 10 as 21;10.
            Raise(form.PictureBox_Server, "OnMouseDoubleClick", Mouse(MouseButtons.Left, 160))
            ' Unpairing 1;5 returns slot 1 to the client list and slot 5 to the server list, and
            ' the files list both in ascending order.
            Raise(form.PictureBox_ClientServer, "OnMouseDoubleClick", Mouse(MouseButtons.Left, 160))
        Finally
            form.Close()
        End Try

        Assert.Equal({"1", "11", "12", "13", "14"}, File.ReadAllLines("ClientList.cfg"))
        Assert.Equal({"5", "20", "22", "23", "24"}, File.ReadAllLines("ServerList.cfg"))
        Assert.Empty(File.ReadAllLines("ClientServerList.cfg"))
        ' Pairs stay ordered by server slot, and 40000 is kept as written.
        Assert.Equal({"5;2", "21;10", "40000;3"}, File.ReadAllLines("ServerClientList.cfg"))
    End Sub

End Class
