Module Global_Items
    Friend _KofaxCaptureWorkspace As Kofax.KfxDb.KfxWorkspace
    Friend _BatchCatConnection As Kofax.IKfxDb.IKfxConnection
    Friend _BatchDatabaseConnection As Kofax.IKfxDb.IKfxConnection

    Friend _IsBatchInSQLSet As Boolean
    Friend _IsBatchInSQL As Boolean

    Friend _BatchDBFolder As String

    ' Export options, set by MainForm from its controls before each run.
    Friend sBackupToFolder As String = ""
    Friend bSpecifyCredentials As Boolean
    Friend sUserName As String = ""
    Friend sPassword As String = ""
    Friend bUnreleasedOnly As Boolean
End Module
