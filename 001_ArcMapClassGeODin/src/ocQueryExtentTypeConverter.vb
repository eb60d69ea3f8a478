''' <summary>
''' Property-grid converter for ocQueryExtent. Text typed into the grid goes through the string
''' constructor, the value is shown through ToString, and the expandable base lists Xmin, Xmax, Ymin
''' and Ymax as sub-properties.
''' </summary>
Public Class ocQueryExtentTypeConverter
 Inherits System.ComponentModel.ExpandableObjectConverter

  Public Sub New()

  End Sub

  Public Overloads Overrides Function CanConvertFrom(context As System.ComponentModel.ITypeDescriptorContext, sourceType As System.Type) As Boolean
    If sourceType Is GetType(String) Then
      Return True
    End If
    Return MyBase.CanConvertFrom(context, sourceType)
  End Function

  Public Overloads Overrides Function CanConvertTo(context As System.ComponentModel.ITypeDescriptorContext, destinationType As System.Type) As Boolean
    If destinationType Is GetType(String) Then
      Return True
    End If
    Return MyBase.CanConvertTo(context, destinationType)
  End Function

  Public Overloads Overrides Function ConvertFrom(context As System.ComponentModel.ITypeDescriptorContext, culture As System.Globalization.CultureInfo, value As Object) As Object
    Try
      ' value is passed to the String constructor by implicit conversion. When parsing fails, the
      ' base converter's result or exception replaces the format message.
      Return New ocQueryExtent(value)
    Catch ex As Exception
      Return MyBase.ConvertFrom(context, culture, value)
    End Try
  End Function

  Public Overloads Overrides Function ConvertTo(context As System.ComponentModel.ITypeDescriptorContext, culture As System.Globalization.CultureInfo, value As Object, destinationType As System.Type) As Object
    Dim lBlock As ocQueryExtent
    If destinationType Is GetType(String) AndAlso TypeOf value Is ocQueryExtent Then
      lBlock = value
      ' The culture argument is ignored, because ToString always formats with en-GB.
      Return lBlock.ToString
    End If
    Return MyBase.ConvertTo(context, culture, value, destinationType)
  End Function

End Class
