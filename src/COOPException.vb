''' <summary>
''' An error of a single record: the import logs its message through the host and goes on.
''' </summary>
Public Class COOPException
    Inherits Exception
    Public Property e As J2BasePI.LogMessageEventArgs
End Class
