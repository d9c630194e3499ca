' Runs a tray-resident setup window that gates startup on a license file next to the executable,
' then lets the user open the other program forms from buttons or the tray menu. Load builds the
' tray icon, reads the license lines and passes them to Login and GetLicense, showing a recovery
' form when either check returns False. Child forms are run by showing them and pumping messages
' until they hide. The radio buttons write the shared sGlobGM value that other code reads.
Option Strict Off
Option Explicit On 

Imports System.IO

Namespace DNC
Partial Public Class SetUp

	Public Sub New()
		MyBase.New()

		'This call is required by the Windows Form Designer.
		InitializeComponent()
		' The form starts hidden, so the user reaches it only through the tray menu.
		Me.Hide()

	End Sub

	<STAThread()> Public Shared Sub Main()
		Application.Run(New SetUp())
	End Sub

    ''' <summary>
    ''' Loads the tray icon from the embedded resource named DNC.DNC.ico when the form is
    ''' constructed.
    ''' </summary>
    Private mIcon As Icon = _
    New Icon(GetType(SetUp).Assembly.GetManifestResourceStream("DNC.DNC.ico"))

    Private Sub Initializenotifyicon()
        Dim frm As New frmMain()
        notifyicon = New NotifyIcon()
        notifyicon.Icon = mIcon
        notifyicon.Text = "Right Click for the menu"
        ' The tray icon is shown at once because the form itself begins hidden.
        notifyicon.Visible = True
        'If visible set to false this form will start up minimized to the notifyicon tray
        Dim mi(1) As MenuItem
        mi(0) = New MenuItem("Show Form...", New EventHandler(AddressOf ShowFormSelect))
        ' The default item is drawn bold in the tray menu.
        mi(0).DefaultItem = True
        mi(1) = New MenuItem("Exit", New EventHandler(AddressOf ExitSelect))
        Dim cm As New ContextMenu(mi)
        notifyicon.ContextMenu = cm
    End Sub

    Public Sub ShowFormSelect(ByVal sender As Object, ByVal e As EventArgs)
        Me.Show()
    End Sub

    Private bNot As Boolean = False
    Private Sub SetUp_Load(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles MyBase.Load
        Dim frm As frmMain
        Dim iKey As IntPtr
        Dim iPos As Integer
        Dim myProcess As Process
        Dim sLicArray(3) As String
        ' Checking this button raises rbGM6_CheckedChanged, so sGlobGM starts as gmw6 before any
        ' license check runs.
        rbGM6.Checked = True
        Initializenotifyicon()
        System.Diagnostics.Process.GetProcesses(System.Environment.MachineName)
        For Each myProcess In System.Diagnostics.Process.GetProcesses()
            If myProcess.ProcessName = "DNC" Then
                iKey = myProcess.Handle
                Exit For
            End If
        Next myProcess

        ' Drops the last seven characters of the executable path, the length of DNC.exe, so
        ' C:\App\DNC.exe becomes C:\App\ with its trailing separator kept.
        Dim sHomePath As String = Mid(Application.ExecutablePath, 1, Len(Application.ExecutablePath) - 7)
        Dim sLicPath As String = sHomePath & "license.dat"
        If dhFilExists(sLicPath) Then

            iPos = 0
            Dim objReader As StreamReader
            objReader = New StreamReader(New FileStream(sLicPath, FileMode.OpenOrCreate))
            ' Each line read grows the array by one slot past the last filled index.
            Do While objReader.Peek() <> -1
                sLicArray(iPos) = RTrim(objReader.ReadLine())
                iPos = iPos + 1
                ReDim Preserve sLicArray(iPos)
            Loop
            objReader.Close()

            ' License lines three and four (indexes 2 and 3) go to Login together with the folder
            ' path.
            If Login(sLicArray(2), sLicArray(3), sHomePath) = False Then
                Dim sql As New frmSQL
                sql.Show()
                Me.Hide()
                ' Pumps messages until the child form hides, which blocks this handler the way a
                ' modal dialog would while the child stays responsive.
                Do While sql.Visible
                    Application.DoEvents()
                Loop
                Me.Show()
            End If

            ' License lines one and two (indexes 0 and 1) go to GetLicense.
            If GetLicense(sLicArray(0), sLicArray(1)) = False Then
                Dim vl As New VaultInst
                vl.Show()
                Do While vl.Visible
                    Application.DoEvents()
                Loop
                ' If the vault form closes and bLogged is still False, End stops the whole
                ' process.
                If bLogged = False Then
                    End
                End If

            End If
        Else
            ' With no license file the program shows a message and ends before any other form is
            ' created.
            MsgBox("Your license is missing!", MsgBoxStyle.Critical, "Contact the Wizard!")
            End
        End If
        frm = New frmMain
        frm.Activate()

    End Sub

    Private Sub Button1_Click(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles Button1.Click

        Dim fmImp As New Form1
        Me.Hide()
        fmImp.Show()
        Do While fmImp.Visible
            Application.DoEvents()
        Loop
        Me.Show()
    End Sub

    Private Sub btnCheck_Click(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles btnCheck.Click

        Dim frmM As New frmMain
        Me.Hide()
        frmM.Show()
        ' frmMain is shown and then hidden at once, so it stays loaded but out of sight.
        frmM.Hide()
    End Sub

    Private Sub Button2_Click(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles Button2.Click
        Dim sVault As New VaultInst
        Me.Hide()
        sVault.Show()
        Do While sVault.Visible
            Application.DoEvents()
        Loop
        Me.Show()
    End Sub

    Private Sub Button3_Click(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles Button3.Click

        Dim frmA As New frmAbout
        Me.Hide()
        frmA.Show()
        Do While frmA.Visible
            Application.DoEvents()
        Loop
        Me.Show()
    End Sub

    Private Sub Button4_Click(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles Button4.Click
        ' Copies sClipLic to the clipboard through the text box, then opens the default mail
        ' client with the same text as the message body.
        txt.Text = sClipLic
        Clipboard.SetDataObject(txt.Text)
        MsgBox("DNC Alert is sold for $4.95/seat.  You must buy matching seats for " & Chr(13) & _
        "the GoldMine installation that this program is running against. " & Chr(13) & Chr(13) & sClipLic & Chr(13) & Chr(13) & _
        "This is the information for your Key Code.  It is already on your clipboard." & Chr(13) & _
        "Open an email to sales@vendor.example and paste the license information " & Chr(13) & _
        "after you purchase.  When you click ok, you will see an email open.", MsgBoxStyle.Information, "Time to get DNC Alert!")
        OpenURL("mailto:sales@vendor.example?subject=Purchase DNC Alert!&body=" & sClipLic)
    End Sub

    Public Sub ExitSelect(ByVal sender As Object, ByVal e As EventArgs)
        ' The tray icon is hidden before End, which stops the process at once, so the icon does
        ' not linger in the tray.
        notifyicon.Visible = False
        Me.Close()
        Me.Dispose()
        End
    End Sub


    Private Sub btnClose_Click(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles btnClose.Click
        notifyicon.Visible = False
        Me.Close()
        Me.Dispose()
        End
    End Sub

    Private Sub btnMin_Click(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles btnMin.Click
        ' Hiding leaves the tray icon as the only way back, through Show Form.
        Me.Hide()
    End Sub

    Private Sub rbGM6_CheckedChanged(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles rbGM6.CheckedChanged
        ' sGlobGM is shared state set by these two handlers and read outside this form.
        sGlobGM = "gmw6"
    End Sub

    Private Sub rbGM5_CheckedChanged(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles rbGM5.CheckedChanged
        sGlobGM = "gmw5"
    End Sub

End Class
End Namespace
