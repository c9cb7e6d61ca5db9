Imports System.Windows.Controls

''' <summary>
''' Interaktionslogik für UCPosition.xaml
''' </summary>
Partial Public Class UCPosition : Inherits UserControl

End Class
