' Stand-in for the host program's SDK: the pre-processor interfaces of namespace IBSPI.
Namespace IBSPI
    Public Interface IIBSPI
        Event GetExchangeRate(ByRef sender As Object, ByRef e As J2.J2EventArg.ReturnObjectEventArgs)
    End Interface

    Public Enum enumFileLocation
        LocationNotUsed
    End Enum

    Public Enum enumPreProcessorType
        ImportStock
    End Enum

    Public Interface IInterCompanyDataExchangePreProcessor
        ReadOnly Property FileDialogFilter As String
        ReadOnly Property FileLocation As enumFileLocation
        ReadOnly Property PreProcessorType As enumPreProcessorType
        Function PreProcessData(oDataStream As System.IO.StreamReader, oDataStream2 As System.IO.StreamReader, SupplierCode As String) As System.Collections.Generic.Dictionary(Of String, System.Xml.Linq.XElement)
        Sub ExportTransaction(xmlExportData As System.Xml.Linq.XElement, Reference As String)
    End Interface
End Namespace
