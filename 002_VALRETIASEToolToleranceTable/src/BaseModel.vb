' Base class for view models: derived classes call OnPropertyChanged with a property name to tell
' bound views about a change, and nothing is raised while no handler is attached.
Imports System.ComponentModel

Class BaseModel
    Implements INotifyPropertyChanged  ' Namespace: System.ComponentModel

    Public Event PropertyChanged As PropertyChangedEventHandler Implements System.ComponentModel.INotifyPropertyChanged.PropertyChanged

    Protected Sub OnPropertyChanged(ByVal strPropertyName As String)
        If PropertyChangedEvent IsNot Nothing Then
            RaiseEvent PropertyChanged(Me, New PropertyChangedEventArgs(strPropertyName))
        End If
    End Sub
End Class
