' Binding converter for a group of corner choices, such as radio buttons. Each control passes its
' own corner number as the parameter and is checked when the bound value equals it.
Imports System.Globalization
Imports System.Windows.Data

''' <summary>
''' Wandelt einen übergebenen Corner in true, um
''' </summary>
Class ConverterCornerSelection
    Implements IValueConverter

    Public Function Convert(ByVal value As Object, ByVal targetType As Type, ByVal parameter As Object, ByVal culture As CultureInfo) As Object Implements IValueConverter.Convert

        Dim thisCorner As Integer = System.Convert.ToInt32(DirectCast(parameter, String))
        Dim bValue As Boolean = False

        ' The bound value must be an integer. For example, value 1 with parameter "1" gives True,
        ' and with parameter "0" it gives False.
        If DirectCast(value, Integer) = thisCorner Then
            bValue = True
        Else
            bValue = False
        End If
        Return bValue

    End Function

    Public Function ConvertBack(ByVal value As Object, ByVal targetType As Type, ByVal parameter As Object, ByVal culture As CultureInfo) As Object Implements IValueConverter.ConvertBack
        ' Back conversion ignores the incoming value and returns this control's own corner, parsed
        ' from the parameter, as an ETablePosition.
        Return CType(System.Convert.ToInt32(DirectCast(parameter, String)), TolTablePreferences.ETablePosition)
    End Function
End Class
