''' <summary>
''' Texts for the info dialog (DialogForm): "system" describes the tool and the computer, "part info"
''' the active Solid Edge document.
''' </summary>
Public Class PropertyPublisherTool
    Public Shared Function GetInfo(ByVal Key As String) As String
        Select Case Key
            Case "system"
                Return String.Format("{0} {1}{2}{3}{2}CLR {4}", ToolBase.MY_NAME, GetType(PropertyPublisherTool).Assembly.GetName().Version, vbCrLf, Environment.OSVersion, Environment.Version)
            Case "part info"
                Dim doc As SolidEdgeFramework_VALRETIA.SolidEdgeDocument = Nothing
                If g_SEApp IsNot Nothing Then doc = TryCast(g_SEApp.ActiveDocument, SolidEdgeFramework_VALRETIA.SolidEdgeDocument)
                If doc IsNot Nothing Then Return doc.FullName & vbCrLf & doc.Type.ToString()
        End Select
        Return ""
    End Function
End Class
