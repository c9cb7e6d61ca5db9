Imports System.Runtime.CompilerServices
Imports SolidEdgeFramework_VALRETIA


Namespace SolidEdge.Extensions
    Friend Module LayerExtensions

        <Extension()> _
        Public Function LookupByName(ThisLayers As SolidEdgeFramework_VALRETIA.Layers, Name As String) As SolidEdgeFramework_VALRETIA.Layer
            ' Returns Nothing for a missing collection instead of throwing, so callers can test
            ' the result directly.
            If ThisLayers Is Nothing Then Return Nothing
            ' The collection is indexed from 1, so the loop runs to Count inclusive; an empty
            ' collection falls through to Nothing.
            For i = 1 To ThisLayers.Count
                ' Matching ignores case and culture, so if two names differ only by case, the one
                ' with the lower index wins.
                If ThisLayers.Item(i).Name.Equals(Name, StringComparison.InvariantCultureIgnoreCase) Then
                    Return ThisLayers.Item(i)
                End If
            Next
            Return Nothing
        End Function

        <Extension()> _
        Public Function ContainsName(ThisLayers As SolidEdgeFramework_VALRETIA.Layers, Name As String) As Boolean
            ' Does the same scan as LookupByName but reports only whether a match exists.
            If ThisLayers Is Nothing Then Return False
            For i = 1 To ThisLayers.Count
                If ThisLayers.Item(i).Name.Equals(Name, StringComparison.InvariantCultureIgnoreCase) Then
                    Return True
                End If
            Next
            Return False
        End Function

    End Module

End Namespace
