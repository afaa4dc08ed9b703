' Links numbered slots on this machine to slots held by a server over the network, and lets the
' user build those links by scrolling and double-clicking four lists. Free client and server slot
' numbers sit in two single lists; a double-click takes the centred entry of each and files the
' pair as client-to-server or server-to-client, and double-clicking a pair returns both numbers.
' Once a server address arrives, a 10 ms timer sends local values for the first kind of pair and
' asks for values for the second, writing replies into local slots. With server mode on, the same
' form answers those requests from an in-memory slot table. All four lists are loaded from files
' at construction and saved on close.
Imports System.IO
Imports System.Net

Public Class Form1

#Region "Private data"

    ''' <summary>
    ''' Both RPC objects raise the events handled below; the client side is used from load, the
    ''' server side only while server mode is checked.
    ''' </summary>
    Private WithEvents _ClientRPC As New ClientRPC
    Private WithEvents _ServerRPC As New ServerRPC

    ''' <summary>
    ''' A pair of slot numbers stored by the double lists; which side is the client's depends on the
    ''' list (see Paint in CDoubleList).
    ''' </summary>
    <Serializable> _
    Private Class SlotIndexIndexPair
        Public Left As UShort
        Public Right As UShort
        Public Sub New(ByVal Left As UShort, ByVal Right As UShort)
            Me.Left = Left
            Me.Right = Right
        End Sub
    End Class
    ''' <summary>
    ''' One slot number with its value, as carried in transfer requests and replies.
    ''' </summary>
    Public Class SlotIndexValuePair
        Public Index As UShort
        Public Value As Single
        Public Sub New(ByVal Index As UShort, ByVal Value As Single)
            Me.Index = Index
            Me.Value = Value
        End Sub
    End Class

    ''' <summary>
    ''' Each list reads its file in its constructor, so these lines load saved state as the form is
    ''' built; FormClosing writes them back.
    ''' </summary>
    Private ClientList As New CSingleList("ClientList.cfg")
    Private ServerList As New CSingleList("ServerList.cfg")
    Private ClientServerList As New CDoubleList("ClientServerList.cfg")
    Private ServerClientList As New CDoubleList("ServerClientList.cfg")

    ''' <summary>
    ''' Stays Nothing until a scan reply arrives, and the timer sends nothing until then.
    ''' </summary>
    Private ServerIP As IPAddress
    ''' <summary>
    ''' Last known state of the server-mode box, compared on each click so adapters are opened or
    ''' closed only when the state really changes.
    ''' </summary>
    Private CheckBoxServerModeChecked As Boolean
    ''' <summary>
    ''' Server-side store of slot values, keyed by slot number and filled by incoming transfer
    ''' requests.
    ''' </summary>
    Private ServerVirtualSlots As New Dictionary(Of UShort, Single)

#End Region

#Region "Form load/close"

    Private Sub Form1_Load(ByVal sender As Object, ByVal e As System.EventArgs) Handles MyBase.Load
        Me.Text = "Pribevel IotSlot"

        CheckBoxServerModeChecked = CheckBox_ServerMode.Checked

        ' The server side calls ScanAdapters with the same two ports in the reverse order.
        _ClientRPC.ScanAdapters(49154, 49155)
        _ClientRPC.ScanServerRequest()

        ' The timer runs from load, but each tick is a no-op until ScanServerReply has set
        ' ServerIP.
        Timer1.Interval = 10
        Timer1.Start()

    End Sub

    ''' <summary>
    ''' Remembering the replying address is what switches on the periodic transfers in Timer1_Tick.
    ''' </summary>
    Private Sub ScanServerReply(ByVal ScanServerReplyData As ClientRPC.ScanServerReplyType) Handles _ClientRPC.ScanServerReply
        ServerIP = ScanServerReplyData.IPAddr
    End Sub

    ''' <summary>
    ''' Answers a discovery request by sending back the address and FWVer taken from the request
    ''' itself.
    ''' </summary>
    Private Sub ScanServerRequestHandler(ByVal ScanServerRequestData As ServerRPC.ScanServerRequestType) Handles _ServerRPC.ScanServerRequest
        Dim ScanServerReplyData As ServerRPC.ScanServerReplyType

        ScanServerReplyData.IPAddr = ScanServerRequestData.IPAddr
        ScanServerReplyData.FWVer = ScanServerRequestData.FWVer

        _ServerRPC.ScanServerReply(ScanServerReplyData)
    End Sub

    ''' <summary>
    ''' Saves all four lists to the files named at construction, then closes the network adapters.
    ''' </summary>
    Private Sub Form1_FormClosing(ByVal sender As Object, ByVal e As System.Windows.Forms.FormClosingEventArgs) Handles Me.FormClosing
        ClientList.ConfHandler.Write(ClientList.List)
        ServerList.ConfHandler.Write(ServerList.List)
        ClientServerList.ConfHandler.Write(ClientServerList.List)
        ServerClientList.ConfHandler.Write(ServerClientList.List)
        _ClientRPC.CloseAdapters()
        ' Server adapters are closed only if server mode was on, matching the open in
        ' CheckBox_ServerMode_Click.
        If CheckBoxServerModeChecked = True Then
            _ServerRPC.CloseAdapters()
        End If
    End Sub

#End Region

#Region "Timer1 tick"

    ''' <summary>
    ''' Builds one request per tick: values of local slots for client-to-server pairs, and a list of
    ''' server slots wanted for server-to-client pairs.
    ''' </summary>
    Private Sub Timer1_Tick(ByVal sender As Object, ByVal e As System.EventArgs) Handles Timer1.Tick

        If ServerIP IsNot Nothing Then
            Dim TransferRequestData As ClientRPC.TransferRequestType
            Dim pair As SlotIndexIndexPair

            TransferRequestData.SlotIndexValuePairList = New List(Of SlotIndexValuePair)
            For Each pair In ClientServerList.List
                ' In ClientServerList, Left is the local slot and Right the server slot, so each
                ' entry sends the local value under the server's number.
                TransferRequestData.SlotIndexValuePairList.Add(New SlotIndexValuePair(pair.Right, Pribevel.Slots.ReadSlot(pair.Left)))
            Next

            TransferRequestData.SlotIndexList = New List(Of UShort)
            ' In ServerClientList, Left is the server slot, so only the server numbers are asked
            ' for; the local target is looked up again when the reply comes.
            For Each pair In ServerClientList.List
                TransferRequestData.SlotIndexList.Add(pair.Left)
            Next

            ' With no pairs of either kind, no request is sent.
            If ClientServerList.List.Count + ServerClientList.List.Count > 0 Then
                _ClientRPC.TransferRequest(ServerIP, TransferRequestData)
            End If
        End If
    End Sub

    ''' <summary>
    ''' A server slot linked to several local slots has its value written to each of them, since
    ''' every pair is checked.
    ''' </summary>
    Private Sub TransferReply(ByVal TransferReplyData As ClientRPC.TransferReplyType) Handles _ClientRPC.TransferReply
        Dim pair2 As SlotIndexValuePair

        ' Each returned server slot value goes into the client slot paired with it.
        For Each pair2 In TransferReplyData.IndexValuePairList
            For Each pair As SlotIndexIndexPair In ServerClientList.List
                If pair.Left = pair2.Index Then Pribevel.Slots.WriteSlot(pair.Right, pair2.Value)
            Next
        Next
    End Sub

#End Region

#Region "Server-side transfer request handler"

    ''' <summary>
    ''' Server side of a transfer: stores the sent values first, then answers with the requested
    ''' ones, so a slot both sent and requested in one message returns the new value.
    ''' </summary>
    Private Sub TransferRequest(ByVal IP As IPAddress, ByVal TransferRequestData As ServerRPC.TransferRequestType) Handles _ServerRPC.TransferRequest
        Dim TransferReplyData As ServerRPC.TransferReplyType
        Dim pair As SlotIndexValuePair

        For Each pair In TransferRequestData.IndexValuePairList
            ' Assignment by key adds a new slot or overwrites the old value.
            ServerVirtualSlots(pair.Index) = pair.Value
        Next

        ' A request that only carries values gets no reply.
        If TransferRequestData.IndexList.Count > 0 Then
            TransferReplyData = New ServerRPC.TransferReplyType
            TransferReplyData.IndexValuePairList = New List(Of SlotIndexValuePair)
            For Each slotnumber As UShort In TransferRequestData.IndexList
                ' An unknown requested slot is created as 0, so the reply holds one entry per
                ' requested index; e.g. sent (5, 2.5) with requests 5 and 8 gives a reply of (5,
                ' 2.5) and (8, 0).
                If Not ServerVirtualSlots.ContainsKey(slotnumber) Then ServerVirtualSlots.Add(slotnumber, 0.0F)
                TransferReplyData.IndexValuePairList.Add(New SlotIndexValuePair(slotnumber, ServerVirtualSlots(slotnumber)))
            Next

            _ServerRPC.TransferReply(IP, TransferReplyData)
        End If
    End Sub

#End Region

#Region "Slot lists' events handlers"

    ''' <summary>
    ''' Takes the centred entry from both the client and server lists and files them as a
    ''' client-to-server pair, then redraws the three affected lists.
    ''' </summary>
    Private Sub PictureBoxClient_MouseDoubleClick(ByVal sender As Object, ByVal e As System.Windows.Forms.MouseEventArgs) Handles PictureBox_Client.MouseDoubleClick
        If ClientList.ListCount = 0 Then
            Exit Sub
        Else
            Dim ClientSlot As UShort = ClientList.CurrentSlotGetAndRemove()
            Dim ServerSlot As UShort = ServerList.CurrentSlotGetAndRemove()
            ClientServerList.Add(ClientSlot, ServerSlot)
            PictureBox_Client.Refresh()
            PictureBox_Server.Refresh()
            PictureBox_ClientServer.Refresh()
        End If
    End Sub

    ''' <summary>
    ''' Same as the client double-click, but stores the pair with the server slot on the left in the
    ''' server-to-client list.
    ''' </summary>
    Private Sub PictureBoxServer_MouseDoubleClick(ByVal sender As Object, ByVal e As System.Windows.Forms.MouseEventArgs) Handles PictureBox_Server.MouseDoubleClick
        If ServerList.ListCount = 0 Then
            Exit Sub
        Else
            Dim ClientSlot As UShort = ClientList.CurrentSlotGetAndRemove()
            Dim ServerSlot As UShort = ServerList.CurrentSlotGetAndRemove()
            ServerClientList.Add(ServerSlot, ClientSlot)
            PictureBox_Client.Refresh()
            PictureBox_Server.Refresh()
            PictureBox_ServerClient.Refresh()
        End If
    End Sub

    ''' <summary>
    ''' Splits the centred pair and returns its client and server numbers to their single lists,
    ''' which insert them in sorted order.
    ''' </summary>
    Private Sub PictureBoxClientServer_MouseDoubleClick(ByVal sender As Object, ByVal e As System.Windows.Forms.MouseEventArgs) Handles PictureBox_ClientServer.MouseDoubleClick
        If ClientServerList.ListCount = 0 Then
            Exit Sub
        Else
            Dim ClientSlot As UShort = ClientServerList.CurrentSlotGetLeft()
            Dim ServerSlot As UShort = ClientServerList.CurrentSlotGetRight()
            ClientServerList.CurrentSlotRemove()
            ClientList.Add(ClientSlot)
            ServerList.Add(ServerSlot)
            PictureBox_Client.Refresh()
            PictureBox_Server.Refresh()
            PictureBox_ClientServer.Refresh()
        End If
    End Sub

    Private Sub PictureBoxServerClient_MouseDoubleClick(ByVal sender As Object, ByVal e As System.Windows.Forms.MouseEventArgs) Handles PictureBox_ServerClient.MouseDoubleClick
        If ServerClientList.ListCount = 0 Then
            Exit Sub
        Else
            ' In this list the left slot is the server's and the right slot is the client's
            Dim ClientSlot As UShort = ServerClientList.CurrentSlotGetRight()
            Dim ServerSlot As UShort = ServerClientList.CurrentSlotGetLeft()
            ServerClientList.CurrentSlotRemove()
            ClientList.Add(ClientSlot)
            ServerList.Add(ServerSlot)
            PictureBox_Client.Refresh()
            PictureBox_Server.Refresh()
            PictureBox_ServerClient.Refresh()
        End If
    End Sub

    ''' <summary>
    ''' MouseDown, MouseMove and MouseUp together let a left-button drag scroll each list; see
    ''' CList.
    ''' </summary>
    Private Sub PictureBoxClient_MouseDown(ByVal sender As Object, ByVal e As System.Windows.Forms.MouseEventArgs) Handles PictureBox_Client.MouseDown
        ClientList.MouseDown(e)
    End Sub

    Private Sub PictureBoxServer_MouseDown(ByVal sender As Object, ByVal e As System.Windows.Forms.MouseEventArgs) Handles PictureBox_Server.MouseDown
        ServerList.MouseDown(e)
    End Sub

    Private Sub PictureBoxClientServer_MouseDown(ByVal sender As Object, ByVal e As System.Windows.Forms.MouseEventArgs) Handles PictureBox_ClientServer.MouseDown
        ClientServerList.MouseDown(e)
    End Sub

    Private Sub PictureBoxServerClient_MouseDown(ByVal sender As Object, ByVal e As System.Windows.Forms.MouseEventArgs) Handles PictureBox_ServerClient.MouseDown
        ServerClientList.MouseDown(e)
    End Sub

#End Region

#Region "SlotWindows events handlers"

    Private Sub PictureBoxClient_MouseMove(ByVal sender As Object, ByVal e As System.Windows.Forms.MouseEventArgs) Handles PictureBox_Client.MouseMove
        ClientList.MouseMove(sender, e, ClientList.ListCount)
    End Sub

    Private Sub PictureBoxServer_MouseMove(ByVal sender As Object, ByVal e As System.Windows.Forms.MouseEventArgs) Handles PictureBox_Server.MouseMove
        ServerList.MouseMove(sender, e, ServerList.ListCount)
    End Sub

    Private Sub PictureBoxClientServer_MouseMove(ByVal sender As Object, ByVal e As System.Windows.Forms.MouseEventArgs) Handles PictureBox_ClientServer.MouseMove
        ClientServerList.MouseMove(sender, e, ClientServerList.ListCount)
    End Sub

    Private Sub PictureBoxServerClient_MouseMove(ByVal sender As Object, ByVal e As System.Windows.Forms.MouseEventArgs) Handles PictureBox_ServerClient.MouseMove
        ServerClientList.MouseMove(sender, e, ServerClientList.ListCount)
    End Sub

    Private Sub PictureBoxClient_MouseUp(ByVal sender As Object, ByVal e As System.Windows.Forms.MouseEventArgs) Handles PictureBox_Client.MouseUp
        ClientList.MouseUp()
    End Sub

    Private Sub PictureBoxServer_MouseUp(ByVal sender As Object, ByVal e As System.Windows.Forms.MouseEventArgs) Handles PictureBox_Server.MouseUp
        ServerList.MouseUp()
    End Sub

    Private Sub PictureBoxClientServer_MouseUp(ByVal sender As Object, ByVal e As System.Windows.Forms.MouseEventArgs) Handles PictureBox_ClientServer.MouseUp
        ClientServerList.MouseUp()
    End Sub

    Private Sub PictureBoxServerClient_MouseUp(ByVal sender As Object, ByVal e As System.Windows.Forms.MouseEventArgs) Handles PictureBox_ServerClient.MouseUp
        ServerClientList.MouseUp()
    End Sub

    ''' <summary>
    ''' Wheel up scrolls one way and any other delta, including zero, the other way.
    ''' </summary>
    Private Sub PictureBoxClient_MouseWheel(ByVal sender As Object, ByVal e As System.Windows.Forms.MouseEventArgs) Handles PictureBox_Client.MouseWheel
        ClientList.MouseWheel(sender, e, ClientList.ListCount)
    End Sub

    Private Sub PictureBoxServer_MouseWheel(ByVal sender As Object, ByVal e As System.Windows.Forms.MouseEventArgs) Handles PictureBox_Server.MouseWheel
        ServerList.MouseWheel(sender, e, ServerList.ListCount)
    End Sub

    Private Sub PictureBoxClientServer_MouseWheel(ByVal sender As Object, ByVal e As System.Windows.Forms.MouseEventArgs) Handles PictureBox_ClientServer.MouseWheel
        ClientServerList.MouseWheel(sender, e, ClientServerList.ListCount)
    End Sub

    Private Sub PictureBoxServerClient_MouseWheel(ByVal sender As Object, ByVal e As System.Windows.Forms.MouseEventArgs) Handles PictureBox_ServerClient.MouseWheel
        ServerClientList.MouseWheel(sender, e, ServerClientList.ListCount)
    End Sub

#End Region

#Region "SlotWindows rendering"

    ''' <summary>
    ''' Repainting the form also forces each list box to redraw.
    ''' </summary>
    Private Sub Form1_Paint(sender As Object, e As PaintEventArgs) Handles MyBase.Paint
        PictureBox_Client.Refresh()
        PictureBox_Server.Refresh()
        PictureBox_ClientServer.Refresh()
        PictureBox_ServerClient.Refresh()
    End Sub

    Private Sub PictureBoxClient_Paint(ByVal sender As Object, ByVal e As System.Windows.Forms.PaintEventArgs) Handles PictureBox_Client.Paint
        ClientList.Paint(sender, e)
    End Sub

    Private Sub PictureBoxServer_Paint(ByVal sender As Object, ByVal e As System.Windows.Forms.PaintEventArgs) Handles PictureBox_Server.Paint
        ServerList.Paint(sender, e)
    End Sub

    Private Sub PictureBoxClientServer_Paint(ByVal sender As Object, ByVal e As System.Windows.Forms.PaintEventArgs) Handles PictureBox_ClientServer.Paint
        ClientServerList.Paint(sender, e)
    End Sub

    Private Sub PictureBoxServerClient_Paint(ByVal sender As Object, ByVal e As System.Windows.Forms.PaintEventArgs) Handles PictureBox_ServerClient.Paint
        ServerClientList.Paint(sender, e)
    End Sub

#End Region

#Region "Bottom Buttons"

    ''' <summary>
    ''' Checking the box opens server adapters and sends a discovery request so the client side can
    ''' find this machine's server; unchecking closes them.
    ''' </summary>
    Private Sub CheckBox_ServerMode_Click(sender As Object, e As EventArgs) Handles CheckBox_ServerMode.Click
        If CheckBox_ServerMode.Checked = True Then
            If CheckBoxServerModeChecked = False Then
                _ServerRPC.ScanAdapters(49155, 49154)
                _ClientRPC.ScanServerRequest()
            End If
        Else
            If CheckBoxServerModeChecked = True Then
                _ServerRPC.CloseAdapters()
            End If
        End If
        CheckBoxServerModeChecked = CheckBox_ServerMode.Checked
    End Sub

    ''' <summary>
    ''' Sends a new discovery request; the reply handler replaces ServerIP with the sender's
    ''' address.
    ''' </summary>
    Private Sub Button_CatchServer_Click(sender As Object, e As EventArgs) Handles Button_CatchServer.Click
        _ClientRPC.ScanServerRequest()
    End Sub

#End Region

#Region "Slot lists' classes"

    ''' <summary>
    ''' Up raises WindowRowOffset, moving the list down on screen; Down lowers it.
    ''' </summary>
    Public Enum WindowScrollActions
        Up
        Still
        Down
    End Enum

    ''' <summary>
    ''' Scroll and drag state shared by both list kinds; WindowRowStart and WindowRowStop are the
    ''' screen rows of the first and last list item, and must be recomputed by ScrollList after
    ''' every change in list length, because Paint indexes the list by row.
    ''' </summary>
    Private Class CList
        Protected MouseButtonLeftDownFlag As Boolean = False
        Protected MouseButtonLeftDownY As Integer = 0
        Protected WindowRowStart As Integer
        Protected WindowRowStop As Integer
        Protected WindowRowOffset As Integer

        Public Sub New()
            ' With an empty list this sets both rows to the centre row; derived constructors call
            ' ScrollList again with the real length.
            ScrollList(WindowScrollActions.Still, 0)
        End Sub

        Public Sub MouseDown(ByVal e As MouseEventArgs)
            If e.Button = Windows.Forms.MouseButtons.Left Then
                MouseButtonLeftDownFlag = True
                MouseButtonLeftDownY = e.Y
            End If
        End Sub

        ''' <summary>
        ''' Each drag of more than 10 pixels scrolls one step and resets the start point, so long
        ''' drags scroll several steps.
        ''' </summary>
        Public Sub MouseMove(ByVal sender As Object, ByVal e As MouseEventArgs, ByVal ListCount As Integer)
            If e.Button = Windows.Forms.MouseButtons.None Then Exit Sub

            If MouseButtonLeftDownFlag = True Then
                ' Dragging downward moves the list down, which is the Up action.
                If e.Y > MouseButtonLeftDownY Then
                    If e.Y - MouseButtonLeftDownY > 10 Then
                        ScrollList(WindowScrollActions.Up, ListCount)
                        MouseButtonLeftDownY = e.Y
                    End If
                Else
                    If MouseButtonLeftDownY - e.Y > 10 Then
                        ScrollList(WindowScrollActions.Down, ListCount)
                        MouseButtonLeftDownY = e.Y
                    End If
                End If
            End If
            ' Redraws on every move with any button pressed, even when no step was taken.
            CType(sender, Windows.Forms.PictureBox).Refresh()
            Exit Sub
        End Sub

        Public Sub MouseUp()
            MouseButtonLeftDownFlag = False
        End Sub

        Public Sub MouseWheel(ByVal sender As Object, ByVal e As MouseEventArgs, ByVal ListCount As Integer)
            If e.Delta > 0 Then
                ScrollList(WindowScrollActions.Up, ListCount)
            Else
                ScrollList(WindowScrollActions.Down, ListCount)
            End If
            CType(sender, Windows.Forms.PictureBox).Refresh()
            Exit Sub
        End Sub

        ''' <summary>
        ''' Changes WindowRowOffset within limits so the centred row always maps to a valid list
        ''' index, then derives the rows the list occupies.
        ''' </summary>
        Public Sub ScrollList(ByVal Action As WindowScrollActions, ByVal ListCount As Integer)
            Dim step_ As Integer = 1
            ' Only an exact Shift or exact Control gives the bigger step; both together give 1.
            If Control.ModifierKeys = Keys.Shift Then
                step_ = 10
            ElseIf Control.ModifierKeys = Keys.Control Then
                step_ = 100
            End If

            Select Case Action
                Case WindowScrollActions.Up
                    ' The limit keeps offset at most Count \ 2, so the centred index Count \ 2 -
                    ' offset stays at least 0; a one-item list never scrolls.
                    If ListCount <> 1 And WindowRowOffset + step_ < ListCount \ 2 + 1 Then WindowRowOffset += step_
                Case WindowScrollActions.Down
                    ' VB's \ truncates toward zero, so for Count 5 the bound is -3 and the offset
                    ' stops at -2 (index 4), and for Count 4 the bound is -2 and it stops at -1
                    ' (index 3), the last item in both cases.
                    If ListCount <> 1 And WindowRowOffset - step_ > (-(ListCount - 1)) \ 2 - 1 Then WindowRowOffset -= step_
                ' Used after a length change to pull the offset one step toward zero when the
                ' parity change would push the index out of range: Count 5 offset 2 shrinks to
                ' Count 4 and keeps offset 2 (index 0), while Count 4 offset 2 shrinking to Count
                ' 3 becomes offset 1 (index 0).
                Case WindowScrollActions.Still
                    If WindowRowOffset > 0 And ListCount Mod 2 = 1 Then
                        WindowRowOffset -= 1
                    ElseIf WindowRowOffset < 0 And ListCount Mod 2 = 0 Then
                        WindowRowOffset += 1
                    End If
            End Select
            ' With centre row 10, five items and offset 0 give rows 8 to 12, and item Count \ 2 -
            ' offset lands on row 10.
            WindowRowStart = WindowRowsCenterIndex + WindowRowOffset - ListCount \ 2
            WindowRowStop = WindowRowsCenterIndex + WindowRowOffset + (ListCount - 1) \ 2
        End Sub
    End Class

    ''' <summary>
    ''' A sorted list of free slot numbers, persisted one per line.
    ''' </summary>
    Private Class CSingleList
        Inherits CList
        Public List As New List(Of UShort)
        Public ConfHandler As New CConfHandler

        Public Class CConfHandler
            Private FirstSlot As UShort = 1
            Private SlotCount As UShort = 999
            Private FileName As String

            ''' <summary>
            ''' Remembers the file name for Write, then parses one number per line.
            ''' </summary>
            Public Function Read(ByVal FileName As String) As List(Of UShort)
                Me.FileName = FileName
                Dim l As List(Of UShort) = Nothing
                Try
                    l = New List(Of UShort)
                    Using TmpStream As New FileStream(FileName, FileMode.Open)
                        Using Reader As New StreamReader(TmpStream)
                            Dim line As String = Reader.ReadLine()
                            While line IsNot Nothing
                                l.Add(UShort.Parse(line))
                                line = Reader.ReadLine()
                            End While
                        End Using
                    End Using
                Catch ex As Exception When TypeOf ex Is FileNotFoundException OrElse TypeOf ex Is FormatException OrElse TypeOf ex Is OverflowException
                    ' A missing file, a bad number or one out of UShort range replaces the whole
                    ' list, including any lines already read, with slots 1 to 999; other I/O
                    ' errors are not caught.
                    l = New List(Of UShort)
                    For slotnumber As UShort = FirstSlot To FirstSlot + SlotCount - 1
                        l.Add(slotnumber)
                    Next
                End Try
                Return l
            End Function

            ''' <summary>
            ''' Uses the name stored by Read, so Read must have run first; FileMode.Create
            ''' overwrites the old file.
            ''' </summary>
            Public Sub Write(ByVal List As List(Of UShort))
                Using TmpStream As New FileStream(FileName, FileMode.Create)
                    Using Writer As New StreamWriter(TmpStream)
                        For Each slot As UShort In List
                            Writer.WriteLine(slot.ToString())
                        Next
                    End Using
                End Using
            End Sub
        End Class

        Public Sub New(ByVal Name As String)
            MyBase.New()
            List = ConfHandler.Read(Name)
            ScrollList(WindowScrollActions.Still, List.Count)
        End Sub

        ''' <summary>
        ''' Draws every item whose row is on screen; lin counts items and row counts screen rows
        ''' together, so item i is drawn at row WindowRowStart + i.
        ''' </summary>
        Public Sub Paint(ByVal sender As Object, ByVal e As System.Windows.Forms.PaintEventArgs)
            Dim font As Font = New Font("Consolas", 12, FontStyle.Regular, GraphicsUnit.Point)
            e.Graphics.FillRectangle(Brushes.YellowGreen, e.ClipRectangle)
            ' The yellow band at y 152 sits behind row 10, whose text is drawn at y 150; that
            ' centre row holds the entry the CurrentSlot methods act on.
            e.Graphics.FillRectangle(Brushes.Yellow, 0, 152, e.ClipRectangle.Width, 15)
            e.Graphics.DrawRectangle(Pens.Black, 0, 152, e.ClipRectangle.Width - 1, 15)

            Dim lin As Integer = 0
            For row As Integer = WindowRowStart To WindowRowStop
                ' Rows above or below the 21 visible rows are skipped, but lin still advances to
                ' keep items aligned with rows.
                If row >= 0 And row < WindowRowsWidth And List.Count > 0 Then
                    Dim tmp_str As String
                    Dim size As SizeF

                    tmp_str = List(lin).ToString()
                    size = e.Graphics.MeasureString(tmp_str, font)
                    e.Graphics.DrawString(tmp_str, font, Brushes.Black, (e.ClipRectangle.Width - size.Width) / 2, 15 * row)

                End If
                lin += 1
            Next
            font.Dispose()
        End Sub

        ''' <summary>
        ''' Walks back from the end to the last smaller number and inserts after it, keeping
        ''' ascending order; adding 7 to 3, 7, 9 puts the new 7 before the old one, giving 3, 7, 7,
        ''' 9.
        ''' </summary>
        Public Sub Add(ByVal Slot As UShort)
            Dim insertposition As Integer = List.Count - 1
            While insertposition >= 0
                If List(insertposition) < Slot Then Exit While
                insertposition -= 1
            End While
            List.Insert(insertposition + 1, Slot)
            ScrollList(WindowScrollActions.Still, List.Count)
        End Sub

        ''' <summary>
        ''' Removes and returns the item shown on the centre row; the list must not be empty, and
        ''' ScrollList then keeps the offset in range for the shorter list.
        ''' </summary>
        Public Function CurrentSlotGetAndRemove() As UShort
            Dim index As Integer = ListCount() \ 2 - WindowRowOffset
            Dim slot As UShort = List(index)
            List.RemoveAt(index)
            ScrollList(WindowScrollActions.Still, List.Count)
            Return slot
        End Function

        Public Function ListCount() As Integer
            Return List.Count
        End Function
    End Class

    ''' <summary>
    ''' A list of slot pairs kept sorted by Left and persisted as "left;right" lines; Name is also
    ''' used to pick the display prefixes.
    ''' </summary>
    Private Class CDoubleList
        Inherits CList
        Public List As New List(Of SlotIndexIndexPair)
        Public ConfHandler As New CConfHandler
        Public Name As String

        Public Class CConfHandler
            Private FileName As String

            ''' <summary>
            ''' Parses each line as two numbers split at the semicolon.
            ''' </summary>
            Public Function Read(ByVal FileName As String) As List(Of SlotIndexIndexPair)
                Me.FileName = FileName
                Dim l As New List(Of SlotIndexIndexPair)
                Try
                    Using TmpStream As New FileStream(FileName, FileMode.Open)
                        Using Reader As New StreamReader(TmpStream)
                            Dim line As String = Reader.ReadLine()
                            While line IsNot Nothing
                                Dim parts() As String = line.Split(";"c)
                                l.Add(New SlotIndexIndexPair(UShort.Parse(parts(0)), UShort.Parse(parts(1))))
                                line = Reader.ReadLine()
                            End While
                        End Using
                    End Using
                Catch ex As Exception When TypeOf ex Is FileNotFoundException OrElse TypeOf ex Is FormatException OrElse TypeOf ex Is OverflowException OrElse TypeOf ex Is IndexOutOfRangeException
                    ' A missing file, a bad or too-large number, or a line with no semicolon all
                    ' give an empty list, unlike the single list's full default.
                    l = New List(Of SlotIndexIndexPair)
                End Try
                Return l
            End Function

            Public Sub Write(ByVal List As List(Of SlotIndexIndexPair))
                Using TmpStream As New FileStream(FileName, FileMode.Create)
                    Using Writer As New StreamWriter(TmpStream)
                        For Each pair As SlotIndexIndexPair In List
                            Writer.WriteLine(pair.Left.ToString() & ";" & pair.Right.ToString())
                        Next
                    End Using
                End Using
            End Sub
        End Class

        Public Sub New(ByVal Name As String)
            MyBase.New()
            List = ConfHandler.Read(Name)
            Me.Name = Name
            ScrollList(WindowScrollActions.Still, List.Count)
        End Sub

        ''' <summary>
        ''' Works like the single-list Paint but draws each pair as prefix, left number, arrow,
        ''' prefix, right number.
        ''' </summary>
        Public Sub Paint(ByVal sender As Object, ByVal e As System.Windows.Forms.PaintEventArgs)
            Dim font As Font = New Font("Consolas", 12, FontStyle.Regular, GraphicsUnit.Point)
            e.Graphics.FillRectangle(Brushes.GreenYellow, e.ClipRectangle)
            e.Graphics.FillRectangle(Brushes.Yellow, 0, 152, e.ClipRectangle.Width, 15)
            e.Graphics.DrawRectangle(Pens.Black, 0, 152, e.ClipRectangle.Width - 1, 15)

            Dim left_prefix As String = "C"
            Dim right_prefix As String = "S"
            ' Only this file name swaps the prefixes, since that list stores the server slot on
            ' the left.
            If Me.Name = "ServerClientList.cfg" Then
                left_prefix = "S"
                right_prefix = "C"
            End If

            Dim lin As Integer = 0
            For row As Integer = WindowRowStart To WindowRowStop
                If row >= 0 And row < WindowRowsWidth And List.Count > 0 Then
                    Dim tmp_str As String
                    Dim size As SizeF

                    tmp_str = left_prefix & List(lin).Left.ToString & " -> " & right_prefix & List(lin).Right.ToString
                    size = e.Graphics.MeasureString(tmp_str, font)
                    e.Graphics.DrawString(tmp_str, font, Brushes.Black, (e.ClipRectangle.Width - size.Width) / 2, 15 * row)

                End If
                lin += 1
            Next
            font.Dispose()
        End Sub

        Public Function ListCount() As Short
            Return List.Count
        End Function

        ''' <summary>
        ''' Same backward scan as the single list, but compared on Left only; a pair with an equal
        ''' Left goes before existing ones.
        ''' </summary>
        Public Sub Add(ByVal Left As UShort, ByVal Right As UShort)
            Dim insertposition As Integer = List.Count
            While insertposition > 0
                If List(insertposition - 1).Left < Left Then Exit While
                insertposition -= 1
            End While
            List.Insert(insertposition, New SlotIndexIndexPair(Left, Right))
            ScrollList(WindowScrollActions.Still, List.Count)
        End Sub

        ''' <summary>
        ''' Both getters and CurrentSlotRemove use the same centred index, so the getters must be
        ''' called before removing.
        ''' </summary>
        Public Function CurrentSlotGetLeft() As UShort
            Dim index As Integer = ListCount() \ 2 - WindowRowOffset
            Return List(index).Left
        End Function

        Public Function CurrentSlotGetRight() As UShort
            Dim index As Integer = ListCount() \ 2 - WindowRowOffset
            Return List(index).Right
        End Function

        ''' <summary>
        ''' The list must not be empty; ScrollList afterwards adjusts the offset for the new length.
        ''' </summary>
        Public Sub CurrentSlotRemove()
            Dim index As Integer = ListCount() \ 2 - WindowRowOffset
            List.RemoveAt(index)
            ScrollList(WindowScrollActions.Still, List.Count)
        End Sub

    End Class

    ''' <summary>
    ''' Number of visible rows per list; the centre row is 21 \ 2 = 10, and all centred-entry
    ''' arithmetic is relative to it.
    ''' </summary>
    Private Shared WindowRowsWidth As Integer = 21
    Private Shared WindowRowsCenterIndex As Integer = WindowRowsWidth \ 2

#End Region

End Class
