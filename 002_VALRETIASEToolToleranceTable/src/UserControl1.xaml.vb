Imports System.Windows.Controls

''' <summary>
''' Interaction logic for UserControl1.xaml
''' </summary>
Partial Public Class UserControl1
    Inherits UserControl

    ''' <summary>
    ''' InitializeComponent loads the XAML and must stay the first call.
    ''' </summary>
    Public Sub New()
        ' This call is required by the Windows Form Designer.
        InitializeComponent()

        ' Add any initialization after the InitializeComponent() call.

    End Sub

End Class
