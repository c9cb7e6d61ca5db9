''' <summary>
''' Wraps a Solid Edge add-in or application object and exposes the application, its version numbers
''' and the add-in's optional interfaces. When built from an add-in, it takes the application from
''' that add-in. When built from an application, it has no add-in, so every add-in interface
''' property returns Nothing. The version properties split the application's Version string on dots,
''' and they throw InvalidOperationException when there is no application.
''' </summary>
Friend Class SolidEdgeAddin
    Private _application As SolidEdgeFramework_VALRETIA.Application = Nothing
    Private _addInInstance As SolidEdgeFramework_VALRETIA.AddIn = Nothing

    Friend Sub New(ByVal SEAddin As SolidEdgeFramework_VALRETIA.AddIn)
        ' Keep track of the reference to the instance specified.
        _addInInstance = SEAddin
        ' TryCast leaves _application as Nothing when the add-in's Application is not of this
        ' type, instead of throwing.
        If SEAddin IsNot Nothing Then _application = TryCast(SEAddin.Application, SolidEdgeFramework_VALRETIA.Application)
    End Sub

    Friend Sub New(ByVal SEApplication As SolidEdgeFramework_VALRETIA.Application)
        ' Keep track of the reference to the application specified.
        _application = SEApplication
        _addInInstance = Nothing
    End Sub
    Friend Overridable ReadOnly Property NativeResourcesDllPath() As String
        Get
            ' GetType returns the runtime type, so a derived class such as MyAddin reports the
            ' file of its own assembly.
            Return Me.GetType().Assembly.Location
        End Get
    End Property

    Public ReadOnly Property Application() As SolidEdgeFramework_VALRETIA.Application
        Get
            Return _application
        End Get
    End Property

    Public ReadOnly Property SolidEdgeMainVersion() As Integer
        Get
            If _application Is Nothing Then
                Throw New InvalidOperationException("Application is null.")
            End If

            Dim mv As Integer

            ' The first dot-separated field becomes the main version; a non-numeric field gives
            ' -1.
            Dim arr() As String = _application.Version.Split(CType(".", Char))

            If arr.Length >= 0 Then
                Try
                    mv = CInt(arr(0))
                Catch ex As Exception
                    mv = -1 ' return unknown MV
                End Try
            End If

            Return mv

        End Get
    End Property

    Public ReadOnly Property SolidEdgeMaintenancePack() As Integer
        Get
            If _application Is Nothing Then
                Throw New InvalidOperationException("Application is null.")
            End If

            Dim mp As Integer

            Dim arr() As String = _application.Version.Split(CType(".", Char))

            ' With fewer than three fields the result stays 0, not -1; a non-numeric third field
            ' gives -1. GetSEMPVersion in ToolBase returns -1 in both cases.
            If arr.Length >= 3 Then
                Try
                    mp = CInt(arr(2))
                Catch ex As Exception
                    mp = -1 ' return unknown MP
                End Try
            End If

            Return mp

        End Get
    End Property

    Public ReadOnly Property AddIn() As SolidEdgeFramework_VALRETIA.ISEAddIn
        Get
            ' Each interface property uses TryCast, so it returns Nothing when there is no add-in
            ' or the add-in object does not implement that interface.
            Return TryCast(_addInInstance, SolidEdgeFramework_VALRETIA.ISEAddIn)
        End Get
    End Property

    Public ReadOnly Property AddInEx() As SolidEdgeFramework_VALRETIA.ISEAddInEx
        Get
            Return TryCast(_addInInstance, SolidEdgeFramework_VALRETIA.ISEAddInEx)
        End Get
    End Property

    Public ReadOnly Property AddInEx2() As SolidEdgeFramework_VALRETIA.ISEAddInEx2
        Get
            Return TryCast(_addInInstance, SolidEdgeFramework_VALRETIA.ISEAddInEx2)
        End Get
    End Property

    Public ReadOnly Property EdgeBar() As SolidEdgeFramework_VALRETIA.ISolidEdgeBar
        Get
            Return TryCast(_addInInstance, SolidEdgeFramework_VALRETIA.ISolidEdgeBar)
        End Get
    End Property

    Public ReadOnly Property EdgeBarEx() As SolidEdgeFramework_VALRETIA.ISolidEdgeBarEx
        Get
            Return TryCast(_addInInstance, SolidEdgeFramework_VALRETIA.ISolidEdgeBarEx)
        End Get
    End Property

    Public ReadOnly Property EdgeBarEx2() As SolidEdgeFramework_VALRETIA.ISolidEdgeBarEx2
        Get
            Return TryCast(_addInInstance, SolidEdgeFramework_VALRETIA.ISolidEdgeBarEx2)
        End Get
    End Property
End Class
