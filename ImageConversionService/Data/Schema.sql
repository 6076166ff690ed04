-- The document database that Data.dDocuments reads and writes. stubs/SqlServer runs this file on a
-- new database file; a real SQL Server takes it too.
CREATE TABLE tblDocument (
    DocumentID int IDENTITY(1,1) NOT NULL PRIMARY KEY,
    SourceTableName nvarchar(100) NULL DEFAULT '',
    SourceTableID int NOT NULL DEFAULT 0,
    DocumentShare nvarchar(1000) NULL DEFAULT '',
    DocumentPath nvarchar(2500) NULL DEFAULT '',
    DocumentExtension nvarchar(50) NULL DEFAULT '',
    DocumentImage varbinary(max) NULL,
    DocumentSequence int NOT NULL DEFAULT 0,
    PageSequence int NOT NULL DEFAULT 0,
    OriginalDocumentShare nvarchar(1000) NULL DEFAULT '',
    OriginalDocumentPath nvarchar(2500) NULL DEFAULT '',
    OriginalDocumentExtension nvarchar(50) NULL DEFAULT '',
    OriginalDocumentImage varbinary(max) NULL,
    eRecordID int NULL,
    Conformance nvarchar(50) NULL,
    OCRed bit NOT NULL DEFAULT 0,
    PageCount int NOT NULL DEFAULT 0,
    HiddenPages nvarchar(max) NULL,
    CreateByUserID int NOT NULL DEFAULT 0,
    CreateDate datetime NOT NULL DEFAULT (GETDATE()),
    ModifyByUserID int NOT NULL DEFAULT 0,
    ModifyDate datetime NOT NULL DEFAULT (GETDATE())
);

CREATE TABLE tblsetting (
    settingkey nvarchar(100) NOT NULL PRIMARY KEY,
    settingvalue nvarchar(1000) NULL
);

INSERT INTO tblsetting (settingkey, settingvalue) VALUES ('StoreDocumentsAsPdfA', 'false');

CREATE TABLE tblDocumentEndorsement (
    DocumentEndorsementID int IDENTITY(1,1) NOT NULL PRIMARY KEY,
    DocumentID int NOT NULL DEFAULT 0,
    EndorsementID int NOT NULL DEFAULT 0,
    EndorsementText nvarchar(max) NULL,
    XLoc int NOT NULL DEFAULT 0,
    YLoc int NOT NULL DEFAULT 0,
    FontSize int NOT NULL DEFAULT 0,
    FontName nvarchar(100) NULL,
    TextColor nvarchar(50) NULL,
    AnnotationTextDirection nvarchar(50) NULL,
    AddWhiteSpace bit NOT NULL DEFAULT 0,
    PreserveOriginalImageDimensions bit NOT NULL DEFAULT 0,
    PageSideToApplyAnnotation nvarchar(50) NULL,
    SequenceNumber int NOT NULL DEFAULT 0,
    Page int NOT NULL DEFAULT 0,
    CreateByUserID int NOT NULL DEFAULT 0,
    CreateDate datetime NOT NULL DEFAULT (GETDATE()),
    ModifyByUserID int NOT NULL DEFAULT 0,
    ModifyDate datetime NOT NULL DEFAULT (GETDATE())
);

CREATE TABLE tblcitation (
    casedocketid int NOT NULL
);

CREATE TABLE tblCaseDocket (
    CaseDocketID int NOT NULL PRIMARY KEY,
    DocumentCount int NOT NULL DEFAULT 0
);
GO

-- Gives the share and the file name for one page image of a document. The share is the tblsetting
-- row ImageUNC (NULL while that row is missing); the file name, relative to it, is
-- SourceTableName/SourceTableID/DocumentID-PageNumber.DocumentExtension. The '-' before the page
-- number is what the bratador naming rule keeps when it renumbers a name on a clash.
CREATE PROCEDURE SetImagePath
    @SourceTableName nvarchar(100),
    @SourceTableID int,
    @ImageAccessType nvarchar(50),
    @DocumentID int,
    @DocumentExtension nvarchar(50),
    @PageNumber int,
    @ImageUNC nvarchar(1000) OUTPUT,
    @FileName nvarchar(2500) OUTPUT
AS
BEGIN
    SET NOCOUNT ON;
    SELECT @ImageUNC = settingvalue FROM tblsetting WHERE settingkey = 'ImageUNC';
    SET @FileName = @SourceTableName + '/' + CAST(@SourceTableID AS nvarchar(20)) + '/' + CAST(@DocumentID AS nvarchar(20)) + '-' + CAST(@PageNumber AS nvarchar(20)) + '.' + @DocumentExtension;
END
GO
