Imports System.ComponentModel
Imports Kofax.IKfxDb

Public Class MainForm

    ''' <summary>
    ''' Raised after each load of the batch list, so FindAndSelect can refill its options.
    ''' </summary>
    Public Event UpdatedBatchList()
    ''' <summary>
    ''' Raised with False when an export starts and with True when it ends, so FindAndSelect locks
    ''' with this window.
    ''' </summary>
    Public Event EnabledControls(ByVal b As Boolean)

    ' Shared, because the generator modules reach it as MainForm.BackgroundWorker1 from the
    ' export's own thread, where MainForm would name a new hidden default instance. A shared field
    ' cannot take instance handlers through WithEvents, so they are attached in Load.
    Friend Shared BackgroundWorker1 As New BackgroundWorker With {.WorkerReportsProgress = True}

    Private Sub MainForm_Load(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles MyBase.Load
        LoadBatchList()

        AddHandler BackgroundWorker1.DoWork, AddressOf BackgroundWorker1_DoWork
        AddHandler BackgroundWorker1.ProgressChanged, AddressOf BackgroundWorker1_ProgressChanged
        AddHandler BackgroundWorker1.RunWorkerCompleted, AddressOf BackgroundWorker1_RunWorkerCompleted
    End Sub

    ' The shared worker outlives this window, so its handlers go with it.
    Private Sub MainForm_FormClosed(ByVal sender As System.Object, ByVal e As System.Windows.Forms.FormClosedEventArgs) Handles Me.FormClosed
        RemoveHandler BackgroundWorker1.DoWork, AddressOf BackgroundWorker1_DoWork
        RemoveHandler BackgroundWorker1.ProgressChanged, AddressOf BackgroundWorker1_ProgressChanged
        RemoveHandler BackgroundWorker1.RunWorkerCompleted, AddressOf BackgroundWorker1_RunWorkerCompleted
    End Sub

    ''' <summary>
    ''' Fills ListView1 with every batch of the catalog: batch ID, name, queue, status and batch
    ''' class.
    ''' </summary>
    Private Sub LoadBatchList()
        My.Application.LogFuncEntry("LoadBatchList")

        Me.ListView1.Items.Clear()
        Dim oDataReader As IKfxDataReader = My.Application.BatchCatConnection.GetDataReader("SELECT Batch.BatchID, Batch.Name, Batch.Queue, Batch.Status, BatchDef.Name FROM Batch LEFT JOIN BatchDef ON Batch.BatchDefID = BatchDef.BatchDefID ORDER BY Batch.BatchID;")
        While oDataReader.IsEOF = False
            Dim lvi As ListViewItem = Me.ListView1.Items.Add("" & oDataReader.GetFieldValue(0))
            For i As Integer = 1 To 4
                lvi.SubItems.Add("" & oDataReader.GetFieldValue(i))
            Next
            oDataReader.MoveNextRow()
        End While
        oDataReader.CloseReader()
        oDataReader = Nothing

        RaiseEvent UpdatedBatchList()
        My.Application.LogFuncExit("LoadBatchList")
    End Sub

    Private Sub btnRefresh_Click(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles btnRefresh.Click
        LoadBatchList()
    End Sub

    Private Sub btnFindAndSelect_Click(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles btnFindAndSelect.Click
        If FindAndSelect.Visible Then
            FindAndSelect.Activate()
        Else
            FindAndSelect.Show(Me)
        End If
    End Sub

    ''' <summary>
    ''' Locks or unlocks this window's controls and tells FindAndSelect to do the same.
    ''' </summary>
    Private Sub EnableControls(ByVal b As Boolean)
        For Each oControl As Control In Me.Controls
            If oControl IsNot Me.StatusStrip1 Then oControl.Enabled = b
        Next
        RaiseEvent EnabledControls(b)
    End Sub

    Private Sub btnExport_Click(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles btnExport.Click
        sBackupToFolder = Me.txtBackupToFolder.Text
        bUnreleasedOnly = Me.chkUnreleasedOnly.Checked
        bSpecifyCredentials = Me.chkSpecifyCredentials.Checked
        sUserName = Me.txtUserName.Text
        sPassword = Me.txtPassword.Text

        ' The checked IDs are collected here, because the worker may not touch the list.
        Dim lBatchIDs As New List(Of Integer)
        For Each lvi As ListViewItem In Me.ListView1.CheckedItems
            lBatchIDs.Add(Integer.Parse(lvi.Text))
        Next

        EnableControls(False)
        BackgroundWorker1.RunWorkerAsync(lBatchIDs)
    End Sub

    ''' <summary>
    ''' Writes each batch to "backup folder\batch ID in 8-digit hex.xml", read from the catalog under
    ''' SQL storage, or from the batch's own database file in BatchDBFolder under file storage.
    ''' </summary>
    Private Sub BackgroundWorker1_DoWork(ByVal sender As System.Object, ByVal e As DoWorkEventArgs)
        For Each iBatchID As Integer In CType(e.Argument, List(Of Integer))
            CurrentBatchID = iBatchID
            Dim sBatchFileName As String = iBatchID.ToString("X").PadLeft(8, "0"c)
            Dim sBatchXMLFileName As String = IO.Path.Combine(sBackupToFolder, sBatchFileName & ".xml")

            If My.Application.IsBatchInSQL Then
                GenerateBatchXML2(My.Application.BatchCatConnection, sBatchXMLFileName)
            Else
                My.Application.BatchDatabaseConnection = My.Application.KofaxCaptureWorkspace.GetBatchConnection(IO.Path.Combine(My.Application.BatchDBFolder, sBatchFileName))
                My.Application.BatchDatabaseConnection.Open()
                GenerateBatchXML2(My.Application.BatchDatabaseConnection, sBatchXMLFileName)
                My.Application.BatchDatabaseConnection.Close()
            End If
        Next
    End Sub

    Private Sub BackgroundWorker1_ProgressChanged(ByVal sender As System.Object, ByVal e As ProgressChangedEventArgs)
        Me.ToolStripStatusLabel1.Text = CStr(e.UserState)
    End Sub

    Private Sub BackgroundWorker1_RunWorkerCompleted(ByVal sender As System.Object, ByVal e As RunWorkerCompletedEventArgs)
        If e.Error IsNot Nothing Then
            My.Application.Log.WriteException(e.Error, TraceEventType.Error, "Export")
            MsgBox(e.Error.Message, MsgBoxStyle.Exclamation)
        End If
        EnableControls(True)
    End Sub

End Class
