''' <summary>
''' Drives FindAndSelect opened from MainForm on the sample catalog. One test checks which batches
''' its criteria check under all-logic and any-logic. The other checks that it refills when the
''' batch list reloads and locks while an export runs.
''' </summary>
Public Class FindAndSelectTests
    Inherits ProgramTest

    ''' <summary>
    ''' Opens MainForm on the sample catalog and FindAndSelect from its button, runs oSteps, then
    ''' closes both.
    ''' </summary>
    Private Sub WithFindAndSelect(ByVal oSteps As Action(Of MainForm, FindAndSelect))
        NewCatalog()
        OnWindowThread(Sub()
                           Dim oForm As MainForm = Program.Forms.MainForm
                           oForm.Show()
                           ' Clicking the button opens the window as the user would, owned by
                           ' MainForm.
                           oForm.btnFindAndSelect.PerformClick()
                           Dim oFind As FindAndSelect = Program.Forms.FindAndSelect
                           Assert.True(oFind.Visible)
                           oSteps(oForm, oFind)
                           oFind.Close()
                           oForm.Close()
                       End Sub)
    End Sub

    <Fact>
    Public Sub Select_ChecksBatchesUnderAllLogicAndAnyLogic_AndLeavesTheListWhenEveryCriterionIsBlank()
        WithFindAndSelect(Sub(oForm, oFind)
                              ' The name is padded and in capitals, yet batch 3 matches under
                              ' all-logic, so the match must ignore both.
                              oFind.txtBatchName.Text = " WEEK "
                              oFind.cboQueue.Text = "Validation"
                              oFind.cboBatchClass.Text = "Correspondence"
                              ' The answer is queued before the click, because the box is modal
                              ' and the click only returns once a button is pressed.
                              AnswerNextMessageBox("Yes")
                              oFind.btnFind.PerformClick()
                              Assert.Equal("3", CheckedBatchIDs(oForm))

                              ' With any-logic, a batch matching any one of the three criteria is
                              ' checked.
                              oFind.rdoOr.Checked = True
                              AnswerNextMessageBox("Yes")
                              oFind.btnFind.PerformClick()
                              Assert.Equal("1,3,30", CheckedBatchIDs(oForm))

                              oFind.txtBatchName.Text = ""
                              oFind.cboQueue.Text = ""
                              oFind.cboBatchClass.Text = ""
                              ' With every criterion blank, the No answer leaves the earlier
                              ' checks in place.
                              AnswerNextMessageBox("No")
                              oFind.btnFind.PerformClick()
                              Assert.Equal("1,3,30", CheckedBatchIDs(oForm))
                          End Sub)
    End Sub

    <Fact>
    Public Sub FindAndSelect_FollowsTheBatchList_AndIsLockedWhileAnExportRuns()
        WithFindAndSelect(Sub(oForm, oFind)
                              Execute(Path.Combine(ServerPath, "ACSystem.db"), "UPDATE Batch SET Queue = 'Release' WHERE BatchID = 2;")
                              ' Refresh raises UpdatedBatchList, which makes FindAndSelect rebuild
                              ' its queue choices with Release now among them.
                              oForm.btnRefresh.PerformClick()
                              Assert.Equal({"", "Validation", "Release", "Export"}, oFind.cboQueue.Items.Cast(Of String)())

                              oForm.txtBackupToFolder.Text = ServerPath
                              oForm.ListView1.Items(0).Checked = True
                              oForm.btnExport.PerformClick()
                              ' btnExport_Click raises EnabledControls(False) before the worker
                              ' starts, so the lock holds as soon as the click returns.
                              Assert.False(oFind.btnFind.Enabled)
                              ' WaitFor pumps messages, so RunWorkerCompleted can run and unlock
                              ' both windows.
                              WaitFor(Function() oForm.btnExport.Enabled)
                              Assert.True(oFind.btnFind.Enabled)
                          End Sub)
    End Sub
End Class
