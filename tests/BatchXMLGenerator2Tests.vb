''' <summary>
''' Exports batch 100 through MainForm's Export and checks where each of its parts lands in the
''' written XML. BatchSQL adds that batch on top of the sample catalog. The first test reads the
''' XML's structure and values, and the second rewrites the batch class's ReleaseOriginalFileNames
''' before each of its four exports.
''' </summary>
Public Class BatchXMLGenerator2Tests
    Inherits ProgramTest

    ' Batch 100 in class 100: a long batch field; folder Outer holding a field, two tables (rows
    ' given out of order), folder Inner and an unreleased document with one page; a released
    ' document and loose page 400 at batch level.
    Private Const BatchSQL As String = "
INSERT INTO BatchDef VALUES (100, 'Rules', 1);
INSERT INTO Batch VALUES (100, 'Rules', NULL, 1, 100, 'Scan', 'Ready');
INSERT INTO UserFldDef VALUES (100, 'Long');
INSERT INTO UserField VALUES (100, 100, 100, 'first half, ');
INSERT INTO UserFieldLong VALUES (100, 'second half');
INSERT INTO TableDef VALUES (100, 'T1'), (101, 'T2');
INSERT INTO IndexField VALUES (100, 'F', NULL, 1), (101, 'A', 100, 1), (102, 'B', 100, 2), (103, 'C', 101, 1);
INSERT INTO FolderDef VALUES (100, 'Outer'), (101, 'Inner');
INSERT INTO BatchFolder VALUES (100, 100, 100, NULL, 1), (101, 100, 101, 100, 1);
INSERT INTO BatchDocument VALUES (100, 100, 1, 100, 1, 0), (101, 100, 1, NULL, 2, 1);
INSERT INTO BatchField VALUES (100, 100, 100, 100, NULL, NULL, 'outer'), (101, 100, 102, 100, NULL, 1, 'b1'),
 (102, 100, 101, 100, NULL, 1, 'a1'), (103, 100, 103, 100, NULL, 0, 'c0'), (104, 100, 101, 100, NULL, 0, 'a0');
INSERT INTO BatchPage VALUES (400, 100, NULL, 2, NULL, NULL), (100, 100, 100, 1, 'tif', 'scan');"

    ''' <summary>
    ''' DoWork names the file by the batch ID in hex padded to eight digits, so 100 becomes
    ''' 00000064.
    ''' </summary>
    Private Function ExportBatch100() As XmlDocument
        Export({"100"})
        Return LoadXml("00000064.xml")
    End Function

    ''' <summary>
    ''' Joining the direct children's names keeps their order, so the asserts below check order as
    ''' well as presence.
    ''' </summary>
    Private Function ChildNames(ByVal oNode As XmlNode) As String
        Return String.Join(",", oNode.ChildNodes.Cast(Of XmlNode)().Select(Function(oChild) oChild.Name))
    End Function

    <Fact>
    Public Sub GenerateBatchXML2_WritesFieldsFoldersTablesDocumentsAndPagesInTheirPlaces()
        NewCatalog(BatchSQL)
        Dim oBatch As XmlNode = ExportBatch100().SelectSingleNode("/ImportSession/Batches/Batch")
        ' Export leaves the credentials option off unless asked, so the session carries no UserID.
        Assert.Null(oBatch.SelectSingleNode("../../@UserID"))
        Assert.Equal("BatchFields,Folders,Documents,Pages", ChildNames(oBatch))
        ' The value is the UserField text followed by its UserFieldLong text.
        Assert.Equal("first half, second half", oBatch.SelectSingleNode("BatchFields/BatchField[@Name='Long']/@Value").Value)

        Dim oOuter As XmlNode = oBatch.SelectSingleNode("Folders/Folder[@FolderClassName='Outer']")
        Assert.Equal("IndexFields,Tables,Folders,Documents", ChildNames(oOuter))
        Assert.Equal("Inner", oOuter.SelectSingleNode("Folders/Folder/@FolderClassName").Value)
        Dim sTables As String = String.Join(" ", oOuter.SelectNodes("Tables/Table").Cast(Of XmlNode)().Select(
            Function(oTable) oTable.Attributes("Name").Value & "[" & String.Join("|", oTable.SelectNodes("TableRows/TableRow").Cast(Of XmlNode)().Select(
                Function(oRow) String.Join(",", oRow.SelectNodes("IndexFields/IndexField").Cast(Of XmlNode)().Select(
                    Function(oField) oField.Attributes("Name").Value & "=" & oField.Attributes("Value").Value)))) & "]"))
        ' Rows group by the BatchField row number, so a0 (row 0) comes before a1 and b1 (row 1)
        ' though its ID is higher; A precedes B within a row by their IndexField order, 1 and 2.
        Assert.Equal("T1[A=a0|A=a1,B=b1] T2[C=c0]", sTables)

        Dim sBatchFolder As String = Path.Combine(ServerPath, "00000064")
        Assert.Equal(Path.Combine(sBatchFolder, "200", "100.tif"), oOuter.SelectSingleNode("Documents/Document/Pages/Page/@ImportFileName").Value)
        ' The released document stays without the unreleased-only option.
        Assert.Equal(1, oBatch.SelectNodes("Documents/Document").Count)
        ' Page 400 has no extension in its row, and the expected name ends in upper-case TIF.
        Assert.Equal(Path.Combine(sBatchFolder, "600", "400.TIF"), oBatch.SelectSingleNode("Pages/Page/@ImportFileName").Value)
    End Sub

    <Fact>
    Public Sub OriginalFileName_IsWrittenOnlyWhenTheBatchClassReleasesOriginalNames_AsANumberOrAsText()
        NewCatalog(BatchSQL)
        Dim sCatalog As String = Path.Combine(ServerPath, "ACSystem.db")
        ' Each pair gives the column value as a number or as text, and the attribute expected;
        ' Nothing means the attribute must be absent, which ?. yields when no node is found.
        For Each oCase In {Tuple.Create("1", "scan.tif"), Tuple.Create("0", CStr(Nothing)), Tuple.Create("'True'", "scan.tif"), Tuple.Create("'False'", CStr(Nothing))}
            ' Each case exports afresh and overwrites 00000064.xml, so every assert reads that
            ' case's output.
            Execute(sCatalog, "UPDATE BatchDef SET ReleaseOriginalFileNames = " & oCase.Item1 & " WHERE BatchDefID = 100;")
            Assert.Equal(oCase.Item2, ExportBatch100().SelectSingleNode("//Document/Pages/Page/@OriginalFileName")?.Value)
        Next
    End Sub
End Class
