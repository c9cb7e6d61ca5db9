Imports SolidEdgeFramework_VALRETIA
Imports SolidEdgeDraft_VALRETIA

Namespace SolidEdge.Extensions
    Friend Module SheetExtensions
        <Runtime.CompilerServices.Extension> _
        Public Iterator Function EnumerateDrawingViews(ByVal thisSheet As Sheet) As IEnumerable(Of DrawingView)
            ' Views are read lazily as the caller enumerates, so a null sheet fails only when
            ' enumeration begins.
            For Each dv As DrawingView In thisSheet.DrawingViews
                Yield dv
            Next
        End Function

    End Module
End Namespace
