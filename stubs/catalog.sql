-- Stand-in batch catalog for the capture system's database (see KfxDb.vb): the tables and columns
-- that the program's queries name, with Queue and Status as text for the batch list, and a small
-- sample. Under file storage each batch's database file holds the same tables.
CREATE TABLE BatchDef (BatchDefID INTEGER PRIMARY KEY, Name TEXT, ReleaseOriginalFileNames);
CREATE TABLE Batch (BatchID INTEGER PRIMARY KEY, Name TEXT, Description TEXT, Priority INTEGER, BatchDefID INTEGER, Queue TEXT, Status TEXT);
CREATE TABLE UserFldDef (UserFldDefID INTEGER PRIMARY KEY, Name TEXT);
CREATE TABLE UserField (UserFieldID INTEGER PRIMARY KEY, UserFldDefID INTEGER, BatchID INTEGER, Value TEXT);
CREATE TABLE UserFieldLong (UserFieldID INTEGER, ValueExt TEXT);
CREATE TABLE TableDef (TableDefID INTEGER PRIMARY KEY, Name TEXT);
CREATE TABLE IndexField (IndexFieldID INTEGER PRIMARY KEY, Name TEXT, TableDefID INTEGER, DisplayOrder INTEGER);
CREATE TABLE FolderDef (FolderDefID INTEGER PRIMARY KEY, Name TEXT);
CREATE TABLE FormDef (FormDefID INTEGER PRIMARY KEY, Name TEXT);
CREATE TABLE BatchFolder (FolderID INTEGER PRIMARY KEY, BatchID INTEGER, FolderDefID INTEGER, ParentFolderID INTEGER, OrderNumber INTEGER);
CREATE TABLE BatchDocument (DocID INTEGER PRIMARY KEY, BatchID INTEGER, FormDefID INTEGER, FolderID INTEGER, OrderNumber INTEGER, Released INTEGER NOT NULL DEFAULT 0);
CREATE TABLE BatchPage (PageID INTEGER PRIMARY KEY, BatchID INTEGER, DocID INTEGER, OrderNumber INTEGER, Extension TEXT, OriginalFileName TEXT);
CREATE TABLE BatchField (BatchFieldID INTEGER PRIMARY KEY, BatchID INTEGER, IndexFieldID INTEGER, FolderID INTEGER, DocID INTEGER, RowNumber INTEGER, [Value] TEXT);
CREATE TABLE BatchFieldLong (BatchFieldID INTEGER, ValueExt TEXT);

INSERT INTO BatchDef VALUES (1, 'Invoices', 1), (2, 'Correspondence', 'False');
INSERT INTO Batch VALUES
 (1, 'Invoices 2026-11-02', 'November invoices', 5, 1, 'Validation', 'Ready'),
 (2, 'Invoices 2026-11-03', NULL, 5, 1, 'Scan', 'In Progress'),
 (3, 'Letters week 45', 'Incoming post', 3, 2, 'Validation', 'Suspended'),
 (30, 'Letters week 46', NULL, 3, 2, 'Export', 'Error');
INSERT INTO UserFldDef VALUES (1, 'Region'), (2, 'Comment');
INSERT INTO UserField VALUES (1, 1, 1, 'North'), (2, 2, 1, 'Checked by the night shift, '), (3, 1, 3, 'South');
INSERT INTO UserFieldLong VALUES (2, 'who found two pages out of order and put them back.');
INSERT INTO TableDef VALUES (1, 'Line Items');
INSERT INTO IndexField VALUES (1, 'Vendor Name', NULL, 1), (2, 'Invoice Number', NULL, 1), (3, 'Notes', NULL, 2),
 (4, 'Item', 1, 3), (5, 'Amount', 1, 4), (6, 'Sender', NULL, 1);
INSERT INTO FolderDef VALUES (1, 'Vendor'), (2, 'Invoice Set');
INSERT INTO FormDef VALUES (1, 'Invoice'), (2, 'Letter');
INSERT INTO BatchFolder VALUES (1, 1, 1, NULL, 1), (2, 1, 2, 1, 1);
INSERT INTO BatchDocument VALUES (1, 1, 1, 2, 1, 0), (2, 1, 1, NULL, 2, 1), (3, 2, 1, NULL, 1, 0), (4, 3, 2, NULL, 1, 0);
INSERT INTO BatchPage VALUES
 (1, 1, 1, 1, 'tif', 'scan0001'), (2, 1, 1, 2, 'tif', 'scan0002'), (3, 1, 2, 3, NULL, 'scan0003'), (4, 1, NULL, 4, 'jpg', NULL),
 (5, 2, 3, 1, NULL, NULL), (250, 3, 4, 1, 'tif', 'letter1'), (251, 30, NULL, 1, 'tif', NULL);
INSERT INTO BatchField VALUES
 (1, 1, 1, 1, NULL, NULL, 'Acme Supplies'),
 (2, 1, 2, NULL, 1, NULL, 'INV-1001'),
 (3, 1, 3, NULL, 1, NULL, 'Paid in part; '),
 (4, 1, 4, NULL, 1, 0, 'Paper'), (5, 1, 5, NULL, 1, 0, '12.50'),
 (6, 1, 4, NULL, 1, 1, 'Toner'), (7, 1, 5, NULL, 1, 1, '80.00'),
 (8, 1, 2, NULL, 2, NULL, 'INV-1002'),
 (9, 3, 6, NULL, 4, NULL, 'J. Smith');
INSERT INTO BatchFieldLong VALUES (3, 'the rest is due at the end of the month.');
