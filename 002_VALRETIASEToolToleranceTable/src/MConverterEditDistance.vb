' Multi-binding converter that returns True only when the bound corner equals the corner given as
' the parameter and the bound Boolean is False. Back conversion returns Nothing.
Imports System.Globalization
Imports System.Windows.Data

Class MConverterEditDistance
    Implements IMultiValueConverter

    Public Function Convert(ByVal values() As Object, ByVal targetType As Type, ByVal parameter As Object, ByVal culture As CultureInfo) As Object Implements IMultiValueConverter.Convert
        Dim enable As Boolean = True
        Dim cornerBem As TolTablePreferences.ETablePosition
        ' The parameter goes through Convert.ToInt32, so it may be a numeric string such as "1" or
        ' a number.
        Dim cornerParam As TolTablePreferences.ETablePosition = CType(System.Convert.ToInt32(parameter), TolTablePreferences.ETablePosition)
        ' Values are chosen by type, not by position. If several Booleans or corners are bound,
        ' the last of each wins; a missing corner leaves the enum default of 0, and a missing
        ' Boolean leaves enable True.
        For Each value As Object In values
            If TypeOf (value) Is Boolean Then
                enable = CType(value, Boolean)
            End If
            If TypeOf (value) Is TolTablePreferences.ETablePosition Then
                cornerBem = DirectCast(value, TolTablePreferences.ETablePosition)
            End If
        Next
        ' For example, parameter 1, corner 1 and enable False give True, while enable True or
        ' corner 0 gives False.
        If cornerParam = cornerBem And Not enable Then
            Return True
        Else
            Return False
        End If
    End Function

    Public Function ConvertBack(ByVal value As Object, ByVal targetTypes() As Type, ByVal parameter As Object, ByVal culture As CultureInfo) As Object() Implements IMultiValueConverter.ConvertBack
        Return Nothing
    End Function
End Class
