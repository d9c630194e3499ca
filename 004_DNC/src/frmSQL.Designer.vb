Namespace DNC
Partial Class frmSQL
    Inherits System.Windows.Forms.Form
    Friend WithEvents Label1 As System.Windows.Forms.Label
    Friend WithEvents lblSys As System.Windows.Forms.Label
    Friend WithEvents Label3 As System.Windows.Forms.Label
    Friend WithEvents lblGMBase As System.Windows.Forms.Label
    Friend WithEvents Label5 As System.Windows.Forms.Label
    Friend WithEvents lblCommon As System.Windows.Forms.Label
    Friend WithEvents Label2 As System.Windows.Forms.Label
    Friend WithEvents Label4 As System.Windows.Forms.Label
    Friend WithEvents Label6 As System.Windows.Forms.Label
    Friend WithEvents Label7 As System.Windows.Forms.Label
    Friend WithEvents Label8 As System.Windows.Forms.Label
    Friend WithEvents txtSQL As System.Windows.Forms.TextBox
    Friend WithEvents txtSQLPass As System.Windows.Forms.TextBox
    Friend WithEvents btnTest As System.Windows.Forms.Button
    Friend WithEvents btnAccept As System.Windows.Forms.Button
    Friend WithEvents btnClose As System.Windows.Forms.Button
    Friend WithEvents Label9 As System.Windows.Forms.Label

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

    'NOTE: The following procedure is required by the Windows Form Designer
    'It can be modified using the Windows Form Designer.  
    'Do not modify it using the code editor.
    <System.Diagnostics.DebuggerStepThrough()> Private Sub InitializeComponent()
        Dim resources As System.Resources.ResourceManager = New System.Resources.ResourceManager(GetType(frmSQL))
        Me.Label1 = New System.Windows.Forms.Label
        Me.lblSys = New System.Windows.Forms.Label
        Me.Label3 = New System.Windows.Forms.Label
        Me.lblGMBase = New System.Windows.Forms.Label
        Me.Label5 = New System.Windows.Forms.Label
        Me.lblCommon = New System.Windows.Forms.Label
        Me.Label2 = New System.Windows.Forms.Label
        Me.Label4 = New System.Windows.Forms.Label
        Me.Label6 = New System.Windows.Forms.Label
        Me.Label7 = New System.Windows.Forms.Label
        Me.Label8 = New System.Windows.Forms.Label
        Me.txtSQL = New System.Windows.Forms.TextBox
        Me.txtSQLPass = New System.Windows.Forms.TextBox
        Me.btnTest = New System.Windows.Forms.Button
        Me.btnAccept = New System.Windows.Forms.Button
        Me.btnClose = New System.Windows.Forms.Button
        Me.Label9 = New System.Windows.Forms.Label
        Me.SuspendLayout()
        '
        'Label1
        '
        Me.Label1.BorderStyle = System.Windows.Forms.BorderStyle.Fixed3D
        Me.Label1.Location = New System.Drawing.Point(8, 8)
        Me.Label1.Name = "Label1"
        Me.Label1.Size = New System.Drawing.Size(100, 16)
        Me.Label1.TabIndex = 0
        Me.Label1.Text = "GoldMine Exe"
        '
        'lblSys
        '
        Me.lblSys.BorderStyle = System.Windows.Forms.BorderStyle.Fixed3D
        Me.lblSys.Location = New System.Drawing.Point(112, 8)
        Me.lblSys.Name = "lblSys"
        Me.lblSys.Size = New System.Drawing.Size(168, 16)
        Me.lblSys.TabIndex = 1
        '
        'Label3
        '
        Me.Label3.BorderStyle = System.Windows.Forms.BorderStyle.Fixed3D
        Me.Label3.Location = New System.Drawing.Point(8, 32)
        Me.Label3.Name = "Label3"
        Me.Label3.Size = New System.Drawing.Size(100, 16)
        Me.Label3.TabIndex = 2
        Me.Label3.Text = "GMBase Folder"
        '
        'lblGMBase
        '
        Me.lblGMBase.BorderStyle = System.Windows.Forms.BorderStyle.Fixed3D
        Me.lblGMBase.Location = New System.Drawing.Point(112, 32)
        Me.lblGMBase.Name = "lblGMBase"
        Me.lblGMBase.Size = New System.Drawing.Size(168, 16)
        Me.lblGMBase.TabIndex = 3
        '
        'Label5
        '
        Me.Label5.BorderStyle = System.Windows.Forms.BorderStyle.Fixed3D
        Me.Label5.Location = New System.Drawing.Point(8, 56)
        Me.Label5.Name = "Label5"
        Me.Label5.Size = New System.Drawing.Size(100, 16)
        Me.Label5.TabIndex = 4
        Me.Label5.Text = "Common Folder"
        '
        'lblCommon
        '
        Me.lblCommon.BorderStyle = System.Windows.Forms.BorderStyle.Fixed3D
        Me.lblCommon.Location = New System.Drawing.Point(112, 56)
        Me.lblCommon.Name = "lblCommon"
        Me.lblCommon.Size = New System.Drawing.Size(168, 16)
        Me.lblCommon.TabIndex = 5
        '
        'Label2
        '
        Me.Label2.BorderStyle = System.Windows.Forms.BorderStyle.Fixed3D
        Me.Label2.Location = New System.Drawing.Point(8, 88)
        Me.Label2.Name = "Label2"
        Me.Label2.Size = New System.Drawing.Size(112, 16)
        Me.Label2.TabIndex = 6
        Me.Label2.Text = "GoldMine User"
        '
        'Label4
        '
        Me.Label4.BorderStyle = System.Windows.Forms.BorderStyle.Fixed3D
        Me.Label4.Location = New System.Drawing.Point(8, 112)
        Me.Label4.Name = "Label4"
        Me.Label4.Size = New System.Drawing.Size(112, 16)
        Me.Label4.TabIndex = 7
        Me.Label4.Text = "GoldMine Password"
        '
        'Label6
        '
        Me.Label6.BorderStyle = System.Windows.Forms.BorderStyle.Fixed3D
        Me.Label6.Location = New System.Drawing.Point(8, 136)
        Me.Label6.Name = "Label6"
        Me.Label6.Size = New System.Drawing.Size(112, 16)
        Me.Label6.TabIndex = 8
        Me.Label6.Text = "SQL User"
        '
        'Label7
        '
        Me.Label7.BorderStyle = System.Windows.Forms.BorderStyle.Fixed3D
        Me.Label7.Location = New System.Drawing.Point(8, 160)
        Me.Label7.Name = "Label7"
        Me.Label7.Size = New System.Drawing.Size(112, 16)
        Me.Label7.TabIndex = 9
        Me.Label7.Text = "SQL Password"
        '
        'Label8
        '
        Me.Label8.BorderStyle = System.Windows.Forms.BorderStyle.Fixed3D
        Me.Label8.Location = New System.Drawing.Point(136, 88)
        Me.Label8.Name = "Label8"
        Me.Label8.Size = New System.Drawing.Size(88, 16)
        Me.Label8.TabIndex = 10
        Me.Label8.Text = "IWDNC"
        '
        'txtSQL
        '
        Me.txtSQL.Location = New System.Drawing.Point(136, 136)
        Me.txtSQL.Name = "txtSQL"
        Me.txtSQL.Size = New System.Drawing.Size(96, 20)
        Me.txtSQL.TabIndex = 12
        Me.txtSQL.Text = "sa"
        '
        'txtSQLPass
        '
        Me.txtSQLPass.Location = New System.Drawing.Point(136, 160)
        Me.txtSQLPass.Name = "txtSQLPass"
        Me.txtSQLPass.Size = New System.Drawing.Size(96, 20)
        Me.txtSQLPass.TabIndex = 13
        Me.txtSQLPass.Text = ""
        '
        'btnTest
        '
        Me.btnTest.Location = New System.Drawing.Point(8, 192)
        Me.btnTest.Name = "btnTest"
        Me.btnTest.TabIndex = 14
        Me.btnTest.Text = "Test"
        '
        'btnAccept
        '
        Me.btnAccept.Location = New System.Drawing.Point(106, 192)
        Me.btnAccept.Name = "btnAccept"
        Me.btnAccept.TabIndex = 15
        Me.btnAccept.Text = "Accept"
        '
        'btnClose
        '
        Me.btnClose.Location = New System.Drawing.Point(208, 192)
        Me.btnClose.Name = "btnClose"
        Me.btnClose.TabIndex = 16
        Me.btnClose.Text = "Close"
        '
        'Label9
        '
        Me.Label9.BorderStyle = System.Windows.Forms.BorderStyle.Fixed3D
        Me.Label9.Location = New System.Drawing.Point(8, 224)
        Me.Label9.Name = "Label9"
        Me.Label9.Size = New System.Drawing.Size(280, 69)
        Me.Label9.TabIndex = 17
        Me.Label9.Text = "DNC ALert MUST use the user 'IWDNC' with no password.  If the program cannot crea" & _
        "te this user for you, you will need to create it yourself in GoldMine.  You can " & _
        "test the SQL login and Password here as well.  dBase users, use 'sa' with no pas" & _
        "sword for SQL."
        Me.Label9.TextAlign = System.Drawing.ContentAlignment.MiddleCenter
        '
        'frmSQL
        '
        Me.AutoScaleBaseSize = New System.Drawing.Size(5, 13)
        Me.ClientSize = New System.Drawing.Size(292, 293)
        Me.Controls.AddRange(New System.Windows.Forms.Control() {Me.Label9, Me.btnClose, Me.btnAccept, Me.btnTest, Me.txtSQLPass, Me.txtSQL, Me.Label8, Me.Label7, Me.Label6, Me.Label4, Me.Label2, Me.lblCommon, Me.Label5, Me.lblGMBase, Me.Label3, Me.lblSys, Me.Label1})
        Me.Icon = CType(resources.GetObject("$this.Icon"), System.Drawing.Icon)
        Me.Name = "frmSQL"
        Me.Text = "Configure the GoldMine User"
        Me.ResumeLayout(False)

    End Sub

End Class
End Namespace
