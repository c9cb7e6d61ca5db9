' Binding converter that shows an element only when its bound text is present. A non-empty string
' gives Visible, while an empty string, Nothing or any non-string value gives Collapsed. Back
' conversion returns Nothing.
Imports System.Globalization
Imports System.Windows
Imports System.Windows.Data

Class ConverterHasStrValueToVisibility
    Implements IValueConverter

    Public Function Convert(ByVal value As Object, ByVal targetType As Type, ByVal parameter As Object, ByVal culture As CultureInfo) As Object Implements IValueConverter.Convert
        ' Collapsed is used instead of Hidden, so the element also gives up its layout space.
        If TypeOf (value) Is String Then
            If String.IsNullOrEmpty(DirectCast(value, String)) Then
                Return Visibility.Collapsed
            Else
                Return Visibility.Visible
            End If
        Else
            Return Visibility.Collapsed
        End If
    End Function

    Public Function ConvertBack(ByVal value As Object, ByVal targetType As Type, ByVal parameter As Object, ByVal culture As CultureInfo) As Object Implements IValueConverter.ConvertBack
        Return Nothing
    End Function
End Class
