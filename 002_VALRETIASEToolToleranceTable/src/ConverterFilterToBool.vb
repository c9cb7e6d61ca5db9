' Binding converter that marks the control whose parameter matches the current dimension filter.
' Convert compares the bound integer with the parameter string, and ConvertBack hands that
' parameter back as the filter.
Imports System.Globalization
Imports System.Windows.Data

Class ConverterFilterToBool
    Implements IValueConverter

    Public Function Convert(ByVal value As Object, ByVal targetType As Type, ByVal parameter As Object, ByVal culture As CultureInfo) As Object Implements IValueConverter.Convert
        Dim thisFilter As Integer = System.Convert.ToInt32(DirectCast(parameter, String))
        Dim bValue As Boolean = False
        If DirectCast(value, Integer) = thisFilter Then
            bValue = True
        Else
            bValue = False
        End If
        Return bValue
    End Function

    Public Function ConvertBack(ByVal value As Object, ByVal targetType As Type, ByVal parameter As Object, ByVal culture As CultureInfo) As Object Implements IValueConverter.ConvertBack
        ' The incoming value is not read: the parameter, e.g. "2", becomes the EDimFilterConstants
        ' member with that number.
        Return CType(System.Convert.ToInt32(DirectCast(parameter, String)), TolTablePreferences.EDimFilterConstants)
    End Function

End Class
