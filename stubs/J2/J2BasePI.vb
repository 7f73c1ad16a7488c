' Stand-in for the host program's SDK: the plug-in interfaces of namespace J2BasePI.
Namespace J2BasePI
    Public Interface iJ2BasePI
        Sub PluginInitialized()
        ReadOnly Property SortOrder As Byte
        ReadOnly Property Enabled As Boolean
        ReadOnly Property AboutAuthor As String
        ReadOnly Property AboutCopyright As String
        ReadOnly Property AboutDescription As String
        ReadOnly Property AboutFullName As String
        ReadOnly Property AboutDate As Date
        ReadOnly Property AboutVersion As Version
        ReadOnly Property DLLFile As String
        ReadOnly Property ContextMenuStrip As System.Windows.Forms.ContextMenuStrip
        ReadOnly Property ToolTipText As String
        ReadOnly Property UID As Guid
        ReadOnly Property Logo As System.Drawing.Image
        ReadOnly Property Name As String
    End Interface

    Public Interface iJ2BaseSettingsPI
        Event PropertyGridSettings(sender As Object, e As System.ComponentModel.CancelEventArgs)
        Event SettingsAction(sender As iJ2BasePI, e As PluginSettingsEventArgs)
        Property enuSettingsType As App_Library.enumPluginSettingsType
        Property GetSuffixName As String
    End Interface

    Public Interface iLogMessages
        Event LogMessage(sender As Object, e As LogMessageEventArgs)
    End Interface

    ''' <summary>A plug-in asks the host to get or set its setting SettingName.</summary>
    Public Class PluginSettingsEventArgs
        Inherits EventArgs
        Public Enum enumSettingAction
            GetSetting
            SetSetting
        End Enum
        Public Property SettingAction As enumSettingAction
        Public Property Plugin As iJ2BasePI
        Public Property SettingName As String
        Public Property SettingValue As String
    End Class

    Public Class LogMessageEventArgs
        Inherits EventArgs
        Public Property Message As String
    End Class

    Namespace App_Library
        Public Enum enumPluginSettingsType
            Windows_Password
        End Enum
    End Namespace
End Namespace
