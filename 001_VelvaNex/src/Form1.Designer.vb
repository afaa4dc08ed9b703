<Global.Microsoft.VisualBasic.CompilerServices.DesignerGenerated()> _
Partial Class Form1
    Inherits System.Windows.Forms.Form

    'Form overrides dispose to clean up the component list.
    <System.Diagnostics.DebuggerNonUserCode()> _
    Protected Overrides Sub Dispose(ByVal disposing As Boolean)
        Try
            If disposing AndAlso components IsNot Nothing Then
                components.Dispose()
            End If
        Finally
            MyBase.Dispose(disposing)
        End Try
    End Sub

    'Required by the Windows Form Designer
    Private components As System.ComponentModel.IContainer

    <System.Diagnostics.DebuggerStepThrough()> _
    Private Sub InitializeComponent()
        Me.components = New System.ComponentModel.Container()
        Me.Timer1 = New System.Windows.Forms.Timer(Me.components)
        Me.RTB = New ConfigRichTextBox()
        Me.ComboBox_Mode = New System.Windows.Forms.ComboBox()
        Me.Label_Stats = New System.Windows.Forms.Label()
        Me.SuspendLayout()
        '
        'Timer1
        '
        Me.Timer1.Interval = 100
        '
        'ComboBox_Mode
        '
        Me.ComboBox_Mode.DropDownStyle = System.Windows.Forms.ComboBoxStyle.DropDownList
        Me.ComboBox_Mode.Items.AddRange(New Object() {"ClientOnly", "ClientServer", "ServerOnly"})
        Me.ComboBox_Mode.Location = New System.Drawing.Point(12, 12)
        Me.ComboBox_Mode.Name = "ComboBox_Mode"
        Me.ComboBox_Mode.Size = New System.Drawing.Size(121, 21)
        Me.ComboBox_Mode.TabIndex = 0
        '
        'Label_Stats
        '
        Me.Label_Stats.AutoSize = True
        Me.Label_Stats.Location = New System.Drawing.Point(145, 15)
        Me.Label_Stats.Name = "Label_Stats"
        Me.Label_Stats.TabIndex = 1
        '
        'RTB
        '
        Me.RTB.Anchor = CType((((System.Windows.Forms.AnchorStyles.Top Or System.Windows.Forms.AnchorStyles.Bottom) _
            Or System.Windows.Forms.AnchorStyles.Left) Or System.Windows.Forms.AnchorStyles.Right), System.Windows.Forms.AnchorStyles)
        Me.RTB.Location = New System.Drawing.Point(12, 39)
        Me.RTB.Name = "RTB"
        Me.RTB.Size = New System.Drawing.Size(560, 350)
        Me.RTB.TabIndex = 2
        Me.RTB.Text = ""
        '
        'Form1
        '
        Me.AutoScaleDimensions = New System.Drawing.SizeF(6.0!, 13.0!)
        Me.AutoScaleMode = System.Windows.Forms.AutoScaleMode.Font
        Me.ClientSize = New System.Drawing.Size(584, 401)
        Me.Controls.Add(Me.RTB)
        Me.Controls.Add(Me.Label_Stats)
        Me.Controls.Add(Me.ComboBox_Mode)
        Me.Name = "Form1"
        Me.Text = "Form1"
        Me.ResumeLayout(False)
        Me.PerformLayout()

    End Sub
    Friend WithEvents Timer1 As System.Windows.Forms.Timer
    Friend WithEvents RTB As ConfigRichTextBox
    Friend WithEvents ComboBox_Mode As ComboBox
    Friend WithEvents Label_Stats As Label
End Class
