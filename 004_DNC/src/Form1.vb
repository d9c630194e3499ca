Namespace DNC
Public Class Form1
    ''' <summary>
    ''' Pause flag polled by both import loops; while it is True they spin on DoEvents without
    ''' reading further lines, and btnPause_Click toggles it.
    ''' </summary>
    Dim bPubStop As Boolean = False
    ''' <summary>
    ''' Set only by btnClose_Click; each import loop checks it before reading the next line and,
    ''' when it is True, closes its reader and connection and returns.
    ''' </summary>
    Dim bPubClose As Boolean = False

    Public Sub New()
        MyBase.New()

        'This call is required by the Windows Form Designer.
        InitializeComponent()

    End Sub

    ''' <summary>
    ''' Reads the chosen text file line by line, turns each line into a phone number and looks it up
    ''' in the table for its area code, inserting it only when it is not found; a missing table is
    ''' created on demand.
    ''' </summary>
    Private Sub btnImport_Click(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles btnImport.Click

        ' An empty path does nothing and falls through to the silent Exit Sub at the end.
        If Len(txtPath.Text) > 0 Then
            If dhFilExists(txtPath.Text) = False Then
                MsgBox("The file is invalid", MsgBoxStyle.Critical, "Try again!")
                Exit Sub
            Else
                System.Diagnostics.Process.GetProcesses(System.Environment.MachineName)
                Dim hParent As IntPtr
                Dim arrayProcess() As Process = System.Diagnostics.Process.GetProcesses()
                Dim oneProcess As Process
                For Each oneProcess In arrayProcess
                    If oneProcess.ProcessName = "DNC" Then
                        ' Found it.
                        hParent = oneProcess.Handle
                        Exit For
                    End If
                Next

                Dim sMDBFile As String, sTxtFile As String, sPath As String
                Dim cTxtStream As System.IO.StreamReader
                Dim oRs As System.Data.OleDb.OleDbDataReader
                Dim oCommand As System.Data.OleDb.OleDbCommand, sNum As String, cnImportDB As OleDb.OleDbConnection
                Dim sData As String, iCount As Long, iExit As Long
                Dim sExists As String
                ' Takes the executable path minus its last seven characters as the folder for
                ' NoRecall.mdb; a path of 20 characters keeps its first 13.
                sPath = Mid$(Application.ExecutablePath, 1, Len(Application.ExecutablePath) - 7)
                sTxtFile = Me.txtPath.Text
                sMDBFile = sPath & "\NoRecall.mdb"

                If dhFilExists(sTxtFile) Then
                    ' FileShare.ReadWrite allows reading while another process still has the file
                    ' open for writing.
                    cTxtStream = New System.IO.StreamReader(New System.IO.FileStream(sTxtFile, System.IO.FileMode.OpenOrCreate, System.IO.FileAccess.Read, System.IO.FileShare.ReadWrite))

                    Try
                        cnImportDB = New OleDb.OleDbConnection("Provider=Microsoft.Jet.OLEDB.4.0; Data Source=" & sMDBFile & ";")
                        cnImportDB.Open()
                    Catch ex As Exception
                        ' The full exception text is shown, and the open reader is closed before
                        ' leaving because nothing else will close it.
                        MsgBox(ex.ToString)
                        cTxtStream.Close()
                        Exit Sub
                    End Try

                    ' Peek returns -1 only at end of file, so each pass reads exactly one line.
                    While cTxtStream.Peek <> -1

                        ' DoEvents keeps processing clicks while paused, which is the only way
                        ' bPubStop or bPubClose can change during this handler.
                        While bPubStop
                            If bPubClose = True Then
                                cnImportDB.Close()
                                cTxtStream.Close()
                                Exit Sub
                            End If
                            System.Windows.Forms.Application.DoEvents()
                        End While
                        If bPubClose = True Then
                            cTxtStream.Close()
                            cnImportDB.Close()
                            Exit Sub
                        End If
                        sData = cTxtStream.ReadLine
                        ' Characters 1-3, 5-7 and 8-11 are kept and the fourth is skipped, so
                        ' "555-1234567" becomes "(555)123-4567"; shorter lines give shorter or
                        ' empty pieces.
                        sNum = "(" & Mid$(sData, 1, 3) & ")" & Mid$(sData, 5, 3) & "-" & Mid$(sData, 8, 4)
                        ' The table name is the three characters after the opening bracket with
                        ' anything but letters and digits removed, so "(555)123-4567" looks in
                        ' table 555.
                        sExists = "Select Phone FROM " & CleanName(Mid$(sNum, 2, 3)) & " WHERE Phone=?"
                        oCommand = New OleDb.OleDbCommand(sExists, cnImportDB)
                        oCommand.Parameters.AddWithValue("?", sNum)

                        ' CloseConnection makes closing the reader also close cnImportDB, which is
                        ' why the connection is reopened after every oRs.Close below.
                        Try
                            oRs = oCommand.ExecuteReader(CommandBehavior.CloseConnection)
                        Catch oError As Exception
                            oCommand.Dispose()
                            cnImportDB.Close()
                            'create the table
                            If MakeTable(CleanName(Mid$(sNum, 2, 3)), sMDBFile) Then
                                cnImportDB = New OleDb.OleDbConnection("Provider=Microsoft.Jet.OLEDB.4.0; Data Source=" & sMDBFile & ";")
                                cnImportDB.Open()
                                oCommand = New OleDb.OleDbCommand(sExists, cnImportDB)
                                oCommand.Parameters.AddWithValue("?", sNum)
                                oRs = oCommand.ExecuteReader(CommandBehavior.CloseConnection)
                            Else
                                MsgBox("System Error!", MsgBoxStyle.Critical, "The Import will terminate!")
                                oCommand.Dispose()
                                cnImportDB.Close()
                                cTxtStream.Close()
                                Exit Sub
                            End If
                        End Try

                        ' No row means the number is new; iCount counts every line handled, while
                        ' iExit counts only numbers already present.
                        If Not oRs.Read() Then
                            oRs.Close()
                            ' The reader's CloseConnection behaviour has just closed the
                            ' connection, so the insert needs it open again.
                            cnImportDB.Open()
                            sData = "Insert Into [" & CleanName(Mid$(sNum, 2, 3)) & "] ([Phone]) Values(?)"
                            oCommand = New OleDb.OleDbCommand(sData, cnImportDB)
                            oCommand.Parameters.AddWithValue("?", sNum)
                            Try
                                oCommand.ExecuteNonQuery()
                                iCount = iCount + 1
                                lblAnnounce.Text = CStr(iCount) & " checked"
                                Label1.Text = sNum & " imported"
                                lblAnnounce.Refresh()
                                Label1.Refresh()
                            Catch oError As Exception
                                ' A failed insert only shows a message; the loop goes on with the
                                ' next line and the counters are not advanced.
                                MsgBox(oError.ToString)
                            End Try
                        Else
                            iCount = iCount + 1
                            iExit = iExit + 1

                            lblAnnounce.Text = CStr(iCount) & " checked"
                            Label2.Text = CStr(iExit) & " already exist"

                            lblAnnounce.Refresh()
                            Label2.Refresh()

                            oRs.Close()
                            ' Reopened here for the same reason as in the insert branch, so the
                            ' next lookup starts on an open connection.
                            cnImportDB.Open()
                        End If
                        oCommand.Dispose()
                        ' Lets pause and close clicks be handled between lines.
                        System.Windows.Forms.Application.DoEvents()
                    End While
                    cnImportDB.Close()
                    cTxtStream.Close()
                Else
                    ' End stops the whole application rather than just this handler.
                    MsgBox("Your download is missing!", MsgBoxStyle.Critical, "Contact the Wizard!")
                    End
                End If
            End If
        Else
            Exit Sub
        End If

    End Sub
    ''' <summary>
    ''' Opens its own connection to the database file, creates the named table with one Text column
    ''' Phone, and returns True only when the CREATE succeeds, for example False when the table
    ''' already exists.
    ''' </summary>
    Private Function MakeTable(ByVal sTable As String, ByVal sFilPath As String) As Boolean
        Dim cnMakeTable As New OleDb.OleDbConnection("Provider=Microsoft.Jet.OLEDB.4.0; Data Source=" & sFilPath & ";")
        Dim sCreate As String
        Dim cmCreate As OleDb.OleDbCommand

        ' Opening is outside the Try, so a connection failure raises to the caller instead of
        ' returning False.
        cnMakeTable.Open()
        sCreate = "Create Table " & sTable & " (Phone Text)"
        cmCreate = New OleDb.OleDbCommand(sCreate, cnMakeTable)

        Try
            cmCreate.ExecuteNonQuery()
            MakeTable = True
        Catch oError As Exception
            MakeTable = False
        End Try
        cnMakeTable.Close()

    End Function

    ''' <summary>
    ''' Keeps only letters and digits, so "(55" gives "55"; Nothing and strings with no such
    ''' characters give an empty string.
    ''' </summary>
    Private Function CleanName(ByVal sName As String) As String
        Dim sOut As String = ""
        Dim ch As Char
        If sName Is Nothing Then Return sOut
        For Each ch In sName
            If Char.IsLetterOrDigit(ch) Then sOut = sOut & ch
        Next
        Return sOut
    End Function

    ''' <summary>
    ''' Picking a drive points the directory list at that drive.
    ''' </summary>
    Private Sub DriveListBox1_SelectedIndexChanged(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles DriveListBox1.SelectedIndexChanged
        DirListBox1.Path = DriveListBox1.Drive
    End Sub

    ''' <summary>
    ''' Although named for SelectedIndexChanged, this runs on DoubleClick; it refreshes the file
    ''' list and clears txtPath so a file from the previous folder is not imported.
    ''' </summary>
    Private Sub DirListBox1_SelectedIndexChanged(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles DirListBox1.DoubleClick
        FileListBox1.Path = DirListBox1.Path
        txtPath.Text = ""
    End Sub

    ''' <summary>
    ''' Builds the full path of the clicked file; "C:\Data" gets a backslash added, while a root
    ''' such as "C:\" already ends with one.
    ''' </summary>
    Private Sub FileListBox1_SelectedIndexChanged(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles FileListBox1.SelectedIndexChanged
        Dim strFileName As String
        Dim intPathLength As Integer

        strFileName = Me.DirListBox1.Path
        intPathLength = Len(strFileName)
        If Mid$(strFileName, intPathLength, 1) <> "\" Then
            strFileName = strFileName & "\"
        End If
        strFileName = strFileName & Me.FileListBox1.FileName
        txtPath.Text = strFileName

    End Sub
    ''' <summary>
    ''' Each click flips the pause flag and relabels the button to show the action the next click
    ''' performs.
    ''' </summary>
    Private Sub btnPause_Click(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles btnPause.Click
        If bPubStop = True Then
            bPubStop = False
            btnPause.Text = "Pause"
        Else
            bPubStop = True
            btnPause.Text = "Resume"
        End If
    End Sub
    ''' <summary>
    ''' The flag is set before closing so a running import loop, reached again through DoEvents,
    ''' closes its stream and connection and returns.
    ''' </summary>
    Private Sub btnClose_Click(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles btnClose.Click
        bPubClose = True
        Me.Close()
    End Sub

    ''' <summary>
    ''' Same import as btnImport_Click but without the lookup: each number is inserted directly, so
    ''' repeated numbers are added again unless the insert itself fails.
    ''' </summary>
    Private Sub Button1_Click(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles Button1.Click
        If Len(txtPath.Text) > 0 Then
            If dhFilExists(txtPath.Text) = False Then
                MsgBox("The file is invalid", MsgBoxStyle.Critical, "Try again!")
                Exit Sub
            Else
                System.Diagnostics.Process.GetProcesses(System.Environment.MachineName)
                Dim hParent As IntPtr
                Dim arrayProcess() As Process = System.Diagnostics.Process.GetProcesses()
                Dim oneProcess As Process
                For Each oneProcess In arrayProcess
                    If oneProcess.ProcessName = "DNC" Then
                        ' Found it.
                        hParent = oneProcess.Handle
                        Exit For
                    End If
                Next

                Dim sMDBFile As String, sTxtFile As String, sPath As String
                Dim cTxtStream As System.IO.StreamReader
                Dim oRs As System.Data.OleDb.OleDbDataReader
                Dim oCommand As System.Data.OleDb.OleDbCommand, sNum As String, cnImportDB As OleDb.OleDbConnection
                Dim sImport As String, iCount As Long
                Dim sData As String


                ' Same folder derivation as in btnImport_Click: the last seven characters of the
                ' executable path are removed.
                sPath = Mid$(Application.ExecutablePath, 1, Len(Application.ExecutablePath) - 7)
                sTxtFile = Me.txtPath.Text
                sMDBFile = sPath & "\NoRecall.mdb"

                If dhFilExists(sTxtFile) Then
                    cTxtStream = New System.IO.StreamReader(New System.IO.FileStream(sTxtFile, System.IO.FileMode.OpenOrCreate, System.IO.FileAccess.Read, System.IO.FileShare.ReadWrite))
                    Try
                        cnImportDB = New OleDb.OleDbConnection("Provider=Microsoft.Jet.OLEDB.4.0; Data Source=" & sMDBFile & ";")
                        cnImportDB.Open()
                    Catch ex As Exception
                        ' The text stream is closed here because the handler leaves before the
                        ' loop that would otherwise close it.
                        If Not oCommand Is Nothing Then oCommand.Dispose()
                        cTxtStream.Close()
                        MsgBox("Database Access Error", MsgBoxStyle.Critical, "Check your settings")
                        Exit Sub
                    End Try

                    While cTxtStream.Peek <> -1
                        While bPubStop
                            If bPubClose = True Then
                                cnImportDB.Close()
                                cTxtStream.Close()
                                Exit Sub
                            End If
                            System.Windows.Forms.Application.DoEvents()
                        End While
                        If bPubClose = True Then
                            cTxtStream.Close()
                            cnImportDB.Close()
                            Exit Sub
                        End If
                        sData = cTxtStream.ReadLine
                        ' Same line-to-number conversion as in btnImport_Click, so "555-1234567"
                        ' becomes "(555)123-4567".
                        sNum = "(" & Mid$(sData, 1, 3) & ")" & Mid$(sData, 5, 3) & "-" & Mid$(sData, 8, 4)
                        ' The target table is again chosen by the cleaned area code, here taken
                        ' from characters 2-4 of the formatted number.
                        sImport = "Insert Into [" & CleanName(Mid$(sNum, 2, 3)) & "] ([Phone]) Values(?)"
                        oCommand = New OleDb.OleDbCommand(sImport, cnImportDB)
                        oCommand.Parameters.AddWithValue("?", sNum)
                        Try
                            oCommand.ExecuteNonQuery()
                            iCount = iCount + 1
                            lblAnnounce.Text = CStr(iCount) & " checked"
                            Label1.Text = sNum & " imported"
                            lblAnnounce.Refresh()
                            Label1.Refresh()

                        Catch oError As Exception
                            cnImportDB.Close()

                            If MakeTable(CleanName(Mid$(sNum, 2, 3)), sMDBFile) Then
                                cnImportDB = New OleDb.OleDbConnection("Provider=Microsoft.Jet.OLEDB.4.0; Data Source=" & sMDBFile & ";")
                                cnImportDB.Open()
                                oCommand = New OleDb.OleDbCommand(sImport, cnImportDB)
                                oCommand.Parameters.AddWithValue("?", sNum)
                                ' The insert is rerun through ExecuteReader with CloseConnection,
                                ' so closing the reader closes the connection and it must be
                                ' opened again for the next line.
                                oRs = oCommand.ExecuteReader(CommandBehavior.CloseConnection)
                                oRs.Close()
                                cnImportDB.Open()
                            Else
                                ' If the table cannot be created, every open resource is released
                                ' and the whole import stops.
                                MsgBox("System Error!", MsgBoxStyle.Critical, "The Import will terminate!")
                                oCommand.Dispose()
                                cnImportDB.Close()
                                cTxtStream.Close()
                                Exit Sub
                            End If
                        End Try
                        oCommand.Dispose()
                        ' Gives pause and close clicks a chance to run between lines.
                        System.Windows.Forms.Application.DoEvents()
                    End While
                    cnImportDB.Close()
                    cTxtStream.Close()
                Else
                    ' As in btnImport_Click, End here terminates the application rather than
                    ' returning.
                    MsgBox("Your download is missing!", MsgBoxStyle.Critical, "Contact the Wizard!")
                    End
                End If
            End If
        Else
            Exit Sub
        End If
    End Sub
End Class
End Namespace
