Imports System.Windows.Controls

''' <summary>
''' Interaction logic for TablePreview.xaml
''' </summary>
Partial Public Class TablePreview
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
