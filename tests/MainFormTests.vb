''' <summary>
''' Checks MainForm's batch list and its export. The export tests go through the shared Export
''' helper, which presses the button and waits for the worker, under both SQL storage and file
''' storage.
''' </summary>
Public Class MainFormTests
    Inherits ProgramTest

    <Fact>
    Public Sub Load_ListsEveryBatchInItsColumns_AndRefreshReloadsItAndRaisesUpdatedBatchList()
        NewCatalog()
        OnWindowThread(Sub()
                           Dim oForm As MainForm = Program.Forms.MainForm
                           Dim iUpdates As Integer = 0
                           ' Show runs Load, which raises the event once, and Refresh raises it a
                           ' second time, giving 2.
                           AddHandler oForm.UpdatedBatchList, Sub() iUpdates += 1
                           oForm.Show()
                           ' The query orders by BatchID, so index 3 is batch 30 after 1, 2 and 3;
                           ' the last column is the batch class name from the LEFT JOIN.
                           Assert.Equal({"30", "Letters week 46", "Export", "Error", "Correspondence"}, oForm.ListView1.Items(3).SubItems.Cast(Of ListViewItem.ListViewSubItem)().Select(Function(oSubItem) oSubItem.Text))
                           Execute(Path.Combine(ServerPath, "ACSystem.db"), "INSERT INTO Batch VALUES (31, 'Letters week 47', NULL, 3, 2, 'Scan', 'Ready');")
                           oForm.btnRefresh.PerformClick()
                           Assert.Equal("1,2,3,30,31", String.Join(",", oForm.ListView1.Items.Cast(Of ListViewItem)().Select(Function(lvi) lvi.Text)))
                           Assert.Equal(2, iUpdates)
                           oForm.Close()
                       End Sub)
    End Sub

    <Fact>
    Public Sub Export_WritesEachCheckedBatchOnTheWorker_WithTheWindowsOptionsAndProgress()
        NewCatalog()
        ' This export turns on both credentials and unreleased-only, and waits for the last
        ' progress text to reach the status bar.
        Export({"1", "30"}, True, "Exporting Document 0, Page 1")
        Dim oBatch1 As XmlDocument = LoadXml("00000001.xml")
        Assert.Equal("Invoices 2026-11-02", oBatch1.SelectSingleNode("/ImportSession/Batches/Batch/@Name").Value)
        Assert.Equal("operator", oBatch1.SelectSingleNode("/ImportSession/@UserID").Value)
        Assert.Equal("secret", oBatch1.SelectSingleNode("/ImportSession/@Password").Value)
        ' Its released document, at batch level, is left out.
        Assert.Null(oBatch1.SelectSingleNode("/ImportSession/Batches/Batch/Documents"))
        ' 30 in eight-digit hex is 0000001E.
        Assert.Equal("Letters week 46", LoadXml("0000001E.xml").SelectSingleNode("/ImportSession/Batches/Batch/@Name").Value)
    End Sub

    <Fact>
    Public Sub Export_UnderFileStorage_ReadsTheBatchFromItsDatabaseFileInBatchDBFolder()
        NewCatalog(iBatchStorageOption:=0)
        Assert.Equal(Path.Combine(ServerPath, "BatchDB"), Program.Application.BatchDBFolder)
        Dim sBatchFile As String = Path.Combine(ServerPath, "BatchDB", "0000001E")
        ' A copy of the catalog serves as batch 30's database file under file storage.
        File.Copy(Path.Combine(ServerPath, "ACSystem.db"), sBatchFile)
        ' The name changes only in the copy, so finding it in the XML shows that the file was
        ' read.
        Execute(sBatchFile, "UPDATE Batch SET Name = 'Read from its own file' WHERE BatchID = 30;")
        Export({"30"})
        Assert.Equal("Read from its own file", LoadXml("0000001E.xml").SelectSingleNode("/ImportSession/Batches/Batch/@Name").Value)
        ' DoWork closes each batch connection after generating its XML.
        Assert.False(Program.Application.BatchDatabaseConnection.IsOpen())
    End Sub
End Class
