' Plain data classes that DataController reads and writes by reflection. Each public property name
' is a column of the table named in the class comment, and the property list decides the columns
' of every INSERT and UPDATE, so adding or renaming a property changes that SQL. On insert, the
' property the provider names as key is left out. On update, that key becomes the WHERE column and
' every other property is written. When loading, ReadRecord copies each result column into the
' property of the same name, ignoring case, and leaves a property untouched when its column is
' NULL.
Namespace Domain

    ''' <summary>
    ''' A birth or death record (table BirthAndDeath), linked to its document by DocID.
    ''' </summary>
    Public Class BirthAndDeath
        ''' <summary>
        ''' Key: StoreBirthAndDeath leaves it out of the INSERT so the table assigns it. It is also
        ''' the WHERE column of UpdateBirthAndDeath, so it must hold the row's id, as filled by
        ''' GetBirthAndDeath, before an update.
        ''' </summary>
        Public Property RecordID As Integer
        ''' <summary>
        ''' DocID and RecordType are the two values GetBirthAndDeath matches on. It builds a probe
        ''' object with only these set and fills the rest from the found row.
        ''' </summary>
        Public Property DocID As Integer
        Public Property RecordType As String
        Public Property LastName As String
        Public Property FirstName As String
        Public Property MiddleName As String
        Public Property FatherName As String
        Public Property MotherName As String
        Public Property Gender As String
        Public Property SSN As String
        ''' <summary>
        ''' Nullable, so a missing date goes out as NULL (AddParameters sends DBNull for Nothing).
        ''' ReadRecord converts to the underlying Date type when reading.
        ''' </summary>
        Public Property BirthDate As Date?
        Public Property DeathDate As Date?
        Public Property City As String
        Public Property County As String
        Public Property PlaceOfDeath As String
        Public Property Cemetery As String
        Public Property Plot As String
        Public Property Informant As String
    End Class

    ''' <summary>
    ''' Pairs a destination DocID with the source record's keys (table ConversionKey).
    ''' </summary>
    Public Class ConversionKey
        ''' <summary>
        ''' Inserted with no key left out, so all four properties, DocID included, are written as
        ''' given.
        ''' </summary>
        Public Property DocID As Integer
        Public Property DocumentID As String
        Public Property Department As String
        Public Property AttachmentID As String
    End Class

    ''' <summary>
    ''' One row of the ConversionLog table.
    ''' </summary>
    Public Class ConversionLog
        Public Property DocID As Integer
        Public Property DocNumber As String
        Public Property ConversionSection As String
        ''' <summary>
        ''' Text of the event type. CreateLogEntry turns underscores into spaces (Invalid_Entry
        ''' becomes "Invalid Entry"), and logErrorMessages overwrites it with any text it is given.
        ''' LogException and FindDocumentsWithoutImages store the enum name unchanged.
        ''' DoConversionReport groups rows by this exact text.
        ''' </summary>
        Public Property Type As String
        Public Property Comment As String
        Public Property OriginalValue As String
        Public Property NewValue As String
        ''' <summary>
        ''' Exception message, or String.Empty from CreateLogEntry when there is none;
        ''' logErrorMessages puts its own message here instead. InnerException holds the inner
        ''' exception's full ToString text, or String.Empty.
        ''' </summary>
        Public Property Exception As String
        Public Property InnerException As String
    End Class

    ''' <summary>
    ''' The value of one custom field for a document (table CustomFieldValues).
    ''' </summary>
    Public Class CustomFieldValue
        Public Property FieldID As Integer
        Public Property DocID As Integer
        Public Property FieldValue As String
    End Class

    ''' <summary>
    ''' A customer account (table Customers).
    ''' </summary>
    Public Class Customer
        ''' <summary>
        ''' All eleven properties are inserted as columns, and any left as Nothing are stored as
        ''' NULL.
        ''' </summary>
        Public Property Name As String
        Public Property Address1 As String
        Public Property Address2 As String
        Public Property City As String
        Public Property State As String
        Public Property Zip As String
        Public Property Phone As String
        Public Property Fax As String
        Public Property EMail As String
        Public Property Contact As String
        Public Property ExternalID As String
    End Class

    ''' <summary>
    ''' A recorded document (table Documents).
    ''' </summary>
    Public Class Document
        ''' <summary>
        ''' Left out of StoreDocument's INSERT, so a value set beforehand is not stored and the
        ''' table assigns the id. UpdateDocument finds the row by it, so the document must carry its
        ''' id, for example one loaded by GetDocument.
        ''' </summary>
        Public Property DocID As Integer
        ''' <summary>
        ''' Together with DocNumber, this is the lookup key of GetDocument. DoDocCountsReport joins
        ''' it to Departments to name each department.
        ''' </summary>
        Public Property DepartmentID As Integer
        Public Property DocNumber As String
        ''' <summary>
        ''' Not nullable, unlike the other dates, so it is always sent as a value and never as NULL.
        ''' </summary>
        Public Property RecordDateTime As Date
        Public Property DocumentDate As Date?
        Public Property ReturnTo As String
        Public Property ReturnAdd1 As String
        Public Property ReturnAdd2 As String
        Public Property ReturnCity As String
        Public Property ReturnState As String
        Public Property ReturnZip As String
        Public Property DateReturned As Date?
        Public Property ReceivedFrom As String
        ''' <summary>
        ''' Value-type properties such as Pages, FilingFee and the Boolean flags are written as 0 or
        ''' False when left unset, because only Nothing becomes NULL.
        ''' </summary>
        Public Property Pages As Integer
        Public Property FilingFee As Decimal
        Public Property Consideration As Decimal
        Public Property CreateDateTime As Date?
        Public Property LastModDateTime As Date?
        Public Property Book As String
        Public Property Page As String
        Public Property Volume As String
        Public Property Notes As String
        Public Property ReleasedBy As String
        Public Property FileNumber As String
        Public Property ValidatedDate As Date?
        Public Property Exempt As Boolean
        Public Property Charged As Boolean
        Public Property Paid As Decimal
        Public Property ReceiptID As Integer
    End Class

    ''' <summary>
    ''' Links a document to its instrument, with book, page and volume (table DocumentInstruments).
    ''' </summary>
    Public Class DocumentInstrument
        ''' <summary>
        ''' Key left out by StoreDocumentInstrument, and matched by GetDocInstrument and
        ''' UpdateDocumentInstrument.
        ''' </summary>
        Public Property DocInstrumentID As Integer
        Public Property DocID As Integer
        ''' <summary>
        ''' The reports join this to Instruments.InstrumentID. ReadRecord matches columns to
        ''' properties ignoring case, so the spelling InstrumentId still loads.
        ''' </summary>
        Public Property InstrumentId As Integer
        Public Property Book As String
        Public Property Page As String
        Public Property VolCert As String
    End Class

    ''' <summary>
    ''' One page image of a document (table Images).
    ''' </summary>
    Public Class Image
        ''' <summary>
        ''' FindDocumentsWithoutImages checks this table. A document with no row here is logged as
        ''' File_Not_Found.
        ''' </summary>
        Public Property DocID As Integer
        Public Property PageNumber As Integer
        Public Property FileName As String
        Public Property RelativePath As String
        Public Property ImageType As Integer
    End Class

    ''' <summary>
    ''' An instrument type (table Instruments).
    ''' </summary>
    Public Class Instrument
        Public Property InstrumentName As String
        Public Property Code As String
    End Class

    ''' <summary>
    ''' A legal description of a document (table Legals).
    ''' </summary>
    Public Class Legal
        Public Property DocID As Integer
        Public Property SubdivisionID As Integer
        Public Property Block As String
        Public Property Lot As String
        Public Property Twp As String
        Public Property Range As String
        Public Property Section As String
        Public Property Custom1 As String
        Public Property Custom2 As String
        Public Property Legal As String
        Public Property Notes As String
        Public Property Page As Integer
        Public Property LegalSort As Integer
    End Class

    ''' <summary>
    ''' A marriage license (table MarriageLicenses). State fields hold state ids.
    ''' </summary>
    Public Class MarriageLicense
        ''' <summary>
        ''' DocID and RecordedDocID each refer to a Documents row. DoMarriageLicenseBalanceReport
        ''' counts the licenses whose DocID finds one, separately those whose RecordedDocID finds
        ''' one, and lists those whose DocID finds none.
        ''' </summary>
        Public Property DocID As Integer
        Public Property RecordedDocID As Integer
        Public Property LicenseNumber As String
        Public Property RecordedDate As Date?
        Public Property RecordedBy As Integer
        Public Property RecordedByTitle As String
        Public Property ApplicationDate As Date?
        Public Property MarriageDate As Date?
        Public Property CeremonyPerformedBy As String
        Public Property CeremonyCounty As String
        Public Property CeremonyCity As String
        Public Property CeremonyState As Integer
        Public Property MarriageType As String
        Public Property MarriageLocation As String
        Public Property IssueDate As Date?
        Public Property IssuedByCounty As String
        Public Property IssuedByTitle As String
        Public Property ResidenceStreet As String
        Public Property ResidenceCity As String
        Public Property ResidenceState As Integer
        Public Property ResidenceZip As String
        Public Property MailToStreet As String
        Public Property MailToCity As String
        Public Property MailToState As Integer
        Public Property MailToZip As String
        Public Property ReturnedDate As Date?
        Public Property ReturnedBy As Integer
        Public Property ReturnedByTitle As String
        Public Property MaritalStatus As String
        Public Property FiveDayWaiver As Boolean
        Public Property HadCounseling As Boolean
        Public Property AreApplicantsRelated As Boolean
        Public Property HowRelated As String
    End Class

    ''' <summary>
    ''' A bride or groom of a marriage license (table MarriageParties). State and POB hold state ids.
    ''' </summary>
    Public Class MarriageParty
        ''' <summary>
        ''' Nullable, so a party can be stored with a NULL LicenseID, because AddParameters sends
        ''' DBNull for Nothing.
        ''' </summary>
        Public Property LicenseID As Integer?
        Public Property Type As Integer
        Public Property ProofTypeID As Integer
        Public Property ProofDescription As String
        Public Property ProofAge As Integer
        Public Property FirstName As String
        Public Property MiddleName As String
        Public Property LastName As String
        Public Property Suffix As String
        Public Property AltFirstName As String
        Public Property AltMiddleName As String
        Public Property AltLastName As String
        Public Property BirthName As String
        Public Property MaidenName As String
        Public Property SSN As String
        Public Property Birthplace As String
        Public Property BirthCity As String
        Public Property BirthCounty As String
        Public Property POB As Integer
        Public Property DOB As Date?
        Public Property Street As String
        Public Property City As String
        Public Property State As Integer
        Public Property Zip As String
        Public Property ResidenceCounty As String
        Public Property TelephoneNumber As String
        Public Property EmailAddress As String
        Public Property RaceID As Integer
        Public Property Gender As String
        Public Property Classification As Integer
        Public Property PrevMarriageLocation As String
        Public Property ApproximateEndDate As String
        Public Property EndReasonID As Integer
        Public Property PreviousPartner As String
        Public Property DateEnded As Date?
        Public Property MarriageCount As Integer
        Public Property IsFirstMarriage As Boolean
        Public Property FelonyLocation As String
        Public Property HasFelonyConviction As Boolean
        Public Property CourtType As String
        Public Property College As Integer
        Public Property Education As Integer
        Public Property OtherNotMarried As Boolean
        Public Property VoluntaryContribution As Boolean
        Public Property EitherMarried As Boolean
        Public Property RelatedToApplicant As Boolean
        Public Property DelinquentSupport As Boolean
        Public Property DivorcedLast30 As Boolean
    End Class

    ''' <summary>
    ''' A father or mother of a marriage party (table MarriagePartyParents). State and POB hold state ids.
    ''' </summary>
    Public Class MarriagePartyParent
        Public Property PartyID As Integer
        Public Property Type As Integer
        Public Property FullName As String
        Public Property FirstName As String
        Public Property MiddleName As String
        Public Property LastName As String
        Public Property MaidenName As String
        Public Property Location As String
        Public Property POB As Integer
        Public Property Address As String
        Public Property City As String
        Public Property State As Integer
        Public Property Zip As String
    End Class

    ''' <summary>
    ''' A witness or the officient of a marriage license (table MarriageWitnesses). State holds a state id.
    ''' </summary>
    Public Class MarriageWitness
        ''' <summary>
        ''' Key left out by StoreMarriageWitnesses and matched by UpdateMarriageWitness.
        ''' GetMarriageWitness instead finds a row by LicenseID, Name and Type, then fills this from
        ''' the row so a later update can target it.
        ''' </summary>
        Public Property WitnessID As Integer
        Public Property LicenseID As Integer?
        Public Property Type As Integer
        Public Property Name As String
        Public Property Title As String
        Public Property Street As String
        Public Property City As String
        Public Property State As Integer
        Public Property Zip As String
    End Class

    ''' <summary>
    ''' A grantor or grantee of a document (table Parties).
    ''' </summary>
    Public Class Party
        ''' <summary>
        ''' DoTitlesBalancingReport counts parties per instrument by joining DocID to
        ''' DocumentInstruments with an inner join. A party whose document has no instrument link is
        ''' not counted there.
        ''' </summary>
        Public Property DocID As Integer
        Public Property PartyName As String
        Public Property PartyType As Integer
        Public Property SortOrder As Integer
    End Class

    ''' <summary>
    ''' A payment receipt (table Receipts).
    ''' </summary>
    Public Class Receipt
        Public Property ReceiptNumber As String
        Public Property ReceiptDateTime As Date
        Public Property CreateDateTime As Date
        Public Property Amount As Decimal
    End Class

    ''' <summary>
    ''' A link from a document to another document, by id or by number/book/page (table RelatedDocuments).
    ''' </summary>
    Public Class RelatedDocument
        ''' <summary>
        ''' Both RelatedDocID and the number, book and page fields are inserted as given. An unset
        ''' RelatedDocID is written as 0, not NULL.
        ''' </summary>
        Public Property DocID As Integer
        Public Property RelatedDocID As Integer
        Public Property RelatedDocNumber As String
        Public Property RelatedBook As String
        Public Property RelatedPage As String
    End Class

    ''' <summary>
    ''' A subdivision (table Subdivisions).
    ''' </summary>
    Public Class Subdivision
        Public Property SubdivisionName As String
        Public Property SubdivisionCode As String
    End Class

End Namespace
