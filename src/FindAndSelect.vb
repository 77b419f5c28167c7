''' <summary>
''' A search dialog that ticks rows in MainForm.ListView1 whose column 1 contains the typed batch
''' name or whose columns 2, 3 and 4 equal the chosen queue, status and class. The criteria are
''' combined by AND or OR. On load it fills the three drop-downs from the list's distinct values. It
''' also subscribes to MainForm's UpdatedBatchList and EnabledControls events, so the choices
''' refresh and the inputs follow the main form's enabled state. The form refuses to close while the
''' Find button is disabled.
''' </summary>
Public Class FindAndSelect

    ''' <summary>
    ''' Switches every input and the Find button together, and returns the flag it was given
    ''' unchanged.
    ''' </summary>
    Private Function EnabledControls(ByVal b As Boolean) As Boolean

        Me.lblBatchName.Enabled = b
        Me.lblClassName.Enabled = b
        Me.lblQueue.Enabled = b
        Me.lblStatus.Enabled = b

        Me.cboBatchClass.Enabled = b
        Me.cboQueue.Enabled = b
        Me.cboStatus.Enabled = b
        Me.txtBatchName.Enabled = b

        Me.GroupBox1.Enabled = b

        Me.rdoAnd.Enabled = b
        Me.rdoOr.Enabled = b

        Me.btnFind.Enabled = b

        Return b

    End Function

    ''' <summary>
    ''' Rebuilds each combo as a blank entry, meaning "any", followed by each distinct value from
    ''' its column in first-seen order. It then puts back the earlier text only where that value is
    ''' still listed.
    ''' </summary>
    Private Function ReloadOptions() As Boolean

        Dim st_batchclass As String = Me.cboBatchClass.Text
        Me.cboBatchClass.Items.Clear()
        Me.cboBatchClass.Items.Add("")

        Dim st_queue As String = Me.cboQueue.Text
        Me.cboQueue.Items.Clear()
        Me.cboQueue.Items.Add("")

        Dim st_status As String = Me.cboStatus.Text
        Me.cboStatus.Items.Clear()
        Me.cboStatus.Items.Add("")

        For Each lvi As ListViewItem In MainForm.ListView1.Items
            If Not Me.cboBatchClass.Items.Contains(lvi.SubItems(4).Text) Then _
                Me.cboBatchClass.Items.Add(lvi.SubItems(4).Text)
            If Not Me.cboQueue.Items.Contains(lvi.SubItems(2).Text) Then _
                Me.cboQueue.Items.Add(lvi.SubItems(2).Text)
            If Not Me.cboStatus.Items.Contains(lvi.SubItems(3).Text) Then _
                Me.cboStatus.Items.Add(lvi.SubItems(3).Text)
        Next

        If Me.cboBatchClass.Items.Contains(st_batchclass) Then Me.cboBatchClass.Text = st_batchclass
        If Me.cboQueue.Items.Contains(st_queue) Then Me.cboQueue.Text = st_queue
        If Me.cboStatus.Items.Contains(st_status) Then Me.cboStatus.Text = st_status

        Return True

    End Function

    Private Sub FindAndSelect_FormClosing(ByVal sender As System.Object, ByVal e As System.Windows.Forms.FormClosingEventArgs) Handles Me.FormClosing
        ' btnFind is disabled only through EnabledControls, so closing is blocked while the main
        ' form has the inputs switched off.
        e.Cancel = (Not Me.btnFind.Enabled)
    End Sub

    Private Sub FindAndSelect_Load(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles MyBase.Load
        ReloadOptions()

        AddHandler MainForm.UpdatedBatchList, AddressOf Me.ReloadOptions
        AddHandler MainForm.EnabledControls, AddressOf Me.EnabledControls
    End Sub

    Private Sub btnFind_Click(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles btnFind.Click

        Dim b_Clear As Boolean = False

        ' Yes unticks every row before matching, No adds matches to the existing ticks, and Cancel
        ' stops. No is the default button.
        Select Case MessageBox.Show(Me, "Clear Current Selection?", "Find and Select", MessageBoxButtons.YesNoCancel, MessageBoxIcon.Question, MessageBoxDefaultButton.Button2)
            Case Windows.Forms.DialogResult.Yes : b_Clear = True
            Case Windows.Forms.DialogResult.No : b_Clear = False
            Case Windows.Forms.DialogResult.Cancel : Exit Sub
        End Select

        For Each lvi As ListViewItem In MainForm.ListView1.Items
            If b_Clear Then lvi.Checked = False

            ' b_SelectTrue records any criterion hit, and b_SelectFalse records any miss in AND
            ' mode. For example, in AND mode a name hit with a different queue sets both flags, so
            ' the row stays unticked. If every criterion is blank, neither flag is set and nothing
            ' is ticked.
            Dim b_SelectTrue As Boolean = False
            Dim b_SelectFalse As Boolean = False

            If Me.txtBatchName.Text.Trim.Length() > 0 Then
                ' The name test is a case-insensitive substring match, while the other three tests
                ' are exact, case-sensitive comparisons.
                If lvi.SubItems(1).Text.ToUpper().Contains(Me.txtBatchName.Text.ToUpper().Trim()) Then
                    b_SelectTrue = True
                ElseIf Me.rdoAnd.Checked Then
                    b_SelectFalse = True
                End If
            End If

            If Me.cboQueue.Text.Length > 0 Then
                If lvi.SubItems(2).Text = Me.cboQueue.Text Then
                    b_SelectTrue = True
                ElseIf Me.rdoAnd.Checked Then
                    b_SelectFalse = True
                End If
            End If

            If Me.cboStatus.Text.Length > 0 Then
                If lvi.SubItems(3).Text = Me.cboStatus.Text Then
                    b_SelectTrue = True
                ElseIf Me.rdoAnd.Checked Then
                    b_SelectFalse = True
                End If
            End If

            If Me.cboBatchClass.Text.Length > 0 Then
                If lvi.SubItems(4).Text = Me.cboBatchClass.Text Then
                    b_SelectTrue = True
                ElseIf Me.rdoAnd.Checked Then
                    b_SelectFalse = True
                End If
            End If

            ' In AND mode a single miss outweighs any number of hits.
            If b_SelectFalse Then b_SelectTrue = False

            ' Rows are only ever ticked here, so rows that don't match keep their state unless
            ' they were cleared above.
            If b_SelectTrue Then
                lvi.Checked = True
            End If
        Next

    End Sub
End Class
