Imports System.Collections.Concurrent
Imports System.Runtime.ExceptionServices
Imports System.Threading
Imports Xunit.Runners

Namespace DNC.Tests

''' <summary>Runs this assembly's tests one at a time and prints "N passed, N failed".</summary>
Public Module Runner
    Public Function Main() As Integer
        Dim iPassed, iFailed As Integer
        Dim oDone As New ManualResetEvent(False)
        Using oRunner As AssemblyRunner = AssemblyRunner.WithoutAppDomain(GetType(Runner).Assembly.Location)
            oRunner.OnTestPassed = Sub(i) Interlocked.Increment(iPassed)
            oRunner.OnTestFailed = Sub(i)
                                       Interlocked.Increment(iFailed)
                                       Console.WriteLine("[FAIL] " & i.TestDisplayName & ": " & i.ExceptionMessage & vbLf & i.ExceptionStackTrace)
                                   End Sub
            oRunner.OnExecutionComplete = Sub(i) oDone.Set()
            oRunner.Start(parallel:=False)
            oDone.WaitOne()
            Do While oRunner.Status <> AssemblyRunnerStatus.Idle
                Thread.Sleep(100)
            Loop
        End Using
        Console.WriteLine(iPassed & " passed, " & iFailed & " failed")
        Return If(iFailed = 0 AndAlso iPassed > 0, 0, 1)
    End Function
End Module

''' <summary>
''' One thread for every form, as a WinForms program has. Message boxes that come up while an
''' action runs are recorded and closed, so none is left to block a test.
''' </summary>
Public Module Ui
    Private ReadOnly oWork As New BlockingCollection(Of Action)
    Private ReadOnly oThread As Thread = StartThread()
    Public ReadOnly Messages As New List(Of String)

    Private Function StartThread() As Thread
        Dim oNew As New Thread(Sub()
                                   For Each oAction As Action In oWork.GetConsumingEnumerable()
                                       oAction()
                                   Next
                               End Sub)
        oNew.SetApartmentState(ApartmentState.STA)
        oNew.IsBackground = True
        oNew.Start()
        Return oNew
    End Function

    Public Sub Run(ByVal oAction As Action)
        Dim oError As Exception = Nothing
        Dim oDone As New ManualResetEventSlim()
        oWork.Add(Sub()
                      Dim oTimer As New System.Windows.Forms.Timer With {.Interval = 200}
                      AddHandler oTimer.Tick, AddressOf CloseMessageBoxes
                      oTimer.Start()
                      Try
                          oAction()
                      Catch ex As Exception
                          oError = ex
                      End Try
                      oTimer.Dispose()
                      oDone.Set()
                  End Sub)
        oDone.Wait()
        If oError IsNot Nothing Then ExceptionDispatchInfo.Capture(oError).Throw()
    End Sub

    Private Sub CloseMessageBoxes(ByVal sender As Object, ByVal e As EventArgs)
        For Each oForm As Form In Application.OpenForms.Cast(Of Form)().ToList()
            If oForm.GetType().Name = "MessageBoxForm" Then
                Dim oText = oForm.GetType().GetField("msgbox_text", Reflection.BindingFlags.NonPublic Or Reflection.BindingFlags.Instance)
                Messages.Add(oForm.Text & ": " & CStr(oText?.GetValue(oForm)))
                oForm.Close()
            End If
        Next
    End Sub

    ''' <summary>Clicks a control the way a user's click reaches the program's Handles clauses.</summary>
    Public Sub Click(ByVal oControl As Control)
        GetType(Control).GetMethod("OnClick", Reflection.BindingFlags.NonPublic Or Reflection.BindingFlags.Instance).Invoke(oControl, New Object() {EventArgs.Empty})
    End Sub
End Module

End Namespace

Namespace DNC.Tests

''' <summary>What the tests stand up: the CRM's answers, a number list, the empty database beside the program.</summary>
Public Module Setting
    Public ReadOnly Folder As String = AppDomain.CurrentDomain.BaseDirectory
    Public ReadOnly Database As String = IO.Path.Combine(Folder, "NoRecall.mdb")

    ''' <summary>Writes the CRM stand-in's answers (its folders exist, unless sSys names another) and points the DDE stand-in at them.</summary>
    Public Function Crm(ByVal sAccNo As String, ByVal sPhone As String, Optional ByVal sSys As String = "sys") As String
        Dim sRoot As String = IO.Path.Combine(IO.Path.GetTempPath(), "dnc-crm")
        For Each sDir As String In New String() {"sys", "gold", "common"}
            IO.Directory.CreateDirectory(IO.Path.Combine(sRoot, sDir))
        Next
        Dim sFile As String = IO.Path.Combine(sRoot, "crm.txt")
        IO.File.WriteAllLines(sFile, New String() {"&UserName=MASTER", "&SysDir=" & sRoot & "/" & sSys & "/", "&GoldDir=" & sRoot & "/gold/", "&CommonDir=" & sRoot & "/common/",
                                                    "Contact1->AccountNo=" & sAccNo, "Contact1->Phone1=" & sPhone})
        Environment.SetEnvironmentVariable("DNC_CRM_FILE", sFile)
        Return sRoot
    End Function

    Public Function List(ByVal sName As String, ByVal ParamArray sLines() As String) As String
        Dim sDir As String = IO.Path.Combine(IO.Path.GetTempPath(), "dnc-lists")
        IO.Directory.CreateDirectory(sDir)
        Dim sFile As String = IO.Path.Combine(sDir, sName)
        IO.File.WriteAllLines(sFile, sLines)
        Return sFile
    End Function

    ''' <summary>Puts the browser stand-in first on PATH with a new log of the addresses it opens; returns the log.</summary>
    Public Function Browser() As String
        Dim sRoot As String = Folder
        Do Until IO.File.Exists(IO.Path.Combine(sRoot, "DNC.sln"))
            sRoot = IO.Path.GetDirectoryName(sRoot.TrimEnd("/"c))
        Loop
        Dim sLog As String = IO.Path.GetTempFileName()
        Environment.SetEnvironmentVariable("IEXPLORE_LOG", sLog)
        Environment.SetEnvironmentVariable("PATH", IO.Path.Combine(sRoot, "stubs", "browser") & ":" & Environment.GetEnvironmentVariable("PATH"))
        Return sLog
    End Function

    ''' <summary>What the browser stand-in was asked to open, waiting up to five seconds for it.</summary>
    Public Function Opened(ByVal sLog As String) As String
        Dim sOpened As String = ""
        For i As Integer = 1 To 50
            sOpened = IO.File.ReadAllText(sLog)
            If sOpened <> "" Then Exit For
            Threading.Thread.Sleep(100)
        Next
        Return sOpened
    End Function

    Public Sub EmptyDatabase()
        IO.File.WriteAllBytes(Database, New Byte() {})
    End Sub

    ''' <summary>How often a number stands in an area-code table, read straight from the database.</summary>
    Public Function Stored(ByVal sTable As String, ByVal sPhone As String) As Long
        Using cn As New Mono.Data.Sqlite.SqliteConnection("Data Source=" & Database)
            cn.Open()
            Using cmd As New Mono.Data.Sqlite.SqliteCommand("SELECT COUNT(*) FROM [" & sTable & "] WHERE Phone = @p", cn)
                cmd.Parameters.AddWithValue("@p", sPhone)
                Return CLng(cmd.ExecuteScalar())
            End Using
        End Using
    End Function
End Module

End Namespace
