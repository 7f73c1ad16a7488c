''' <summary>
''' The plug-in's settings, kept by the host as XML under the name "General".
''' </summary>
Public Class clsPluginSettings
    Public Property SourceCurrency As String
    Public Property LocationCode As String
    Private Shared ReadOnly Serializer As New Xml.Serialization.XmlSerializer(GetType(clsPluginSettings))

    ''' <summary>
    ''' A setting that the host has never saved arrives as empty text and gives the default settings.
    ''' </summary>
    Public Shared Function DeserializeFromXML(XML As String) As clsPluginSettings
        If String.IsNullOrEmpty(XML) Then Return New clsPluginSettings
        Using r As New IO.StringReader(XML)
            Return DirectCast(Serializer.Deserialize(r), clsPluginSettings)
        End Using
    End Function

    Public Function SerializeToXML() As String
        Using w As New IO.StringWriter
            Serializer.Serialize(w, Me)
            Return w.ToString
        End Using
    End Function
End Class
