' Collects one birth or death record field by field and returns it from Validate. Every text
' setter passes its value to CutToLength with a column length, a readable label and the caller's
' logs and logTemplate. Every date setter passes its value to CheckedDate in the same way, and
' DocID alone is stored as given. The setters write separate properties, so their order does not
' matter. Nothing ever resets mRecord, so each record needs a new validator.
Imports ConversionStorage.Domain

''' <summary>
''' Builds a BirthAndDeath record; text is cleaned and cut to its column, dates are checked.
''' </summary>
Public Class BirthAndDeathValidator

    ''' <summary>
    ''' The single record this validator fills. It is created with the validator, and every setter
    ''' writes into it.
    ''' </summary>
    Private mRecord As New BirthAndDeath()

    ''' <summary>
    ''' Stored without a range check, so 0 or a negative id reaches the record as passed.
    ''' </summary>
    Public Sub setDocID(ByVal iDocID As Integer)
        mRecord.DocID = iDocID
    End Sub

    Public Sub setRecordType(ByVal sRecordType As String, ByVal logs As List(Of ConversionLog), ByVal logTemplate As ConversionLog)
        ' Record type shares the 20 character width with Gender and SSN. Names and places use 100
        ' or 255.
        mRecord.RecordType = CutToLength(sRecordType, 20, "Record type", logs, logTemplate)
    End Sub

    Public Sub setLastName(ByVal sLastName As String, ByVal logs As List(Of ConversionLog), ByVal logTemplate As ConversionLog)
        mRecord.LastName = CutToLength(sLastName, 100, "Last name", logs, logTemplate)
    End Sub

    Public Sub setFirstName(ByVal sFirstName As String, ByVal logs As List(Of ConversionLog), ByVal logTemplate As ConversionLog)
        mRecord.FirstName = CutToLength(sFirstName, 100, "First name", logs, logTemplate)
    End Sub

    Public Sub setMiddleName(ByVal sMiddleName As String, ByVal logs As List(Of ConversionLog), ByVal logTemplate As ConversionLog)
        mRecord.MiddleName = CutToLength(sMiddleName, 100, "Middle name", logs, logTemplate)
    End Sub

    Public Sub setFatherName(ByVal sFatherName As String, ByVal logs As List(Of ConversionLog), ByVal logTemplate As ConversionLog)
        mRecord.FatherName = CutToLength(sFatherName, 255, "Father name", logs, logTemplate)
    End Sub

    Public Sub setMotherName(ByVal sMotherName As String, ByVal logs As List(Of ConversionLog), ByVal logTemplate As ConversionLog)
        mRecord.MotherName = CutToLength(sMotherName, 255, "Mother name", logs, logTemplate)
    End Sub

    Public Sub setGender(ByVal sGender As String, ByVal logs As List(Of ConversionLog), ByVal logTemplate As ConversionLog)
        mRecord.Gender = CutToLength(sGender, 20, "Gender", logs, logTemplate)
    End Sub

    Public Sub setSSN(ByVal sSSN As String, ByVal logs As List(Of ConversionLog), ByVal logTemplate As ConversionLog)
        mRecord.SSN = CutToLength(sSSN, 20, "SSN", logs, logTemplate)
    End Sub

    Public Sub setBirthDate(ByVal dtBirthDate As Date, ByVal logs As List(Of ConversionLog), ByVal logTemplate As ConversionLog)
        ' Birth and death dates are each checked on their own; no setter compares one with the
        ' other.
        mRecord.BirthDate = CheckedDate(dtBirthDate, "Birth date", logs, logTemplate)
    End Sub

    Public Sub setDeathDate(ByVal dtDeathDate As Date, ByVal logs As List(Of ConversionLog), ByVal logTemplate As ConversionLog)
        mRecord.DeathDate = CheckedDate(dtDeathDate, "Death date", logs, logTemplate)
    End Sub

    Public Sub setCity(ByVal sCity As String, ByVal logs As List(Of ConversionLog), ByVal logTemplate As ConversionLog)
        mRecord.City = CutToLength(sCity, 100, "City", logs, logTemplate)
    End Sub

    Public Sub setCounty(ByVal sCounty As String, ByVal logs As List(Of ConversionLog), ByVal logTemplate As ConversionLog)
        mRecord.County = CutToLength(sCounty, 100, "County", logs, logTemplate)
    End Sub

    Public Sub setPlaceOfDeath(ByVal sPlaceOfDeath As String, ByVal logs As List(Of ConversionLog), ByVal logTemplate As ConversionLog)
        ' Place of death allows 255 characters, while City and County above allow 100.
        mRecord.PlaceOfDeath = CutToLength(sPlaceOfDeath, 255, "Place of death", logs, logTemplate)
    End Sub

    Public Sub setCemetery(ByVal sCemetery As String, ByVal logs As List(Of ConversionLog), ByVal logTemplate As ConversionLog)
        mRecord.Cemetery = CutToLength(sCemetery, 255, "Cemetery", logs, logTemplate)
    End Sub

    Public Sub setPlot(ByVal sPlot As String, ByVal logs As List(Of ConversionLog), ByVal logTemplate As ConversionLog)
        mRecord.Plot = CutToLength(sPlot, 100, "Plot", logs, logTemplate)
    End Sub

    Public Sub setInformant(ByVal sInformant As String, ByVal logs As List(Of ConversionLog), ByVal logTemplate As ConversionLog)
        mRecord.Informant = CutToLength(sInformant, 255, "Informant", logs, logTemplate)
    End Sub

    ''' <summary>
    ''' Returns mRecord with no further checks, so any field never set keeps the value the
    ''' BirthAndDeath constructor gave it.
    ''' </summary>
    Public Function Validate() As BirthAndDeath
        Return mRecord
    End Function

End Class
