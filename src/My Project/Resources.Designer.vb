Namespace My.Resources

    ''' <summary>
    ''' The plug-in's images, embedded as plain PNG resources beside this file.
    ''' </summary>
    Friend Module Resources

        Private Function GetImage(name As String) As Bitmap
            Return New Bitmap(GetType(Resources).Assembly.GetManifestResourceStream(name & ".png"))
        End Function

        Friend ReadOnly Property Tendered___Cards___Global_Payments As Bitmap
            Get
                Return GetImage("Tendered - Cards - Global Payments")
            End Get
        End Property

        Friend ReadOnly Property Card_Terminal_GP_Malta_100x100 As Bitmap
            Get
                Return GetImage("Card Terminal GP Malta 100x100")
            End Get
        End Property

    End Module

End Namespace
