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

    'NOTE: The following procedure is required by the Windows Form Designer
    'It can be modified using the Windows Form Designer.  
    'Do not modify it using the code editor.
    <System.Diagnostics.DebuggerStepThrough()> _
    Private Sub InitializeComponent()
        Me.components = New System.ComponentModel.Container()
        Me.Timer1 = New System.Windows.Forms.Timer(Me.components)
        Me.PictureBox_Client = New System.Windows.Forms.PictureBox()
        Me.PictureBox_Server = New System.Windows.Forms.PictureBox()
        Me.PictureBox_ClientServer = New System.Windows.Forms.PictureBox()
        Me.PictureBox_ServerClient = New System.Windows.Forms.PictureBox()
        Me.Label4 = New System.Windows.Forms.Label()
        Me.Label3 = New System.Windows.Forms.Label()
        Me.Label2 = New System.Windows.Forms.Label()
        Me.Label1 = New System.Windows.Forms.Label()
        Me.CheckBox_ServerMode = New System.Windows.Forms.CheckBox()
        Me.GroupBox1 = New System.Windows.Forms.GroupBox()
        Me.GroupBox2 = New System.Windows.Forms.GroupBox()
        Me.Button_CatchServer = New System.Windows.Forms.Button()
        CType(Me.PictureBox_Client, System.ComponentModel.ISupportInitialize).BeginInit()
        CType(Me.PictureBox_Server, System.ComponentModel.ISupportInitialize).BeginInit()
        CType(Me.PictureBox_ClientServer, System.ComponentModel.ISupportInitialize).BeginInit()
        CType(Me.PictureBox_ServerClient, System.ComponentModel.ISupportInitialize).BeginInit()
        Me.GroupBox1.SuspendLayout()
        Me.GroupBox2.SuspendLayout()
        Me.SuspendLayout()
        '
        'PictureBox_Client
        '
        Me.PictureBox_Client.BorderStyle = System.Windows.Forms.BorderStyle.FixedSingle
        Me.PictureBox_Client.Location = New System.Drawing.Point(7, 33)
        Me.PictureBox_Client.Name = "PictureBox_Client"
        Me.PictureBox_Client.Size = New System.Drawing.Size(55, 319)
        Me.PictureBox_Client.TabIndex = 4
        Me.PictureBox_Client.TabStop = False
        '
        'PictureBox_Server
        '
        Me.PictureBox_Server.BorderStyle = System.Windows.Forms.BorderStyle.FixedSingle
        Me.PictureBox_Server.Location = New System.Drawing.Point(67, 33)
        Me.PictureBox_Server.Name = "PictureBox_Server"
        Me.PictureBox_Server.Size = New System.Drawing.Size(55, 319)
        Me.PictureBox_Server.TabIndex = 5
        Me.PictureBox_Server.TabStop = False
        '
        'PictureBox_ClientServer
        '
        Me.PictureBox_ClientServer.BorderStyle = System.Windows.Forms.BorderStyle.FixedSingle
        Me.PictureBox_ClientServer.Location = New System.Drawing.Point(6, 33)
        Me.PictureBox_ClientServer.Name = "PictureBox_ClientServer"
        Me.PictureBox_ClientServer.Size = New System.Drawing.Size(120, 319)
        Me.PictureBox_ClientServer.TabIndex = 6
        Me.PictureBox_ClientServer.TabStop = False
        '
        'PictureBox_ServerClient
        '
        Me.PictureBox_ServerClient.BorderStyle = System.Windows.Forms.BorderStyle.FixedSingle
        Me.PictureBox_ServerClient.Location = New System.Drawing.Point(132, 33)
        Me.PictureBox_ServerClient.Name = "PictureBox_ServerClient"
        Me.PictureBox_ServerClient.Size = New System.Drawing.Size(120, 319)
        Me.PictureBox_ServerClient.TabIndex = 7
        Me.PictureBox_ServerClient.TabStop = False
        '
        'Label4
        '
        Me.Label4.AutoSize = True
        Me.Label4.Location = New System.Drawing.Point(153, 17)
        Me.Label4.Name = "Label4"
        Me.Label4.Size = New System.Drawing.Size(79, 13)
        Me.Label4.TabIndex = 10
        Me.Label4.Text = "Server to Client"
        '
        'Label3
        '
        Me.Label3.AutoSize = True
        Me.Label3.Location = New System.Drawing.Point(29, 17)
        Me.Label3.Name = "Label3"
        Me.Label3.Size = New System.Drawing.Size(79, 13)
        Me.Label3.TabIndex = 9
        Me.Label3.Text = "Client to Server"
        '
        'Label2
        '
        Me.Label2.AutoSize = True
        Me.Label2.Location = New System.Drawing.Point(74, 17)
        Me.Label2.Name = "Label2"
        Me.Label2.Size = New System.Drawing.Size(38, 13)
        Me.Label2.TabIndex = 9
        Me.Label2.Text = "Server"
        '
        'Label1
        '
        Me.Label1.AutoSize = True
        Me.Label1.Location = New System.Drawing.Point(20, 17)
        Me.Label1.Name = "Label1"
        Me.Label1.Size = New System.Drawing.Size(33, 13)
        Me.Label1.TabIndex = 8
        Me.Label1.Text = "Client"
        '
        'CheckBox_ServerMode
        '
        Me.CheckBox_ServerMode.AutoSize = True
        Me.CheckBox_ServerMode.Location = New System.Drawing.Point(12, 12)
        Me.CheckBox_ServerMode.Name = "CheckBox_ServerMode"
        Me.CheckBox_ServerMode.Size = New System.Drawing.Size(87, 17)
        Me.CheckBox_ServerMode.TabIndex = 13
        Me.CheckBox_ServerMode.Text = "Server Mode"
        Me.CheckBox_ServerMode.UseVisualStyleBackColor = True
        '
        'GroupBox1
        '
        Me.GroupBox1.Controls.Add(Me.Label2)
        Me.GroupBox1.Controls.Add(Me.Label1)
        Me.GroupBox1.Controls.Add(Me.PictureBox_Server)
        Me.GroupBox1.Controls.Add(Me.PictureBox_Client)
        Me.GroupBox1.Location = New System.Drawing.Point(12, 35)
        Me.GroupBox1.Name = "GroupBox1"
        Me.GroupBox1.Size = New System.Drawing.Size(128, 357)
        Me.GroupBox1.TabIndex = 14
        Me.GroupBox1.TabStop = False
        Me.GroupBox1.Text = "Available slots"
        '
        'GroupBox2
        '
        Me.GroupBox2.Controls.Add(Me.Label4)
        Me.GroupBox2.Controls.Add(Me.Label3)
        Me.GroupBox2.Controls.Add(Me.PictureBox_ServerClient)
        Me.GroupBox2.Controls.Add(Me.PictureBox_ClientServer)
        Me.GroupBox2.Location = New System.Drawing.Point(146, 35)
        Me.GroupBox2.Name = "GroupBox2"
        Me.GroupBox2.Size = New System.Drawing.Size(259, 357)
        Me.GroupBox2.TabIndex = 15
        Me.GroupBox2.TabStop = False
        Me.GroupBox2.Text = "Exchanging slots"
        '
        'Button_CatchServer
        '
        Me.Button_CatchServer.Location = New System.Drawing.Point(229, 10)
        Me.Button_CatchServer.Name = "Button_CatchServer"
        Me.Button_CatchServer.Size = New System.Drawing.Size(99, 19)
        Me.Button_CatchServer.TabIndex = 16
        Me.Button_CatchServer.Text = "Catch Server"
        Me.Button_CatchServer.UseVisualStyleBackColor = True
        '
        'Form1
        '
        Me.AutoScaleDimensions = New System.Drawing.SizeF(6.0!, 13.0!)
        Me.AutoScaleMode = System.Windows.Forms.AutoScaleMode.Font
        Me.ClientSize = New System.Drawing.Size(414, 400)
        Me.Controls.Add(Me.Button_CatchServer)
        Me.Controls.Add(Me.GroupBox2)
        Me.Controls.Add(Me.GroupBox1)
        Me.Controls.Add(Me.CheckBox_ServerMode)
        Me.MaximumSize = New System.Drawing.Size(999, 999)
        Me.MinimumSize = New System.Drawing.Size(389, 424)
        Me.Name = "Form1"
        Me.Text = "Form1"
        CType(Me.PictureBox_Client, System.ComponentModel.ISupportInitialize).EndInit()
        CType(Me.PictureBox_Server, System.ComponentModel.ISupportInitialize).EndInit()
        CType(Me.PictureBox_ClientServer, System.ComponentModel.ISupportInitialize).EndInit()
        CType(Me.PictureBox_ServerClient, System.ComponentModel.ISupportInitialize).EndInit()
        Me.GroupBox1.ResumeLayout(False)
        Me.GroupBox1.PerformLayout()
        Me.GroupBox2.ResumeLayout(False)
        Me.GroupBox2.PerformLayout()
        Me.ResumeLayout(False)
        Me.PerformLayout()

    End Sub
    Friend WithEvents Timer1 As System.Windows.Forms.Timer
    Friend WithEvents PictureBox_Client As System.Windows.Forms.PictureBox
    Friend WithEvents PictureBox_Server As System.Windows.Forms.PictureBox
    Friend WithEvents PictureBox_ClientServer As System.Windows.Forms.PictureBox
    Friend WithEvents PictureBox_ServerClient As System.Windows.Forms.PictureBox
    Friend WithEvents Label4 As Label
    Friend WithEvents Label3 As Label
    Friend WithEvents Label2 As Label
    Friend WithEvents Label1 As Label
    Friend WithEvents CheckBox_ServerMode As CheckBox
    Friend WithEvents GroupBox1 As GroupBox
    Friend WithEvents GroupBox2 As GroupBox
    Friend WithEvents Button_CatchServer As Button
End Class
