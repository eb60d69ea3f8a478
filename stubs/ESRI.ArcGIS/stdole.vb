' Stands in for the OLE automation type library (stdole): the picture type that ArcObjects'
' COMSupport.OLE hands out for command faces, written from this project's calls.
Namespace stdole

    Public Interface IPictureDisp
        ReadOnly Property Handle As Integer
        ReadOnly Property Width As Integer
        ReadOnly Property Height As Integer
    End Interface

    ''' <summary>A picture that keeps its own copy of the bitmap it was made from.</summary>
    Public Class StdPicture
        Implements IPictureDisp

        Private ReadOnly m_bitmap As System.Drawing.Bitmap

        Public Sub New(bitmap As System.Drawing.Bitmap)
            m_bitmap = bitmap
        End Sub

        Public ReadOnly Property Bitmap As System.Drawing.Bitmap
            Get
                Return m_bitmap
            End Get
        End Property

        Public ReadOnly Property Handle As Integer Implements IPictureDisp.Handle
            Get
                Return m_bitmap.GetHbitmap().ToInt32()
            End Get
        End Property

        Public ReadOnly Property Width As Integer Implements IPictureDisp.Width
            Get
                Return m_bitmap.Width
            End Get
        End Property

        Public ReadOnly Property Height As Integer Implements IPictureDisp.Height
            Get
                Return m_bitmap.Height
            End Get
        End Property
    End Class

End Namespace
