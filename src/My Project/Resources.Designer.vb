Namespace My.Resources

    ''' <summary>
    ''' The program's resources: the splash image is embedded as E2SConnectorSS200_700x400.png (a blank placeholder).
    ''' </summary>
    Friend Module Resources

        Friend ReadOnly Property E2SConnectorSS200_700x400() As Global.System.Drawing.Bitmap
            Get
                Return New Global.System.Drawing.Bitmap(GetType(Resources).Assembly.GetManifestResourceStream("E2SConnectorSS200_700x400.png"))
            End Get
        End Property

    End Module

End Namespace
