Option Strict Off
Option Explicit On 

Namespace DNC
Partial Public Class SetUp
    Inherits System.Windows.Forms.Form

	'Form overrides dispose to clean up the component list.
	Protected Overloads Overrides Sub Dispose(ByVal disposing As Boolean)
		If disposing Then
			If Not components Is Nothing Then
				components.Dispose()
			End If
		End If
		MyBase.Dispose(disposing)
	End Sub

	'Required by the Windows Form Designer
	Private components As System.ComponentModel.IContainer

    Friend WithEvents Label1 As System.Windows.Forms.Label
    Friend WithEvents Label2 As System.Windows.Forms.Label
    Friend WithEvents Label3 As System.Windows.Forms.Label
    Friend WithEvents Button1 As System.Windows.Forms.Button
    Friend WithEvents Button2 As System.Windows.Forms.Button
    Friend WithEvents btnCheck As System.Windows.Forms.Button
    Friend WithEvents Button3 As System.Windows.Forms.Button
    Friend WithEvents Label4 As System.Windows.Forms.Label
    Friend WithEvents Button4 As System.Windows.Forms.Button
    Friend WithEvents Label5 As System.Windows.Forms.Label
    Friend WithEvents txt As System.Windows.Forms.TextBox
    Friend WithEvents notifyicon As System.Windows.Forms.NotifyIcon
    Friend WithEvents btnClose As System.Windows.Forms.Button
    Friend WithEvents btnMin As System.Windows.Forms.Button
    Friend WithEvents GroupBox1 As System.Windows.Forms.GroupBox
    Friend WithEvents rbGM6 As System.Windows.Forms.RadioButton
    Friend WithEvents rbGM5 As System.Windows.Forms.RadioButton

    <System.Diagnostics.DebuggerStepThrough()> Private Sub InitializeComponent()
        Me.components = New System.ComponentModel.Container()
        Dim resources As System.Resources.ResourceManager = New System.Resources.ResourceManager(GetType(SetUp))
        Me.Label1 = New System.Windows.Forms.Label()
        Me.Label2 = New System.Windows.Forms.Label()
        Me.Label3 = New System.Windows.Forms.Label()
        Me.Button1 = New System.Windows.Forms.Button()
        Me.Button2 = New System.Windows.Forms.Button()
        Me.btnCheck = New System.Windows.Forms.Button()
        Me.Button3 = New System.Windows.Forms.Button()
        Me.Label4 = New System.Windows.Forms.Label()
        Me.Button4 = New System.Windows.Forms.Button()
        Me.Label5 = New System.Windows.Forms.Label()
        Me.txt = New System.Windows.Forms.TextBox()
        Me.notifyicon = New System.Windows.Forms.NotifyIcon(Me.components)
        Me.btnClose = New System.Windows.Forms.Button()
        Me.btnMin = New System.Windows.Forms.Button()
        Me.GroupBox1 = New System.Windows.Forms.GroupBox()
        Me.rbGM5 = New System.Windows.Forms.RadioButton()
        Me.rbGM6 = New System.Windows.Forms.RadioButton()
        Me.GroupBox1.SuspendLayout()
        Me.SuspendLayout()
        '
        'Label1
        '
        Me.Label1.BorderStyle = System.Windows.Forms.BorderStyle.Fixed3D
        Me.Label1.Location = New System.Drawing.Point(16, 8)
        Me.Label1.Name = "Label1"
        Me.Label1.Size = New System.Drawing.Size(120, 16)
        Me.Label1.TabIndex = 0
        Me.Label1.Text = "Import More Numbers:"
        '
        'Label2
        '
        Me.Label2.BorderStyle = System.Windows.Forms.BorderStyle.Fixed3D
        Me.Label2.Location = New System.Drawing.Point(16, 72)
        Me.Label2.Name = "Label2"
        Me.Label2.Size = New System.Drawing.Size(120, 16)
        Me.Label2.TabIndex = 1
        Me.Label2.Text = "Enter a Key Code:"
        '
        'Label3
        '
        Me.Label3.BorderStyle = System.Windows.Forms.BorderStyle.Fixed3D
        Me.Label3.Location = New System.Drawing.Point(16, 104)
        Me.Label3.Name = "Label3"
        Me.Label3.Size = New System.Drawing.Size(120, 16)
        Me.Label3.TabIndex = 2
        Me.Label3.Text = "Start Checking:"
        '
        'Button1
        '
        Me.Button1.Location = New System.Drawing.Point(152, 8)
        Me.Button1.Name = "Button1"
        Me.Button1.Size = New System.Drawing.Size(75, 24)
        Me.Button1.TabIndex = 4
        Me.Button1.Text = "Go!"
        '
        'Button2
        '
        Me.Button2.Location = New System.Drawing.Point(152, 72)
        Me.Button2.Name = "Button2"
        Me.Button2.TabIndex = 6
        Me.Button2.Text = "Enter!"
        '
        'btnCheck
        '
        Me.btnCheck.Location = New System.Drawing.Point(152, 104)
        Me.btnCheck.Name = "btnCheck"
        Me.btnCheck.TabIndex = 7
        Me.btnCheck.Text = "Start!"
        '
        'Button3
        '
        Me.Button3.Location = New System.Drawing.Point(151, 136)
        Me.Button3.Name = "Button3"
        Me.Button3.TabIndex = 9
        Me.Button3.Text = "Info"
        '
        'Label4
        '
        Me.Label4.BorderStyle = System.Windows.Forms.BorderStyle.Fixed3D
        Me.Label4.Location = New System.Drawing.Point(15, 136)
        Me.Label4.Name = "Label4"
        Me.Label4.Size = New System.Drawing.Size(120, 16)
        Me.Label4.TabIndex = 8
        Me.Label4.Text = "Find Out About Us:"
        '
        'Button4
        '
        Me.Button4.Location = New System.Drawing.Point(152, 40)
        Me.Button4.Name = "Button4"
        Me.Button4.TabIndex = 11
        Me.Button4.Text = "Register"
        '
        'Label5
        '
        Me.Label5.BorderStyle = System.Windows.Forms.BorderStyle.Fixed3D
        Me.Label5.Location = New System.Drawing.Point(16, 40)
        Me.Label5.Name = "Label5"
        Me.Label5.Size = New System.Drawing.Size(120, 16)
        Me.Label5.TabIndex = 10
        Me.Label5.Text = "Get Registration Info:"
        '
        'txt
        '
        Me.txt.Name = "txt"
        Me.txt.Size = New System.Drawing.Size(32, 20)
        Me.txt.TabIndex = 12
        Me.txt.Text = ""
        Me.txt.Visible = False
        '
        'notifyicon
        '
        Me.notifyicon.Text = "NotifyIcon"
        Me.notifyicon.Visible = True
        '
        'btnClose
        '
        Me.btnClose.Location = New System.Drawing.Point(152, 200)
        Me.btnClose.Name = "btnClose"
        Me.btnClose.TabIndex = 13
        Me.btnClose.Text = "Close"
        '
        'btnMin
        '
        Me.btnMin.Location = New System.Drawing.Point(152, 168)
        Me.btnMin.Name = "btnMin"
        Me.btnMin.TabIndex = 14
        Me.btnMin.Text = "Minimize"
        '
        'GroupBox1
        '
        Me.GroupBox1.Controls.AddRange(New System.Windows.Forms.Control() {Me.rbGM5, Me.rbGM6})
        Me.GroupBox1.Location = New System.Drawing.Point(8, 168)
        Me.GroupBox1.Name = "GroupBox1"
        Me.GroupBox1.Size = New System.Drawing.Size(136, 48)
        Me.GroupBox1.TabIndex = 15
        Me.GroupBox1.TabStop = False
        '
        'rbGM5
        '
        Me.rbGM5.Location = New System.Drawing.Point(8, 26)
        Me.rbGM5.Name = "rbGM5"
        Me.rbGM5.Size = New System.Drawing.Size(104, 16)
        Me.rbGM5.TabIndex = 1
        Me.rbGM5.Text = "GoldMine 5"
        '
        'rbGM6
        '
        Me.rbGM6.Location = New System.Drawing.Point(8, 8)
        Me.rbGM6.Name = "rbGM6"
        Me.rbGM6.Size = New System.Drawing.Size(104, 16)
        Me.rbGM6.TabIndex = 0
        Me.rbGM6.Text = "GoldMine 6"
        '
        'SetUp
        '
        Me.AutoScaleBaseSize = New System.Drawing.Size(5, 13)
        Me.ClientSize = New System.Drawing.Size(240, 230)
        Me.Controls.AddRange(New System.Windows.Forms.Control() {Me.GroupBox1, Me.btnMin, Me.btnClose, Me.txt, Me.Button4, Me.Label5, Me.Button3, Me.Label4, Me.btnCheck, Me.Button2, Me.Button1, Me.Label3, Me.Label2, Me.Label1})
        Me.Icon = CType(resources.GetObject("$this.Icon"), System.Drawing.Icon)
        Me.Name = "SetUp"
        Me.Text = "Do Not Call Alert"
        Me.GroupBox1.ResumeLayout(False)
        Me.ResumeLayout(False)

    End Sub

End Class
End Namespace
