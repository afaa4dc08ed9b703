Imports System.IO

Public Class Form1

    ' The configuration text is kept in the working folder, as SellaZa keeps its lists.
    Private Const ConfigFileName As String = "VelvaNex.cfg"

#Region "Form load/close"

    Private Sub Form1_Load(ByVal sender As Object, ByVal e As System.EventArgs) Handles MyBase.Load
        Me.Text = "Pribevel VelvaNex"

        ' A missing file leaves the editor empty, and ReinitLists applies its defaults.
        If File.Exists(ConfigFileName) Then RTB.Text = File.ReadAllText(ConfigFileName)
        ReinitLists(RTB.Lines)
        ' Choosing the mode opens client and server for it.
        ComboBox_Mode.SelectedIndex = ServerMode

        Timer1.Start()
    End Sub

    Private Sub Form1_FormClosing(ByVal sender As Object, ByVal e As System.Windows.Forms.FormClosingEventArgs) Handles Me.FormClosing
        Timer1.Stop()
        File.WriteAllText(ConfigFileName, RTB.Text)
        Client_Close()
        Server_Close()
    End Sub

#End Region

#Region "Configuration and mode"

    Private Sub RTB_TextChanged(ByVal sender As Object, ByVal e As System.EventArgs) Handles RTB.TextChanged
        ReinitLists(RTB.Lines)
    End Sub

    Private Sub ComboBox_Mode_SelectedIndexChanged(ByVal sender As Object, ByVal e As System.EventArgs) Handles ComboBox_Mode.SelectedIndexChanged
        ServerMode = ComboBox_Mode.SelectedIndex
        ResetServerAndClient()
    End Sub

    Friend Sub ResetServerAndClient()
        Client_Close()
        Server_Close()
        If ServerMode <> ServerModes.ClientOnly Then Server_Open()
        If ServerMode <> ServerModes.ServerOnly Then Client_Open()
    End Sub

#End Region

#Region "Timer1 tick"

    Private Sub Timer1_Tick(ByVal sender As Object, ByVal e As System.EventArgs) Handles Timer1.Tick
        Client_ScanServers()
        Statistics_Update()
        Label_Stats.Text = String.Format("Quality {0:0} %   Replies/s {1:0}   Servers {2:0}   Delay {3:0.0} ms", Stat_Quality, Stat_FPS, Stat_Servers, Stat_DelayMS)
    End Sub

#End Region

End Class

''' <summary>
''' The editor of the configuration text.
''' </summary>
Public Class ConfigRichTextBox
    Inherits RichTextBox

    ' Cuts the line at a comment mark (') to its end.
    Friend Sub RemoveComments(ByRef line As String)
        Dim i As Integer = line.IndexOf("'"c)
        If i >= 0 Then line = line.Substring(0, i)
    End Sub
End Class
