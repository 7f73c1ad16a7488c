''' <summary>
''' Drives PI as the host does: handlers on its events answer the settings and the exchange rate.
''' </summary>
Public Class PITests
    ''' <summary>
    ''' xUnit builds a new PITests for each test, so every Fact gets its own PI and fresh Setting,
    ''' Rate, Asked and Accept. The Handles clauses below answer only this PI's events, so a second
    ''' PI passed to Import as Target has no handlers at all.
    ''' </summary>
    Private WithEvents Plugin As New PI
    ''' <summary>
    ''' The currency EUR is what the rate handler is later asked for ("Rate EUR"), and location 01
    ''' is what the grid handler sees before it writes 02.
    ''' </summary>
    Private Const Saved As String = "<clsPluginSettings><SourceCurrency>EUR</SourceCurrency><LocationCode>01</LocationCode></clsPluginSettings>"
    Private Setting As String = Saved
    ''' <summary>
    ''' Typed Object so that a test can set it to Nothing, which makes the rate handler cancel
    ''' instead of answering.
    ''' </summary>
    Private Rate As Object = 1.5D
    ''' <summary>
    ''' Every handler call appends one entry here, so tests can assert both which events fired and
    ''' their order; Import clears it first.
    ''' </summary>
    Private ReadOnly Asked As New List(Of String)
    Private Accept As Boolean

    Private Sub Plugin_PropertyGridSettings(sender As Object, e As System.ComponentModel.CancelEventArgs) Handles Plugin.PropertyGridSettings
        Asked.Add("Grid " & DirectCast(sender, clsPluginSettings).LocationCode)
        DirectCast(sender, clsPluginSettings).LocationCode = "02"
        ' Writes 02 before cancelling, so a cancelled edit would still show up in Setting if the
        ' edited object were saved anyway.
        e.Cancel = Not Accept
    End Sub

    Private Sub Plugin_SettingsAction(sender As J2BasePI.iJ2BasePI, e As J2BasePI.PluginSettingsEventArgs) Handles Plugin.SettingsAction
        Asked.Add(e.SettingAction.ToString & " " & e.SettingName)
        ' Setting may be "" (a setting never saved) or Nothing, and the two lead to different
        ' results in the tests below; SetSetting keeps whatever the plug-in writes.
        If e.SettingAction = J2BasePI.PluginSettingsEventArgs.enumSettingAction.GetSetting Then e.SettingValue = Setting Else Setting = e.SettingValue
    End Sub

    Private Sub Plugin_GetExchangeRate(ByRef sender As Object, ByRef e As J2.J2EventArg.ReturnObjectEventArgs) Handles Plugin.GetExchangeRate
        Asked.Add("Rate " & CStr(e.ReturnObject))
        ' Cancel is the only answer when Rate is Nothing; otherwise the same Rate is returned
        ' whatever code was asked.
        If Rate Is Nothing Then e.Cancel = True Else e.ReturnObject = Rate
    End Sub

    ''' <summary>
    ''' Writes a one-sheet workbook from cells such as "A31=x"; a value after "=@" is a shared string,
    ''' one after "=#" a formula that gives itself.
    ''' </summary>
    Private Shared Function Workbook(ParamArray Cells() As String) As String
        ' The .xlsx extension matters: the tests show a .tmp file refused at once and an .xml file
        ' handled differently.
        Dim FileName As String = IO.Path.Combine(IO.Path.GetTempPath, Guid.NewGuid.ToString & ".xlsx")
        Using d As SpreadsheetDocument = SpreadsheetDocument.Create(FileName, DocumentFormat.OpenXml.SpreadsheetDocumentType.Workbook)
            Dim wb As WorkbookPart = d.AddWorkbookPart
            wb.Workbook = New Workbook(New Sheets)
            Dim Strings As New SharedStringTable
            wb.AddNewPart(Of SharedStringTablePart).SharedStringTable = Strings
            Dim Data As New SheetData
            Dim ws As WorksheetPart = wb.AddNewPart(Of WorksheetPart)
            ws.Worksheet = New Worksheet(Data)
            wb.Workbook.Sheets.Append(New Sheet With {.Name = "Prices", .SheetId = 1, .Id = wb.GetIdOfPart(ws)})
            For Each c As String In Cells
                ' Ref is the text before the first "=" and Value everything after it, so "B36="
                ' gives an empty value and a value may itself contain "=".
                Dim Ref As String = c.Split("="c)(0), Value As String = c.Substring(Ref.Length + 1)
                ' Assumes a one-letter column: "H31" gives 31.
                Dim RowIndex As UInteger = CUInt(Ref.Substring(1))
                Dim r As Row = Data.Elements(Of Row).FirstOrDefault(Function(x) x.RowIndex.Value = RowIndex)
                ' Rows are appended in the order first met, so callers list cells by ascending row
                ' to keep the sheet's rows in order.
                If r Is Nothing Then r = Data.AppendChild(New Row With {.RowIndex = RowIndex})
                ' With no DataType, SpreadsheetML reads a cell as a number, so plain values are
                ' written as numeric cells.
                Dim Cell As New Cell With {.CellReference = Ref, .CellValue = New CellValue(Value)}
                If Value.StartsWith("@") Then
                    Strings.AppendChild(New SharedStringItem(New Text(Value.Substring(1))))
                    ' The index is the table's size after the append minus one: the first "@" cell
                    ' gets 0, the second 1.
                    Cell.CellValue = New CellValue((Strings.ChildElements.Count - 1).ToString)
                    Cell.DataType = CellValues.SharedString
                End If
                ' The cached value repeats the formula text, so "#3" reads back as 3 without Excel
                ' ever calculating it.
                If Value.StartsWith("#") Then Cell.CellFormula = New CellFormula(Value.Substring(1)) : Cell.CellValue = New CellValue(Value.Substring(1))
                r.AppendChild(Cell)
            Next
        End Using
        Return FileName
    End Function

    Private Function Import(FileName As String, Optional Target As PI = Nothing) As Dictionary(Of String, XElement)
        Asked.Clear()
        Using Reader As New IO.StreamReader(FileName)
            ' The supplier code is always SUP1; the reader is closed after PreProcessData returns.
            Return If(Target, Plugin).PreProcessData(Reader, Nothing, "SUP1")
        End Using
    End Function

    Private Function ImportError(FileName As String, Optional Target As PI = Nothing) As String
        ' A successful import gives Nothing here, and reading Message then throws, which fails the
        ' test.
        Return Record.Exception(Function() Import(FileName, Target)).Message
    End Function

    <Fact>
    Public Sub ListsThePlugin()
        Dim Listed As J2BasePI.iJ2BasePI = Plugin
        ' Called first, as a host does, before any property is read.
        Listed.PluginInitialized()
        Assert.Equal(32, Listed.Logo.Width)
        Assert.Equal(GetType(PI).Assembly.Location, Listed.DLLFile)
        Assert.Equal(GetType(PI).Assembly.GetName.Version, Listed.AboutVersion)
    End Sub

    <Fact>
    Public Sub EditsTheSettingsFromTheContextMenu()
        ' Single fails the test if no item or more than one item has the text Settings.
        Dim Item As ToolStripItem = Plugin.ContextMenuStrip.Items.Cast(Of ToolStripItem).Single(Function(x) x.Text = "Settings")
        Setting = ""
        Item.PerformClick()
        ' With empty settings the grid sees an empty LocationCode ("Grid "), and because Accept is
        ' False nothing is written back.
        Assert.Equal({"GetSetting General", "Grid "}, Asked)
        Assert.Equal("", Setting)
        Setting = Saved
        Accept = True
        Asked.Clear()
        Item.PerformClick()
        ' Accepting the grid saves once: the currency EUR is kept and the location becomes the 02
        ' set by the grid handler.
        Assert.Equal({"GetSetting General", "Grid 01", "SetSetting General"}, Asked)
        Assert.Contains("<SourceCurrency>EUR</SourceCurrency>", Setting)
        Assert.Contains("<LocationCode>02</LocationCode>", Setting)
    End Sub

    <Fact>
    Public Sub ReadsBlocksOfThreeRowsFromRow31UntilColumnAIsEmpty()
        ' Only B33 and B42 are expected. Rows 28 and 30 come before row 31. B32 is not a block's
        ' code row. The block at 34 has an empty B36. The block at 37 has no A cell and its B39 is
        ' left out, yet reading goes on to 40. A43 exists but is empty, and the block at 46 after
        ' it is not read.
        Dim o = Import(Workbook("A28=0", "E28=V", "H28=1", "B30=early", "A31=1", "E31=V", "H31=1", "B32=wrong", "B33=@first",
                                "A34=2", "E34=V", "H34=2", "B36=", "B39=orphan", "A40=4", "E40=V", "H40=4", "B42=second",
                                "A43=", "A46=6", "E46=V", "H46=6", "B48=after"))
        Assert.Equal({"first", "second"}, o("Stocks").Descendants("StkCode").Select(Function(x) x.Value))
    End Sub

    <Fact>
    Public Sub RefusesWhatItCannotImport()
        Dim Good As String = Workbook("A31=1", "E31=V", "H31=1", "B33=1")
        Assert.Equal("DataStream is empty!", Record.Exception(Function() Plugin.PreProcessData(Nothing, Nothing, "")).Message)
        Assert.Equal("Data Streams of type 'System.IO.MemoryStream' are not implemented!", Record.Exception(Function() Plugin.PreProcessData(New IO.StreamReader(New IO.MemoryStream), Nothing, "")).Message)
        Assert.Equal("Files of extension type '.tmp' are not implemented!", ImportError(IO.Path.GetTempFileName))
        ' The .tmp file is refused before any settings or rate are asked for.
        Assert.Empty(Asked)
        Dim XmlFile As String = IO.Path.ChangeExtension(IO.Path.GetTempFileName, ".xml")
        IO.File.WriteAllText(XmlFile, "<Workbook/>")
        Assert.Equal("Imports from Excel XML are not implemented!", ImportError(XmlFile))
        ' An .xml file is only refused after the settings read and the rate request.
        Assert.Equal({"GetSetting General", "Rate EUR"}, Asked)
        Assert.Equal("Event 'SettingsAction' is not handled!", ImportError(Good, New PI))
        Rate = Nothing
        Assert.Equal("Did not get Exchange Rate for 'EUR'", ImportError(Good))
        Setting = Nothing
        ' Nothing fails the import, while "" gives default settings, as the edit test shows.
        Assert.Equal("Could not get Settigns for this Plugin!", ImportError(Good))
        Setting = "<clsPluginSettings><SourceCurrency>EUR</SourceCurrency></clsPluginSettings>"
        ' The rate is restored so that only the missing location can be the failing step.
        Rate = 1D
        Assert.Equal("Location Code is not set in the Settings for this Plugin!", ImportError(Good))
        Setting = Saved
        Dim ErrorLog As New IO.StringWriter, StandardError As IO.TextWriter = Console.Error
        ' Standard error is captured to check what the import logs for the bad price; it is
        ' restored before the asserts, because Record.Exception does not rethrow.
        Console.SetError(ErrorLog)
        Dim BadPrice As Exception = Record.Exception(Function() Import(Workbook("A31=1", "E31=V", "H31=n/a", "B33=1")))
        Console.SetError(StandardError)
        Assert.IsType(Of InvalidCastException)(BadPrice)
        Assert.Contains("""n/a""", ErrorLog.ToString)
    End Sub

    <Fact>
    Public Sub ImportBuildsStockBCAndStocks()
        Dim o = Import(Workbook("A31=1", "E31=@V1", "H31=12.3456", "B33=@6001", "A34=2", "E34=V0", "H34=#3", "B36=6002"))
        ' One settings read and one rate request serve the whole import, not each item.
        Assert.Equal({"GetSetting General", "Rate EUR"}, Asked)
        Assert.Equal("<StockBC><Row ImportType=""MustBeMatchedElseSkip""><SBCCode>6001</SBCCode><SBCStkCode>6001</SBCStkCode><SBCType>S</SBCType></Row>" &
                     "<Row ImportType=""MustBeMatchedElseSkip""><SBCCode>6002</SBCCode><SBCStkCode>6002</SBCStkCode><SBCType>S</SBCType></Row></StockBC>",
                     o("StockBC").ToString(SaveOptions.DisableFormatting))
        ' 18.53 is 12.3456 rounded to 12.35, times 1.5, giving 18.525 rounded away from zero;
        ' rounding 18.5184 once would give 18.52. 4.5 is the formula's 3 times 1.5.
        Assert.Equal("<Stocks><Row ImportType=""MustBeMatchedElseSkip""><StkCode>6001</StkCode><StkSelling1>18.53</StkSelling1></Row>" &
                     "<Row ImportType=""MustBeMatchedElseSkip""><StkCode>6002</StkCode><StkSelling1>4.5</StkSelling1></Row></Stocks>",
                     o("Stocks").ToString(SaveOptions.DisableFormatting))
    End Sub
End Class
