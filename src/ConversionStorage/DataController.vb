Imports System.Reflection
Imports System.Text.RegularExpressions

''' <summary>
''' Reads and writes the destination database. Each provider stores to or reads from the table its
''' name says; the columns are named as the Domain properties. Every call opens its own connection
''' on the string built by CreateConnectionString.
''' </summary>
Public Class DataController

    Private Shared sConnectionString As String

    ''' <summary>
    ''' Builds and keeps the Integrated Security connection string used by every provider.
    ''' </summary>
    Public Shared Sub CreateConnectionString(ByVal server As String, ByVal database As String)
        sConnectionString = "Data Source=" & server & ";Initial Catalog=" & database & ";Integrated Security=SSPI;"
    End Sub

    ''' <summary>
    ''' Runs sSql once per record on one connection. Each @Name in sSql takes the value of the
    ''' record's property Name (Nothing as NULL).
    ''' </summary>
    Private Shared Sub ExecuteForEach(ByVal sSql As String, ByVal records As IEnumerable)
        Using con As New SqlConnection(sConnectionString)
            con.Open()
            For Each record As Object In records
                Dim cmd As New SqlCommand(sSql, con)
                AddParameters(cmd, record)
                cmd.ExecuteNonQuery()
                cmd.Dispose()
            Next
        End Using
    End Sub

    Private Shared Sub AddParameters(ByVal cmd As SqlCommand, ByVal record As Object)
        For Each paramMatch As Match In Regex.Matches(cmd.CommandText, "@(\w+)")
            If Not cmd.Parameters.Contains(paramMatch.Value) Then
                Dim value As Object = record.GetType().GetProperty(paramMatch.Groups(1).Value).GetValue(record, Nothing)
                cmd.Parameters.AddWithValue(paramMatch.Value, If(value, DBNull.Value))
            End If
        Next
    End Sub

    ''' <summary>
    ''' Names of the record's properties other than sKeyName, which are the table's columns.
    ''' </summary>
    Private Shared Function ColumnNames(ByVal record As Object, ByVal sKeyName As String) As List(Of String)
        Return record.GetType().GetProperties().Select(Function(p) p.Name).Where(Function(n) n <> sKeyName).ToList()
    End Function

    ''' <summary>
    ''' Inserts each record as one row of sTableName. sKeyName names the identity column, left out.
    ''' </summary>
    Private Shared Sub InsertRecords(ByVal sTableName As String, ByVal records As IEnumerable, Optional ByVal sKeyName As String = "")
        Dim columns As List(Of String) = Nothing
        For Each record As Object In records
            columns = ColumnNames(record, sKeyName)
            Exit For
        Next
        If columns Is Nothing Then Return
        ExecuteForEach("INSERT INTO [" & sTableName & "] ([" & String.Join("], [", columns) & "]) VALUES (@" & String.Join(", @", columns) & ")", records)
    End Sub

    ''' <summary>
    ''' Writes every property of record to the row of sTableName whose sKeyName column matches.
    ''' </summary>
    Private Shared Sub UpdateRecord(ByVal sTableName As String, ByVal record As Object, ByVal sKeyName As String)
        Dim assignments = ColumnNames(record, sKeyName).Select(Function(c) "[" & c & "] = @" & c)
        ExecuteForEach("UPDATE [" & sTableName & "] SET " & String.Join(", ", assignments) & " WHERE [" & sKeyName & "] = @" & sKeyName, {record})
    End Sub

    ''' <summary>
    ''' Runs the SELECT sSql with parameters taken from record and copies the first row's columns
    ''' into the properties of the same names. Returns record, or Nothing when no row is found.
    ''' </summary>
    Private Shared Function ReadRecord(ByVal sSql As String, ByVal record As Object) As Object
        Using con As New SqlConnection(sConnectionString)
            con.Open()
            Dim cmd As New SqlCommand(sSql, con)
            AddParameters(cmd, record)
            Using reader As SqlDataReader = cmd.ExecuteReader()
                If Not reader.Read() Then Return Nothing
                For i As Integer = 0 To reader.FieldCount - 1
                    Dim prop As PropertyInfo = record.GetType().GetProperty(reader.GetName(i), BindingFlags.Public Or BindingFlags.Instance Or BindingFlags.IgnoreCase)
                    If prop IsNot Nothing AndAlso Not reader.IsDBNull(i) Then
                        Dim propType As Type = If(Nullable.GetUnderlyingType(prop.PropertyType), prop.PropertyType)
                        prop.SetValue(record, Convert.ChangeType(reader.GetValue(i), propType), Nothing)
                    End If
                Next
            End Using
            cmd.Dispose()
        End Using
        Return record
    End Function

    Public Class ConversionLogProvider
        ''' <summary>
        ''' Stores each log as one ConversionLog row, with EventTime = now.
        ''' </summary>
        Public Shared Sub StoreConversionLogs(ByVal logs As List(Of Domain.ConversionLog))
            ExecuteForEach("INSERT INTO ConversionLog ([DocID], [DocNumber], [ConversionSection], [Type], [EventTime], [Comment], [OriginalValue], [NewValue], [Exception], [InnerException]) " &
                           "VALUES (@DocID, @DocNumber, @ConversionSection, @Type, GETDATE(), @Comment, @OriginalValue, @NewValue, @Exception, @InnerException)", logs)
        End Sub
    End Class

    Public Class ConversionKeyProvider
        ''' <summary>
        ''' Stores the pairing of a destination DocID with its source keys.
        ''' </summary>
        Public Shared Sub StoreConversionKey(ByVal key As Domain.ConversionKey)
            InsertRecords("ConversionKey", {key})
        End Sub
    End Class

    Public Class Documents
        ''' <summary>
        ''' Inserts the document; DocID is given by the table.
        ''' </summary>
        Public Shared Sub StoreDocument(ByVal document As Domain.Document)
            InsertRecords("Documents", {document}, "DocID")
        End Sub

        ''' <summary>
        ''' Loads the document with this number in this department, or Nothing.
        ''' </summary>
        Public Shared Function GetDocument(ByVal sDocNumber As String, ByVal iDeptID As Integer) As Domain.Document
            Return ReadRecord("SELECT * FROM Documents WHERE DocNumber = @DocNumber AND DepartmentID = @DepartmentID",
                              New Domain.Document With {.DocNumber = sDocNumber, .DepartmentID = iDeptID})
        End Function

        ''' <summary>
        ''' Saves every field of a loaded document to its row (by DocID).
        ''' </summary>
        Public Shared Sub UpdateDocument(ByVal document As Domain.Document)
            UpdateRecord("Documents", document, "DocID")
        End Sub
    End Class

    Public Class DocumentInstruments
        ''' <summary>
        ''' Inserts the link between a document and its instrument.
        ''' </summary>
        Public Shared Sub StoreDocumentInstrument(ByVal docInstrument As Domain.DocumentInstrument)
            InsertRecords("DocumentInstruments", {docInstrument}, "DocInstrumentID")
        End Sub

        ''' <summary>
        ''' Loads the DocumentInstruments row with this DocInstrumentID, or Nothing.
        ''' </summary>
        Public Shared Function GetDocInstrument(ByVal iDocInstrumentID As Integer) As Domain.DocumentInstrument
            Return ReadRecord("SELECT * FROM DocumentInstruments WHERE DocInstrumentID = @DocInstrumentID",
                              New Domain.DocumentInstrument With {.DocInstrumentID = iDocInstrumentID})
        End Function

        ''' <summary>
        ''' Saves every field of a loaded document instrument to its row.
        ''' </summary>
        Public Shared Sub UpdateDocumentInstrument(ByVal docInstrument As Domain.DocumentInstrument)
            UpdateRecord("DocumentInstruments", docInstrument, "DocInstrumentID")
        End Sub
    End Class

    Public Class Parties
        ''' <summary>
        ''' Inserts a grantor or grantee of a document.
        ''' </summary>
        Public Shared Sub StoreParty(ByVal party As Domain.Party)
            InsertRecords("Parties", {party})
        End Sub
    End Class

    Public Class legals
        ''' <summary>
        ''' Inserts a legal description of a document.
        ''' </summary>
        Public Shared Sub StoreLegal(ByVal legal As Domain.Legal)
            InsertRecords("Legals", {legal})
        End Sub
    End Class

    Public Class Images
        ''' <summary>
        ''' Inserts one page image of a document.
        ''' </summary>
        Public Shared Sub StoreImage(ByVal image As Domain.Image)
            InsertRecords("Images", {image})
        End Sub
    End Class

    Public Class Instruments
        ''' <summary>
        ''' Inserts an instrument type.
        ''' </summary>
        Public Shared Sub StoreInstrument(ByVal instrument As Domain.Instrument)
            InsertRecords("Instruments", {instrument})
        End Sub
    End Class

    Public Class Subdivisions
        ''' <summary>
        ''' Inserts a subdivision.
        ''' </summary>
        Public Shared Sub StoreSubdivision(ByVal subdivision As Domain.Subdivision)
            InsertRecords("Subdivisions", {subdivision})
        End Sub
    End Class

    Public Class Customers
        ''' <summary>
        ''' Inserts a customer.
        ''' </summary>
        Public Shared Sub StoreCustomer(ByVal customer As Domain.Customer)
            InsertRecords("Customers", {customer})
        End Sub
    End Class

    Public Class receipt
        ''' <summary>
        ''' Inserts a receipt; ReceiptID is given by the table.
        ''' </summary>
        Public Shared Sub StoreReceipt(ByVal receipt As Domain.Receipt)
            InsertRecords("Receipts", {receipt})
        End Sub
    End Class

    Public Class relatedDocs
        ''' <summary>
        ''' Inserts a link from a document to a related document.
        ''' </summary>
        Public Shared Sub StoreRelatedDoc(ByVal relatedDoc As Domain.RelatedDocument)
            InsertRecords("RelatedDocuments", {relatedDoc})
        End Sub
    End Class

    Public Class MarriageLicense
        ''' <summary>
        ''' Inserts a marriage license; LicenseID is given by the table.
        ''' </summary>
        Public Shared Sub StoreLicense(ByVal license As Domain.MarriageLicense)
            InsertRecords("MarriageLicenses", {license})
        End Sub
    End Class

    Public Class MarriageParty
        ''' <summary>
        ''' Inserts a bride or groom; PartyID is given by the table.
        ''' </summary>
        Public Shared Sub StoreMarriageParty(ByVal party As Domain.MarriageParty)
            InsertRecords("MarriageParties", {party})
        End Sub

        ''' <summary>
        ''' Inserts a bride or groom, as StoreMarriageParty.
        ''' </summary>
        Public Shared Sub StoreMarriageParties(ByVal party As Domain.MarriageParty)
            StoreMarriageParty(party)
        End Sub
    End Class

    Public Class MarriagePartyParent
        ''' <summary>
        ''' Inserts each parent of a marriage party.
        ''' </summary>
        Public Shared Sub StoreMarriagePartyParents(ByVal parents As List(Of Domain.MarriagePartyParent))
            InsertRecords("MarriagePartyParents", parents)
        End Sub
    End Class

    Public Class MarriageWitness
        ''' <summary>
        ''' Loads the witness of this license with this name and type, or Nothing.
        ''' </summary>
        Public Shared Function GetMarriageWitness(ByVal licenseID As Integer?, ByVal sName As String, ByVal iType As Integer) As Domain.MarriageWitness
            Return ReadRecord("SELECT * FROM MarriageWitnesses WHERE LicenseID = @LicenseID AND Name = @Name AND Type = @Type",
                              New Domain.MarriageWitness With {.LicenseID = licenseID, .Name = sName, .Type = iType})
        End Function

        ''' <summary>
        ''' Saves every field of a loaded witness to its row (by WitnessID).
        ''' </summary>
        Public Shared Sub UpdateMarriageWitness(ByVal witness As Domain.MarriageWitness)
            UpdateRecord("MarriageWitnesses", witness, "WitnessID")
        End Sub

        ''' <summary>
        ''' Inserts each witness of a license.
        ''' </summary>
        Public Shared Sub StoreMarriageWitnesses(ByVal witnesses As List(Of Domain.MarriageWitness))
            InsertRecords("MarriageWitnesses", witnesses, "WitnessID")
        End Sub
    End Class

    Public Class CustomFieldValue
        ''' <summary>
        ''' Inserts the value of one custom field of a document.
        ''' </summary>
        Public Shared Sub StoreCustomFieldValue(ByVal fieldValue As Domain.CustomFieldValue)
            InsertRecords("CustomFieldValues", {fieldValue})
        End Sub
    End Class

    ''' <summary>
    ''' Birth and death records. A property, not a nested type, so that BirthAndDeath stays the Domain
    ''' entity in files importing both ConversionStorage.Domain and ConversionStorage.DataController.
    ''' </summary>
    Public Shared ReadOnly Property BirthAndDeath As New BirthAndDeathProvider

    Public Class BirthAndDeathProvider
        ''' <summary>
        ''' Loads the record of this type ("Birth" or "Death") for this document, or Nothing.
        ''' </summary>
        Public Function GetBirthAndDeath(ByVal iDocID As Integer, ByVal sRecordType As String) As Domain.BirthAndDeath
            Return ReadRecord("SELECT * FROM BirthAndDeath WHERE DocID = @DocID AND RecordType = @RecordType",
                              New Domain.BirthAndDeath With {.DocID = iDocID, .RecordType = sRecordType})
        End Function

        ''' <summary>
        ''' Saves every field of a loaded record to its row (by RecordID).
        ''' </summary>
        Public Sub UpdateBirthAndDeath(ByVal record As Domain.BirthAndDeath)
            UpdateRecord("BirthAndDeath", record, "RecordID")
        End Sub

        ''' <summary>
        ''' Inserts a birth or death record.
        ''' </summary>
        Public Sub StoreBirthAndDeath(ByVal record As Domain.BirthAndDeath)
            InsertRecords("BirthAndDeath", {record}, "RecordID")
        End Sub
    End Class

End Class
