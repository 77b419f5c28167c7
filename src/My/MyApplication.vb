' Application-level plumbing for a capture batch utility: process-wide connection and
' configuration properties, indented call tracing, and startup, shutdown and error hooks. Startup
' checks for administrator rights, points the log file at My Documents, and opens the batch
' catalog connection before any other code runs. The connection, workspace and storage settings
' are created once and cached in backing fields that later calls reuse. Shutdown closes whichever
' connections are open. An assembly resolver loads missing library DLLs from the install folder
' recorded in the registry.
Imports Kofax.KfxDb
Imports Kofax.IKfxDb
Imports System.IO
Imports System.Windows.Forms
Imports Microsoft.Win32
Imports System.Reflection

Namespace My
Partial Friend Class MyApplication

    <DebuggerStepThrough()>
    Public Sub LogFuncEntry(sFunc As String)
        Dim sStarts As String = ""

        For i As Integer = 1 To iLogEntryTabs
            sStarts &= "    "
        Next

        iLogEntryTabs += 1

        ' A failure to write the log is swallowed so that tracing can never stop the traced call.
        Try
            Log.WriteEntry(sStarts & "--> " & sFunc, TraceEventType.Verbose)
        Catch
        End Try
    End Sub

    <DebuggerStepThrough()>
    Public Sub LogFuncExit(sFunc As String)
        Dim sStarts As String = ""
        iLogEntryTabs -= 1

        For i As Integer = 1 To iLogEntryTabs
            sStarts &= "    "
        Next

        Try
            Log.WriteEntry(sStarts & "<-- " & sFunc, TraceEventType.Verbose)
        Catch
        End Try
    End Sub

    Public Property BatchCatConnection As IKfxConnection
        Get
            If _BatchCatConnection Is Nothing Then
                _BatchCatConnection = KofaxCaptureWorkspace.GetACSystemConnection()
                _BatchCatConnection.Open()
            End If

            Return _BatchCatConnection
        End Get
        Set(value As IKfxConnection)
            _BatchCatConnection = value
        End Set
    End Property

    ''' <summary>
    ''' Never created here; it stays Nothing until a caller assigns it, which is why Shutdown checks
    ''' for Nothing before closing it.
    ''' </summary>
    Public Property BatchDatabaseConnection As IKfxConnection
        Get
            Return _BatchDatabaseConnection
        End Get
        Set(value As IKfxConnection)
            _BatchDatabaseConnection = value
        End Set
    End Property

    Public ReadOnly Property KofaxCaptureWorkspace As KfxWorkspace
        Get
            If _KofaxCaptureWorkspace Is Nothing Then
                _KofaxCaptureWorkspace = New KfxWorkspace()
                _KofaxCaptureWorkspace.Password = "YOUR_WORKSPACE_PASSWORD"
            End If

            Return _KofaxCaptureWorkspace
        End Get
    End Property

    Public ReadOnly Property IsBatchInSQL As Boolean
        Get
            If _IsBatchInSQLSet = True Then
                Return _IsBatchInSQL
            End If

            Dim objKfxConfig As KfxConfig
            objKfxConfig = New KfxConfig()
            objKfxConfig.Password = "YOUR_WORKSPACE_PASSWORD"

            _IsBatchInSQL = objKfxConfig.BatchStorageOption

            ' Oracle and DB2 installations are always treated as storing batches in SQL, whatever
            ' BatchStorageOption reports.
            If (objKfxConfig.IsDBMSOracle = True) Or (objKfxConfig.IsDBMSIbmDb2 = True) Then
                _IsBatchInSQL = True
            End If

            objKfxConfig = Nothing
            _IsBatchInSQLSet = True

            Return _IsBatchInSQL
        End Get
    End Property

    Public ReadOnly Property BatchDBFolder As String
        Get
            If _BatchDBFolder IsNot Nothing Then
                Return _BatchDBFolder
            End If

            Using objRegKey As RegistryKey = My.Computer.Registry.LocalMachine.OpenSubKey("SOFTWARE\Kofax Image Products\Ascent Capture\3.0", False)
                _BatchDBFolder = Path.Combine(objRegKey.GetValue("ServerPath").ToString(), "BatchDB")
                objRegKey.Close()
            End Using

            Return _BatchDBFolder
        End Get
    End Property

End Class

Partial Friend Class MyApplication

    ''' <summary>
    ''' WithEvents lets AssemblyResolve attach to the current domain through its Handles clause.
    ''' </summary>
    Private WithEvents MyAppDomain As AppDomain = AppDomain.CurrentDomain
    ''' <summary>
    ''' The nesting depth shared by LogFuncEntry and LogFuncExit; every entry call needs a matching
    ''' exit call to keep the indentation right.
    ''' </summary>
    Dim iLogEntryTabs As Integer = 0

    Private Sub MyApplication_Shutdown(sender As Object, e As EventArgs) Handles Me.Shutdown
        If BatchCatConnection.IsOpen() Then
            BatchCatConnection.Close()
        End If

        BatchCatConnection = Nothing

        If (Not (BatchDatabaseConnection Is Nothing)) Then
            If BatchDatabaseConnection.IsOpen Then
                BatchDatabaseConnection.Close()
            End If
        End If
    End Sub

    Private Sub MyApplication_Startup(sender As Object, e As ApplicationServices.StartupEventArgs) Handles Me.Startup
        ShowSplashScreen()

        '-- only an administrator can run this process
        If Not My.User.IsInRole(ApplicationServices.BuiltInRole.Administrator) Then
            MsgBox("This software can only be run by an Administrator account.")
            End
        End If

        My.Application.Log.DefaultFileLogWriter.Location = Logging.LogFileLocation.Custom
        My.Application.Log.DefaultFileLogWriter.CustomLocation = My.Computer.FileSystem.SpecialDirectories.MyDocuments
        My.Application.Log.DefaultFileLogWriter.BaseFileName = "KC Batch Removal And Export Utility"
        ' A new log file is started each week under the base name.
        My.Application.Log.DefaultFileLogWriter.LogFileCreationSchedule = Logging.LogFileCreationScheduleOption.Weekly
        My.Application.Log.DefaultFileLogWriter.AutoFlush = True

        ' The workspace and catalog connection are set up eagerly here, so the lazy getters later
        ' return these same objects.
        _KofaxCaptureWorkspace = New KfxWorkspace()

        _KofaxCaptureWorkspace.Password = "YOUR_WORKSPACE_PASSWORD"
        _BatchCatConnection = KofaxCaptureWorkspace.GetACSystemConnection()
        _BatchCatConnection.Open()
    End Sub

    Private Sub MyApplication_UnhandledException(sender As Object, e As ApplicationServices.UnhandledExceptionEventArgs) Handles Me.UnhandledException
        ' Only logs the exception; the event arguments are left unchanged, so the default exit on
        ' an unhandled exception still applies.
        My.Application.Log.WriteException(e.Exception, TraceEventType.Critical, "Unhandled Excaption")
    End Sub

    Private Function AssemblyResolve(sender As Object, args As ResolveEventArgs) As Assembly Handles MyAppDomain.AssemblyResolve
        Dim strKofaxInstallDir As String = ""

        Using objRegKey As RegistryKey = My.Computer.Registry.LocalMachine.OpenSubKey("SOFTWARE\Kofax Image Products\Ascent Capture\3.0", False)
            ' Prefixing "" turns a missing value into an empty string, so the DLL name is then
            ' combined with no folder.
            strKofaxInstallDir = "" & objRegKey.GetValue("exepath")
        End Using

        ' Only the simple name before the first comma is used, so a request for "Kofax.KfxDb,
        ' Version=…" loads Kofax.KfxDb.dll from the "exepath" folder. An assembly that is not there
        ' is left to the normal resolution.
        Dim strAssemblyFile As String = Path.Combine(strKofaxInstallDir, args.Name.Split(","c)(0) & ".dll")
        If Not File.Exists(strAssemblyFile) Then Return Nothing
        Return System.Reflection.Assembly.LoadFrom(strAssemblyFile)
    End Function
End Class
End Namespace
