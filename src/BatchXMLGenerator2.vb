' Builds an XML import-session file that describes one batch, using the database rows for the
' batch identified by CurrentBatchID. GenerateBatchXML2 creates the document and sets the batch
' and batch-class attributes. It then loads index fields, table fields, folders, documents and
' pages into module-level lists, and only after that builds the XML from those lists by filtering
' on folder and document IDs. Folders nest through ParentFolderID, and an ID of 0 places an item
' directly under the batch. Every Read call must finish before the Get functions run, and the Get
' functions need oXMLDoc to be set, because they create their elements from it.
Imports Kofax.IKfxDb
Imports System.Xml
Module BatchXMLGenerator2
    ''' <summary>
    ''' Shared by every Get function as the factory for new elements; it is created at the start of
    ''' GenerateBatchXML2 and set to Nothing after the save.
    ''' </summary>
    Public oXMLDoc As XmlDocument = Nothing
    ''' <summary>
    ''' Running counters that UpdateStatus reports; GetDocumentsElement resets the page count for
    ''' each document.
    ''' </summary>
    Private iDocumentCount As Long
    Private iPageCount As Long
    ''' <summary>
    ''' Taken from the batch class row; when True, Page elements also carry an OriginalFileName
    ''' attribute.
    ''' </summary>
    Private bReleaseOriginalFileName As Boolean = False

    ''' <summary>
    ''' One BatchPage row; a DocID of 0, which is also the value left when parsing fails, marks a
    ''' loose page that belongs to the batch itself.
    ''' </summary>
    Private Class XPPage
        Public PageID As Integer
        Public Extension As String = Nothing
        Public OriginalFileName As String = Nothing
        Public DocID As Integer = 0
    End Class
    ''' <summary>
    ''' Filled in DocID, then OrderNumber order, so each document's pages come out in sequence when
    ''' GetPagesElement filters this list.
    ''' </summary>
    Private Pages As New List(Of XPPage)
    ''' <summary>
    ''' One cell of a table index field; FolderID and DocID keep 0 when their columns cannot be
    ''' parsed.
    ''' </summary>
    Private Class XPTableField
        Public TableName As String = ""
        Public FieldName As String = ""
        Public FieldValue As String = ""
        Public RowNumber As Integer = 0
        Public FolderID As Integer = 0
        Public DocID As Integer = 0
    End Class
    ''' <summary>
    ''' Sorted by table name, row number and display order; GetTableFields depends on this order to
    ''' group consecutive entries into tables and rows.
    ''' </summary>
    Private TableFields As New List(Of XPTableField)
    Private Class XPIndexField
        Public DocumentID As Integer = 0
        Public FolderID As Integer = 0
        Public TableDefID As Integer = 0
        Public Name As String = ""
        Public Value As String = ""
    End Class
    Private IndexFields As New List(Of XPIndexField)
    ''' <summary>
    ''' FolderID 0 means the document sits directly under the batch rather than inside a folder.
    ''' </summary>
    Private Class XPDocument
        Public DocumentID As Integer
        Public FormTypeName As String
        Public FolderID As Integer = 0
    End Class
    Private Documents As New List(Of XPDocument)



    ''' <summary>
    ''' Builds backup folder \ 8-digit hex batch ID \ bucket \ PageID.ext. For batch 26 and page
    ''' 450: "0000001A", then 450+200-(450 Mod 200)=600, giving "...\0000001A\600\450.TIF" when
    ''' there is no extension. Page 400 also lands in bucket 600, because the bucket is the next
    ''' multiple of 200 above the ID.
    ''' </summary>
    Private Function GetPageFileName(ByVal PageID As Integer, ByVal ext As String) As String
        My.Application.LogFuncEntry("GetPageFileName")
        Dim sFileName As String = IO.Path.Combine(sBackupToFolder, CurrentBatchID.ToString("X").PadLeft(8, "0"c))
        sFileName = IO.Path.Combine(sFileName, CStr(PageID + 200 - (PageID Mod 200)))
        sFileName = IO.Path.Combine(sFileName, "" & PageID)
        ' An empty extension defaults to TIF; callers prefix "" so that a Nothing extension
        ' arrives as an empty string.
        If ext.Length > 0 Then
            sFileName = sFileName & "." & ext
        Else
            sFileName = sFileName & ".TIF"
        End If
        My.Application.LogFuncExit("GetPageFileName")
        Return sFileName
    End Function

    ''' <summary>
    ''' A snapshot of one child folder, collected by GetFoldersElement before it builds and
    ''' recurses.
    ''' </summary>
    Private Class FolderElementClass
        Public FolderID As Integer
        Public FolderClassName As String
    End Class

    ''' <summary>
    ''' Writes ImportSession &gt; Batches &gt; Batch to BatchXMLFileName; only the first row of the
    ''' batch and batch-definition queries is read.
    ''' </summary>
    Public Sub GenerateBatchXML2(ByRef DBConn As IKfxConnection, ByVal BatchXMLFileName As String)
        My.Application.LogFuncEntry("GenerateBatchXML")

        iDocumentCount = 0
        iPageCount = 0

        oXMLDoc = New XmlDocument
        Dim oImportSession As XmlElement = oXMLDoc.CreateElement("ImportSession")
        oXMLDoc.AppendChild(oImportSession)
        ' The UserID and Password attributes are written only when bSpecifyCredentials is set.
        If bSpecifyCredentials Then
            oImportSession.SetAttribute("UserID", sUserName)
            oImportSession.SetAttribute("Password", sPassword)
        End If


        Dim oRootElement As XmlElement = oXMLDoc.CreateElement("Batches")
        oImportSession.AppendChild(oRootElement)

        Dim oBatchElement As XmlElement = oXMLDoc.CreateElement("Batch")
        oRootElement.AppendChild(oBatchElement)

        My.Application.Log.WriteEntry("Reading Batch Data (Name, Description, Priority).", TraceEventType.Verbose)
        Dim iBatchDefID As Integer = 0
        Dim oDataReader As IKfxDataReader = DBConn.GetDataReader("SELECT Name, Description, Priority, BatchDefID FROM Batch WHERE BatchID=" & CurrentBatchID & ";")
        Try
            ' Each batch attribute is read in its own Try, so an unreadable column falls back to
            ' setting the attribute with Nothing instead of stopping generation.
            oBatchElement.SetAttribute("Name", "" & oDataReader.GetFieldValue(0))
        Catch
            oBatchElement.SetAttribute("Name", Nothing)
        End Try
        Try
            oBatchElement.SetAttribute("Description", CStr(oDataReader.GetFieldValue(1)))
        Catch
            oBatchElement.SetAttribute("Description", Nothing)
        End Try
        Try
            oBatchElement.SetAttribute("Priority", CStr(oDataReader.GetFieldValue(2)))
        Catch ex As Exception
            oBatchElement.SetAttribute("Priority", Nothing)
        End Try
        ' Unlike the attributes above, this parse is not guarded; an unreadable BatchDefID stops
        ' generation before the batch class is looked up.
        iBatchDefID = Integer.Parse(oDataReader.GetFieldValue(3).ToString())
        oDataReader.CloseReader()
        oDataReader = Nothing

        My.Application.Log.WriteEntry("Reading Batch Definition Data (Batch Class Name).", TraceEventType.Verbose)
        bReleaseOriginalFileName = False
        oDataReader = DBConn.GetDataReader("SELECT Name, ReleaseOriginalFileNames FROM BatchDef WHERE BatchDefID=" & iBatchDefID & ";")
        oBatchElement.SetAttribute("BatchClassName", CStr(oDataReader.GetFieldValue(0)))
        Dim iReleaseOriginalFileNames As Integer
        bReleaseOriginalFileName = False
        ' The flag may come back as a number or as text. A nonzero number gives True, "True" gives
        ' True, and anything unparsable gives False. Examples: "1" gives True, "0" gives False, ""
        ' gives False.
        If Integer.TryParse("" & oDataReader.GetFieldValue(1), iReleaseOriginalFileNames) Then
            If iReleaseOriginalFileNames <> 0 Then bReleaseOriginalFileName = True
        Else
            ' A failed Boolean.TryParse leaves the flag False, so pages get no OriginalFileName
            ' attribute.
            If Boolean.TryParse("" & oDataReader.GetFieldValue(1), bReleaseOriginalFileName) = False Then
                bReleaseOriginalFileName = False
            End If
        End If
        oDataReader.CloseReader()
        oDataReader = Nothing

        ' These reads only fill the module lists, and the XML steps below filter those lists. The
        ' reads must therefore all finish before any Get call.
        ReadIndexFields(DBConn)
        ReadTableFields(DBConn)
        ReadFolders(DBConn)
        ReadDocuments(DBConn)
        ReadPages(DBConn)

        My.Application.Log.WriteEntry("Generating Batch Fields XML.", TraceEventType.Verbose)
        ' Batch fields are not cached in a list; GetBatchIndexFields queries them directly while
        ' it builds the element.
        Dim oBatchFieldsElement As XmlElement = GetBatchIndexFields(DBConn)
        ' Each container is appended only when it has children, so empty sections are left out of
        ' the batch.
        If oBatchFieldsElement.ChildNodes.Count > 0 Then oBatchElement.AppendChild(oBatchFieldsElement)

        My.Application.Log.WriteEntry("Generating Batch Folders XML.", TraceEventType.Verbose)
        ' Called with the default FolderID 0 to get the top-level folders; their subfolders,
        ' documents and pages are nested through recursion.
        Dim oFoldersElement As XmlElement = GetFoldersElement()
        If oFoldersElement.ChildNodes.Count > 0 Then oBatchElement.AppendChild(oFoldersElement)

        My.Application.Log.WriteEntry("Generating Batch Documents XML.", TraceEventType.Verbose)
        ' With FolderID 0 this returns only the documents that are not in any folder.
        Dim oDocumentsElement As XmlElement = GetDocumentsElement()
        If oDocumentsElement.ChildNodes.Count > 0 Then oBatchElement.AppendChild(oDocumentsElement)

        My.Application.Log.WriteEntry("Generating Batch Loose Pages XML.", TraceEventType.Verbose)
        ' DocID 0 selects the loose pages. iPageCount here continues from the count of the last
        ' document written.
        Dim oPagesElement As XmlElement = GetPagesElement()
        If oPagesElement.ChildNodes.Count > 0 Then oBatchElement.AppendChild(oPagesElement)

        My.Application.Log.WriteEntry("Saving Batch XML.", TraceEventType.Verbose)
        oXMLDoc.Save(BatchXMLFileName)
        ' Once this is cleared, no Get function can be called again until a new generation starts.
        oXMLDoc = Nothing
        My.Application.LogFuncExit("GenerateBatchXML")
    End Sub

    Private Sub UpdateStatus()
        ' A percentage of -1 is passed, so only the message text in the user state reports
        ' progress.
        MainForm.BackgroundWorker1.ReportProgress(-1, String.Format("Exporting Document {0}, Page {1}", iDocumentCount, iPageCount))
    End Sub

    ''' <summary>
    ''' The PageID parse is unguarded and stops the read on bad data; the other columns keep their
    ''' defaults when they fail.
    ''' </summary>
    Private Sub ReadPages(ByRef DBConn As IKfxConnection)
        Pages.Clear()

        Dim oDataReader As IKfxDataReader = DBConn.GetDataReader("SELECT BatchPage.PageID, BatchPage.Extension, BatchPage.OriginalFileName, BatchPage.DocID FROM BatchPage WHERE (BatchPage.BatchID=" & CurrentBatchID & ") ORDER BY BatchPage.DocID, BatchPage.OrderNumber;")
        While oDataReader.IsEOF = False
            Dim oPage As New XPPage
            oPage.PageID = Integer.Parse(oDataReader.GetFieldValue(0).ToString)
            Try : oPage.Extension = oDataReader.GetFieldValue(1).ToString : Catch ex As Exception : End Try
            Try : oPage.OriginalFileName = oDataReader.GetFieldValue(2).ToString : Catch ex As Exception : End Try
            Try : oPage.DocID = Integer.Parse(oDataReader.GetFieldValue(3).ToString) : Catch ex As Exception : End Try
            Pages.Add(oPage)
            oDataReader.MoveNextRow()
        End While
        oDataReader.CloseReader()
        oDataReader = Nothing
    End Sub

    ''' <summary>
    ''' Selects the pages whose DocID equals DocumentID (0 for loose pages). Each page is counted
    ''' and reported as it is added.
    ''' </summary>
    Private Function GetPagesElement(Optional ByVal DocumentID As Integer = 0) As XmlElement
        My.Application.LogFuncEntry("GetPagesElement")
        Dim oPagesElement As XmlElement = oXMLDoc.CreateElement("Pages")
        For Each oPage As XPPage In Pages
            If oPage.DocID = DocumentID Then
                iPageCount += 1
                UpdateStatus()
                Dim oPageElement As XmlElement = oXMLDoc.CreateElement("Page")
                oPageElement.SetAttribute("ImportFileName", GetPageFileName(oPage.PageID, "" & oPage.Extension))
                ' The original name gets the same extension rule as the import file. Example:
                ' "scan01" with no extension becomes "scan01.TIF".
                If bReleaseOriginalFileName AndAlso ("" & oPage.OriginalFileName).Length > 0 Then
                    Dim sTempOriginalFileName As String = "" & oPage.OriginalFileName
                    If ("" & oPage.Extension).Length > 0 Then
                        sTempOriginalFileName = sTempOriginalFileName & "." & oPage.Extension
                    Else
                        sTempOriginalFileName = sTempOriginalFileName & ".TIF"
                    End If
                    oPageElement.SetAttribute("OriginalFileName", sTempOriginalFileName)
                End If
                oPagesElement.AppendChild(oPageElement)
            End If
        Next
        My.Application.LogFuncExit("GetPagesElement")
        Return oPagesElement
    End Function

    ''' <summary>
    ''' Loads table cells for the batch; each value is the base Value followed by any long-value
    ''' extension from BatchFieldLong.
    ''' </summary>
    Private Sub ReadTableFields(ByRef DBConn As IKfxConnection)
        TableFields.Clear()

        Dim oDataReader As IKfxDataReader = DBConn.GetDataReader("SELECT TableDef.Name, IndexField.Name AS Expr1, BatchField.[Value], BatchField.RowNumber, BatchField.FolderID, BatchField.DocID, BatchFieldLong.ValueExt FROM (((TableDef INNER JOIN IndexField ON TableDef.TableDefID = IndexField.TableDefID) INNER JOIN BatchField ON IndexField.IndexFieldID = BatchField.IndexFieldID) LEFT OUTER JOIN BatchFieldLong ON BatchField.BatchFieldID = BatchFieldLong.BatchFieldID) WHERE (BatchField.BatchID = " & CurrentBatchID & ") ORDER BY TableDef.Name, BatchField.RowNumber, IndexField.DisplayOrder;")
        While oDataReader.IsEOF = False
            Dim oTableField As New XPTableField()
            oTableField.TableName = oDataReader.GetFieldValue(0).ToString
            oTableField.FieldName = oDataReader.GetFieldValue(1).ToString
            ' RowNumber is parsed without a guard; GetTableFields uses it to split a table into
            ' rows.
            oTableField.RowNumber = Integer.Parse(oDataReader.GetFieldValue(3).ToString)
            Try
                oTableField.FieldValue = oDataReader.GetFieldValue(2).ToString
                Try
                    ' The outer join can leave ValueExt empty; if reading it fails, the base value
                    ' is kept on its own. If the base value fails, FieldValue stays "".
                    oTableField.FieldValue &= oDataReader.GetFieldValue(6).ToString
                Catch ex As Exception

                End Try
            Catch ex As Exception

            End Try
            Try
                oTableField.FolderID = Integer.Parse(oDataReader.GetFieldValue(4).ToString)
            Catch ex As Exception

            End Try
            Try
                oTableField.DocID = Integer.Parse(oDataReader.GetFieldValue(5).ToString)
            Catch ex As Exception

            End Try
            TableFields.Add(oTableField)
            oDataReader.MoveNextRow()
        End While
        oDataReader.CloseReader()
        oDataReader = Nothing
    End Sub

    ''' <summary>
    ''' Builds Tables &gt; Table(Name) &gt; TableRows &gt; TableRow &gt; IndexFields &gt; IndexField
    ''' for entries matching both IDs exactly. Example: (Items,row 1,A), (Items,row 1,B), (Items,row
    ''' 2,A) become one Table with two TableRows holding two fields and one field.
    ''' </summary>
    Private Function GetTableFields(Optional ByVal FolderID As Integer = 0, Optional ByVal DocumentID As Integer = 0) As XmlElement
        My.Application.LogFuncEntry("GetTableFields")
        Dim oTablesElement As XmlElement = oXMLDoc.CreateElement("Tables")
        Dim oTableElement As XmlElement = Nothing
        Dim oTableRowElement As XmlElement = Nothing
        Dim oIndexFieldsElement As XmlElement = Nothing
        Dim oIndexFieldElement As XmlElement = Nothing
        Dim sTableName As String = ""
        Dim iRowNumber As Integer = -1
        For Each oTableField As XPTableField In TableFields
            If oTableField.FolderID = FolderID And oTableField.DocID = DocumentID Then
                ' A table name that differs from the previous matching entry starts a new Table;
                ' this relies on the list being sorted by name.
                If oTableField.TableName <> sTableName Then
                    oTableElement = oXMLDoc.CreateElement("Table")
                    oTableRowElement = oXMLDoc.CreateElement("TableRows")
                    oTablesElement.AppendChild(oTableElement)
                    oTableElement.AppendChild(oTableRowElement)
                    sTableName = oTableField.TableName
                    ' Resetting to -1 forces a new TableRow even when the new table's first row
                    ' number equals the previous table's last one.
                    iRowNumber = -1
                    oTableElement.SetAttribute("Name", sTableName)
                End If
                If oTableField.RowNumber <> iRowNumber Then
                    ' Despite the variable name, this element is the TableRow; the IndexFields
                    ' element inside it receives the cells of that row.
                    oIndexFieldElement = oXMLDoc.CreateElement("TableRow")
                    oTableRowElement.AppendChild(oIndexFieldElement)
                    oIndexFieldsElement = oXMLDoc.CreateElement("IndexFields")
                    oIndexFieldElement.AppendChild(oIndexFieldsElement)
                    iRowNumber = oTableField.RowNumber
                End If
                Dim oIndexField As XmlElement = oXMLDoc.CreateElement("IndexField")
                oIndexField.SetAttribute("Name", oTableField.FieldName)
                oIndexField.SetAttribute("Value", oTableField.FieldValue)
                oIndexFieldsElement.AppendChild(oIndexField)
            End If
        Next
        My.Application.LogFuncExit("GetTableFields")
        Return oTablesElement
    End Function

    ''' <summary>
    ''' Loads only index fields that are not table columns (TableDefID is null), in display order,
    ''' with any long-value extension appended to the value.
    ''' </summary>
    Private Sub ReadIndexFields(ByRef DBConn As IKfxConnection)
        IndexFields.Clear()

        Dim oDataReader As IKfxDataReader = DBConn.GetDataReader("SELECT BatchField.Value, IndexField.Name, BatchFieldLong.ValueExt, BatchField.DocID, BatchField.FolderID FROM (BatchField INNER JOIN IndexField ON BatchField.IndexFieldID = IndexField.IndexFieldID) LEFT JOIN BatchFieldLong ON BatchField.BatchFieldID = BatchFieldLong.BatchFieldID WHERE (BatchField.BatchID=" & CurrentBatchID & ") AND (IndexField.TableDefID Is Null) ORDER BY IndexField.DisplayOrder;")
        ' The loop consumes every row, and the Finally always closes the reader, including when an
        ' error is rethrown or there is no row.
        Try
            While oDataReader.IsEOF = False
                Dim oIndexField As New XPIndexField
                Try
                    oIndexField.Name = oDataReader.GetFieldValue(1).ToString()
                    Dim sValue As String
                    Try
                        sValue = oDataReader.GetFieldValue(0).ToString()
                        Try : sValue &= oDataReader.GetFieldValue(2).ToString() : Catch ex As Exception : End Try
                        oIndexField.Value = sValue
                    Catch
                        oIndexField.Value = ""
                    End Try
                    Try : oIndexField.DocumentID = Integer.Parse(oDataReader.GetFieldValue(3).ToString()) : Catch ex As Exception : End Try
                    Try : oIndexField.FolderID = Integer.Parse(oDataReader.GetFieldValue(4).ToString()) : Catch ex As Exception : End Try
                    IndexFields.Add(oIndexField)
                Catch ex As Exception
                    ' Only a failure outside the inner guarded reads, such as reading the name,
                    ' reaches here and is wrapped with that message.
                    Throw New ApplicationException("Unable to extract index field name.", ex)
                Finally
                    ' The reader moves to the next row before any wrapped exception leaves this
                    ' block.
                    oDataReader.MoveNextRow()
                End Try
            End While
        Catch ex As Exception
            Throw
        Finally
            oDataReader.CloseReader()
        End Try
        oDataReader = Nothing
    End Sub

    ''' <summary>
    ''' Matches by DocumentID when it is nonzero, or by FolderID when it is nonzero. With both at 0
    ''' the returned element is empty. Example: GetIndexFields(0, 12) returns the fields of document
    ''' 12.
    ''' </summary>
    Private Function GetIndexFields(Optional ByVal FolderID As Integer = 0, Optional ByVal DocumentID As Integer = 0) As XmlElement
        My.Application.LogFuncEntry("GetIndexFields")
        Dim oIndexFieldsElement As XmlElement = oXMLDoc.CreateElement("IndexFields")
        For Each oIndexField As XPIndexField In IndexFields
            If ((DocumentID <> 0) And oIndexField.DocumentID = DocumentID) Or ((FolderID <> 0) And oIndexField.FolderID = FolderID) Then
                Dim oIndexFieldElement As XmlElement = oXMLDoc.CreateElement("IndexField")
                oIndexFieldElement.SetAttribute("Name", oIndexField.Name)
                oIndexFieldElement.SetAttribute("Value", oIndexField.Value)
                oIndexFieldsElement.AppendChild(oIndexFieldElement)
            End If
        Next
        My.Application.LogFuncExit("GetIndexFields")
        Return oIndexFieldsElement
    End Function

    ''' <summary>
    ''' When bUnreleasedOnly is set, documents already released are left out; documents are kept in
    ''' batch order.
    ''' </summary>
    Public Sub ReadDocuments(ByRef DBConn As IKfxConnection)
        Documents.Clear()


        Dim oDataReader As IKfxDataReader = _
        DBConn.GetDataReader("SELECT BatchDocument.DocID, FormDef.Name, BatchDocument.FolderID FROM BatchDocument LEFT JOIN FormDef ON BatchDocument.FormDefID = FormDef.FormDefID WHERE (BatchDocument.BatchID=" & CurrentBatchID & ")" & IIf(bUnreleasedOnly, " AND (BatchDocument.Released=0) ", " ") & "ORDER BY BatchDocument.OrderNumber;")
        While oDataReader.IsEOF = False

            Dim oKfxDocument As New XPDocument()
            oKfxDocument.DocumentID = Integer.Parse(oDataReader.GetFieldValue(0).ToString)
            oKfxDocument.FormTypeName = oDataReader.GetFieldValue(1).ToString
            ' A FolderID that cannot be parsed stays 0, which places the document at batch level.
            Try : oKfxDocument.FolderID = Integer.Parse(oDataReader.GetFieldValue(2).ToString) : Catch ex As Exception : End Try

            Documents.Add(oKfxDocument)

            oDataReader.MoveNextRow()
        End While
        oDataReader.CloseReader()
        oDataReader = Nothing

    End Sub

    ''' <summary>
    ''' For each document in FolderID, it adds the form type when present, then index fields, tables
    ''' and pages, omitting any empty section.
    ''' </summary>
    Private Function GetDocumentsElement(Optional ByVal FolderID As Integer = 0) As XmlElement
        My.Application.LogFuncEntry("GetDocumentsElement")
        Dim oDocumentsElement As XmlElement = oXMLDoc.CreateElement("Documents")
        For Each oKfxDoc As XPDocument In Documents
            If oKfxDoc.FolderID = FolderID Then
                ' The page count restarts with each document, as in BatchXMLGenerator.
                iDocumentCount += 1
                ' Document count and page count are kept together so that progress reads as page N
                ' of the current document.
                iPageCount = 0
                UpdateStatus()
                Dim oDocumentElement As XmlElement = oXMLDoc.CreateElement("Document")
                If oKfxDoc.FormTypeName <> "" Then oDocumentElement.SetAttribute("FormTypeName", oKfxDoc.FormTypeName)
                Dim oIndexFieldsElement As XmlElement = GetIndexFields(0, oKfxDoc.DocumentID)
                If oIndexFieldsElement.ChildNodes.Count > 0 Then oDocumentElement.AppendChild(oIndexFieldsElement)
                Dim oDocumentTableFieldsElement As XmlElement = GetTableFields(0, oKfxDoc.DocumentID)
                If oDocumentTableFieldsElement.ChildNodes.Count > 0 Then oDocumentElement.AppendChild(oDocumentTableFieldsElement)
                Dim oPagesElement As XmlElement = GetPagesElement(oKfxDoc.DocumentID)
                If oPagesElement.ChildNodes.Count > 0 Then oDocumentElement.AppendChild(oPagesElement)
                oDocumentsElement.AppendChild(oDocumentElement)
            End If
        Next
        My.Application.LogFuncExit("GetDocumentsElement")
        Return oDocumentsElement
    End Function

    Private Class XPFolder
        Public FolderID As Integer = 0
        Public ParentFolderID As Integer = 0
        Public FolderClassName As String = Nothing
    End Class
    Private Folders As New List(Of XPFolder)

    ''' <summary>
    ''' Loads folders in order; the inner join with FolderDef keeps only folders that have a folder
    ''' definition.
    ''' </summary>
    Private Sub ReadFolders(ByRef DBConn As IKfxConnection)
        Folders.Clear()
        Dim oDataReader As IKfxDataReader = DBConn.GetDataReader("SELECT BatchFolder.FolderID, FolderDef.Name, BatchFolder.ParentFolderID FROM BatchFolder INNER JOIN FolderDef ON BatchFolder.FolderDefID = FolderDef.FolderDefID WHERE (BatchFolder.BatchID=" & CurrentBatchID & ") ORDER BY BatchFolder.OrderNumber, BatchFolder.FolderID;")
        While oDataReader.IsEOF = False
            Dim oFolder As New XPFolder()
            oFolder.FolderClassName = CStr(oDataReader.GetFieldValue(1))
            oFolder.FolderID = Integer.Parse(oDataReader.GetFieldValue(0).ToString)
            ' A missing ParentFolderID leaves 0, which makes the folder top-level.
            If oDataReader.GetFieldValue(2) IsNot Nothing Then oFolder.ParentFolderID = Integer.Parse(oDataReader.GetFieldValue(2).ToString)

            Folders.Add(oFolder)
            oDataReader.MoveNextRow()
        End While
        oDataReader.CloseReader()
        oDataReader = Nothing
    End Sub

    ''' <summary>
    ''' Collects the direct children of FolderID first, then builds each one depth-first. Each
    ''' folder gets its index fields, tables, subfolders through recursion, then documents. Example:
    ''' folder 5 with parent 0 and folder 9 with parent 5 give Folders &gt; Folder &gt; Folders &gt;
    ''' Folder.
    ''' </summary>
    Private Function GetFoldersElement(Optional ByVal FolderID As Integer = 0) As XmlElement
        My.Application.LogFuncEntry("GetFoldersElement")
        Dim oFolders As New List(Of FolderElementClass)
        Dim oFoldersElement As XmlElement = oXMLDoc.CreateElement("Folders")
        For Each oXPFolder As XPFolder In Folders
            If oXPFolder.ParentFolderID = FolderID Then
                Dim oTempFolder As New FolderElementClass()
                oTempFolder.FolderClassName = oXPFolder.FolderClassName
                oTempFolder.FolderID = oXPFolder.FolderID
                oFolders.Add(oTempFolder)
            End If
        Next
        For Each oFolder As FolderElementClass In oFolders
            Dim oFolderElement As XmlElement = oXMLDoc.CreateElement("Folder")
            oFolderElement.SetAttribute("FolderClassName", oFolder.FolderClassName)
            oFoldersElement.AppendChild(oFolderElement)
            ' Passed only as a FolderID, so GetIndexFields matches on folder ownership alone.
            Dim oIndexFieldsElement As XmlElement = GetIndexFields(oFolder.FolderID)
            If oIndexFieldsElement.ChildNodes.Count > 0 Then oFolderElement.AppendChild(oIndexFieldsElement)
            Dim oFolderTableFieldsElement As XmlElement = GetTableFields(oFolder.FolderID)
            If oFolderTableFieldsElement.ChildNodes.Count > 0 Then oFolderElement.AppendChild(oFolderTableFieldsElement)
            Dim oFolderFoldersElement As XmlElement = GetFoldersElement(oFolder.FolderID)
            If oFolderFoldersElement.ChildNodes.Count > 0 Then oFolderElement.AppendChild(oFolderFoldersElement)
            Dim oFolderDocumentsElement As XmlElement = GetDocumentsElement(oFolder.FolderID)
            If oFolderDocumentsElement.ChildNodes.Count > 0 Then oFolderElement.AppendChild(oFolderDocumentsElement)
        Next
        My.Application.LogFuncExit("GetFoldersElement")
        Return oFoldersElement
    End Function

    ''' <summary>
    ''' Reads the batch-level user fields straight from the database and emits one BatchField per
    ''' row.
    ''' </summary>
    Private Function GetBatchIndexFields(ByRef dbconn As IKfxConnection) As XmlElement
        My.Application.LogFuncEntry("GetBatchIndexFields")
        Dim oBatchIndexFieldsElement As XmlElement = oXMLDoc.CreateElement("BatchFields")
        Dim oDataReader As IKfxDataReader = dbconn.GetDataReader("SELECT UserFldDef.Name, UserField.Value, UserFieldLong.ValueExt FROM (UserFldDef INNER JOIN UserField ON UserFldDef.UserFldDefID = UserField.UserFldDefID) LEFT JOIN UserFieldLong ON UserField.UserFieldID = UserFieldLong.UserFieldID WHERE UserField.BatchID=" & CurrentBatchID & ";")
        While oDataReader.IsEOF = False
            Dim oBatchIndexFieldElement As XmlElement = oXMLDoc.CreateElement("BatchField")
            oBatchIndexFieldElement.SetAttribute("Name", CStr(oDataReader.GetFieldValue(0)))
            ' The long extension is appended only when the base value is non-empty; otherwise the
            ' value is written as "".
            If "" & oDataReader.GetFieldValue(1) <> "" Then
                Dim sValue As String = CStr(oDataReader.GetFieldValue(1))
                Try
                    ' A missing or unreadable extension is ignored, and the base value is kept.
                    sValue = sValue & oDataReader.GetFieldValue(2)
                Catch ex As Exception

                End Try
                oBatchIndexFieldElement.SetAttribute("Value", sValue)
            Else
                oBatchIndexFieldElement.SetAttribute("Value", "")
            End If
            oBatchIndexFieldsElement.AppendChild(oBatchIndexFieldElement)
            oDataReader.MoveNextRow()
        End While
        oDataReader.CloseReader()
        oDataReader = Nothing
        My.Application.LogFuncExit("GetBatchIndexFields")
        Return oBatchIndexFieldsElement
    End Function

End Module
