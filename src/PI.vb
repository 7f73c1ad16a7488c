' Turns a supplier's XLSX price list into two XML row sets for a host's inter-company stock
' import. The host calls PreProcessData with a file-backed stream. PreProcessStockData then gets
' the plugin settings through the SettingsAction event and an exchange rate through the
' GetExchangeRate event. COOPImportXLSX reads the worksheet into a DataTable with GetCellValue,
' and each table row becomes a StockBC row and a Stocks row. The other members supply plugin
' metadata and a settings editor, which stores its changes through the same SettingsAction event
' used by the import.
Imports J2

Public Class PI
    Implements J2BasePI.iJ2BasePI
    Implements IBSPI.IIBSPI
    Implements J2BasePI.iJ2BaseSettingsPI
    Implements J2BasePI.iLogMessages
    Implements IBSPI.IInterCompanyDataExchangePreProcessor

    ''' <summary>
    ''' Raised by PreProcessStockData with the source currency as the payload. The handler sets
    ''' Cancel to report that no rate exists; otherwise it puts the rate in ReturnObject.
    ''' </summary>
    Public Event GetExchangeRate(ByRef sender As Object, ByRef e As J2.J2EventArg.ReturnObjectEventArgs) Implements IBSPI.IIBSPI.GetExchangeRate

    ''' <summary>
    ''' Offers both xlsx and xml. PreProcessData accepts both extensions, but PreProcessStockData
    ''' raises NotImplementedException for xml, so only xlsx files produce output.
    ''' </summary>
    Public ReadOnly Property FileDialogFilter As String Implements IBSPI.IInterCompanyDataExchangePreProcessor.FileDialogFilter
        Get
            Return "Excel File (*.xlsx)|*.xlsx|XML Spreadsheet (*.xml)|*.xml"
        End Get
    End Property

    Public ReadOnly Property FileLocation As IBSPI.enumFileLocation Implements IBSPI.IInterCompanyDataExchangePreProcessor.FileLocation
        Get
            Return IBSPI.enumFileLocation.LocationNotUsed
        End Get
    End Property

    ''' <summary>
    ''' Fixed at ImportStock, since no member assigns it.
    ''' </summary>
    Private _PreProcessorType As IBSPI.enumPreProcessorType = IBSPI.enumPreProcessorType.ImportStock

    Public ReadOnly Property PreProcessorType As IBSPI.enumPreProcessorType Implements IBSPI.IInterCompanyDataExchangePreProcessor.PreProcessorType
        Get
            Return _PreProcessorType
        End Get
    End Property

    ''' <summary>
    ''' PreProcesses a single import file
    ''' </summary>
    Public Function PreProcessData(oDataStream As System.IO.StreamReader, oDataStream2 As System.IO.StreamReader, SupplierCode As String) As System.Collections.Generic.Dictionary(Of String, System.Xml.Linq.XElement) Implements IBSPI.IInterCompanyDataExchangePreProcessor.PreProcessData
        ' A Nothing stream is rejected before any type or extension check runs.
        If oDataStream Is Nothing Then Throw New System.Exception("DataStream is empty!")

        If oDataStream IsNot Nothing Then
            ' Only the file name is taken from the stream; the reader's contents are never read.
            ' The runtime type name must match FileStream exactly, ignoring case, because the
            ' workbook is reopened by path.
            If oDataStream.BaseStream.GetType.Name.ToUpperInvariant = GetType(System.IO.FileStream).Name.ToUpperInvariant Then
                Dim f As New System.IO.FileInfo(DirectCast(oDataStream.BaseStream, System.IO.FileStream).Name)
                ' FileInfo.Extension includes the dot, so a name such as "prices.XLSX" matches
                ' without regard to case.
                If f.Extension.Equals(".xml", StringComparison.InvariantCultureIgnoreCase) OrElse f.Extension.Equals(".xlsx", StringComparison.InvariantCultureIgnoreCase) Then
                    Return PreProcessStockData(f.FullName, SupplierCode)
                Else
                    Throw New NotImplementedException("Files of extension type '{0}' are not implemented!".FormatWith(f.Extension))
                End If
            Else
                Throw New NotImplementedException("Data Streams of type '{0}' are not implemented!".FormatWith(oDataStream.BaseStream.GetType.FullName))
            End If
        Else
            Throw New J2.J2Errors.myAppException("No import file!")
        End If
    End Function

    Private Function PreProcessStockData(ExcelFileName As String, SupplierCode As String) As Dictionary(Of String, System.Xml.Linq.XElement)
        Dim oPISettings As clsPluginSettings = Nothing
        ' Reads the stored settings under the key "General", which is the same key EditSettings
        ' writes.
        Dim e As New J2BasePI.PluginSettingsEventArgs With {.SettingAction = J2BasePI.PluginSettingsEventArgs.enumSettingAction.GetSetting, .Plugin = Me, .SettingName = "General"}
        RaiseSettingAction(e)
        If e.SettingValue IsNot Nothing Then
            oPISettings = clsPluginSettings.DeserializeFromXML(e.SettingValue)
        Else
            Throw New Exception("Could not get Settigns for this Plugin!")
        End If

        Dim oExchangeRate As New J2.J2EventArg.ReturnObjectEventArgs(oPISettings.SourceCurrency)
        RaiseEvent GetExchangeRate(Me, oExchangeRate)
        ' A Cancel set by the handler aborts the whole import before the file is opened.
        If oExchangeRate.Cancel Then Throw New Exception("Did not get Exchange Rate for '{0}'".FormatWith(oPISettings.SourceCurrency))
        ' This fails unless the host returned a boxed Decimal.
        ' It is the base currency amount of one unit of the source currency: each price is multiplied by it.
        Dim oExchangeRateAmount As Decimal = DirectCast(oExchangeRate.ReturnObject, Decimal)

        ' Fails before any file is read if the settings have no location code.
        If oPISettings.LocationCode.IsNullOrEmpty Then Throw New Exception("Location Code is not set in the Settings for this Plugin!")

        Dim dt As DataTable
        ' Dispatches on the path suffix without a dot. Of the two extensions PreProcessData lets
        ' through, only the xlsx branch produces a table.
        If ExcelFileName.EndsWith("xlsx", StringComparison.InvariantCultureIgnoreCase) Then
            dt = COOPImportXLSX(ExcelFileName)
        ElseIf ExcelFileName.EndsWith("xml", StringComparison.InvariantCultureIgnoreCase) Then
            Throw New NotImplementedException("Imports from Excel XML are not implemented!")
        Else
            Throw New NotImplementedException("Can only import files of type XML and XLSX!")
        End If

        ' Adding empty text makes the element serialize as an open/close pair even when no rows
        ' follow, instead of as a self-closing tag.
        Dim oSBCXML As New Xml.Linq.XElement("StockBC") : oSBCXML.Add("")
        Dim oStkXML As New Xml.Linq.XElement("Stocks") : oStkXML.Add("")
        ' Column 0 is the barcode and column 2 is the price. The barcode becomes SBCCode,
        ' SBCStkCode and StkCode, so every StockBC row links a code to itself as stock code.
        For Each dr As DataRow In dt.Rows
            Try
                oSBCXML.Add(New Xml.Linq.XElement("Row", New XAttribute("ImportType", "MustBeMatchedElseSkip"),
                    New Xml.Linq.XElement("SBCCode", dr(0).ToString.Trim),
                    New Xml.Linq.XElement("SBCStkCode", dr(0).ToString.Trim),
                    New Xml.Linq.XElement("SBCType", "S")
                    ))
                oStkXML.Add(New Xml.Linq.XElement("Row", New XAttribute("ImportType", "MustBeMatchedElseSkip"),
                    New Xml.Linq.XElement("StkCode", dr(0).ToString.Trim),
                    New Xml.Linq.XElement("StkSelling1", Numeric_Extensions.NumRound(Of Decimal)(CDec(dr(2)) * oExchangeRateAmount, 2).ToString.Left(40).Trim)
                    ))
            Catch ex As COOPException
                RaiseEvent LogMessage(Me, ex.e)
            End Try
        Next

        ' The keys match the root element names of the two row sets.
        Dim o As New Dictionary(Of String, Xml.Linq.XElement)(3)
        o.Add("StockBC", oSBCXML)
        o.Add("Stocks", oStkXML)
        Return o
    End Function

    ''' <summary>
    ''' Export a Synchronization Transaction
    ''' </summary>
    Public Sub ExportTransaction(xmlExportData As Xml.Linq.XElement, Reference As String) Implements IBSPI.IInterCompanyDataExchangePreProcessor.ExportTransaction
        ' Always throws, because export is not offered by this plugin.
        Throw New NotImplementedException("'ExportTransaction()' is not yet implemented in this plugin!")
    End Sub

    ''' <summary>
    ''' Returns a three-column table (BarCode, VATCode, Consumer). Columns added by name only have
    ''' type String, so every value is stored as text.
    ''' </summary>
    Private Function COOPImportXLSX(FilePath As String, Optional sheetName As String = Nothing, Optional HasHeaderRow As Boolean = True) As DataTable
        If My.Computer.FileSystem.FileExists(FilePath) = False Then Throw New Exception("File does not exists.")

        Dim oDT As New DataTable

        Try
            Dim ImportColumns() As String = New String() {"BarCode", "VATCode", "Consumer"}
            For Each c As String In ImportColumns
                oDT.Columns.Add(c)
            Next

            ' The package is opened read-only and is closed by Using, even when the loop throws.
            Using d As DocumentFormat.OpenXml.Packaging.SpreadsheetDocument = DocumentFormat.OpenXml.Packaging.SpreadsheetDocument.Open(FilePath, isEditable:=False)
                Dim oWorkbookPart As DocumentFormat.OpenXml.Packaging.WorkbookPart = d.WorkbookPart

                Dim sheets As IEnumerable(Of DocumentFormat.OpenXml.Spreadsheet.Sheet) = oWorkbookPart.Workbook.Descendants(Of DocumentFormat.OpenXml.Spreadsheet.Sheet)
                ' With no sheet name given, the first sheet in workbook order is used. A workbook
                ' with no sheets makes First throw.
                If sheetName.IsNullOrEmpty Then
                    sheetName = sheets.First.Name
                End If

                Dim wsData As IEnumerable(Of DocumentFormat.OpenXml.Spreadsheet.Sheet) = sheets.Where(Function(s) s.Name = If(sheetName, "Sheet1"))
                If wsData.Any = False Then Throw New J2.J2Errors.myAppException(String.Format("Spreadsheet has no sheet named '{0}'!", If(sheetName, "Sheet1")))
                Dim worksheet As DocumentFormat.OpenXml.Spreadsheet.Worksheet = CType(d.WorkbookPart.GetPartById(wsData.First.Id), DocumentFormat.OpenXml.Packaging.WorksheetPart).Worksheet
                Dim rows() As DocumentFormat.OpenXml.Spreadsheet.Row = worksheet.Descendants(Of DocumentFormat.OpenXml.Spreadsheet.Row)().ToArray
                ' This is the highest row index present in the sheet, or 0 when there are no rows.
                ' With 0, the loop exits at once because the start row is already past it.
                Dim lastRowIndex As Long = If(rows.Any, rows.Max(Function(x) CLng(x.RowIndex.Value)), 0)

                ' Each record spans three rows starting at row 31, so the loop visits rows 31, 34,
                ' 37 and so on. Row n holds column A (must be non-empty), E (VAT code) and H
                ' (price), while row n+2 holds the barcode in column B.
                Dim iOnHeader As Integer = 31
                Do
                    If iOnHeader > lastRowIndex Then Exit Do
                    'Check if first cell of the row is empty
                    Dim r As DocumentFormat.OpenXml.Spreadsheet.Row = worksheet.Descendants(Of DocumentFormat.OpenXml.Spreadsheet.Row).Where(Function(f) f.RowIndex.Value = iOnHeader).SingleOrDefault
                    If r IsNot Nothing Then
                        Dim cExistsFirstCol As DocumentFormat.OpenXml.Spreadsheet.Cell = r.Elements(Of DocumentFormat.OpenXml.Spreadsheet.Cell)().Where(Function(f) f.CellReference = $"A{iOnHeader}").SingleOrDefault
                        ' Only a present row with an empty or missing A cell ends the scan; a
                        ' wholly absent row does not.
                        If cExistsFirstCol Is Nothing OrElse cExistsFirstCol.InnerText.IsNullOrEmpty Then Exit Do 'If we get an empty cell, this indicates the end of the file

                        Dim rBarcode As DocumentFormat.OpenXml.Spreadsheet.Row = worksheet.Descendants(Of DocumentFormat.OpenXml.Spreadsheet.Row).Where(Function(f) f.RowIndex.Value = iOnHeader + 2).SingleOrDefault
                        If rBarcode IsNot Nothing Then
                            Dim cBarcode As DocumentFormat.OpenXml.Spreadsheet.Cell = rBarcode.Elements(Of DocumentFormat.OpenXml.Spreadsheet.Cell)().Where(Function(f) f.CellReference = $"B{iOnHeader + 2}").SingleOrDefault
                            If cBarcode IsNot Nothing Then
                                Dim Barcode As String = GetCellValue(cBarcode, oWorkbookPart)
                                ' A blank barcode skips the block. Continue Do bypasses the shared
                                ' increment below, so the row counter advances by three only once.
                                If Barcode.IsNullOrEmpty Then
                                    iOnHeader += 3
                                    Continue Do
                                End If
                                Dim dr As DataRow = oDT.NewRow
                                dr(0) = Barcode
                                ' Single throws if the E or H cell is absent. That exception is
                                ' logged and rethrown by the handler below, which aborts the whole
                                ' read.
                                dr(1) = GetCellValue(r.Elements(Of DocumentFormat.OpenXml.Spreadsheet.Cell).Where(Function(f) f.CellReference = $"E{iOnHeader}").Single, oWorkbookPart)
                                ' The price is rounded to two places here and again after currency
                                ' conversion in PreProcessStockData.
                                dr(2) = Numeric_Extensions.NumRound(Of Decimal)(CDec(GetCellValue(r.Elements(Of DocumentFormat.OpenXml.Spreadsheet.Cell).Where(Function(f) f.CellReference = $"H{iOnHeader}").Single, oWorkbookPart)), 2)

                                oDT.Rows.Add(dr)
                            End If
                        End If
                    End If

                    iOnHeader += 3
                Loop

            End Using
        Catch ex As Exception
            ' The error is written to the event log and then rethrown, so the caller still
            ' receives the failure.
            J2.J2Logs.modLog.WriteErrorToEventLog(ex, 0)
            Throw ex
        End Try

        Return oDT
    End Function

    Private Function GetCellValue(cell As DocumentFormat.OpenXml.Spreadsheet.Cell, workbookPart As DocumentFormat.OpenXml.Packaging.WorkbookPart) As String
        ' A formula cell holds its formula beside its value, so only the value is read.
        Dim oValue As String = If(cell.CellValue Is Nothing, cell.InnerText, cell.CellValue.Text)
        ' For a shared-string cell, the stored value is an index into the workbook's string table.
        ' For example, "3" returns the text of the fourth entry. If the workbook has no table, the
        ' raw index is returned, and a non-numeric value makes Integer.Parse throw.
        If cell.DataType IsNot Nothing AndAlso cell.DataType.Value = DocumentFormat.OpenXml.Spreadsheet.CellValues.SharedString Then
            Dim stringTable As DocumentFormat.OpenXml.Packaging.SharedStringTablePart = workbookPart.GetPartsOfType(Of DocumentFormat.OpenXml.Packaging.SharedStringTablePart)().FirstOrDefault
            If stringTable IsNot Nothing Then oValue = stringTable.SharedStringTable.ElementAt(Integer.Parse(oValue)).InnerText
        End If
        Return oValue
    End Function

#Region "J2BasePI"
    Private Sub PluginInitialized() Implements J2BasePI.iJ2BasePI.PluginInitialized
    End Sub

    Public ReadOnly Property SortOrder As Byte Implements J2BasePI.iJ2BasePI.SortOrder
        Get
            Return 50 'Display before Comms Plugins
        End Get
    End Property

    Public ReadOnly Property Enabled As Boolean Implements J2BasePI.iJ2BasePI.Enabled
        Get
            Return True
        End Get
    End Property

    'About Information
    Public ReadOnly Property AboutAuthor() As String Implements J2BasePI.iJ2BasePI.AboutAuthor
        Get
            Return "Sample Vendor Ltd"
        End Get
    End Property

    Public ReadOnly Property AboutCopyright() As String Implements J2BasePI.iJ2BasePI.AboutCopyright
        Get
            Return "© Sample Vendor Ltd"
        End Get
    End Property

    Public ReadOnly Property AboutDescription() As String Implements J2BasePI.iJ2BasePI.AboutDescription
        Get
            Return "BRATEVIO Inter-Company Data Exchange Pre-Processor"
        End Get
    End Property

    Public ReadOnly Property AboutFullName() As String Implements J2BasePI.iJ2BasePI.AboutFullName
        Get
            Return "BRATEVIO Inter-Company Data Exchange Pre-Processor"
        End Get
    End Property

    Public ReadOnly Property AboutDate() As Date Implements J2BasePI.iJ2BasePI.AboutDate
        Get
            Return System.Reflection.Assembly.GetExecutingAssembly.LastWriteTime
        End Get
    End Property

    Public ReadOnly Property AboutVersion() As Version Implements J2BasePI.iJ2BasePI.AboutVersion
        Get
            Return System.Reflection.Assembly.GetExecutingAssembly.AssemblyVersion()
        End Get
    End Property

    Public ReadOnly Property DLLFile As String Implements J2BasePI.iJ2BasePI.DLLFile
        Get
            Return New IO.FileInfo(System.Reflection.Assembly.GetExecutingAssembly.Location).FullName
        End Get
    End Property

    Public ReadOnly Property ContextMenuStrip() As System.Windows.Forms.ContextMenuStrip Implements J2BasePI.iJ2BasePI.ContextMenuStrip
        Get
            ' The menu is built on first access and cached, so the Settings item is added only
            ' once.
            If _ContextMenuStrip Is Nothing Then
                _ContextMenuStrip = New System.Windows.Forms.ContextMenuStrip
                ' The Settings item opens the same editor flow that EditSettings runs.
                _ContextMenuStrip.Items.Add("Settings", Nothing, Sub() Call EditSettings())
            End If

            Return _ContextMenuStrip
        End Get
    End Property
    Private _ContextMenuStrip As System.Windows.Forms.ContextMenuStrip = Nothing

    Public ReadOnly Property ToolTipText() As String Implements J2BasePI.iJ2BasePI.ToolTipText
        Get
            Return "BRATEVIO Inter-Company Data Exchange Pre-Processor"
        End Get
    End Property

    Public ReadOnly Property UID() As System.Guid Implements J2BasePI.iJ2BasePI.UID
        Get
            ' Parsed from a fixed literal, so the plugin reports the same identity on every call.
            Return System.Guid.Parse("89a7213d-3b7f-4312-91d1-9a013309b8df")
        End Get
    End Property

    Public ReadOnly Property Logo() As System.Drawing.Image Implements J2BasePI.iJ2BasePI.Logo
        Get
            Return My.Resources.COOP
        End Get
    End Property

    Public ReadOnly Property Name As String Implements J2BasePI.iJ2BasePI.Name
        Get
            Return "BRATEVIO Inter-Company Data Exchange Pre-Processor"
        End Get
    End Property

    Public Event PropertyGridSettings(ByVal sender As Object, ByVal e As System.ComponentModel.CancelEventArgs) Implements J2BasePI.iJ2BaseSettingsPI.PropertyGridSettings
    Public Event SettingsAction(ByVal sender As J2BasePI.iJ2BasePI, ByVal e As J2BasePI.PluginSettingsEventArgs) Implements J2BasePI.iJ2BaseSettingsPI.SettingsAction
    Public Event LogMessage(ByVal sender As Object, ByVal e As J2BasePI.LogMessageEventArgs) Implements J2BasePI.iLogMessages.LogMessage

    Public Property enuSettingsType As J2BasePI.App_Library.enumPluginSettingsType = J2BasePI.App_Library.enumPluginSettingsType.Windows_Password Implements J2BasePI.iJ2BaseSettingsPI.enuSettingsType

    Public Property GetSuffixName As String = "" Implements J2BasePI.iJ2BaseSettingsPI.GetSuffixName

    Friend Sub RaiseSettingAction(ByRef e As J2BasePI.PluginSettingsEventArgs)
        ' SettingsActionEvent is the hidden delegate field behind the event. It is Nothing when no
        ' handler is attached, and then both the import and the editor fail here.
        If SettingsActionEvent IsNot Nothing Then
            RaiseEvent SettingsAction(Me, e)
        Else
            Throw New Exception("Event 'SettingsAction' is not handled!")
        End If
    End Sub

    ''' <summary>
    ''' Reads the stored settings and lets the host show them, passing the settings object as the
    ''' event sender. It then reuses the same event args to write them back as SetSetting. Nothing
    ''' is shown when no stored value exists.
    ''' </summary>
    Public Sub EditSettings()
        'Gets a copy of the object from the parent
        Dim PIsetting As clsPluginSettings = Nothing
        Dim e As New J2BasePI.PluginSettingsEventArgs With {.SettingAction = J2BasePI.PluginSettingsEventArgs.enumSettingAction.GetSetting, .Plugin = Me, .SettingName = "General"}
        RaiseSettingAction(e)
        If e.SettingValue IsNot Nothing Then
            PIsetting = clsPluginSettings.DeserializeFromXML(e.SettingValue)

            'Have the host display the settings
            Dim oE As New System.ComponentModel.CancelEventArgs With {.Cancel = True}
            RaiseEvent PropertyGridSettings(PIsetting, oE)

            'Apply any changes
            If oE.Cancel = False Then
                ' The edited object is serialized back to XML and stored under the same "General"
                ' key it was read from.
                e.SettingValue = PIsetting.SerializeToXML
                e.SettingAction = J2BasePI.PluginSettingsEventArgs.enumSettingAction.SetSetting
                RaiseSettingAction(e)
            End If
        End If
    End Sub
#End Region

End Class
