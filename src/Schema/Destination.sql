-- Destination database: the tables the conversion writes and reads.
-- Column names follow the ConversionStorage.Domain properties.
-- ConversionKey, ConversionLog and ConvReviewMissingDocsDB are created by Convert (frmMain.Convert.vb).

CREATE TABLE Documents (
    [DocID] int IDENTITY(1,1) NOT NULL PRIMARY KEY,
    [DepartmentID] int NULL,
    [DocNumber] varchar(50) NULL,
    [RecordDateTime] datetime NULL,
    [DocumentDate] datetime NULL,
    [ReturnTo] varchar(255) NULL,
    [ReturnAdd1] varchar(255) NULL,
    [ReturnAdd2] varchar(255) NULL,
    [ReturnCity] varchar(100) NULL,
    [ReturnState] varchar(50) NULL,
    [ReturnZip] varchar(20) NULL,
    [DateReturned] datetime NULL,
    [ReceivedFrom] varchar(255) NULL,
    [Pages] int NULL,
    [FilingFee] money NULL,
    [Consideration] money NULL,
    [CreateDateTime] datetime NULL,
    [LastModDateTime] datetime NULL,
    [Book] varchar(50) NULL,
    [Page] varchar(50) NULL,
    [Volume] varchar(50) NULL,
    [Notes] varchar(MAX) NULL,
    [ReleasedBy] varchar(255) NULL,
    [FileNumber] varchar(50) NULL,
    [ValidatedDate] datetime NULL,
    [Exempt] bit NULL,
    [Charged] bit NULL,
    [Paid] money NULL,
    [ReceiptID] int NULL
)
GO
CREATE INDEX idxDocNumber ON Documents (DocNumber, DepartmentID)
GO

CREATE TABLE DocumentInstruments (
    [DocInstrumentID] int IDENTITY(1,1) NOT NULL PRIMARY KEY,
    [DocID] int NULL,
    [InstrumentId] int NULL,
    [Book] varchar(50) NULL,
    [Page] varchar(50) NULL,
    [VolCert] varchar(50) NULL
)
GO

CREATE TABLE Parties (
    [PartyID] int IDENTITY(1,1) NOT NULL PRIMARY KEY,
    [DocID] int NULL,
    [PartyName] varchar(255) NULL,
    [PartyType] int NULL,
    [SortOrder] int NULL
)
GO

CREATE TABLE Legals (
    [LegalID] int IDENTITY(1,1) NOT NULL PRIMARY KEY,
    [DocID] int NULL,
    [SubdivisionID] int NULL,
    [Block] varchar(50) NULL,
    [Lot] varchar(50) NULL,
    [Twp] varchar(50) NULL,
    [Range] varchar(50) NULL,
    [Section] varchar(50) NULL,
    [Custom1] varchar(255) NULL,
    [Custom2] varchar(255) NULL,
    [Legal] varchar(255) NULL,
    [Notes] varchar(MAX) NULL,
    [Page] int NULL,
    [LegalSort] int NULL
)
GO

CREATE TABLE Images (
    [ImageID] int IDENTITY(1,1) NOT NULL PRIMARY KEY,
    [DocID] int NULL,
    [PageNumber] int NULL,
    [FileName] varchar(255) NULL,
    [RelativePath] varchar(255) NULL,
    [ImageType] int NULL
)
GO

CREATE TABLE Instruments (
    [InstrumentID] int IDENTITY(1,1) NOT NULL PRIMARY KEY,
    [InstrumentName] varchar(255) NULL,
    [Code] varchar(50) NULL,
    [DepartmentID] int NULL
)
GO

CREATE TABLE Subdivisions (
    [SubdivisionID] int IDENTITY(1,1) NOT NULL PRIMARY KEY,
    [SubdivisionName] varchar(255) NULL,
    [SubdivisionCode] varchar(50) NULL
)
GO

CREATE TABLE Customers (
    [CustomerID] int IDENTITY(1,1) NOT NULL PRIMARY KEY,
    [Name] varchar(255) NULL,
    [Address1] varchar(255) NULL,
    [Address2] varchar(255) NULL,
    [City] varchar(100) NULL,
    [State] varchar(50) NULL,
    [Zip] varchar(20) NULL,
    [Phone] varchar(50) NULL,
    [Fax] varchar(50) NULL,
    [EMail] varchar(255) NULL,
    [Contact] varchar(255) NULL,
    [ExternalID] varchar(50) NULL
)
GO

CREATE TABLE Receipts (
    [ReceiptID] int IDENTITY(1,1) NOT NULL PRIMARY KEY,
    [ReceiptNumber] varchar(50) NULL,
    [ReceiptDateTime] datetime NULL,
    [CreateDateTime] datetime NULL,
    [Amount] money NULL
)
GO

CREATE TABLE RelatedDocuments (
    [RelatedDocumentID] int IDENTITY(1,1) NOT NULL PRIMARY KEY,
    [DocID] int NULL,
    [RelatedDocID] int NULL,
    [RelatedDocNumber] varchar(50) NULL,
    [RelatedBook] varchar(50) NULL,
    [RelatedPage] varchar(50) NULL
)
GO

CREATE TABLE MarriageLicenses (
    [LicenseID] int IDENTITY(1,1) NOT NULL PRIMARY KEY,
    [DocID] int NULL,
    [RecordedDocID] int NULL,
    [LicenseNumber] varchar(50) NULL,
    [RecordedDate] datetime NULL,
    [RecordedBy] int NULL,
    [RecordedByTitle] varchar(100) NULL,
    [ApplicationDate] datetime NULL,
    [MarriageDate] datetime NULL,
    [CeremonyPerformedBy] varchar(255) NULL,
    [CeremonyCounty] varchar(100) NULL,
    [CeremonyCity] varchar(100) NULL,
    [CeremonyState] int NULL,
    [MarriageType] varchar(50) NULL,
    [MarriageLocation] varchar(255) NULL,
    [IssueDate] datetime NULL,
    [IssuedByCounty] varchar(100) NULL,
    [IssuedByTitle] varchar(100) NULL,
    [ResidenceStreet] varchar(255) NULL,
    [ResidenceCity] varchar(100) NULL,
    [ResidenceState] int NULL,
    [ResidenceZip] varchar(20) NULL,
    [MailToStreet] varchar(255) NULL,
    [MailToCity] varchar(100) NULL,
    [MailToState] int NULL,
    [MailToZip] varchar(20) NULL,
    [ReturnedDate] datetime NULL,
    [ReturnedBy] int NULL,
    [ReturnedByTitle] varchar(100) NULL,
    [MaritalStatus] varchar(50) NULL,
    [FiveDayWaiver] bit NULL,
    [HadCounseling] bit NULL,
    [AreApplicantsRelated] bit NULL,
    [HowRelated] varchar(255) NULL
)
GO
CREATE INDEX idxLicenseNumber ON MarriageLicenses (LicenseNumber)
GO

CREATE TABLE MarriageParties (
    [PartyID] int IDENTITY(1,1) NOT NULL PRIMARY KEY,
    [LicenseID] int NULL,
    [Type] int NULL,
    [ProofTypeID] int NULL,
    [ProofDescription] varchar(255) NULL,
    [ProofAge] int NULL,
    [FirstName] varchar(100) NULL,
    [MiddleName] varchar(100) NULL,
    [LastName] varchar(100) NULL,
    [Suffix] varchar(20) NULL,
    [AltFirstName] varchar(100) NULL,
    [AltMiddleName] varchar(100) NULL,
    [AltLastName] varchar(100) NULL,
    [BirthName] varchar(255) NULL,
    [MaidenName] varchar(100) NULL,
    [SSN] varchar(20) NULL,
    [Birthplace] varchar(255) NULL,
    [BirthCity] varchar(100) NULL,
    [BirthCounty] varchar(100) NULL,
    [POB] int NULL,
    [DOB] datetime NULL,
    [Street] varchar(255) NULL,
    [City] varchar(100) NULL,
    [State] int NULL,
    [Zip] varchar(20) NULL,
    [ResidenceCounty] varchar(100) NULL,
    [TelephoneNumber] varchar(50) NULL,
    [EmailAddress] varchar(255) NULL,
    [RaceID] int NULL,
    [Gender] varchar(20) NULL,
    [Classification] int NULL,
    [PrevMarriageLocation] varchar(255) NULL,
    [ApproximateEndDate] varchar(50) NULL,
    [EndReasonID] int NULL,
    [PreviousPartner] varchar(255) NULL,
    [DateEnded] datetime NULL,
    [MarriageCount] int NULL,
    [IsFirstMarriage] bit NULL,
    [FelonyLocation] varchar(255) NULL,
    [HasFelonyConviction] bit NULL,
    [CourtType] varchar(50) NULL,
    [College] int NULL,
    [Education] int NULL,
    [OtherNotMarried] bit NULL,
    [VoluntaryContribution] bit NULL,
    [EitherMarried] bit NULL,
    [RelatedToApplicant] bit NULL,
    [DelinquentSupport] bit NULL,
    [DivorcedLast30] bit NULL
)
GO

CREATE TABLE MarriagePartyParents (
    [ParentID] int IDENTITY(1,1) NOT NULL PRIMARY KEY,
    [PartyID] int NULL,
    [Type] int NULL,
    [FullName] varchar(255) NULL,
    [FirstName] varchar(100) NULL,
    [MiddleName] varchar(100) NULL,
    [LastName] varchar(100) NULL,
    [MaidenName] varchar(100) NULL,
    [Location] varchar(255) NULL,
    [POB] int NULL,
    [Address] varchar(255) NULL,
    [City] varchar(100) NULL,
    [State] int NULL,
    [Zip] varchar(20) NULL
)
GO

CREATE TABLE MarriageWitnesses (
    [WitnessID] int IDENTITY(1,1) NOT NULL PRIMARY KEY,
    [LicenseID] int NULL,
    [Type] int NULL,
    [Name] varchar(255) NULL,
    [Title] varchar(100) NULL,
    [Street] varchar(255) NULL,
    [City] varchar(100) NULL,
    [State] int NULL,
    [Zip] varchar(20) NULL
)
GO

CREATE TABLE CustomFieldValues (
    [FieldValueID] int IDENTITY(1,1) NOT NULL PRIMARY KEY,
    [FieldID] int NULL,
    [DocID] int NULL,
    [FieldValue] varchar(MAX) NULL
)
GO

CREATE TABLE BirthAndDeath (
    [RecordID] int IDENTITY(1,1) NOT NULL PRIMARY KEY,
    [DocID] int NULL,
    [RecordType] varchar(20) NULL,
    [LastName] varchar(100) NULL,
    [FirstName] varchar(100) NULL,
    [MiddleName] varchar(100) NULL,
    [FatherName] varchar(255) NULL,
    [MotherName] varchar(255) NULL,
    [Gender] varchar(20) NULL,
    [SSN] varchar(20) NULL,
    [BirthDate] datetime NULL,
    [DeathDate] datetime NULL,
    [City] varchar(100) NULL,
    [County] varchar(100) NULL,
    [PlaceOfDeath] varchar(255) NULL,
    [Cemetery] varchar(255) NULL,
    [Plot] varchar(100) NULL,
    [Informant] varchar(255) NULL
)
GO

CREATE TABLE Departments (
    [DepartmentID] int IDENTITY(1,1) NOT NULL PRIMARY KEY,
    [DepartmentName] varchar(100) NULL
)
GO

CREATE TABLE States (
    [StateID] int IDENTITY(1,1) NOT NULL PRIMARY KEY,
    [Abbreviation] varchar(10) NULL
)
GO

CREATE TABLE Options (
    [OptionKey] varchar(100) NOT NULL PRIMARY KEY,
    [OptionValue] varchar(MAX) NULL
)
GO

CREATE TABLE EventLogs (
    [EventLogID] int IDENTITY(1,1) NOT NULL PRIMARY KEY,
    [DocID] int NULL,
    [DocNumber] varchar(50) NULL,
    [EventType] int NULL,
    [EventDateTime] datetime NULL,
    [UserID] int NULL
)
GO

CREATE TABLE ReceiptItems (
    [ReceiptItemID] int IDENTITY(1,1) NOT NULL PRIMARY KEY,
    [ReceiptID] int NULL,
    [DocID] int NULL,
    [InstrumentID] int NULL,
    [DepartmentID] int NULL,
    [Amount] money NULL
)
GO

CREATE TABLE Transactions (
    [TransactionID] int IDENTITY(1,1) NOT NULL PRIMARY KEY,
    [ReceiptID] int NULL,
    [DocID] int NULL,
    [Amount] money NULL
)
GO

CREATE TABLE CustomFieldGroups (
    [GroupID] int IDENTITY(1,1) NOT NULL PRIMARY KEY,
    [GroupName] varchar(255) NULL
)
GO

CREATE TABLE CustomFields (
    [FieldID] int IDENTITY(1,1) NOT NULL PRIMARY KEY,
    [GroupID] int NULL,
    [FieldName] varchar(255) NULL
)
GO
