Namespace Global.ConversionCommon

    Public Module ConversionLogExtensions

        ''' <summary>
        ''' Stores the logs in the ConversionLog table (DataController.ConversionLogProvider).
        ''' </summary>
        <System.Runtime.CompilerServices.Extension()>
        Public Sub StoreConversionLogs(ByVal logs As List(Of ConversionStorage.Domain.ConversionLog))
            ConversionStorage.DataController.ConversionLogProvider.StoreConversionLogs(logs)
        End Sub

    End Module

End Namespace
