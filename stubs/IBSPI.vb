' Stand-in for the host program's IBSPI and App_Library libraries: the pre-processor interface and its enums.
Namespace IBSPI

    Public Enum enumPreProcessorType
        BYTE_STREAM_DATA
    End Enum

    Public Enum enumFileLocation
        REMOTE_DEVICE
    End Enum

    Public Interface IIBSPI
        Event GetExchangeRate As J2.J2EventArg.ReturnObjectEventHandler
    End Interface

    Public Interface IInterCompanyDataExchangePreProcessor
        ReadOnly Property PreProcessorType As enumPreProcessorType
        ReadOnly Property FileDialogFilter As String
        ReadOnly Property FileLocation As enumFileLocation
        Function PreProcessData(oDataStream As StreamReader, oDataStream2 As StreamReader, SupplierCode As String) As Dictionary(Of String, XElement)
        Sub ExportTransaction(xmlExportData As XElement, Reference As String)
    End Interface

End Namespace

Namespace App_Library

    Public Enum enumPluginSettingsType
        NONE
    End Enum

End Namespace
