Imports System.Globalization
Imports System.Windows.Data

''' <summary>
''' Konvertiert einen in Metern gespeicherten Bezug in einen Millimeterstringwert
''' </summary>
Class ConverterMeterToMillimeterString
    Implements IValueConverter

    Public Function Convert(ByVal value As Object, ByVal targetType As Type, ByVal parameter As Object, ByVal culture As CultureInfo) As Object Implements IValueConverter.Convert
        Try
            If TypeOf (value) Is Double Then
                ' For example, 0.0125 m gives "12,50" mm with two decimals and a comma as the
                ' decimal separator, whatever the culture of the thread.
                Dim conVersion As String = String.Format("{0:0.00}", CDbl(value) * 1000)
                conVersion = conVersion.Replace(".", ",")
                Return conVersion
            End If
        Catch
            ' Non-Double input and any failure show 0,00.
            Return "0,00"
        End Try
        Return "0,00"
    End Function

    Public Function ConvertBack(ByVal value As Object, ByVal targetType As Type, ByVal parameter As Object, ByVal culture As CultureInfo) As Object Implements IValueConverter.ConvertBack
        Try
            If TypeOf (value) Is String Then
                Dim i As String = DirectCast(value, String)
                i = i.Replace(",", ".")
                ' Divides by 1000 to get back to metres, parsing the point as the decimal
                ' separator. Text that does not parse gives 0.0.
                Return (System.Convert.ToDouble(i, CultureInfo.InvariantCulture) / 1000)
            End If
        Catch ex As Exception
            Return 0.0
        End Try
        Return 0.0
    End Function
End Class
