Imports System.Globalization
Imports System.Windows
Imports System.Windows.Data

''' <summary>
''' Converter der in Abhängigkeit von der gewählten Tabelle (Toleranztabelle oder Limit tabelle.)
''' gewissen Felder anzuzeigen oder nicht
''' </summary>
Class ConverterTableToVisbility
    Implements IValueConverter

    ''' <summary>
    ''' Maps the selected table form and a field-group number in the parameter to Visible or
    ''' Collapsed, so each field group appears only for the forms that use it.
    ''' </summary>
    Public Function Convert(ByVal value As Object, ByVal targetType As Type, ByVal parameter As Object, ByVal culture As CultureInfo) As Object Implements IValueConverter.Convert
        ' Any value that is not an ETableForm, including Nothing, leaves the element Collapsed.
        If TypeOf (value) Is TolTablePreferences.ETableForm Then
            '0 ist Form, 1 ist Toleranzen
            Dim thisVisMode As Integer = System.Convert.ToInt32(parameter)
            Dim thisForm As TolTablePreferences.ETableForm = CType(value, TolTablePreferences.ETableForm)
            ' Group 0 is shown for every form, before the form is checked.
            If thisVisMode = 0 Then
                Return Visibility.Visible
            Else
                ' A case whose mode does not match falls through to the final Collapsed.
                Select Case thisForm
                    Case TolTablePreferences.ETableForm.Tolerances
                        If thisVisMode = 1 Then
                            Return Visibility.Visible
                        End If
                    Case TolTablePreferences.ETableForm.Limits
                        If thisVisMode = 2 Then
                            Return Visibility.Visible
                        End If
                    ' With TolerancesLimits, parameter "2" gives Visible, while "3" skips the
                    ' Return and ends Collapsed.
                    Case TolTablePreferences.ETableForm.TolerancesLimits
                        If thisVisMode = 2 Or thisVisMode = 1 Then
                            Return Visibility.Visible
                        End If
                    ' ToleranceUpperLower shows groups 1, 3 and 4, while UpperLower shows 3 and 4
                    ' only, so 3 and 4 always match for the forms listed.
                    Case TolTablePreferences.ETableForm.ToleranceUpperLower
                        If thisVisMode = 3 Or thisVisMode = 4 Or thisVisMode = 1 Then
                            Return Visibility.Visible
                        End If
                    Case TolTablePreferences.ETableForm.UpperLower
                        If thisVisMode = 3 Or thisVisMode = 4 Then
                            Return Visibility.Visible
                        End If
                End Select
            End If
        End If
        ' Forms not listed in the Select end here for every group except 0.
        Return Visibility.Collapsed
    End Function

    Public Function ConvertBack(ByVal value As Object, ByVal targetType As Type, ByVal parameter As Object, ByVal culture As CultureInfo) As Object Implements IValueConverter.ConvertBack
        ' This is a one-way converter, and a value written back from the target gives Nothing.
        Return Nothing
    End Function
End Class
