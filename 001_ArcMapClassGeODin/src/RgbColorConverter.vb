' Shows a System.Drawing.Color as text and lets the user edit it through an ArcObjects color
' palette. The TypeConverter turns a Color into its ARGB value in hexadecimal. The UITypeEditor
' paints a swatch of the current color and, on edit, opens a palette popup at the mouse position.
' It converts between Color and IRgbColor in both directions, carrying alpha as Transparency.
Imports System.Drawing
Imports System.Drawing.Design
Imports System.Windows.Forms
Imports System.Windows.Forms.Design
Imports ESRI.ArcGIS.Display
Imports ESRI.ArcGIS.esriSystem
Imports ESRI.ArcGIS.Framework
Imports System.ComponentModel
Imports System.ComponentModel.Design

Public Class RgbColorCoverter
    Inherits TypeConverter

    Public Overrides Function CanConvertTo(ByVal context As ITypeDescriptorContext, ByVal destinationType As System.Type) As Boolean
        If destinationType Is GetType(System.String) Then
            Return True
        End If
        Return MyBase.CanConvertTo(context, destinationType)
    End Function
    Public Overrides Function ConvertTo(ByVal context As ITypeDescriptorContext, ByVal culture As System.Globalization.CultureInfo, ByVal value As Object, ByVal destinationType As System.Type) As Object
        If destinationType Is GetType(System.String) _
         AndAlso TypeOf value Is System.Drawing.Color Then

            ' Cast the value to a Color and get its ARGB value in hexadecimal.
            Dim c As System.Drawing.Color = CType(value, System.Drawing.Color)
            ' Base 16 on the signed Int32 from ToArgb gives lowercase two's-complement digits
            ' without leading zeros. Opaque red has A=255 and R=255, so ToArgb gives -65536, which
            ' becomes "ffff0000"; a fully transparent black gives "0".
            Return Convert.ToString(c.ToArgb, 16)
        End If
        Return MyBase.ConvertTo(context, culture, value, destinationType)
    End Function
End Class
Public Class RgbColorEditor
    Inherits UITypeEditor
    ''' <summary>
    ''' Filled in by EditValue from the provider and used only during that call.
    ''' </summary>
    Dim mService As IWindowsFormsEditorService
    ''' <summary>
    ''' Returning True makes the host call PaintValue, so a swatch appears next to the value.
    ''' </summary>
    Public Overrides Function GetPaintValueSupported(ByVal context As System.ComponentModel.ITypeDescriptorContext) As Boolean
        Return True
    End Function
    Public Overrides Sub PaintValue(ByVal e As System.Drawing.Design.PaintValueEventArgs)
        If TypeOf e.Value Is Color Then
            Dim c As Color = CType(e.Value, Color)
            ' The 36x16 bitmap is filled pixel by pixel with the color, and DrawImage then
            ' stretches it into e.Bounds, whatever their size.
            Dim bmp As New Bitmap(36, 16)
            For i As Integer = 0 To bmp.Size.Width - 1
                For j As Integer = 0 To bmp.Size.Height - 1
                    bmp.SetPixel(i, j, c)
                Next
            Next

            e.Graphics.DrawImage(bmp, e.Bounds)
            bmp.Dispose()
        Else
            MyBase.PaintValue(e)
        End If
    End Sub
    Public Overrides Function EditValue(ByVal context As System.ComponentModel.ITypeDescriptorContext, ByVal provider As System.IServiceProvider, ByVal value As Object) As Object

        ' Without both a context and a provider, the base implementation decides the result.
        If Not context Is Nothing And Not provider Is Nothing Then

            mService = CType(provider.GetService(GetType(IWindowsFormsEditorService)), IWindowsFormsEditorService)

            If Not mService Is Nothing Then

                Dim c As New Cursor(Cursor.Current.Handle)
                Dim selectedColor As Color = CType(value, Color)


                Dim currentColor As IRgbColor
                Dim currentRect As tagRECT

                currentRect.bottom = 100
                currentRect.top = 100
                currentRect.left = 100
                currentRect.right = 100

                ' Builds a one-pixel rectangle anchored at the cursor. A cursor at (400, 300)
                ' gives left 401, right 400, top 301, bottom 300. The palette popup is positioned
                ' from this rectangle.
                currentRect.right = Cursor.Position.X
                currentRect.top = Cursor.Position.Y + 1
                currentRect.left = Cursor.Position.X + 1
                currentRect.bottom = Cursor.Position.Y

                Dim mPalette As New ColorPaletteClass

                currentColor = New RgbColor
                ' The alpha byte goes straight into Transparency, so A=255 becomes Transparency
                ' 255, and FromArgb below maps it back.
                currentColor.Transparency = selectedColor.A
                currentColor.Red = selectedColor.R
                currentColor.Green = selectedColor.G
                currentColor.Blue = selectedColor.B

                mPalette.TrackPopupMenu(currentRect, currentColor, False, 0)
                ' The chosen color is read from the palette right after TrackPopupMenu returns and
                ' rebuilt as a Color with the same channel mapping.
                currentColor = CType(mPalette.Color, IRgbColor)
                selectedColor = System.Drawing.Color.FromArgb(currentColor.Transparency, currentColor.Red, currentColor.Green, currentColor.Blue)

                Return selectedColor

            End If
        End If
        Return (MyBase.EditValue(context, provider, value))
    End Function
    Public Overrides Function GetEditStyle(ByVal context As System.ComponentModel.ITypeDescriptorContext) As System.Drawing.Design.UITypeEditorEditStyle
        If Not context Is Nothing Then
            ' Modal style gives the grid an ellipsis button that invokes EditValue; without a
            ' context the base style applies.
            Return UITypeEditorEditStyle.Modal
        End If
        Return MyBase.GetEditStyle(context)
    End Function


End Class
