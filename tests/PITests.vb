''' <summary>
''' Drives PI as the host does: handlers on its events answer the settings and the exchange rate.
''' </summary>
Public Class PITests
    Private WithEvents Plugin As New PI
    Private Setting As String = "<clsPluginSettings><SourceCurrency>EUR</SourceCurrency><LocationCode>01</LocationCode></clsPluginSettings>"
    Private Rate As Object = 1.5D
    Private ReadOnly Asked As New List(Of String)

    Private Sub Plugin_SettingsAction(sender As J2BasePI.iJ2BasePI, e As J2BasePI.PluginSettingsEventArgs) Handles Plugin.SettingsAction
        Asked.Add(e.SettingAction.ToString & " " & e.SettingName)
        If e.SettingAction = J2BasePI.PluginSettingsEventArgs.enumSettingAction.GetSetting Then e.SettingValue = Setting Else Setting = e.SettingValue
    End Sub

    Private Sub Plugin_GetExchangeRate(ByRef sender As Object, ByRef e As J2.J2EventArg.ReturnObjectEventArgs) Handles Plugin.GetExchangeRate
        Asked.Add("Rate " & CStr(e.ReturnObject))
        If Rate Is Nothing Then e.Cancel = True Else e.ReturnObject = Rate
    End Sub

    ''' <summary>
    ''' Writes a one-sheet workbook from cells such as "A31=x"; a value after "=@" is a shared string.
    ''' </summary>
    Private Shared Function Workbook(ParamArray Cells() As String) As String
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
                Dim Ref As String = c.Split("="c)(0), Value As String = c.Substring(Ref.Length + 1)
                Dim RowIndex As UInteger = CUInt(Ref.Substring(1))
                Dim r As Row = Data.Elements(Of Row).FirstOrDefault(Function(x) x.RowIndex.Value = RowIndex)
                If r Is Nothing Then r = Data.AppendChild(New Row With {.RowIndex = RowIndex})
                Dim Cell As New Cell With {.CellReference = Ref, .CellValue = New CellValue(Value)}
                If Value.StartsWith("@") Then
                    Strings.AppendChild(New SharedStringItem(New Text(Value.Substring(1))))
                    Cell.CellValue = New CellValue((Strings.ChildElements.Count - 1).ToString)
                    Cell.DataType = CellValues.SharedString
                End If
                r.AppendChild(Cell)
            Next
        End Using
        Return FileName
    End Function

    Private Function Import(FileName As String) As Dictionary(Of String, XElement)
        Using Reader As New IO.StreamReader(FileName)
            Return Plugin.PreProcessData(Reader, Nothing, "SUP1")
        End Using
    End Function

    <Fact>
    Public Sub ImportBuildsStockBCAndStocks()
        Dim o = Import(Workbook("A31=1", "E31=@V1", "H31=12.3456", "B33=@6001", "A34=2", "E34=V0", "H34=3", "B36=6002"))
        Assert.Equal({"GetSetting General", "Rate EUR"}, Asked)
        Assert.Equal("<StockBC><Row ImportType=""MustBeMatchedElseSkip""><SBCCode>6001</SBCCode><SBCStkCode>6001</SBCStkCode><SBCType>S</SBCType></Row>" &
                     "<Row ImportType=""MustBeMatchedElseSkip""><SBCCode>6002</SBCCode><SBCStkCode>6002</SBCStkCode><SBCType>S</SBCType></Row></StockBC>",
                     o("StockBC").ToString(SaveOptions.DisableFormatting))
        Assert.Equal("<Stocks><Row ImportType=""MustBeMatchedElseSkip""><StkCode>6001</StkCode><StkSelling1>12.35</StkSelling1></Row>" &
                     "<Row ImportType=""MustBeMatchedElseSkip""><StkCode>6002</StkCode><StkSelling1>3</StkSelling1></Row></Stocks>",
                     o("Stocks").ToString(SaveOptions.DisableFormatting))
    End Sub
End Class
