Imports ConversionStorage.Domain

''' <summary>
''' Builds an Instrument. Its logs carry the instrument name as their document number.
''' </summary>
Public Class InstrumentsValidator

    Private mInstrument As New Instrument()

    Public Sub setInstrumentName(ByVal sInstrumentName As String, ByVal logs As List(Of ConversionLog))
        mInstrument.InstrumentName = CutToLength(sInstrumentName, 255, "Instrument name", logs, LogTemplate(sInstrumentName))
    End Sub

    ''' <summary>
    ''' The code, cleaned and cut to its column; an empty code is logged.
    ''' </summary>
    Public Sub setCode(ByVal sCode As String, ByVal sInstrumentName As String, ByVal logs As List(Of ConversionLog))
        mInstrument.Code = CutToLength(sCode, 50, "Instrument code", logs, LogTemplate(sInstrumentName))
        If mInstrument.Code = String.Empty Then LogChange(logs, LogTemplate(sInstrumentName), "Instrument has no code", sCode, String.Empty, EventType.Invalid_Entry)
    End Sub

    Public Function Validate() As Instrument
        Return mInstrument
    End Function

    Private Shared Function LogTemplate(ByVal sInstrumentName As String) As ConversionLog
        Return New ConversionLog With {.DocNumber = Left(sInstrumentName, 50), .ConversionSection = ConversionSections.Instruments.ToString()}
    End Function

End Class
