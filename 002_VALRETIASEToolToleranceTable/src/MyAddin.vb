''' <summary>
''' Add-in wrapper that adds only its add-in constructor to SolidEdgeAddin.
''' </summary>
Friend Class MyAddin
    Inherits SolidEdgeAddin


    Friend Sub New(ByVal SEAddin As SolidEdgeFramework_VALRETIA.AddIn)
        MyBase.New(SEAddin)
    End Sub

End Class
