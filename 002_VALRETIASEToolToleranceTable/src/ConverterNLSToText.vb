' Binding converter that turns a bound NLS object into localized text, using the converter
' parameter as the lookup path passed to GetNLString. Back conversion returns Nothing.
Imports System.Globalization
Imports System.Windows
Imports System.Windows.Data
Imports VALRETIA.Framework.Text

Class ConverterNLSToText
    Implements IValueConverter

    Public Function Convert(ByVal value As Object, ByVal targetType As Type, ByVal parameter As Object, ByVal culture As CultureInfo) As Object Implements IValueConverter.Convert
        ' Both type tests are made before any cast. If either fails, the binding gets UnsetValue
        ' and falls back to its fallback or default value.
        If TypeOf (value) Is NLS And TypeOf (parameter) Is String Then
            Dim NLSPath As String = CType(parameter, String)
            Dim err As Integer
            Return CType(value, NLS).GetNLString(NLSPath, err)
        Else
            Return DependencyProperty.UnsetValue
        End If
    End Function

    Public Function ConvertBack(ByVal value As Object, ByVal targetType As Type, ByVal parameter As Object, ByVal culture As CultureInfo) As Object Implements IValueConverter.ConvertBack
        Return Nothing
    End Function
End Class
