Imports Xunit

Namespace DNC.Tests

''' <summary>The trial start, and the screens behind the licence check opened directly: SQL login, key code, registration, checking, About, CRM version.</summary>
Public Class FormsTests

    Private ReadOnly sLicense As String = Mid(Application.ExecutablePath, 1, Len(Application.ExecutablePath) - 7) & "license.dat"

    <Fact>
    Public Sub SqlLoginShowsTheCrmFoldersTestsTheLoginAndAcceptWritesLinesThreeAndFour()
        Dim sRoot As String = Crm("A1", "")
        IO.File.WriteAllLines(sLicense, New String() {"Registered User", "KEYC"})
        Ui.Messages.Clear()
        Ui.Run(Sub()
                   Dim f As New DNC.frmSQL()
                   f.Show()
                   Assert.Equal(sRoot & "/sys/", f.lblSys.Text)
                   Assert.Equal(sRoot & "/common/", f.lblCommon.Text)
                   f.txtSQL.Text = "sa"
                   f.txtSQLPass.Text = "secret"
                   Ui.Click(f.btnTest)
                   Ui.Click(f.btnAccept)
                   ' A CRM whose folders cannot be loaded: the user is not created unasked, the login fails and the form stays open.
                   Crm("A1", "", "missing")
                   Ui.Click(f.btnTest)
                   Assert.True(f.Visible)
                   f.Close()
               End Sub)
        Assert.Equal({"Remember to 'Accept' changes: Login Succeeded!", "You can close the form now!: Saved successfully!",
                      "Cannot log into GoldMine: Create the user 'ELVANO' in GoldMine now, with no password and all rights?",
                      "Cannot log into GoldMine: Manually create a user in GoldMine called 'ELVANO' in GoldMine with no password.",
                      "Check your GoldMine settings: Login failed!"}, Ui.Messages)
        Assert.Equal({"Registered User", "KEYC", "sa", "secret"}, IO.File.ReadAllLines(sLicense))
    End Sub

    <Fact>
    Public Sub KeyCodeOfThisProductIsWrittenBesideTheProgramAndAnotherProductsIsRefused()
        IO.File.WriteAllLines(sLicense, New String() {"Demo", "", "sa", "pw"})
        Ui.Messages.Clear()
        bLogged = False
        Ui.Run(Sub()
                   Dim f As New DNC.VaultInst()
                   f.Show()
                   f.txtKeyCode.Text = "@ffM12345"
                   Ui.Click(f.cmdInst)
                   Assert.False(f.Visible)
               End Sub)
        Assert.Equal({"User Error!: This is not a DNC Alert license!"}, Ui.Messages)
        Assert.False(bLogged)

        Ui.Run(Sub()
                   Dim f As New DNC.VaultInst()
                   f.Show()
                   f.txtKeyCode.Text = "0LggQRSTUA"
                   Ui.Click(f.cmdInst)
               End Sub)
        Assert.True(bLogged)
        Assert.Equal({"Registered User", "QRSTUA", "sa", "pw"}, IO.File.ReadAllLines(sLicense))
    End Sub

    <Fact>
    Public Sub TrialStartShowsSetUpOnItsFirstDayAndIsRefusedAfterFourteenDays()
        ' The kernel32 stand-in's folder, joined to the file name as the program joins it.
        Dim sTrialFile As String = "/var/tmp" & "\IWDNCdemo.dat"
        Crm("A1", "")
        IO.File.WriteAllLines(sLicense, New String() {"Demo", "", "sa", "pw"})
        IO.File.Delete(sTrialFile)
        Dim sLog As String = Browser()
        Ui.Messages.Clear()
        Try
            Ui.Run(Sub()
                       Dim f As New DNC.SetUp()
                       f.Show()
                       Assert.True(f.Visible)
                       f.notifyicon.Visible = False
                       f.Close()
                   End Sub)
            Assert.Empty(Ui.Messages)
            Assert.Equal("CRM stand-in - 1", sClipLic)
            Assert.Equal({DateString}, IO.File.ReadAllLines(sTrialFile))

            IO.File.WriteAllLines(sTrialFile, {Today.AddDays(-15).ToString("MM-dd-yyyy")})
            Ui.Run(Sub() Assert.False(GetLicense("Demo", "")))
            Assert.Contains("You have exceeded your trial period", Assert.Single(Ui.Messages))
            Assert.Equal("http://www.vendor.example/dncalert.aspx" & vbLf, Opened(sLog))
        Finally
            IO.File.Delete(sTrialFile)
        End Try
    End Sub

    <Fact>
    Public Sub RegistrationInfoGoesToTheClipboardAndIntoAMailLink()
        Dim sLog As String = Browser()
        sClipLic = "CRM stand-in - 5"
        Ui.Messages.Clear()
        Ui.Run(Sub()
                   Dim f As New DNC.SetUp()
                   Ui.Click(f.Button4)
                   Assert.Equal("CRM stand-in - 5", Clipboard.GetText())
               End Sub)
        Assert.Contains("CRM stand-in - 5", Assert.Single(Ui.Messages))
        Assert.Equal("mailto:sales@vendor.example?subject=Purchase DNC Alert!&body=CRM stand-in - 5" & vbLf, Opened(sLog))
    End Sub

    <Fact>
    Public Sub CheckingFindsAListedPhoneOfTheCurrentContactAndWarns()
        EmptyDatabase()
        Ui.Messages.Clear()
        Ui.Run(Sub()
                   Dim fImport As New DNC.Form1()
                   fImport.txtPath.Text = List("dnc.txt", "212 5551234")
                   Ui.Click(fImport.btnImport)

                   Dim f As New DNC.frmMain()
                   Crm("B2", "212 555 9999")
                   Assert.False(f.CheckContact())
                   Assert.False(bFound)
                   Crm("A1", "1-212-555-1234")
                   Assert.False(f.CheckContact())
                   Crm("A1", "(212) 555-1234 ext 7")
                   Assert.True(f.CheckContact())
                   Assert.Equal(("A1", True), (sAccNo, bFound))

                   f.Show()
                   f.Hide()
                   Dim dEnd As Date = Now.AddSeconds(10)
                   Do While Ui.Messages.Count = 0 And Now < dEnd
                       Application.DoEvents()
                       Threading.Thread.Sleep(20)
                   Loop
                   f.Close()
               End Sub)
        Assert.StartsWith("Do Not Call Alert: Do not call this contact!", Assert.Single(Ui.Messages))
    End Sub

    <Fact>
    Public Sub AboutShowsTheVersionAndCloses()
        Ui.Run(Sub()
                   Dim f As New DNC.frmAbout()
                   f.Show()
                   Assert.StartsWith("Version 1.0.0", f.lblVersion.Text)
                   Ui.Click(f.btnOK)
                   Assert.False(f.Visible)
               End Sub)
    End Sub

    <Fact>
    Public Sub CrmVersionChoiceSetsTheProgramName()
        Ui.Run(Sub()
                   Dim f As New DNC.SetUp()
                   f.rbGM5.Checked = True
                   Assert.Equal("gmw5", sGlobGM)
                   f.rbGM6.Checked = True
                   Assert.Equal("gmw6", sGlobGM)
               End Sub)
    End Sub
End Class

End Namespace
