Imports System.Data.SqlClient
Imports ConversionStorage.Domain

''' <summary>
''' Builds a MarriageWitness (a witness or the officient of a license); text is cleaned and cut to
''' its column, the state abbreviation becomes a state id.
''' </summary>
Public Class MarriageWitnessesValidator

    Public Enum Type
        Officient
        Witness
    End Enum

    Private mWitness As New MarriageWitness()

    Public Sub setLicenseID(ByVal iLicenseID As Integer?)
        mWitness.LicenseID = iLicenseID
    End Sub

    Public Sub setWitnessType(ByVal eWitnessType As Type)
        mWitness.Type = eWitnessType
    End Sub

    Public Sub setFullName(ByVal sFullName As String, ByVal logs As List(Of ConversionLog), ByVal logTemplate As ConversionLog)
        mWitness.Name = CutToLength(sFullName, 255, "Name", logs, logTemplate)
    End Sub

    Public Sub setTitle(ByVal sTitle As String, ByVal logs As List(Of ConversionLog), ByVal logTemplate As ConversionLog)
        mWitness.Title = CutToLength(sTitle, 100, "Title", logs, logTemplate)
    End Sub

    Public Sub setStreet(ByVal sStreet As String, ByVal logs As List(Of ConversionLog), ByVal logTemplate As ConversionLog)
        mWitness.Street = CutToLength(sStreet, 255, "Street", logs, logTemplate)
    End Sub

    Public Sub setCity(ByVal sCity As String, ByVal logs As List(Of ConversionLog), ByVal logTemplate As ConversionLog)
        mWitness.City = CutToLength(sCity, 100, "City", logs, logTemplate)
    End Sub

    ''' <summary>
    ''' A state abbreviation, stored as its state id.
    ''' </summary>
    Public Sub setState(ByVal con As SqlConnection, ByVal sState As String, ByVal logs As List(Of ConversionLog), ByVal logTemplate As ConversionLog)
        mWitness.State = StateIDOf(con, sState, "State", logs, logTemplate)
    End Sub

    Public Sub setZip(ByVal sZip As String, ByVal logs As List(Of ConversionLog), ByVal logTemplate As ConversionLog)
        mWitness.Zip = CutToLength(sZip, 20, "Zip", logs, logTemplate)
    End Sub

    ''' <summary>
    ''' The witness; Nothing when the source has no name for it.
    ''' </summary>
    Public Function Validate() As MarriageWitness
        If String.IsNullOrEmpty(mWitness.Name) Then Return Nothing
        Return mWitness
    End Function

End Class
