' Stand-in for the host program: it loads the plug-in and plays the host's part, no more.
' Host.exe                                  lists the plug-in and shows it in a window
' Host.exe workbook [supplier] [CODE=rate]  imports the workbook and prints the XML
Module Host
    Private WithEvents Plugin As New PI
    Private ReadOnly Rates As New Dictionary(Of String, Decimal)

    <STAThread>
    Function Main(args() As String) As Integer
        For Each a As String In args.Where(Function(x) x.Contains("="))
            Dim Pair() As String = a.Split("="c)
            Rates(Pair(0)) = Decimal.Parse(Pair(1), Globalization.CultureInfo.InvariantCulture)
        Next
        Dim Plain() As String = args.Where(Function(x) Not x.Contains("=")).ToArray
        If Plain.Length = 0 Then
            DirectCast(Plugin, J2BasePI.iJ2BasePI).PluginInitialized()
            For Each p As String In {"Name", "AboutAuthor", "AboutCopyright", "AboutDescription", "AboutFullName", "AboutDate", "AboutVersion", "DLLFile", "UID", "SortOrder", "Enabled", "FileDialogFilter", "FileLocation", "PreProcessorType"}
                Console.WriteLine("{0}: {1}", p, CallByName(Plugin, p, CallType.Get))
            Next
            Dim Item As New Label With {.Image = Plugin.Logo, .ImageAlign = Drawing.ContentAlignment.MiddleLeft, .Text = Plugin.Name,
                .TextAlign = Drawing.ContentAlignment.MiddleRight, .Dock = DockStyle.Fill, .ContextMenuStrip = Plugin.ContextMenuStrip}
            Dim Window As New Form With {.Text = Plugin.Name, .Width = 480, .Height = 100}
            Window.Controls.Add(Item)
            Call New ToolTip().SetToolTip(Item, Plugin.ToolTipText)
            Application.Run(Window)
            Return 0
        End If
        Try
            Using Reader As New IO.StreamReader(Plain(0))
                For Each x As KeyValuePair(Of String, XElement) In Plugin.PreProcessData(Reader, Nothing, Plain.ElementAtOrDefault(1))
                    Console.WriteLine(x.Key)
                    Console.WriteLine(x.Value)
                Next
            End Using
            Return 0
        Catch ex As Exception
            Console.WriteLine(ex.Message)
            Return 1
        End Try
    End Function

    ''' <summary>Each setting is kept in a file of its name in the current folder; one never saved reads as empty text.</summary>
    Private Sub Plugin_SettingsAction(sender As J2BasePI.iJ2BasePI, e As J2BasePI.PluginSettingsEventArgs) Handles Plugin.SettingsAction
        If e.SettingAction = J2BasePI.PluginSettingsEventArgs.enumSettingAction.GetSetting Then
            e.SettingValue = If(IO.File.Exists(e.SettingName), IO.File.ReadAllText(e.SettingName), "")
        Else
            IO.File.WriteAllText(e.SettingName, e.SettingValue)
        End If
    End Sub

    Private Sub Plugin_GetExchangeRate(ByRef sender As Object, ByRef e As J2.J2EventArg.ReturnObjectEventArgs) Handles Plugin.GetExchangeRate
        Dim Code As String = If(CStr(e.ReturnObject), "")
        If Rates.ContainsKey(Code) Then e.ReturnObject = Rates(Code) Else e.Cancel = True
    End Sub

    Private Sub Plugin_PropertyGridSettings(sender As Object, e As System.ComponentModel.CancelEventArgs) Handles Plugin.PropertyGridSettings
        Using Dialog As New Form With {.Text = "Settings", .Height = 320}
            Dim OK As New Button With {.Text = "OK", .DialogResult = DialogResult.OK, .Dock = DockStyle.Bottom}
            Dim Cancel As New Button With {.Text = "Cancel", .DialogResult = DialogResult.Cancel, .Dock = DockStyle.Bottom}
            Dialog.Controls.AddRange({New PropertyGrid With {.SelectedObject = sender, .Dock = DockStyle.Fill}, OK, Cancel})
            Dialog.AcceptButton = OK
            Dialog.CancelButton = Cancel
            e.Cancel = Dialog.ShowDialog <> DialogResult.OK
        End Using
    End Sub

    Private Sub Plugin_LogMessage(sender As Object, e As J2BasePI.LogMessageEventArgs) Handles Plugin.LogMessage
        Console.WriteLine(e.Message)
    End Sub
End Module
