' My.Resources of the camera helper: the two button icons of the Advanced panel, kept as PNG files in Resources\
' and embedded in the program.
Namespace My.Resources

    Friend Module Resources

        Private Function Immagine(ByVal Nome As String) As System.Drawing.Bitmap
            Dim s As System.IO.Stream = GetType(Resources).Assembly.GetManifestResourceStream("WebCam." & Nome & ".png")
            If s Is Nothing Then Return Nothing
            Return New System.Drawing.Bitmap(s)
        End Function

        Friend ReadOnly Property eye_inv_icon_32() As System.Drawing.Bitmap
            Get
                Return Immagine("eye_inv_icon_32")
            End Get
        End Property

        Friend ReadOnly Property invisible_revert_icon_32() As System.Drawing.Bitmap
            Get
                Return Immagine("invisible_revert_icon_32")
            End Get
        End Property
    End Module

End Namespace
