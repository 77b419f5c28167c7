Imports System.Threading
Imports Microsoft.Win32
Imports Mono.Data.Sqlite

' The tests share the registry, the program's module fields and the log, so they run one at a time.
<Assembly: CollectionBehavior(DisableTestParallelization:=True)>

''' <summary>
''' Each test starts as the program does, with My.Application first: its AssemblyResolve handler
''' loads the stand-in, from the registry's exepath, for the test methods that name it.
''' </summary>
Public MustInherit Class ProgramTest
    Protected Sub New()
        SetRegistry("exepath", StandInFolder)
        OnWindowThread(AddressOf MakeWindowContext)
        Assert.NotNull(Program.Application)
    End Sub
End Class

''' <summary>
''' Makes each test's catalog from stubs/catalog.sql, points the capture system's registry key at it,
''' and runs window steps on a window thread, as the program does.
''' </summary>
Friend Module TestCatalog
    Friend ReadOnly TestFolder As String = Path.GetDirectoryName(GetType(TestCatalog).Assembly.Location)
    Friend ReadOnly RepoFolder As String = Path.GetFullPath(Path.Combine(TestFolder, "..", "..", "..", ".."))
    Friend ReadOnly StandInFolder As String = TestFolder.Replace(Path.Combine("tests", "bin"), Path.Combine("stubs", "bin"))
    Friend ServerPath As String

    ''' <summary>
    ''' A new catalog with the sample and sSQL's rows, the registry set for it, and the program's
    ''' cached connections and settings forgotten.
    ''' </summary>
    Friend Sub NewCatalog(Optional ByVal sSQL As String = "", Optional ByVal iBatchStorageOption As Integer = 1)
        ServerPath = Path.Combine(Path.GetTempPath(), "kc-tests", Guid.NewGuid().ToString("N"))
        Directory.CreateDirectory(Path.Combine(ServerPath, "BatchDB"))
        Execute(Path.Combine(ServerPath, "ACSystem.db"), File.ReadAllText(Path.Combine(RepoFolder, "stubs", "catalog.sql")) & sSQL)
        SetRegistry("ServerPath", ServerPath)
        SetRegistry("BatchStorageOption", iBatchStorageOption)
        SetRegistry("IsDBMSOracle", 0)
        SetRegistry("IsDBMSIbmDb2", 0)
        _BatchCatConnection = Nothing
        _BatchDatabaseConnection = Nothing
        _IsBatchInSQLSet = False
        _BatchDBFolder = Nothing
    End Sub

    Friend Sub SetRegistry(ByVal sName As String, ByVal oValue As Object)
        Using oKey As RegistryKey = Registry.LocalMachine.CreateSubKey("SOFTWARE\Kofax Image Products\Ascent Capture\3.0")
            oKey.SetValue(sName, oValue)
        End Using
    End Sub

    Friend Sub Execute(ByVal sFileName As String, ByVal sSQL As String)
        Using oConnection As New SqliteConnection("Data Source=" & sFileName)
            oConnection.Open()
            Using oCommand As New SqliteCommand(sSQL, oConnection)
                oCommand.ExecuteNonQuery()
            End Using
        End Using
    End Sub

    ''' <summary>
    ''' Runs oSteps on the tests' one window thread, an STA thread with the window message loop's
    ''' synchronization context, as the program's; or, with bOwnThread, on a new STA thread, where
    ''' My.Application is new too, as in a new process. An exception in them fails the test.
    ''' </summary>
    Friend Sub OnWindowThread(ByVal oSteps As Action, Optional ByVal bOwnThread As Boolean = False)
        Dim oError As Exception = Nothing
        Dim oRun As Action = Sub()
                                 Try
                                     oSteps()
                                 Catch ex As Exception
                                     oError = ex
                                 End Try
                             End Sub
        If bOwnThread Then
            Dim oThread As New Thread(Sub() oRun())
            oThread.SetApartmentState(ApartmentState.STA)
            oThread.Start()
            oThread.Join()
        Else
            Using oDone As New ManualResetEventSlim()
                WindowThreadSteps.Add(Sub()
                                          oRun()
                                          oDone.Set()
                                      End Sub)
                oDone.Wait()
            End Using
        End If
        If oError IsNot Nothing Then Runtime.ExceptionServices.ExceptionDispatchInfo.Capture(oError).Throw()
    End Sub

    Private ReadOnly WindowThreadSteps As Concurrent.BlockingCollection(Of Action) = StartWindowThread()

    Private Function StartWindowThread() As Concurrent.BlockingCollection(Of Action)
        Dim oSteps As New Concurrent.BlockingCollection(Of Action)
        Dim oThread As New Thread(Sub()
                                      For Each oStep As Action In oSteps.GetConsumingEnumerable()
                                          oStep()
                                      Next
                                  End Sub)
        oThread.IsBackground = True
        oThread.SetApartmentState(ApartmentState.STA)
        oThread.Start()
        Return oSteps
    End Function

    ''' <summary>
    ''' Mono's Windows Forms posts a worker's reports from any thread to the thread that made the
    ''' first WindowsFormsSynchronizationContext, so the window thread makes it before any test runs.
    ''' </summary>
    Friend Sub MakeWindowContext()
        If Not TypeOf SynchronizationContext.Current Is WindowsFormsSynchronizationContext Then
            SynchronizationContext.SetSynchronizationContext(New WindowsFormsSynchronizationContext())
        End If
    End Sub

    ''' <summary>
    ''' Handles this thread's window messages until bDone holds, for 30 seconds at most.
    ''' </summary>
    Friend Sub WaitFor(ByVal bDone As Func(Of Boolean))
        Dim dtGiveUp As Date = Now.AddSeconds(30)
        While Not bDone() AndAlso Now < dtGiveUp
            Application.DoEvents()
            Thread.Sleep(10)
        End While
        Assert.True(bDone())
    End Sub

    ''' <summary>
    ''' Presses the button named sButton on the next message box that this thread shows.
    ''' </summary>
    Friend Sub AnswerNextMessageBox(ByVal sButton As String)
        Dim oTimer As New Windows.Forms.Timer With {.Interval = 50}
        AddHandler oTimer.Tick, Sub()
                                    For Each oForm As Form In Application.OpenForms
                                        For Each oButton As Button In oForm.Controls.OfType(Of Button)()
                                            If oButton.Text.Replace("&", "") = sButton AndAlso oForm.Modal Then
                                                oTimer.Dispose()
                                                oButton.PerformClick()
                                                Exit Sub
                                            End If
                                        Next
                                    Next
                                End Sub
        oTimer.Start()
    End Sub

    ''' <summary>
    ''' Checks the given batches in MainForm, sets the options and presses Export, then waits for the
    ''' worker to finish and, where sLastProgress is given, for the status bar to show it: a
    ''' worker's last report can be handled after its end.
    ''' </summary>
    Friend Sub Export(ByVal sBatchIDs As String(), Optional ByVal bCredentialsAndUnreleasedOnly As Boolean = False, Optional ByVal sLastProgress As String = Nothing)
        OnWindowThread(Sub()
                           Dim oForm As MainForm = Program.Forms.MainForm
                           oForm.Show()
                           oForm.txtBackupToFolder.Text = ServerPath
                           oForm.chkSpecifyCredentials.Checked = bCredentialsAndUnreleasedOnly
                           oForm.chkUnreleasedOnly.Checked = bCredentialsAndUnreleasedOnly
                           oForm.txtUserName.Text = "operator"
                           oForm.txtPassword.Text = "secret"
                           For Each lvi As ListViewItem In oForm.ListView1.Items
                               lvi.Checked = sBatchIDs.Contains(lvi.Text)
                           Next
                           oForm.btnExport.PerformClick()
                           Assert.False(oForm.btnExport.Enabled)
                           WaitFor(Function() oForm.btnExport.Enabled)
                           If sLastProgress IsNot Nothing Then WaitFor(Function() oForm.ToolStripStatusLabel1.Text = sLastProgress)
                           oForm.Close()
                       End Sub)
    End Sub

    Friend Function LoadXml(ByVal sFileName As String) As XmlDocument
        Dim oXml As New XmlDocument
        oXml.Load(Path.Combine(ServerPath, sFileName))
        Return oXml
    End Function

    Friend Function CheckedBatchIDs(ByVal oForm As MainForm) As String
        Return String.Join(",", oForm.ListView1.CheckedItems.Cast(Of ListViewItem)().Select(Function(lvi) lvi.Text))
    End Function
End Module
