Imports System.Globalization
Imports System.Windows.Controls

''' <summary>
''' Validiert eingegebene Zahlen, auf DoubleGröße.z
''' </summary>
Public Class DoubleInputValidator
    Inherits ValidationRule

    Public Overrides Function Validate(value As Object, cultureInfo As CultureInfo) As ValidationResult

        Dim result As New ValidationResult(True, Nothing)
        Dim inputdouble As Double

        Try
            ' Nothing converts to 0 and passes, while text that fails to parse throws and is
            ' marked invalid.
            inputdouble = Convert.ToDouble(value)
        Catch ex As Exception
            result = New ValidationResult(False, Nothing)
        End Try

        Return result
    End Function

End Class
