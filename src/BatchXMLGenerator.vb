' Exports one stored batch, chosen by CurrentBatchID, as an ImportSession XML file.
' GenerateBatchXML creates the shared oXMLDoc and writes the batch attributes. It then asks helper
' functions for batch fields, folders, documents and loose pages; each helper queries the batch
' tables and returns an element built from oXMLDoc, which the caller attaches only when it has
' children. Folders recurse into their subfolders and documents, and documents pull in their own
' index fields, table fields and pages, so the file mirrors the stored tree depth-first. The
' helpers rely on oXMLDoc, CurrentBatchID and the release flag being set first, which
' GenerateBatchXML does, and the module counters feed the progress messages.
Imports Kofax.IKfxDb
Imports System.Xml
Module BatchXMLGenerator

    ''' <summary>
    ''' Holds one document row, so the whole document list can be read and its reader closed before
    ''' the per-document queries run.
    ''' </summary>
    Private Class DocumentElementClass
        Public DocumentID As Integer
        Public FormTypeName As String
    End Class

    ''' <summary>
    ''' Holds one folder row, so the reader is closed before the recursive per-folder queries run.
    ''' </summary>
    Private Class FolderElementClass
        Public FolderID As Integer
        Public FolderClassName As String
    End Class

    ''' <summary>
    ''' Every helper creates its elements from this document. It is created at the start of
    ''' GenerateBatchXML and set back to Nothing after saving, so helpers work only during an
    ''' export.
    ''' </summary>
    Public oXMLDoc As XmlDocument = Nothing
    ''' <summary>
    ''' Every query filters on this batch, and GetPageFileName builds folder names from it, so the
    ''' caller must set it before GenerateBatchXML.
    ''' </summary>
    Public CurrentBatchID As Integer = 0
    ''' <summary>
    ''' Running count of documents exported across the whole batch; it is shown in the progress
    ''' text.
    ''' </summary>
    Private iDocumentCount As Long
    ''' <summary>
    ''' Counts pages within the current document because GetDocumentsElement resets it per document.
    ''' Loose pages exported after the documents keep counting on from the last document's value.
    ''' </summary>
    Private iPageCount As Long
    ''' <summary>
    ''' Set from the batch class in GenerateBatchXML and read by GetPagesElement to decide whether
    ''' pages carry an OriginalFileName attribute.
    ''' </summary>
    Private bReleaseOriginalFileName As Boolean = False

    ''' <summary>
    ''' Reports the two counters as text through the form's background worker; the -1 percentage
    ''' passes no progress value, only the message.
    ''' </summary>
    Private Sub UpdateStatus()

        MainForm.BackgroundWorker1.ReportProgress(-1, String.Format("Exporting Document {0}, Page {1}", iDocumentCount, iPageCount))

    End Sub


    ''' <summary>
    ''' Builds the whole XML tree for CurrentBatchID and saves it to BatchXMLFileName. Batch
    ''' attributes come first, then the batch class name and release flag, then the child sections.
    ''' </summary>
    Public Sub GenerateBatchXML(ByRef DBConn As IKfxConnection, ByVal BatchXMLFileName As String)
        Dim importsession_element As XmlElement
        Dim batches_element As XmlElement
        Dim batch_element As XmlElement
        Dim documents_element As XmlElement
        Dim pages_element As XmlElement
        Dim folders_element As XmlElement
        Dim DBR As IKfxDataReader
        Dim BatchDefID As Integer

        My.Application.LogFuncEntry("GenerateBatchXML")

        ' The counters live at module level, so they must be cleared for every export or they
        ' would continue from the previous batch.
        iDocumentCount = 0
        iPageCount = 0

        oXMLDoc = New XmlDocument

        importsession_element = oXMLDoc.CreateElement("ImportSession")
        oXMLDoc.AppendChild(importsession_element)
        ' Credentials become attributes on the root only when bSpecifyCredentials is set;
        ' otherwise the root has no attributes.
        If bSpecifyCredentials Then
            importsession_element.SetAttribute("UserID", sUserName)
            importsession_element.SetAttribute("Password", sPassword)
        End If

        batches_element = oXMLDoc.CreateElement("Batches")
        importsession_element.AppendChild(batches_element)

        batch_element = oXMLDoc.CreateElement("Batch")
        batches_element.AppendChild(batch_element)

        'get batch defid and basic batch info
        My.Application.Log.WriteEntry("Reading Batch Data (Name, Description, Priority).", TraceEventType.Verbose)
        BatchDefID = 0
        ' Only the reader's current row is used and there is no loop over further rows.
        DBR = DBConn.GetDataReader("SELECT Name, Description, Priority, BatchDefID FROM Batch WHERE BatchID=" & CurrentBatchID & ";")
        ' Each attribute read has its own Try, so an unreadable Name, Description or Priority
        ' falls back to Nothing instead of stopping the export. The BatchDefID parse below has no
        ' such guard, so a failure there reaches the caller.
        Try
            batch_element.SetAttribute("Name", "" & DBR.GetFieldValue(0))
        Catch
            batch_element.SetAttribute("Name", Nothing)
        End Try
        Try
            batch_element.SetAttribute("Description", DBR.GetFieldValue(1))
        Catch
            batch_element.SetAttribute("Description", Nothing)
        End Try
        Try
            batch_element.SetAttribute("Priority", DBR.GetFieldValue(2))
        Catch ex As Exception
            batch_element.SetAttribute("Priority", Nothing)
        End Try
        BatchDefID = Integer.Parse(DBR.GetFieldValue(3).ToString)

        DBR.CloseReader()
        DBR = Nothing

        My.Application.Log.WriteEntry("Reading Batch Definition Data (Batch Class Name).", TraceEventType.Verbose)
        ' The flag is reset here, and again after the query, so a value left from an earlier
        ' export can never carry over.
        bReleaseOriginalFileName = False
        DBR = DBConn.GetDataReader("SELECT Name, ReleaseOriginalFileNames FROM BatchDef WHERE BatchDefID=" & BatchDefID & ";")
        batch_element.SetAttribute("BatchClassName", DBR.GetFieldValue(0))
        bReleaseOriginalFileName = False
        Dim iValue As Integer
        Dim bSuccess As Boolean
        ' The column may hold a number or boolean text. For example, "1" parses as 1 and gives
        ' True, "0" gives False, and "True" fails the integer parse but then succeeds as a
        ' boolean. Any other text leaves the flag False.
        bSuccess = Integer.TryParse("" & DBR.GetFieldValue(1), iValue)
        If bSuccess Then
            If iValue <> 0 Then
                bReleaseOriginalFileName = True
            End If
        Else
            bSuccess = Boolean.TryParse("" & DBR.GetFieldValue(1), bReleaseOriginalFileName)
            If Not bSuccess Then
                bReleaseOriginalFileName = False
            End If
        End If

        DBR.CloseReader()
        DBR = Nothing

        My.Application.Log.WriteEntry("Generating Batch Fields XML.", TraceEventType.Verbose)
        ' Sections are attached only when they have children, so empty sections are left out. This
        ' order fixes the element order: batch fields, folders, documents, loose pages.
        Dim batchindexfields_element As XmlElement = GetBatchIndexFields(DBConn)
        If batchindexfields_element.ChildNodes.Count > 0 Then
            batch_element.AppendChild(batchindexfields_element)
        End If

        My.Application.Log.WriteEntry("Generating Batch Folders XML.", TraceEventType.Verbose)
        folders_element = GetFoldersElement(DBConn)
        If folders_element.ChildNodes.Count > 0 Then
            batch_element.AppendChild(folders_element)
        End If

        My.Application.Log.WriteEntry("Generating Batch Documents XML.", TraceEventType.Verbose)
        ' With no FolderID, this collects only documents that sit directly in the batch, outside
        ' any folder.
        documents_element = GetDocumentsElement(DBConn)
        If documents_element.ChildNodes.Count > 0 Then
            batch_element.AppendChild(documents_element)
        End If

        My.Application.Log.WriteEntry("Generating Batch Loose Pages XML.", TraceEventType.Verbose)
        ' With no DocumentID, this collects only pages whose DocID is null, meaning pages that
        ' belong to no document.
        pages_element = GetPagesElement(DBConn)
        If pages_element.ChildNodes.Count > 0 Then
            batch_element.AppendChild(pages_element)
        End If

        My.Application.Log.WriteEntry("Saving Batch XML.", TraceEventType.Verbose)
        oXMLDoc.Save(BatchXMLFileName)

        ' Dropping the document here means a helper called outside GenerateBatchXML has no
        ' document to build elements from.
        oXMLDoc = Nothing

        My.Application.LogFuncExit("GenerateBatchXML")
    End Sub

    ''' <summary>
    ''' Path is backup folder, then the batch ID as eight hex digits, then a group folder, then the
    ''' page ID with its extension. For batch 26 and page 450 with no extension: "0000001A", then
    ''' 450 + 200 - 50 = 600, giving ...\0000001A\600\450.TIF. Pages 400 to 599 all share group 600.
    ''' </summary>
    Private Function GetPageFileName(ByVal PageID As Integer, ByVal ext As String) As String
        My.Application.LogFuncEntry("GetPageFileName")

        GetPageFileName = System.IO.Path.Combine(Global_Items.sBackupToFolder, CurrentBatchID.ToString("X").PadLeft(8, "0"c))
        GetPageFileName = System.IO.Path.Combine(GetPageFileName, PageID + 200 - (PageID Mod 200))
        GetPageFileName = System.IO.Path.Combine(GetPageFileName, "" & PageID)
        If ext.Length > 0 Then
            GetPageFileName &= "." & ext
        Else
            GetPageFileName &= ".TIF"
        End If
        My.Application.LogFuncExit("GetPageFileName")
    End Function

    ''' <summary>
    ''' Returns the Pages element for one document, or for the loose pages when DocumentID is 0.
    ''' Pages are ordered by OrderNumber, and iPageCount goes up once per page.
    ''' </summary>
    Private Function GetPagesElement(ByRef DBConn As IKfxConnection, Optional ByVal DocumentID As Integer = 0) As XmlElement
        Dim page_element As XmlElement
        Dim DBR As IKfxDataReader

        My.Application.LogFuncEntry("GetPagesElement")

        GetPagesElement = oXMLDoc.CreateElement("Pages")

        Dim origfilename As String

        ' IIf picks "IS NULL" for DocumentID 0, because a null column never matches "=0".
        DBR = DBConn.GetDataReader("SELECT BatchPage.PageID, BatchPage.Extension, BatchPage.OriginalFileName FROM BatchPage WHERE (BatchPage.BatchID=" & CurrentBatchID & ") AND (BatchPage.DocID" & IIf(DocumentID = 0, " IS NULL", "=" & DocumentID) & ") " & "ORDER BY BatchPage.OrderNumber;")

        Do Until DBR.IsEOF
            iPageCount += 1
            UpdateStatus()
            page_element = oXMLDoc.CreateElement("Page")
            page_element.SetAttribute("ImportFileName", GetPageFileName(DBR.GetFieldValue(0), "" & DBR.GetFieldValue(1)))
            ' The original name gets the stored extension, or ".TIF" when none is stored, matching
            ' the ImportFileName rule. It is written only when a stored name exists and
            ' bReleaseOriginalFileName is set.
            If DBR.GetFieldValue(2).ToString.Length > 0 Then
                origfilename = DBR.GetFieldValue(2).ToString
                If DBR.GetFieldValue(1).ToString.Length > 0 Then
                    origfilename &= "." & DBR.GetFieldValue(1).ToString
                Else
                    origfilename &= ".TIF"
                End If
                If bReleaseOriginalFileName Then
                    page_element.SetAttribute("OriginalFileName", origfilename)
                End If
            End If
            GetPagesElement.AppendChild(page_element)
            DBR.MoveNextRow()
        Loop

        DBR.CloseReader()
        DBR = Nothing

        My.Application.LogFuncExit("GetPagesElement")
    End Function

    ''' <summary>
    ''' Builds the Tables element for a folder or a document by grouping flat field rows into Table,
    ''' TableRow and IndexField elements. The grouping works because the query sorts by table name,
    ''' then row number, then field name.
    ''' </summary>
    Private Function GetTableFields(ByRef DBConn As IKfxConnection, Optional ByVal FolderID As Integer = 0, Optional ByVal DocumentID As Integer = 0) As XmlElement
        Dim DBR As IKfxDataReader
        Dim table_element As XmlElement
        Dim tablerows_element As XmlElement
        Dim tablerow_element As XmlElement
        Dim tablename As String
        Dim tableindexfields_element As XmlElement
        Dim lastrownumber As Integer

        My.Application.LogFuncEntry("GetTableFields")

        GetTableFields = oXMLDoc.CreateElement("Tables")

        Dim tablefields_sql As String = ""

        Dim tablefield_element As XmlElement


        tablename = ""

        table_element = Nothing
        tablerows_element = Nothing
        tablerow_element = Nothing
        tableindexfields_element = Nothing

        tablename = ""
        lastrownumber = -1

        ' When both IDs are given, the document query below replaces this one, so DocumentID wins.
        If FolderID <> 0 Then
            tablefields_sql = "SELECT TableDef.Name, IndexField.Name, BatchField.Value, BatchField.RowNumber FROM TableDef INNER JOIN (BatchField INNER JOIN IndexField ON BatchField.IndexFieldID = IndexField.IndexFieldID) ON TableDef.TableDefID = IndexField.TableDefID WHERE (BatchField.FolderID=" & FolderID & ") AND (BatchField.BatchID=" & CurrentBatchID & ") " & "ORDER BY TableDef.Name, BatchField.RowNumber, IndexField.Name;"
        End If
        If DocumentID <> 0 Then
            tablefields_sql = "SELECT TableDef.Name, IndexField.Name, BatchField.Value, BatchField.RowNumber FROM TableDef INNER JOIN (BatchField INNER JOIN IndexField ON BatchField.IndexFieldID = IndexField.IndexFieldID) ON TableDef.TableDefID = IndexField.TableDefID WHERE (BatchField.DocID=" & DocumentID & ") AND (BatchField.BatchID=" & CurrentBatchID & ") " & "ORDER BY TableDef.Name, BatchField.RowNumber, IndexField.Name;"
        End If

        DBR = DBConn.GetDataReader(tablefields_sql)

        ' Rows arrive sorted, so a change of table name starts a new Table, and a change of row
        ' number within it starts a new TableRow.
        Do Until DBR.IsEOF
            'points to next table - get info for the table
            If DBR.GetFieldValue(0).ToString <> tablename Then
                table_element = oXMLDoc.CreateElement("Table")
                tablerows_element = oXMLDoc.CreateElement("TableRows")
                GetTableFields.AppendChild(table_element)
                table_element.AppendChild(tablerows_element)

                tablename = DBR.GetFieldValue(0).ToString
                lastrownumber = -1 'even though the table row number starts from 0, looks like kc does reset to 0 if a table gets started, then all rows deleted, so we'll start with -1 to get a new index field element
                table_element.SetAttribute("Name", tablename)
            End If

            'a new row number starts a new table row with its index fields element
            If Integer.Parse(DBR.GetFieldValue(3)) <> lastrownumber Then
                tablerow_element = oXMLDoc.CreateElement("TableRow")
                tablerows_element.AppendChild(tablerow_element)

                tableindexfields_element = oXMLDoc.CreateElement("IndexFields")
                tablerow_element.AppendChild(tableindexfields_element)

                lastrownumber = Integer.Parse(DBR.GetFieldValue(3))

            End If
            tablefield_element = oXMLDoc.CreateElement("IndexField")
            tablefield_element.SetAttribute("Name", DBR.GetFieldValue(1).ToString)
            tablefield_element.SetAttribute("Value", "" & DBR.GetFieldValue(2).ToString)
            tableindexfields_element.AppendChild(tablefield_element)
            DBR.MoveNextRow()
        Loop
        DBR.CloseReader()
        DBR = Nothing

        My.Application.LogFuncExit("GetTableFields")
    End Function

    ''' <summary>
    ''' Returns the non-table index fields of one document or folder. Fields with a TableDefID are
    ''' left to GetTableFields. A long value is rebuilt by appending the extension column to Value.
    ''' </summary>
    Private Function GetIndexFields(ByRef DBConn As IKfxConnection, Optional ByVal FolderID As Integer = 0, Optional ByVal DocumentID As Integer = 0) As XmlElement
        Dim indexfields_sql As String
        Dim DBR As IKfxDataReader
        Dim indexfield_element As XmlElement

        My.Application.LogFuncEntry("GetIndexFields")

        GetIndexFields = oXMLDoc.CreateElement("IndexFields")

        indexfields_sql = ""

        ' DocumentID is checked first, so it takes precedence when both are given; calling with
        ' neither throws.
        If DocumentID <> 0 Then
            ' get index fields that belong to this document.
            indexfields_sql = "SELECT BatchField.Value, IndexField.Name, BatchFieldLong.ValueExt FROM (BatchField INNER JOIN IndexField ON BatchField.IndexFieldID = IndexField.IndexFieldID) LEFT JOIN BatchFieldLong ON BatchField.BatchFieldID = BatchFieldLong.BatchFieldID WHERE (BatchField.BatchID=" & CurrentBatchID & ") AND (BatchField.DocID=" & DocumentID & ") AND (IndexField.TableDefID Is Null) " & "ORDER BY IndexField.TableDefID;"

        ElseIf FolderID <> 0 Then
            'get index fields that belong to this folder
            indexfields_sql = "SELECT BatchField.Value, IndexField.Name, BatchFieldLong.ValueExt FROM (BatchField INNER JOIN IndexField ON BatchField.IndexFieldID = IndexField.IndexFieldID) LEFT JOIN BatchFieldLong ON BatchField.BatchFieldID = BatchFieldLong.BatchFieldID WHERE (BatchField.BatchID=" & CurrentBatchID & ") AND (BatchField.FolderID=" & FolderID & ") AND (IndexField.TableDefID Is Null) " & "ORDER BY IndexField.TableDefID;"
        Else
            Throw New ApplicationException("Both DocumentID And FolderID Are Missing.")
        End If

        My.Application.Log.WriteEntry("SQL: " & indexfields_sql, TraceEventType.Verbose)
        DBR = DBConn.GetDataReader(indexfields_sql)

        ' Inner Trys handle value problems: a failed extension read is ignored, and a failed base
        ' read leaves Value empty. Only a failure on the name is rethrown, wrapped as
        ' ApplicationException. The outer Finally closes the reader on every exit path.
        Try
            Do Until DBR.IsEOF
                indexfield_element = oXMLDoc.CreateElement("IndexField")
                Try
                    indexfield_element.SetAttribute("Name", DBR.GetFieldValue(1).ToString)
                    Dim indexfieldvalue As String
                    Try
                        indexfieldvalue = DBR.GetFieldValue(0).ToString
                        Try
                            indexfieldvalue &= DBR.GetFieldValue(2).ToString 'if the value was extended
                        Catch ex As Exception

                        End Try
                        indexfield_element.SetAttribute("Value", indexfieldvalue)
                    Catch
                        indexfield_element.SetAttribute("Value", "")
                    End Try
                    GetIndexFields.AppendChild(indexfield_element)
                Catch ex As Exception
                    Throw New ApplicationException("Unable to extract index field name.", ex)
                Finally
                    ' The reader advances in Finally, so each row is stepped past even when its
                    ' element failed.
                    DBR.MoveNextRow()
                End Try
            Loop
        Catch ex As Exception
            Throw
        Finally
            DBR.CloseReader()
        End Try

        DBR = Nothing

        My.Application.LogFuncExit("GetIndexFields")
    End Function

    ''' <summary>
    ''' Returns the Documents element for one folder, or for batch-level documents when FolderID is
    ''' 0. Each Document holds its index fields, table fields and pages, in that order.
    ''' </summary>
    Private Function GetDocumentsElement(ByRef DBConn As IKfxConnection, Optional ByVal FolderID As Integer = 0) As XmlElement
        Dim DBR As IKfxDataReader
        Dim document_element As XmlElement
        Dim pages_element As XmlElement
        Dim indexfields_element As XmlElement
        Dim tablefields_element As XmlElement
        Dim documentslist As New List(Of DocumentElementClass)
        Dim nextdoc As DocumentElementClass

        My.Application.LogFuncEntry("GetDocumentsElement")

        GetDocumentsElement = oXMLDoc.CreateElement("Documents")

        ' With bUnreleasedOnly set, only documents whose Released column is 0 are exported.
        DBR = DBConn.GetDataReader("SELECT BatchDocument.DocID, FormDef.Name " & "FROM BatchDocument LEFT JOIN FormDef ON BatchDocument.FormDefID = FormDef.FormDefID " & "WHERE (BatchDocument.BatchID=" & CurrentBatchID & ") AND (BatchDocument.FolderID" & IIf(FolderID = 0, " IS NULL", "=" & FolderID) & ")" & IIf(bUnreleasedOnly, " AND (BatchDocument.Released=0) ", " ") & "ORDER BY BatchDocument.OrderNumber;")

        Do Until DBR.IsEOF
            nextdoc = New DocumentElementClass()
            Try
                ' The form name comes from a LEFT JOIN and may be missing. It becomes an empty
                ' string, and the FormTypeName attribute is then omitted.
                nextdoc.FormTypeName = DBR.GetFieldValue(1).ToString
            Catch
                nextdoc.FormTypeName = ""
            End Try
            nextdoc.DocumentID = Integer.Parse(DBR.GetFieldValue(0).ToString)
            documentslist.Add(nextdoc)
            DBR.MoveNextRow()
        Loop
        DBR.CloseReader()
        DBR = Nothing

        ' The reader is closed before this loop, so the nested index field, table and page queries
        ' each run with their own reader.
        For Each nextdoc In documentslist
            iDocumentCount += 1
            iPageCount = 0
            UpdateStatus()

            document_element = oXMLDoc.CreateElement("Document")
            If nextdoc.FormTypeName <> "" Then
                document_element.SetAttribute("FormTypeName", nextdoc.FormTypeName)
            End If

            indexfields_element = GetIndexFields(DBConn, 0, nextdoc.DocumentID)
            If indexfields_element.ChildNodes.Count > 0 Then
                document_element.AppendChild(indexfields_element)
            End If

            tablefields_element = GetTableFields(DBConn, 0, nextdoc.DocumentID)
            If tablefields_element.ChildNodes.Count > 0 Then
                document_element.AppendChild(tablefields_element)
            End If

            pages_element = GetPagesElement(DBConn, nextdoc.DocumentID)
            If pages_element.ChildNodes.Count > 0 Then
                document_element.AppendChild(pages_element)
            End If
            GetDocumentsElement.AppendChild(document_element)
        Next

        My.Application.LogFuncExit("GetDocumentsElement")
    End Function

    ''' <summary>
    ''' Returns the Folders element for the children of FolderID, or for top-level folders when it
    ''' is 0. Folders are ordered by OrderNumber with FolderID breaking ties. Each folder holds
    ''' index fields, table fields, subfolders and documents, in that order.
    ''' </summary>
    Private Function GetFoldersElement(ByRef DBConn As IKfxConnection, Optional ByVal FolderID As Integer = 0) As XmlElement
        Dim subfolder_element As XmlElement
        Dim DBR As IKfxDataReader
        Dim indexfields_element As XmlElement
        Dim tablefields_element As XmlElement
        Dim foldersubfolders_element As XmlElement
        Dim folderdocuments_element As XmlElement
        Dim folderslist As New List(Of FolderElementClass)
        Dim nextfolder As FolderElementClass

        My.Application.LogFuncEntry("GetFoldersElement")

        GetFoldersElement = oXMLDoc.CreateElement("Folders")

        DBR = DBConn.GetDataReader("SELECT BatchFolder.FolderID, FolderDef.Name " & "FROM BatchFolder INNER JOIN FolderDef ON BatchFolder.FolderDefID = FolderDef.FolderDefID " & "WHERE (BatchFolder.BatchID=" & CurrentBatchID & ") AND (BatchFolder.ParentFolderID" & IIf(FolderID = 0, " IS NULL", "=" & FolderID) & ") " & "ORDER BY BatchFolder.OrderNumber, BatchFolder.FolderID;")

        Do Until DBR.IsEOF
            nextfolder = New FolderElementClass()
            ' The INNER JOIN drops folders without a folder class, so every listed folder has a
            ' class name.
            nextfolder.FolderClassName = DBR.GetFieldValue(1)
            nextfolder.FolderID = Integer.Parse(DBR.GetFieldValue(0).ToString)
            folderslist.Add(nextfolder)
            DBR.MoveNextRow()
        Loop
        DBR.CloseReader()
        DBR = Nothing

        For Each nextfolder In folderslist
            subfolder_element = oXMLDoc.CreateElement("Folder")
            subfolder_element.SetAttribute("FolderClassName", nextfolder.FolderClassName)
            ' The folder is attached to the list before its children are built, so the list order
            ' follows the query order.
            GetFoldersElement.AppendChild(subfolder_element)

            indexfields_element = GetIndexFields(DBConn, nextfolder.FolderID, 0)
            If indexfields_element.ChildNodes.Count > 0 Then
                subfolder_element.AppendChild(indexfields_element)
            End If

            tablefields_element = GetTableFields(DBConn, nextfolder.FolderID, 0)
            If tablefields_element.ChildNodes.Count > 0 Then
                subfolder_element.AppendChild(tablefields_element)
            End If

            ' This recursion walks one level per call and stops when a folder has no child rows,
            ' because the returned empty Folders element is then not attached.
            foldersubfolders_element = GetFoldersElement(DBConn, nextfolder.FolderID)
            If foldersubfolders_element.ChildNodes.Count > 0 Then
                subfolder_element.AppendChild(foldersubfolders_element)
            End If

            folderdocuments_element = GetDocumentsElement(DBConn, nextfolder.FolderID)
            If folderdocuments_element.ChildNodes.Count > 0 Then
                subfolder_element.AppendChild(folderdocuments_element)
            End If

        Next

        My.Application.LogFuncExit("GetFoldersElement")
    End Function

    ''' <summary>
    ''' Returns the BatchFields element built from the batch-level user fields, with long values
    ''' rebuilt by appending the extension column. The query has no ORDER BY, so field order is
    ''' whatever the reader returns.
    ''' </summary>
    Private Function GetBatchIndexFields(ByRef dbconn As IKfxConnection) As XmlElement
        Dim indexfield_element As XmlElement
        Dim DBR As IKfxDataReader
        Dim fieldvalue As String
        My.Application.LogFuncEntry("GetBatchIndexFields")

        GetBatchIndexFields = oXMLDoc.CreateElement("BatchFields")

        DBR = dbconn.GetDataReader("SELECT UserFldDef.Name, UserField.Value, UserFieldLong.ValueExt FROM (UserFldDef INNER JOIN UserField ON UserFldDef.UserFldDefID = UserField.UserFldDefID) LEFT JOIN UserFieldLong ON UserField.UserFieldID = UserFieldLong.UserFieldID WHERE UserField.BatchID=" & CurrentBatchID & ";")

        Do Until DBR.IsEOF()
            indexfield_element = oXMLDoc.CreateElement("BatchField")
            indexfield_element.SetAttribute("Name", DBR.GetFieldValue(0))
            ' An empty base value writes Value as empty text without reading the extension. A
            ' failed extension read keeps the base value alone.
            If ("" & DBR.GetFieldValue(1)) <> "" Then
                fieldvalue = DBR.GetFieldValue(1)
                Try
                    fieldvalue &= DBR.GetFieldValue(2)
                Catch ex As Exception

                End Try
                indexfield_element.SetAttribute("Value", fieldvalue)
            Else
                indexfield_element.SetAttribute("Value", "")
            End If
            GetBatchIndexFields.AppendChild(indexfield_element)
            DBR.MoveNextRow()
        Loop

        DBR.CloseReader()
        DBR = Nothing

        My.Application.LogFuncExit("GetBatchIndexFields")
    End Function

End Module
