Imports ConversionStorage.Domain

''' <summary>
''' Builds ConversionLog entries from a section's log template, and writes exceptions straight to
''' the ConversionLog table.
''' </summary>
Public Class ConversionLogWriter

    Private ReadOnly mSection As GlobalMethods.ConversionSections

    ''' <summary>
    ''' A writer for one conversion section.
    ''' </summary>
    Public Sub New(ByVal section As GlobalMethods.ConversionSections)
        mSection = section
    End Sub

    ''' <summary>
    ''' A new entry with the template's DocID, DocNumber and section; ex (may be Nothing) gives the
    ''' exception texts.
    ''' </summary>
    Public Shared Function CreateLogEntry(ByVal logTemplate As ConversionLog, ByVal sComment As String, ByVal ex As Exception,
                                          ByVal sOriginalValue As String, ByVal sNewValue As String,
                                          ByVal eventType As GlobalMethods.EventType) As ConversionLog
        Return New ConversionLog With {.DocID = logTemplate.DocID, .DocNumber = logTemplate.DocNumber,
            .ConversionSection = logTemplate.ConversionSection, .Type = eventType.ToString().Replace("_", " "),
            .Comment = sComment, .OriginalValue = sOriginalValue, .NewValue = sNewValue,
            .Exception = If(ex Is Nothing, String.Empty, ex.Message),
            .InnerException = If(ex Is Nothing OrElse ex.InnerException Is Nothing, String.Empty, ex.InnerException.ToString())}
    End Function

    ''' <summary>
    ''' Adds an entry for a rejected value of sFieldName: sEventType is the event type as text,
    ''' sMessage goes to the Exception column.
    ''' </summary>
    Public Shared Sub logErrorMessages(ByVal sFieldName As String, ByVal sEventType As String, ByVal sComment As String,
                                       ByVal sMessage As String, ByVal sOriginalValue As String, ByVal sNewValue As String,
                                       ByVal logs As List(Of ConversionLog), ByVal logTemplate As ConversionLog)
        Dim log As ConversionLog = CreateLogEntry(logTemplate, sFieldName & ": " & sComment, Nothing, sOriginalValue, sNewValue, GlobalMethods.EventType.Invalid_Entry)
        log.Type = sEventType
        log.Exception = sMessage
        logs.Add(log)
    End Sub

    ''' <summary>
    ''' Writes an exception to the ConversionLog table at once.
    ''' </summary>
    Public Shared Sub LogException(ByVal iDocID As Integer, ByVal sDocNumber As String, ByVal section As GlobalMethods.ConversionSections,
                                   ByVal sComment As String, ByVal ex As Exception, ByVal eventType As GlobalMethods.EventType)
        GlobalMethods.WriteConversionLog(iDocID, sDocNumber, String.Empty, String.Empty, ex.Message,
                                         If(ex.InnerException IsNot Nothing, ex.InnerException.ToString(), String.Empty),
                                         sComment, section.ToString(), eventType.ToString())
    End Sub

End Class
