Imports Kofax.IKfxDb

Public Class ApplicationTests
    Inherits ProgramTest

    ''' <summary>
    ''' Starts the program through its Main on a window thread and returns when it has ended.
    ''' oWhenShown runs once MainForm is on screen, and then MainForm is closed.
    ''' </summary>
    Private Sub RunProgram(ByVal oWhenShown As Action(Of MainForm), Optional ByVal oOnStartup As Action = Nothing)
        ' bOwnThread gives Main a fresh My.Application, as in a new process, and the call returns
        ' only once that thread ends.
        OnWindowThread(Sub()
                           If oOnStartup IsNot Nothing Then AddHandler Program.Application.Startup, Sub() oOnStartup()
                           ' The handler is declared first so that the lambda can refer to itself
                           ' and remove itself.
                           Dim oIdle As EventHandler = Nothing
                           oIdle = Sub()
                                       Dim oForm As MainForm = Program.Forms.MainForm
                                       ' Idle also fires while startup is still running, before
                                       ' MainForm is on screen, so those calls are skipped.
                                       If Not oForm.Visible Then Exit Sub
                                       ' Removing the handler first keeps oWhenShown to a single
                                       ' run, even though Idle fires again during it and after
                                       ' Close.
                                       RemoveHandler Application.Idle, oIdle
                                       oWhenShown(oForm)
                                       ' Closing MainForm ends the message loop, so Main returns.
                                       oForm.Close()
                                   End Sub
                           AddHandler Application.Idle, oIdle
                           Global.KC_Batch_Removal_and_Export_Utility.My.MyApplication.Main(New String() {})
                       End Sub, True)
    End Sub

    <Fact>
    Public Sub Start_ShowsTheSplashScreenThenMainFormWithTheCatalogsBatches()
        NewCatalog()
        Dim bSplashShown As Boolean = False
        ' -1 lets a run that never reached MainForm fail the count check.
        Dim iBatches As Integer = -1
        RunProgram(Sub(oForm) iBatches = oForm.ListView1.Items.Count,
                   Sub()
                       ' This runs inside Startup, so the splash screen is checked while startup
                       ' is still under way.
                       WaitFor(Function() Program.Forms.SplashScreen.Visible)
                       bSplashShown = True
                   End Sub)
        Assert.True(bSplashShown)
        ' The sample catalog holds batches 1, 2, 3 and 30.
        Assert.Equal(4, iBatches)
    End Sub

    <Fact>
    Public Sub Closing_ClosesTheCatalogConnectionAndABatchDatabaseConnection()
        NewCatalog()
        ' The file name is batch 1 in eight-digit hex, as DoWork builds it.
        File.Copy(Path.Combine(ServerPath, "ACSystem.db"), Path.Combine(ServerPath, "BatchDB", "00000001"))
        Dim oBatchConnection As IKfxConnection = Program.Application.KofaxCaptureWorkspace.GetBatchConnection(Path.Combine(ServerPath, "BatchDB", "00000001"))
        oBatchConnection.Open()
        ' The connection is already open when the program starts, so only the program's own
        ' shutdown can close it.
        Program.Application.BatchDatabaseConnection = oBatchConnection
        Dim oCatalogConnection As IKfxConnection = Nothing
        RunProgram(Sub(oForm) oCatalogConnection = Program.Application.BatchCatConnection)
        ' Both connections are checked after Main has returned.
        Assert.False(oCatalogConnection.IsOpen())
        Assert.False(oBatchConnection.IsOpen())
    End Sub

    <Fact>
    Public Sub AnUnhandledException_StandsInTheWeeklyLogAsCritical_OnceTheProgramHasEnded()
        NewCatalog()
        ' KfxConnection opens with FailIfMissing, so without the file the startup connection
        ' fails.
        File.Delete(Path.Combine(ServerPath, "ACSystem.db"))
        ' The log files persist between runs, so the test counts entries before and after.
        Dim iBefore As Integer = CriticalLogEntries()
        OnWindowThread(Sub() Global.KC_Batch_Removal_and_Export_Utility.My.MyApplication.Main(New String() {}), True)
        ' The program fails in its startup, before it runs a message loop, so Mono's Windows Forms posts
        ' its quit to the first window thread, the tests' own: that thread takes it in here, where a
        ' process of the program's own would have ended.
        OnWindowThread(AddressOf Application.DoEvents)
        ' Each earlier run's application in this process logs it too, so the count can grow by more than one.
        Assert.True(CriticalLogEntries() > iBefore)
    End Sub

    Private Function CriticalLogEntries() As Integer
        Dim sMyDocuments As String = Environment.GetFolderPath(Environment.SpecialFolder.MyDocuments)
        Return Directory.GetFiles(sMyDocuments, "KC Batch Removal And Export Utility-*.log").Sum(Function(sFile) File.ReadAllLines(sFile).Count(Function(sLine) sLine.StartsWith("DefaultSource" & vbTab & "Critical" & vbTab) AndAlso sLine.Contains("Unable to open the database file")))
    End Function

    <Fact>
    Public Sub LogFuncEntryAndExit_WriteVerboseEntriesIndentedByDepth()
        Dim sLogFolder As String = Path.Combine(Path.GetTempPath(), "kc-tests", Guid.NewGuid().ToString("N"))
        Directory.CreateDirectory(sLogFolder)
        Dim sLogFile As String = Nothing
        OnWindowThread(Sub()
                           ' A fresh folder and AutoFlush make the file hold only this test's
                           ' lines, on disk when read.
                           With Program.Application.Log
                               .DefaultFileLogWriter.Location = Logging.LogFileLocation.Custom
                               .DefaultFileLogWriter.CustomLocation = sLogFolder
                               .DefaultFileLogWriter.AutoFlush = True
                               .TraceSource.Switch.Level = SourceLevels.Verbose
                               sLogFile = .DefaultFileLogWriter.FullLogFileName
                           End With
                           ' Each nested entry is indented four spaces deeper, and an exit shares
                           ' the depth of its entry.
                           Program.Application.LogFuncEntry("Outer")
                           Program.Application.LogFuncEntry("Inner")
                           Program.Application.LogFuncExit("Inner")
                           Program.Application.LogFuncExit("Outer")
                       End Sub)
        Dim sEntry As String = "DefaultSource" & vbTab & "Verbose" & vbTab & "8" & vbTab
        Assert.Equal({sEntry & "--> Outer", sEntry & "    --> Inner", sEntry & "    <-- Inner", sEntry & "<-- Outer"}, File.ReadAllLines(sLogFile))
    End Sub

    <Fact>
    Public Sub TheCaptureSystemsAssembly_IsLoadedFromTheRegistrysExepathFolder_AndOneNotThereIsLeftUnresolved()
        ' ProgramTest's constructor writes StandInFolder as exepath, and the program's resolver
        ' loads the assembly from there.
        Assert.Equal(StandInFolder, Path.GetDirectoryName(GetType(Kofax.KfxDb.KfxWorkspace).Assembly.Location))
        ' Another resolver, after the program's, gets the requests for assemblies that are not in that folder.
        Dim oResolver As ResolveEventHandler = Function(sender, args) If(args.Name = "Elsewhere", GetType(ProgramTest).Assembly, Nothing)
        AddHandler AppDomain.CurrentDomain.AssemblyResolve, oResolver
        Try
            ' The request is answered only if the program's resolver leaves it unresolved.
            Assert.Same(GetType(ProgramTest).Assembly, Reflection.Assembly.Load("Elsewhere"))
        Finally
            ' Removing the handler keeps it from answering later tests' loads.
            RemoveHandler AppDomain.CurrentDomain.AssemblyResolve, oResolver
        End Try
    End Sub

    <Fact>
    Public Sub IsBatchInSQL_CountsOracleAndDb2AsSqlStorage_AndReadsTheConfigurationOnce()
        ' File storage without Oracle or Db2 is not SQL storage.
        NewCatalog(iBatchStorageOption:=0)
        Assert.False(Program.Application.IsBatchInSQL)
        SetRegistry("IsDBMSOracle", 1)
        ' The first read is cached, so the registry change is not yet seen.
        Assert.False(Program.Application.IsBatchInSQL)
        ' Clearing the flag forces the next read from the registry.
        _IsBatchInSQLSet = False
        Assert.True(Program.Application.IsBatchInSQL)
        SetRegistry("IsDBMSOracle", 0)
        SetRegistry("IsDBMSIbmDb2", 1)
        _IsBatchInSQLSet = False
        Assert.True(Program.Application.IsBatchInSQL)
    End Sub
End Class
