Imports System.IO
Imports System.Net
Imports VelvaNex
Imports Pribevel

<Assembly: CollectionBehavior(DisableTestParallelization:=True)>

' Each test drives the program's own Form1 (the default instance, as the program starts it) in a
' working folder of its own, inside stubs/lan.sh.
Public Class Form1Tests

    ''' <summary>
    ''' The default instance is used, so a call after Close gets a new form; Show runs Form1_Load,
    ''' which reads VelvaNex.cfg from the current folder and selects the saved mode.
    ''' </summary>
    Private Shared Function OpenForm(mode As ServerModes) As Form1
        Dim form As Form1 = VelvaNex.My.MyProject.Forms.Form1
        form.Show()
        ' When mode differs from the index Form1_Load chose, the change handler stores it in
        ' ServerMode and reopens client and server through ResetServerAndClient; the 200 ms pump
        ' lets them start.
        form.ComboBox_Mode.SelectedIndex = mode
        Pump(200)
        Return form
    End Function

    ''' <summary>
    ''' The lines go into VelvaNex.cfg in a new working folder first, because Form1_Load reads that
    ''' file only by its relative name.
    ''' </summary>
    Private Shared Function OpenForm(mode As ServerModes, ParamArray config As String()) As Form1
        NewWorkFolder()
        File.WriteAllLines("VelvaNex.cfg", config)
        Return OpenForm(mode)
    End Function

    ' A value that no earlier run left in a slot.
    Private Shared Function FreshValue() As Single
        ' Whole numbers below 2^24 (16777216) are exact in Single, so the = comparisons in Arrives
        ' and the asserts match exactly.
        Return CSng(New Random().Next(1, 1000000))
    End Function

    Private Shared Function Arrives(value As Single, slot As Integer) As Boolean
        ' Polls the shared slot with the message loop running, for up to PumpUntil's default 5000
        ' ms, so False means the value never arrived.
        Return PumpUntil(Function() Slots.ReadSlot(slot) = value)
    End Function

    <Fact>
    Public Sub ClientServerModeMovesASlotThroughTheVirtualServer()
        ' The lines mix a whole-line comment, a tab, runs of spaces, a trailing comment cut at the
        ' ' mark, and leading spaces; the transfer works only if they are all read as the pairs
        ' slot 1 to server 5 and server 5 to slot 2.
        Dim form As Form1 = OpenForm(ServerModes.ClientServer, "' pairs of this test", "slot 1" & vbTab & "to   server 5 ' to the server", "  server 5 to slot 2")
        Try
            Dim value As Single = FreshValue()
            ' The server's slot 5 is expected to be kept apart from local slot 5, which must keep
            ' its earlier value.
            Dim realSlot5 As Single = Slots.ReadSlot(5)
            Slots.WriteSlot(1, value)
            Assert.True(Arrives(value, 2), "slot 1 did not reach slot 2")
            Assert.Equal(realSlot5, Slots.ReadSlot(5))
        Finally
            form.Close()
        End Try
    End Sub

    <Fact>
    Public Sub RangesPairEverySlotAndANewPortResetsClientAndServer()
        ' Each range gives three pairs: slots 1, 2, 3 to server 5, 6, 7, and server 5, 6, 7 to
        ' slots 11, 12, 13, so slot 2 travels through server 6 into slot 12.
        Dim form As Form1 = OpenForm(ServerModes.ClientServer, "LoopTimeMillisec 500", "slot 1 to server 5 7", "server 5 to slot 11 13")
        Try
            ' The test expects LoopTimeMillisec to stay 100 even though the configuration asks for
            ' 500.
            Assert.Equal(100, LoopTimeMillisec)
            Dim value As Single = FreshValue()
            For slot As Integer = 1 To 3
                ' Writing value + slot gives each slot its own number, so a crossed pair would put
                ' the wrong number in slot + 10.
                Slots.WriteSlot(slot, value + slot)
            Next
            For slot As Integer = 1 To 3
                Assert.True(Arrives(value + slot, slot + 10), "slot " & slot & " did not reach slot " & (slot + 10))
            Next

            ' Setting the text raises TextChanged, which rereads the lists from RTB.Lines, split
            ' at the vbLf marks; the new ports must take effect without a mode change.
            form.RTB.Text = "ClientLocalPort 49200" & vbLf & "ServerLocalPort 49201" & vbLf & "slot 1 to server 5" & vbLf & "server 5 to slot 2"
            ' Nothing is pumped before this check, so the port must already be set when the
            ' TextChanged handler returns.
            Assert.Equal(49200, ClientLocalPort)
            Slots.WriteSlot(1, value)
            Assert.True(Arrives(value, 2), "no transfer on the new ports")
        Finally
            form.Close()
        End Try
    End Sub

    <Fact>
    Public Sub ServerOnlyAnswersFromItsOwnSlotsUntilTheModeChanges()
        ' The form's server listens on 49155 and the test's own ClientRPC uses 49154, so the test
        ' plays the client that ServerOnly does not start.
        Dim form As Form1 = OpenForm(ServerModes.ServerOnly, "ServerLocalPort 49155")
        Dim client As New ClientRPC
        Dim scanIds As New List(Of Integer)
        Dim server As IPAddress = Nothing
        Dim reply As List(Of TransferFunctions.SlotIndexValuePair) = Nothing
        AddHandler client.ScanServerReply, Sub(r)
                                               server = r.IPAddr
                                               scanIds.Add(r.ServerUUID)
                                           End Sub
        AddHandler client.TransferReply, Sub(r) reply = r.IndexValuePairList
        Try
            client.ScanAdapters(49154, 49155)
            client.ScanLocalServerRequest()
            Assert.True(PumpUntil(Function() server IsNot Nothing), "no answer to the LAN scan")
            ' A second scan sent straight to the address found by the LAN scan must be answered
            ' with the same server id.
            client.ScanRemoteServerRequest(New IPEndPoint(server, 49155))
            Assert.True(PumpUntil(Function() scanIds.Count >= 2), "no answer to the scan sent to its address")
            Assert.Equal(scanIds(0), scanIds(1))

            Dim value As Single = FreshValue()
            Dim slot0 As Single = Slots.ReadSlot(0)
            Dim request As New ClientRPC.TransferRequestType
            ' Slot index 0 is expected to be skipped in both lists: slot 7 is written and slot 0
            ' is not, and of the index pairs only (7, 8) comes back, carrying slot 7's value under
            ' index 8.
            request.SlotIndexValuePairList = New List(Of TransferFunctions.SlotIndexValuePair) From {
                New TransferFunctions.SlotIndexValuePair(7, value), New TransferFunctions.SlotIndexValuePair(0, value)}
            request.SlotIndexIndexPairList = New List(Of TransferFunctions.SlotIndexIndexPair) From {
                New TransferFunctions.SlotIndexIndexPair(7, 8), New TransferFunctions.SlotIndexIndexPair(0, 9)}
            client.TransferRequest(server, request)
            Assert.True(PumpUntil(Function() reply IsNot Nothing), "no transfer reply")
            Assert.Equal(value, Slots.ReadSlot(7))
            Assert.Equal(slot0, Slots.ReadSlot(0))
            Assert.Equal({8}, reply.Select(Function(p) CInt(p.Index)))
            Assert.Equal(value, reply(0).Value)
            Dim requests, replies As Integer
            ' One request is expected to be counted, and at least three replies: the two scan
            ' replies and the transfer reply.
            client.GetTotalConnectionsStats(requests, replies)
            Assert.Equal(1, requests)
            Assert.True(replies >= 3, replies & " replies counted")

            ' ClientOnly closes the server: scans go unanswered.
            form.ComboBox_Mode.SelectedIndex = ServerModes.ClientOnly
            scanIds.Clear()
            client.ScanLocalServerRequest()
            ' A fixed wait, because a missing reply gives nothing to poll for.
            Pump(1000)
            Assert.Empty(scanIds)
        Finally
            ' Releases port 49154 even when an assert has failed.
            client.CloseAdapters()
            form.Close()
        End Try
    End Sub

    <Fact>
    Public Sub ConfigurationTextIsKeptAcrossRestarts()
        Dim form As Form1 = OpenForm(ServerModes.ClientOnly, "slot 3 to server 4")
        ' FormClosing writes RTB.Text to VelvaNex.cfg, so this replaced text is what the close
        ' must save.
        form.RTB.Text = "server 6 to slot 7 ' kept"
        form.Close()

        ' The overload without lines keeps the working folder, so the new default instance loads
        ' the file that the first form wrote.
        form = OpenForm(ServerModes.ClientOnly)
        Try
            Assert.Equal("server 6 to slot 7 ' kept", form.RTB.Text)
        Finally
            form.Close()
        End Try
    End Sub

    <Fact>
    Public Sub StatisticsRiseWhileAServerAnswers()
        Dim form As Form1 = OpenForm(ServerModes.ClientServer, "slot 1 to server 5")
        Try
            ' The trailing space makes the check match a count of exactly 1 and not 10 or 12; each
            ' Timer1 tick rescans servers and refreshes the label.
            Assert.True(PumpUntil(Function() form.Label_Stats.Text.Contains("Servers 1 ")), form.Label_Stats.Text)
            Assert.True(Stat_Quality > 0 AndAlso Stat_FPS > 0 AndAlso Stat_DelayMS > 0, form.Label_Stats.Text)
        Finally
            form.Close()
        End Try
    End Sub

End Class
