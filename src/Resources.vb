Namespace My.Resources
    ''' <summary>
    ''' The project's resources. COOP.png is a blank placeholder: the logo's art is missing.
    ''' </summary>
    Friend Module Resources
        Friend ReadOnly Property COOP As System.Drawing.Image
            Get
                Return System.Drawing.Image.FromStream(GetType(Resources).Assembly.GetManifestResourceStream("COOP.png"))
            End Get
        End Property
    End Module
End Namespace
