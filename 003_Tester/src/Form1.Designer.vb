Namespace Tester
Partial Class Form1
    Inherits System.Windows.Forms.Form

    'Form overrides dispose to clean up the component list.
    Protected Overloads Overrides Sub Dispose(ByVal disposing As Boolean)
        If disposing Then
            If Not (components Is Nothing) Then
                components.Dispose()
            End If
            ' Closing by the title bar ends the lane thread too, as Ok does.
            Brunswick.abortLaneThread = True
        End If
        MyBase.Dispose(disposing)
    End Sub

    'Required by the Windows Form Designer
    Private components As System.ComponentModel.IContainer

    'NOTE: The following procedure is required by the Windows Form Designer
    'It can be modified using the Windows Form Designer.  
    'Do not modify it using the code editor.
    Friend WithEvents gbLane1 As System.Windows.Forms.GroupBox
    Friend WithEvents gbLane2 As System.Windows.Forms.GroupBox
    Friend WithEvents gbLane3 As System.Windows.Forms.GroupBox
    Friend WithEvents chkEnabled1 As System.Windows.Forms.CheckBox
    Friend WithEvents chkFromRight1 As System.Windows.Forms.CheckBox
    Friend WithEvents lbSpeed1 As System.Windows.Forms.Label
    Friend WithEvents lbPulse1 As System.Windows.Forms.Label
    Friend WithEvents lbTime1 As System.Windows.Forms.Label
    Friend WithEvents tbSpeed1 As System.Windows.Forms.TextBox
    Friend WithEvents tbPulse1 As System.Windows.Forms.TextBox
    Friend WithEvents tbTime1 As System.Windows.Forms.TextBox
    Friend WithEvents bRun As System.Windows.Forms.Button
    Friend WithEvents bOk As System.Windows.Forms.Button
    Friend WithEvents tbTime2 As System.Windows.Forms.TextBox
    Friend WithEvents tbPulse2 As System.Windows.Forms.TextBox
    Friend WithEvents tbSpeed2 As System.Windows.Forms.TextBox
    Friend WithEvents lbTime2 As System.Windows.Forms.Label
    Friend WithEvents lbPulse2 As System.Windows.Forms.Label
    Friend WithEvents lbSpeed2 As System.Windows.Forms.Label
    Friend WithEvents chkFromRight2 As System.Windows.Forms.CheckBox
    Friend WithEvents chkEnabled2 As System.Windows.Forms.CheckBox
    Friend WithEvents tbTime3 As System.Windows.Forms.TextBox
    Friend WithEvents tbPulse3 As System.Windows.Forms.TextBox
    Friend WithEvents tbSpeed3 As System.Windows.Forms.TextBox
    Friend WithEvents lbTime3 As System.Windows.Forms.Label
    Friend WithEvents lbPulse3 As System.Windows.Forms.Label
    Friend WithEvents lbSpeed3 As System.Windows.Forms.Label
    Friend WithEvents chkFromRight3 As System.Windows.Forms.CheckBox
    Friend WithEvents chkEnabled3 As System.Windows.Forms.CheckBox
    <System.Diagnostics.DebuggerStepThrough()> Private Sub InitializeComponent()
        Me.gbLane1 = New System.Windows.Forms.GroupBox()
        Me.tbTime1 = New System.Windows.Forms.TextBox()
        Me.tbPulse1 = New System.Windows.Forms.TextBox()
        Me.tbSpeed1 = New System.Windows.Forms.TextBox()
        Me.lbTime1 = New System.Windows.Forms.Label()
        Me.lbPulse1 = New System.Windows.Forms.Label()
        Me.lbSpeed1 = New System.Windows.Forms.Label()
        Me.chkFromRight1 = New System.Windows.Forms.CheckBox()
        Me.chkEnabled1 = New System.Windows.Forms.CheckBox()
        Me.gbLane2 = New System.Windows.Forms.GroupBox()
        Me.chkEnabled2 = New System.Windows.Forms.CheckBox()
        Me.chkFromRight2 = New System.Windows.Forms.CheckBox()
        Me.lbSpeed2 = New System.Windows.Forms.Label()
        Me.lbPulse2 = New System.Windows.Forms.Label()
        Me.lbTime2 = New System.Windows.Forms.Label()
        Me.tbSpeed2 = New System.Windows.Forms.TextBox()
        Me.tbPulse2 = New System.Windows.Forms.TextBox()
        Me.tbTime2 = New System.Windows.Forms.TextBox()
        Me.gbLane3 = New System.Windows.Forms.GroupBox()
        Me.tbSpeed3 = New System.Windows.Forms.TextBox()
        Me.lbTime3 = New System.Windows.Forms.Label()
        Me.lbPulse3 = New System.Windows.Forms.Label()
        Me.lbSpeed3 = New System.Windows.Forms.Label()
        Me.chkFromRight3 = New System.Windows.Forms.CheckBox()
        Me.chkEnabled3 = New System.Windows.Forms.CheckBox()
        Me.tbTime3 = New System.Windows.Forms.TextBox()
        Me.tbPulse3 = New System.Windows.Forms.TextBox()
        Me.bRun = New System.Windows.Forms.Button()
        Me.bOk = New System.Windows.Forms.Button()
        Me.gbLane1.SuspendLayout()
        Me.gbLane2.SuspendLayout()
        Me.gbLane3.SuspendLayout()
        Me.SuspendLayout()
        '
        'gbLane1
        '
        Me.gbLane1.Controls.Add(Me.tbTime1)
        Me.gbLane1.Controls.Add(Me.tbPulse1)
        Me.gbLane1.Controls.Add(Me.tbSpeed1)
        Me.gbLane1.Controls.Add(Me.lbTime1)
        Me.gbLane1.Controls.Add(Me.lbPulse1)
        Me.gbLane1.Controls.Add(Me.lbSpeed1)
        Me.gbLane1.Controls.Add(Me.chkFromRight1)
        Me.gbLane1.Controls.Add(Me.chkEnabled1)
        Me.gbLane1.Location = New System.Drawing.Point(24, 16)
        Me.gbLane1.Name = "gbLane1"
        Me.gbLane1.Size = New System.Drawing.Size(344, 168)
        Me.gbLane1.TabIndex = 0
        Me.gbLane1.TabStop = False
        Me.gbLane1.Text = "Lane 1"
        '
        'tbTime1
        '
        Me.tbTime1.Location = New System.Drawing.Point(232, 120)
        Me.tbTime1.Name = "tbTime1"
        Me.tbTime1.Size = New System.Drawing.Size(80, 22)
        Me.tbTime1.TabIndex = 7
        Me.tbTime1.Text = ""
        '
        'tbPulse1
        '
        Me.tbPulse1.Location = New System.Drawing.Point(232, 88)
        Me.tbPulse1.Name = "tbPulse1"
        Me.tbPulse1.Size = New System.Drawing.Size(80, 22)
        Me.tbPulse1.TabIndex = 6
        Me.tbPulse1.Text = ""
        '
        'tbSpeed1
        '
        Me.tbSpeed1.Location = New System.Drawing.Point(232, 56)
        Me.tbSpeed1.Name = "tbSpeed1"
        Me.tbSpeed1.Size = New System.Drawing.Size(80, 22)
        Me.tbSpeed1.TabIndex = 5
        Me.tbSpeed1.Text = ""
        '
        'lbTime1
        '
        Me.lbTime1.Location = New System.Drawing.Point(48, 120)
        Me.lbTime1.Name = "lbTime1"
        Me.lbTime1.Size = New System.Drawing.Size(168, 23)
        Me.lbTime1.TabIndex = 4
        Me.lbTime1.Text = "Time Between Pulses (ms):"
        '
        'lbPulse1
        '
        Me.lbPulse1.Location = New System.Drawing.Point(48, 88)
        Me.lbPulse1.Name = "lbPulse1"
        Me.lbPulse1.Size = New System.Drawing.Size(120, 23)
        Me.lbPulse1.TabIndex = 3
        Me.lbPulse1.Text = "Pulse Width (ft):"
        Me.lbPulse1.TextAlign = System.Drawing.ContentAlignment.MiddleLeft
        '
        'lbSpeed1
        '
        Me.lbSpeed1.Location = New System.Drawing.Point(48, 56)
        Me.lbSpeed1.Name = "lbSpeed1"
        Me.lbSpeed1.Size = New System.Drawing.Size(144, 23)
        Me.lbSpeed1.TabIndex = 2
        Me.lbSpeed1.Text = "Desired Speed (MPH):"
        Me.lbSpeed1.TextAlign = System.Drawing.ContentAlignment.MiddleLeft
        '
        'chkFromRight1
        '
        Me.chkFromRight1.Location = New System.Drawing.Point(120, 24)
        Me.chkFromRight1.Name = "chkFromRight1"
        Me.chkFromRight1.Size = New System.Drawing.Size(120, 24)
        Me.chkFromRight1.TabIndex = 1
        Me.chkFromRight1.Text = "From the Right"
        '
        'chkEnabled1
        '
        Me.chkEnabled1.Location = New System.Drawing.Point(24, 24)
        Me.chkEnabled1.Name = "chkEnabled1"
        Me.chkEnabled1.Size = New System.Drawing.Size(80, 24)
        Me.chkEnabled1.TabIndex = 0
        Me.chkEnabled1.Text = "Enabled"
        '
        'gbLane2
        '
        Me.gbLane2.Controls.Add(Me.chkEnabled2)
        Me.gbLane2.Controls.Add(Me.chkFromRight2)
        Me.gbLane2.Controls.Add(Me.lbSpeed2)
        Me.gbLane2.Controls.Add(Me.lbPulse2)
        Me.gbLane2.Controls.Add(Me.lbTime2)
        Me.gbLane2.Controls.Add(Me.tbSpeed2)
        Me.gbLane2.Controls.Add(Me.tbPulse2)
        Me.gbLane2.Controls.Add(Me.tbTime2)
        Me.gbLane2.Location = New System.Drawing.Point(24, 200)
        Me.gbLane2.Name = "gbLane2"
        Me.gbLane2.Size = New System.Drawing.Size(344, 168)
        Me.gbLane2.TabIndex = 1
        Me.gbLane2.TabStop = False
        Me.gbLane2.Text = "Lane 2"
        '
        'chkEnabled2
        '
        Me.chkEnabled2.Location = New System.Drawing.Point(24, 24)
        Me.chkEnabled2.Name = "chkEnabled2"
        Me.chkEnabled2.Size = New System.Drawing.Size(80, 24)
        Me.chkEnabled2.TabIndex = 8
        Me.chkEnabled2.Text = "Enabled"
        '
        'chkFromRight2
        '
        Me.chkFromRight2.Location = New System.Drawing.Point(120, 24)
        Me.chkFromRight2.Name = "chkFromRight2"
        Me.chkFromRight2.Size = New System.Drawing.Size(120, 24)
        Me.chkFromRight2.TabIndex = 9
        Me.chkFromRight2.Text = "From the Right"
        '
        'lbSpeed2
        '
        Me.lbSpeed2.Location = New System.Drawing.Point(48, 56)
        Me.lbSpeed2.Name = "lbSpeed2"
        Me.lbSpeed2.Size = New System.Drawing.Size(144, 23)
        Me.lbSpeed2.TabIndex = 10
        Me.lbSpeed2.Text = "Desired Speed (MPH):"
        Me.lbSpeed2.TextAlign = System.Drawing.ContentAlignment.MiddleLeft
        '
        'lbPulse2
        '
        Me.lbPulse2.Location = New System.Drawing.Point(48, 88)
        Me.lbPulse2.Name = "lbPulse2"
        Me.lbPulse2.Size = New System.Drawing.Size(120, 23)
        Me.lbPulse2.TabIndex = 11
        Me.lbPulse2.Text = "Pulse Width (ft):"
        Me.lbPulse2.TextAlign = System.Drawing.ContentAlignment.MiddleLeft
        '
        'lbTime2
        '
        Me.lbTime2.Location = New System.Drawing.Point(48, 120)
        Me.lbTime2.Name = "lbTime2"
        Me.lbTime2.Size = New System.Drawing.Size(168, 23)
        Me.lbTime2.TabIndex = 12
        Me.lbTime2.Text = "Time Between Pulses (ms):"
        '
        'tbSpeed2
        '
        Me.tbSpeed2.Location = New System.Drawing.Point(232, 56)
        Me.tbSpeed2.Name = "tbSpeed2"
        Me.tbSpeed2.Size = New System.Drawing.Size(80, 22)
        Me.tbSpeed2.TabIndex = 13
        Me.tbSpeed2.Text = ""
        '
        'tbPulse2
        '
        Me.tbPulse2.Location = New System.Drawing.Point(232, 88)
        Me.tbPulse2.Name = "tbPulse2"
        Me.tbPulse2.Size = New System.Drawing.Size(80, 22)
        Me.tbPulse2.TabIndex = 14
        Me.tbPulse2.Text = ""
        '
        'tbTime2
        '
        Me.tbTime2.Location = New System.Drawing.Point(232, 120)
        Me.tbTime2.Name = "tbTime2"
        Me.tbTime2.Size = New System.Drawing.Size(80, 22)
        Me.tbTime2.TabIndex = 15
        Me.tbTime2.Text = ""
        '
        'gbLane3
        '
        Me.gbLane3.Controls.Add(Me.tbSpeed3)
        Me.gbLane3.Controls.Add(Me.lbTime3)
        Me.gbLane3.Controls.Add(Me.lbPulse3)
        Me.gbLane3.Controls.Add(Me.lbSpeed3)
        Me.gbLane3.Controls.Add(Me.chkFromRight3)
        Me.gbLane3.Controls.Add(Me.chkEnabled3)
        Me.gbLane3.Controls.Add(Me.tbTime3)
        Me.gbLane3.Controls.Add(Me.tbPulse3)
        Me.gbLane3.Location = New System.Drawing.Point(24, 384)
        Me.gbLane3.Name = "gbLane3"
        Me.gbLane3.Size = New System.Drawing.Size(344, 168)
        Me.gbLane3.TabIndex = 2
        Me.gbLane3.TabStop = False
        Me.gbLane3.Text = "Lane 3"
        '
        'tbSpeed3
        '
        Me.tbSpeed3.Location = New System.Drawing.Point(232, 56)
        Me.tbSpeed3.Name = "tbSpeed3"
        Me.tbSpeed3.Size = New System.Drawing.Size(80, 22)
        Me.tbSpeed3.TabIndex = 21
        Me.tbSpeed3.Text = ""
        '
        'lbTime3
        '
        Me.lbTime3.Location = New System.Drawing.Point(48, 120)
        Me.lbTime3.Name = "lbTime3"
        Me.lbTime3.Size = New System.Drawing.Size(168, 23)
        Me.lbTime3.TabIndex = 20
        Me.lbTime3.Text = "Time Between Pulses (ms):"
        '
        'lbPulse3
        '
        Me.lbPulse3.Location = New System.Drawing.Point(48, 88)
        Me.lbPulse3.Name = "lbPulse3"
        Me.lbPulse3.Size = New System.Drawing.Size(120, 23)
        Me.lbPulse3.TabIndex = 19
        Me.lbPulse3.Text = "Pulse Width (ft):"
        Me.lbPulse3.TextAlign = System.Drawing.ContentAlignment.MiddleLeft
        '
        'lbSpeed3
        '
        Me.lbSpeed3.Location = New System.Drawing.Point(48, 56)
        Me.lbSpeed3.Name = "lbSpeed3"
        Me.lbSpeed3.Size = New System.Drawing.Size(144, 23)
        Me.lbSpeed3.TabIndex = 18
        Me.lbSpeed3.Text = "Desired Speed (MPH):"
        Me.lbSpeed3.TextAlign = System.Drawing.ContentAlignment.MiddleLeft
        '
        'chkFromRight3
        '
        Me.chkFromRight3.Location = New System.Drawing.Point(112, 24)
        Me.chkFromRight3.Name = "chkFromRight3"
        Me.chkFromRight3.Size = New System.Drawing.Size(120, 24)
        Me.chkFromRight3.TabIndex = 17
        Me.chkFromRight3.Text = "From the Right"
        '
        'chkEnabled3
        '
        Me.chkEnabled3.Location = New System.Drawing.Point(24, 24)
        Me.chkEnabled3.Name = "chkEnabled3"
        Me.chkEnabled3.Size = New System.Drawing.Size(80, 24)
        Me.chkEnabled3.TabIndex = 16
        Me.chkEnabled3.Text = "Enabled"
        '
        'tbTime3
        '
        Me.tbTime3.Location = New System.Drawing.Point(232, 120)
        Me.tbTime3.Name = "tbTime3"
        Me.tbTime3.Size = New System.Drawing.Size(80, 22)
        Me.tbTime3.TabIndex = 23
        Me.tbTime3.Text = ""
        '
        'tbPulse3
        '
        Me.tbPulse3.Location = New System.Drawing.Point(232, 88)
        Me.tbPulse3.Name = "tbPulse3"
        Me.tbPulse3.Size = New System.Drawing.Size(80, 22)
        Me.tbPulse3.TabIndex = 22
        Me.tbPulse3.Text = ""
        '
        'bRun
        '
        Me.bRun.Location = New System.Drawing.Point(160, 568)
        Me.bRun.Name = "bRun"
        Me.bRun.TabIndex = 3
        Me.bRun.Text = "Run"
        '
        'bOk
        '
        Me.bOk.Location = New System.Drawing.Point(272, 568)
        Me.bOk.Name = "bOk"
        Me.bOk.TabIndex = 4
        Me.bOk.Text = "Ok"
        '
        'Form1
        '
        Me.AutoScaleBaseSize = New System.Drawing.Size(6, 15)
        Me.ClientSize = New System.Drawing.Size(392, 608)
        Me.Controls.Add(Me.bOk)
        Me.Controls.Add(Me.bRun)
        Me.Controls.Add(Me.gbLane3)
        Me.Controls.Add(Me.gbLane1)
        Me.Controls.Add(Me.gbLane2)
        Me.FormBorderStyle = System.Windows.Forms.FormBorderStyle.Fixed3D
        Me.Name = "Form1"
        Me.Text = "Tester"
        Me.gbLane1.ResumeLayout(False)
        Me.gbLane2.ResumeLayout(False)
        Me.gbLane3.ResumeLayout(False)
        Me.ResumeLayout(False)

    End Sub

End Class
End Namespace
