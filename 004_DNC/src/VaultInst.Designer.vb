Namespace DNC
<Global.Microsoft.VisualBasic.CompilerServices.DesignerGenerated()> Partial Class VaultInst
	Inherits System.Windows.Forms.Form

	Public Sub New()
		InitializeComponent()
	End Sub

	'Form overrides dispose to clean up the component list.
	<System.Diagnostics.DebuggerNonUserCode()> _
	Protected Overrides Sub Dispose(ByVal disposing As Boolean)
		If disposing Then
			If Not (components Is Nothing) Then
				components.Dispose()
			End If
		End If
		MyBase.Dispose(disposing)
	End Sub

	'Required by the Windows Form Designer
	Private components As System.ComponentModel.IContainer

	Friend WithEvents Label1 As System.Windows.Forms.Label
	Friend WithEvents PictureBox1 As System.Windows.Forms.PictureBox
	Friend WithEvents cmdInst As System.Windows.Forms.Button
	Friend WithEvents Label2 As System.Windows.Forms.Label
	Friend WithEvents txtKeyCode As System.Windows.Forms.TextBox

	<System.Diagnostics.DebuggerStepThrough()> Private Sub InitializeComponent()
		Me.Label1 = New System.Windows.Forms.Label()
		Me.PictureBox1 = New System.Windows.Forms.PictureBox()
		Me.cmdInst = New System.Windows.Forms.Button()
		Me.Label2 = New System.Windows.Forms.Label()
		Me.txtKeyCode = New System.Windows.Forms.TextBox()
		CType(Me.PictureBox1, System.ComponentModel.ISupportInitialize).BeginInit()
		Me.SuspendLayout()
		'
		'Label1
		'
		Me.Label1.Location = New System.Drawing.Point(80, 8)
		Me.Label1.Name = "Label1"
		Me.Label1.Size = New System.Drawing.Size(224, 48)
		Me.Label1.TabIndex = 0
		Me.Label1.Text = "Enter the key code you received after your purchase and click Install."
		'
		'PictureBox1
		'
		Me.PictureBox1.Cursor = System.Windows.Forms.Cursors.Hand
		Me.PictureBox1.Location = New System.Drawing.Point(8, 8)
		Me.PictureBox1.Name = "PictureBox1"
		Me.PictureBox1.Size = New System.Drawing.Size(64, 64)
		Me.PictureBox1.TabIndex = 1
		Me.PictureBox1.TabStop = False
		'
		'Label2
		'
		Me.Label2.Location = New System.Drawing.Point(8, 84)
		Me.Label2.Name = "Label2"
		Me.Label2.Size = New System.Drawing.Size(64, 16)
		Me.Label2.TabIndex = 2
		Me.Label2.Text = "Key Code:"
		'
		'txtKeyCode
		'
		Me.txtKeyCode.Location = New System.Drawing.Point(80, 80)
		Me.txtKeyCode.Name = "txtKeyCode"
		Me.txtKeyCode.Size = New System.Drawing.Size(224, 20)
		Me.txtKeyCode.TabIndex = 3
		'
		'cmdInst
		'
		Me.cmdInst.Location = New System.Drawing.Point(229, 112)
		Me.cmdInst.Name = "cmdInst"
		Me.cmdInst.Size = New System.Drawing.Size(75, 24)
		Me.cmdInst.TabIndex = 4
		Me.cmdInst.Text = "Install"
		'
		'VaultInst
		'
		Me.AcceptButton = Me.cmdInst
		Me.ClientSize = New System.Drawing.Size(312, 144)
		Me.Controls.AddRange(New System.Windows.Forms.Control() {Me.cmdInst, Me.txtKeyCode, Me.Label2, Me.PictureBox1, Me.Label1})
		Me.FormBorderStyle = System.Windows.Forms.FormBorderStyle.FixedDialog
		Me.Name = "VaultInst"
		Me.Text = "Enter a Key Code"
		CType(Me.PictureBox1, System.ComponentModel.ISupportInitialize).EndInit()
		Me.ResumeLayout(False)
		Me.PerformLayout()

	End Sub
End Class
End Namespace
