' Binding converter that picks one element out of any non-generic collection by a position given
' in the converter parameter. Conversion back is not supported and yields Nothing.
Imports System.Globalization
Imports System.Windows
Imports System.Windows.Data

Class ConverterCollectionItem
    Implements IValueConverter

    Public Function Convert(ByVal value As Object, ByVal targetType As Type, ByVal parameter As Object, ByVal culture As CultureInfo) As Object Implements IValueConverter.Convert
        If TypeOf (value) Is System.Collections.ICollection And Not parameter Is Nothing Then
            ' The parameter must be a string holding an integer. An index past the end, or a
            ' negative one, gives Nothing through ElementAtOrDefault instead of an exception.
            Dim index As Integer = System.Convert.ToInt32(DirectCast(parameter, String))
            Return CType(value, System.Collections.ICollection).Cast(Of Object).ElementAtOrDefault(index)
        Else
            Return DependencyProperty.UnsetValue
        End If
    End Function

    Public Function ConvertBack(ByVal value As Object, ByVal targetType As Type, ByVal parameter As Object, ByVal culture As CultureInfo) As Object Implements IValueConverter.ConvertBack
        Return Nothing
    End Function
End Class
