Imports System.Windows
Imports System.Windows.Controls
Imports VALRETIA.SETool.ToleranceTable.TolTabelle
Imports System

''' <summary>
''' Interaktionslogik für UCMain.xaml
''' </summary>
Partial Public Class UCMain : Inherits UserControl

    Private Sub cboFonts_SelectionChanged(sender As Object, e As SelectionChangedEventArgs)
        ' A font change alters text extents, so column widths and height are recomputed for the
        ' current DataContext.
        CorrectColWidthAndHeight(DataContext, SETable.HeaderTexts)
    End Sub

    ''' <summary> Updatet die Header und ColWitdth bei "FincalLostFocus" </summary>
    Private Sub tbFontSize_LostFocus(sender As Object, e As RoutedEventArgs)
        ' Runs on focus loss, not on each keystroke.
        CorrectColWidthAndHeight(DataContext, SETable.HeaderTexts)
    End Sub

End Class
