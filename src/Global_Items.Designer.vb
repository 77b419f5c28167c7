Module Global_Items
    Friend _KofaxCaptureWorkspace As Kofax.KfxDb.KfxWorkspace
    Friend _BatchCatConnection As Kofax.IKfxDb.IKfxConnection
    Friend _BatchDatabaseConnection As Kofax.IKfxDb.IKfxConnection

    Friend _IsBatchInSQLSet As Boolean
    Friend _IsBatchInSQL As Boolean

    Friend _BatchDBFolder As String
End Module
