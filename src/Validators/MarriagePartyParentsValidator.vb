' Fills one parent record through setter calls and hands it back from Validate. Text fields go
' through CutToLength, which cleans the text, cuts it to its column width and logs any cut into
' the caller's list from logTemplate. The two state fields go through StateIDOf, which looks the
' abbreviation up over the given connection. Validate does no checking of its own, so it returns
' the record even when every field is empty. The witness and party validators instead return
' Nothing when the name is empty.
Imports System.Data.SqlClient
Imports ConversionStorage.Domain

''' <summary>
''' Builds a MarriagePartyParent (the father or mother of a party); text is cleaned and cut to its
''' column, state abbreviations become state ids.
''' </summary>
Public Class MarriagePartyParentsValidator

    ''' <summary>
    ''' The members take the values 0 and 1 in declared order, and setType stores one of them on the
    ''' record, so reordering them changes what is stored.
    ''' </summary>
    Public Enum Type
        Father
        Mother
    End Enum

    ''' <summary>
    ''' Created once with the validator, so one instance serves exactly one parent record.
    ''' </summary>
    Private mParent As New MarriagePartyParent()

    Public Sub setPartyID(ByVal iPartyID As Integer)
        mParent.PartyID = iPartyID
    End Sub

    Public Sub setType(ByVal eParentType As Type)
        mParent.Type = eParentType
    End Sub

    ''' <summary>
    ''' The full name gets 255 characters while each name part gets 100; for example, a cleaned full
    ''' name of 300 characters keeps its first 255 and adds one log entry holding both values.
    ''' </summary>
    Public Sub setFullName(ByVal sFullName As String, ByVal logs As List(Of ConversionLog), ByVal logTemplate As ConversionLog)
        mParent.FullName = CutToLength(sFullName, 255, "Full name", logs, logTemplate)
    End Sub

    Public Sub setFirstName(ByVal sFirstName As String, ByVal logs As List(Of ConversionLog), ByVal logTemplate As ConversionLog)
        mParent.FirstName = CutToLength(sFirstName, 100, "First name", logs, logTemplate)
    End Sub

    Public Sub setMiddleName(ByVal sMiddleName As String, ByVal logs As List(Of ConversionLog), ByVal logTemplate As ConversionLog)
        mParent.MiddleName = CutToLength(sMiddleName, 100, "Middle name", logs, logTemplate)
    End Sub

    Public Sub setLastName(ByVal sLastName As String, ByVal logs As List(Of ConversionLog), ByVal logTemplate As ConversionLog)
        mParent.LastName = CutToLength(sLastName, 100, "Last name", logs, logTemplate)
    End Sub

    Public Sub setMaidenName(ByVal sMaidenName As String, ByVal logs As List(Of ConversionLog), ByVal logTemplate As ConversionLog)
        mParent.MaidenName = CutToLength(sMaidenName, 100, "Maiden name", logs, logTemplate)
    End Sub

    Public Sub setLocation(ByVal sLocation As String, ByVal logs As List(Of ConversionLog), ByVal logTemplate As ConversionLog)
        mParent.Location = CutToLength(sLocation, 255, "Location", logs, logTemplate)
    End Sub

    ''' <summary>
    ''' A state abbreviation, stored as its state id.
    ''' </summary>
    Public Sub setPOB(ByVal sPOB As String, ByVal con As SqlConnection, ByVal logs As List(Of ConversionLog), ByVal logTemplate As ConversionLog)
        ' An empty abbreviation gives 0 with no log; an unknown one also gives 0 but logs "Unknown
        ' Place of birth: " followed by the cleaned text.
        mParent.POB = StateIDOf(con, sPOB, "Place of birth", logs, logTemplate)
    End Sub

    Public Sub setAddress(ByVal sAddress As String, ByVal logs As List(Of ConversionLog), ByVal logTemplate As ConversionLog)
        mParent.Address = CutToLength(sAddress, 255, "Address", logs, logTemplate)
    End Sub

    Public Sub setCity(ByVal sCity As String, ByVal logs As List(Of ConversionLog), ByVal logTemplate As ConversionLog)
        mParent.City = CutToLength(sCity, 100, "City", logs, logTemplate)
    End Sub

    ''' <summary>
    ''' A state abbreviation, stored as its state id.
    ''' </summary>
    Public Sub setState(ByVal sState As String, ByVal con As SqlConnection, ByVal logs As List(Of ConversionLog), ByVal logTemplate As ConversionLog)
        ' Same lookup as the place of birth, with "State" in the log text.
        mParent.State = StateIDOf(con, sState, "State", logs, logTemplate)
    End Sub

    Public Sub setZip(ByVal sZip As String, ByVal logs As List(Of ConversionLog), ByVal logTemplate As ConversionLog)
        ' Zip keeps only its first 20 cleaned characters, so longer postal codes are cut and
        ' logged.
        mParent.Zip = CutToLength(sZip, 20, "Zip", logs, logTemplate)
    End Sub

    Public Function Validate() As MarriagePartyParent
        Return mParent
    End Function

End Class
