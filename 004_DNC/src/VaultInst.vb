Imports System.IO

Namespace DNC
''' <summary>
''' Takes a key code, matches its first four characters against a table of executable names, and
''' goes on only when the match is one particular name. The install step then rebuilds license.dat
''' next to the running executable with a fixed user label and the key without its prefix, shows a
''' message, and closes the form. sLic and sEXE carry the key and the matched name from
''' cmdInst_Click into GetInstall, so GetInstall relies on that handler having set them first.
''' </summary>
Public Class VaultInst
    Private sLic As String
    Private sEXE As String
    Private Sub GetInstall()

        Dim I As Integer
        Dim fLen As Integer
        Dim J As Integer
        Dim Out(1) As String
        bFound = False

        ' Drops the last seven characters of the executable path, so C:\App\Ins.exe gives C:\App\
        ' and the license file lands in that folder.
        Dim Path As String = Mid$(Application.ExecutablePath, 1, Len(Application.ExecutablePath) - 7)

        Dim sLicenseFile = Path + "license.dat"

        If dhFilExists(sLicenseFile) Then
            I = 0
            Dim sr As New System.IO.StreamReader(New FileStream(sLicenseFile, FileMode.OpenOrCreate))

            Do While Not sr.Peek
                Out(I) = sr.ReadLine()
                I = I + 1
                ReDim Preserve Out(I)
            Loop
            sr.Close()
            ' The old license file is deleted, so the append-mode writer below starts from an
            ' empty file.
            System.IO.File.Delete(sLicenseFile)
        End If

        ' The prefix already matched, so sLic has at least four characters here; ABCD1234 becomes
        ' 1234.
        fLen = Len(sLic) - 4
        sLic = Mid$(sLic, 5, fLen)

        Out(0) = "Registered User"
        Out(1) = sLic

        Dim strm As New StreamWriter(sLicenseFile, True)
        ' Writes at least two lines, the label and the key.
        For J = 0 To Math.Max(I, 2) - 1
            strm.WriteLine(Out(J))
        Next
        strm.Flush()
        strm.Close()

        bLogged = True

        MsgBox(sEXE & " registered at " & sLicenseFile & ChrW(13) & "The installer will terminate", MsgBoxStyle.Critical, "Good job")


        Me.Close()
    End Sub
    Private Sub PictureBox1_Click(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles PictureBox1.Click
        OpenURL("http://www.vendor.example")
    End Sub

    Private Sub VaultInst_Load(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles MyBase.Load
        Me.TopMost = True
    End Sub

    Private Sub cmdInst_Click(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles cmdInst.Click
        ' Only trailing spaces are trimmed, so leading spaces shift the prefix and make the match
        ' fail.
        sLic = RTrim(txtKeyCode.Text)

        Select Case Mid$(sLic, 1, 4)
            Case Is = "ZZQy"
                sEXE = "ContactWizPro.exe"
            Case Is = "@ffM"
                sEXE = "ExcelWiz.exe"
            Case Is = "4~kk"
                sEXE = "TeleMinerII.exe"
            Case Is = "|\YY"
                sEXE = "HeadMiner.exe"
            Case Is = "fKrU"
                sEXE = "GoldWriter.exe"
            Case Is = "VV88"
                sEXE = "LinkMagic.exe"
            Case Is = "Yx5K"
                sEXE = "ScanEMail.exe"
            Case Is = "0Lgg"
                sEXE = "PasswordVault.exe"
            Case Is = "XyXy"
                sEXE = "PayRollerII.exe"
            Case Is = "c4D!"
                sEXE = "PayTheGold.exe"
            Case Is = "&jj3"
                sEXE = "WebBot.exe"
            Case Is = "qI9*"
                sEXE = "MoveGM.exe"
            Case Is = "sT2w"
                sEXE = "AutoDial.exe"
            Case Is = "y5FX"
                sEXE = "TempMag.exe"
            Case Is = "HrIU"
                sEXE = "Zoner.exe"
        End Select

        ' When no prefix matches, sEXE is still Nothing, which VB compares as an empty string, so
        ' unknown keys also take the error branch.
        If sEXE <> "PasswordVault.exe" Then
            MsgBox("This is not a DNC Alert license!", MsgBoxStyle.Critical, "User Error!")
            Me.Close()
        Else
            GetInstall()
        End If

    End Sub
End Class
End Namespace
