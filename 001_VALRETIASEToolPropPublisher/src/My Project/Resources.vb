Namespace My.Resources

    ''' <summary>
    ''' The project's images. The art is missing, so Materials is a blank placeholder.
    ''' </summary>
    Friend Module Resources
        Friend ReadOnly Property Materials() As System.Drawing.Bitmap
            Get
                Return New System.Drawing.Bitmap(16, 16)
            End Get
        End Property
    End Module

End Namespace
