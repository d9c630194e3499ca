Imports Xunit

Namespace DNC.Tests

''' <summary>Form1: importing number lists into NoRecall.mdb, and choosing the list.</summary>
Public Class ImportTests

    Public Sub New()
        EmptyDatabase()
    End Sub

    <Fact>
    Public Sub ImportCreatesAreaCodeTablesAndCountsRepeats()
        Ui.Run(Sub()
                   Dim f As New DNC.Form1()
                   f.txtPath.Text = List("numbers.txt", "212 5551234", "212 5551234", "313 5550000")
                   Ui.Click(f.btnImport)
                   Assert.Equal("3 checked", f.lblAnnounce.Text)
                   Assert.Equal("1 already exist", f.Label2.Text)
                   Assert.Equal("(313)555-0000 imported", f.Label1.Text)
               End Sub)
        Assert.Equal(1L, Stored("212", "(212)555-1234"))
        Assert.Equal(1L, Stored("313", "(313)555-0000"))
    End Sub

    <Fact>
    Public Sub BlindImportStoresARepeatAgainAndCreatesAMissingTable()
        Ui.Run(Sub()
                   Dim f As New DNC.Form1()
                   f.txtPath.Text = List("blind.txt", "415 5550101", "415 5550101")
                   Ui.Click(f.Button1)
                   ' The first line's insert made the table and is not counted.
                   Assert.Equal("1 checked", f.lblAnnounce.Text)
               End Sub)
        Assert.Equal(2L, Stored("415", "(415)555-0101"))
    End Sub

    <Fact>
    Public Sub ShortLinesAndOddAreaCodesKeepTheirFormatInACleanedTable()
        Ui.Run(Sub()
                   Dim f As New DNC.Form1()
                   f.txtPath.Text = List("odd.txt", "2-1 5551234", "21")
                   Ui.Click(f.btnImport)
                   Assert.Equal("2 checked", f.lblAnnounce.Text)
               End Sub)
        Assert.Equal(1L, Stored("21", "(2-1)555-1234"))
        Assert.Equal(1L, Stored("21", "(21)-"))
    End Sub

    <Fact>
    Public Sub DriveFolderAndFileListsChooseTheListToImport()
        Dim sFile As String = List("chosen.txt", "646 5550199")
        Dim sDir As String = IO.Path.GetDirectoryName(sFile)
        Ui.Run(Sub()
                   Dim f As New DNC.Form1()
                   f.Show()
                   f.DriveListBox1.Drive = "/"
                   Assert.Equal("/", f.DirListBox1.Path)
                   f.DirListBox1.Path = IO.Path.GetDirectoryName(sDir)
                   f.DirListBox1.SelectedItem = sDir
                   GetType(Control).GetMethod("OnDoubleClick", Reflection.BindingFlags.NonPublic Or Reflection.BindingFlags.Instance).Invoke(f.DirListBox1, New Object() {EventArgs.Empty})
                   Assert.Equal("", f.txtPath.Text)
                   Assert.Contains("chosen.txt", f.FileListBox1.Items.Cast(Of String)())
                   f.FileListBox1.SelectedItem = "chosen.txt"
                   Assert.Equal(sDir & "\chosen.txt", f.txtPath.Text)
                   Ui.Click(f.btnImport)
                   Assert.Equal("(646)555-0199 imported", f.Label1.Text)
                   f.Close()
               End Sub)
    End Sub

    <Fact>
    Public Sub PauseHoldsTheImportAndCloseEndsIt()
        Dim sLines(1999) As String
        For i As Integer = 0 To 1999
            sLines(i) = "718 555" & (1000 + i).ToString()
        Next
        Dim iAtPause As Long = -1, iAfterPause As Long = -1, iTick As Integer
        Ui.Run(Sub()
                   Dim f As New DNC.Form1()
                   f.Show()
                   f.txtPath.Text = List("long.txt", sLines)
                   Dim oTimer As New System.Windows.Forms.Timer With {.Interval = 100}
                   AddHandler oTimer.Tick, Sub()
                                               iTick += 1
                                               If iTick = 1 Then
                                                   Ui.Click(f.btnPause)
                                                   Assert.Equal("Resume", f.btnPause.Text)
                                                   iAtPause = Rows()
                                               ElseIf iTick = 4 Then
                                                   iAfterPause = Rows()
                                                   Ui.Click(f.btnPause)
                                               ElseIf iTick = 6 Then
                                                   oTimer.Stop()
                                                   Ui.Click(f.btnClose)
                                               End If
                                           End Sub
                   oTimer.Start()
                   Ui.Click(f.btnImport)
                   oTimer.Dispose()
                   Assert.False(f.Visible)
               End Sub)
        Assert.True(iAtPause > 0, "the import had begun")
        Assert.Equal(iAtPause, iAfterPause)
        Assert.InRange(Rows(), iAtPause + 1, 1999)
    End Sub

    Private Shared Function Rows() As Long
        Using cn As New Mono.Data.Sqlite.SqliteConnection("Data Source=" & Database)
            cn.Open()
            Using cmd As New Mono.Data.Sqlite.SqliteCommand("SELECT COUNT(*) FROM [718]", cn)
                Return CLng(cmd.ExecuteScalar())
            End Using
        End Using
    End Function
End Class

End Namespace
