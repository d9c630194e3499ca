Namespace DNC
Public Class frmSQL

    Public Sub New()
        MyBase.New()

        'This call is required by the Windows Form Designer.
        InitializeComponent()

        'Add any initialization after the InitializeComponent() call

    End Sub

    Private sLocPath As String

    Private Sub btnTest_Click(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles btnTest.Click
        ' Login receives the folder worked out in frmSQL_Load, and logout runs whether or not the
        ' login succeeded.
        If Not Login(txtSQL.Text, txtSQLPass.Text, sLocPath) Then
            MsgBox("Login failed!", MsgBoxStyle.Critical, "Check your GoldMine settings")
        Else
            MsgBox("Login Succeeded!", MsgBoxStyle.Exclamation, "Remember to 'Accept' changes")
        End If
        logout()
    End Sub

    Private Sub frmSQL_Load(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles MyBase.Load
        Dim DDE As New DDEVB.TCCDDEClass
        Dim lConvHandle As Long
        lConvHandle = DDE.DDEInit("GoldMine", "Data")
        ' A zero handle means the DDE conversation with GoldMine did not open, so the component is
        ' registered and the connection is tried once more; if registration fails, End stops the
        ' whole application.
        If lConvHandle = 0 Then
            If Not DDE.RegisterMe("YOUR_DDEVB_REGISTRATION_KEY") Then
                MsgBox("Cannot register DDEVB.dll", 16 + 0, "Make an Internet connection and restart")
                End
            Else
                lConvHandle = DDE.DDEInit("GoldMine", "Data")
            End If
        End If
        ' The three directories reported by GoldMine are only shown on the form, not stored.
        lblSys.Text = DDE.DDERequest(lConvHandle, "&SysDir")
        lblCommon.Text = DDE.DDERequest(lConvHandle, "&CommonDir")
        lblGMBase.Text = DDE.DDERequest(lConvHandle, "&GoldDir")

        DDE.DDEClose(lConvHandle)
        Dim myProcesses As Process() = Process.GetProcesses(Environment.MachineName)
        Dim myProcess As Process
        Dim hGM As IntPtr
        For Each myProcess In myProcesses
            If myProcess.ProcessName = "DNC" Then
                hGM = myProcess.Handle
                Exit For
            End If
        Next myProcess

        ' Drops the last seven characters of the executable path, so for a file named like DNC.exe
        ' it leaves the folder with its trailing separator, which is the base for license.dat.
        sLocPath = Mid(Application.ExecutablePath, 1, Len(Application.ExecutablePath) - 7)
    End Sub


    Private Sub btnAccept_Click(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles btnAccept.Click
        'Write info to license file

        Dim sLicFil As String = sLocPath + "license.dat"
        Dim sTemp As String
        Dim sSave(3) As String
        Dim iTemp As Integer
        Dim i As Integer
        Dim oTextFil As IO.StreamWriter
        Dim oReader As IO.StreamReader
        'Get current info
        If dhFilExists(sLicFil) Then
            iTemp = 0
            oReader = New IO.StreamReader(New IO.FileStream(sLicFil, IO.FileMode.OpenOrCreate))
            ' Each line read grows the array by one slot, so it always keeps one empty slot past
            ' the last line read.
            While Not oReader.Peek = -1
                sSave(iTemp) = oReader.ReadLine()
                iTemp = iTemp + 1
                ReDim Preserve sSave(iTemp)
            End While
            oReader.Close()
            ' The old file is deleted, so the append-mode writer below starts a fresh file.
            IO.File.Delete(sLicFil)
        End If

        If UBound(sSave) < 3 Then ReDim Preserve sSave(3)
        sSave(2) = txtSQL.Text
        sSave(3) = txtSQLPass.Text
        ' At least four lines are written, e.g. a missing file gives two blank lines and then the
        ' login and password.
        If iTemp < 4 Then iTemp = 4

        oTextFil = New IO.StreamWriter(sLicFil, True)
        'Write each element to the file
        For i = 0 To iTemp - 1
            oTextFil.WriteLine(sSave(i))
        Next
        oTextFil.Flush()
        oTextFil.Close()
        MsgBox("Saved successfully!", MsgBoxStyle.Information, "You can close the form now!")
    End Sub

    Private Sub btnClose_Click(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles btnClose.Click
        Close()
    End Sub
End Class
End Namespace
