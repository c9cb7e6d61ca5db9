Imports System.Globalization
Imports System.Windows
Imports System.Windows.Data

''' <summary>
''' Multiplies a bound number by a factor given as the converter parameter, for one-way bindings
''' only.
''' </summary>
Class ConverterScaleValue
    Implements IValueConverter

    Public Function Convert(ByVal value As Object, ByVal targetType As Type, ByVal parameter As Object, ByVal culture As CultureInfo) As Object Implements IValueConverter.Convert
        ' The result type follows value. Double 2.5 with parameter "4" gives 10.0, and Integer 3
        ' with "4" gives 12. Other types give UnsetValue.
        If TypeOf (value) Is Double Then
            Dim dblWert As Double = CType(value, Double)
            ' The parameter is parsed with the current culture, not the culture argument, and a
            ' missing parameter becomes 0.
            Dim conEx As Double = System.Convert.ToDouble(parameter)
            Return (dblWert * conEx)
        ElseIf TypeOf (value) Is Integer Then
            Dim intWert As Integer = CType(value, Integer)
            ' For Integer values the parameter must convert to a whole number, so "2.5" fails here
            ' even though it works for Double values.
            Dim conEx As Integer = System.Convert.ToInt32(parameter)
            Return (intWert * conEx)
        Else
            Return DependencyProperty.UnsetValue
        End If
    End Function

    Public Function ConvertBack(ByVal value As Object, ByVal targetType As Type, ByVal parameter As Object, ByVal culture As CultureInfo) As Object Implements IValueConverter.ConvertBack
        ' No inverse is computed, so a two-way binding gets Nothing back instead of the value
        ' divided by the factor.
        Return Nothing
    End Function
End Class
