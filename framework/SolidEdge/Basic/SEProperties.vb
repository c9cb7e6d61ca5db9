Namespace VALRETIA.SolidEdge.Basic

    ''' <summary>
    ''' Reads and writes the file properties of a Solid Edge document (late bound): a property set
    ''' (collection) such as "SummaryInformation" or "Custom" holds named properties. A missing
    ''' property reads Nothing; writing one adds it.
    ''' </summary>
    Public Module SEProperties

        ''' <summary>File properties by identity.</summary>
        Public Enum eFileProperties
            Author = 1
        End Enum

        Private Function FindProperty(doc As Object, collection As String, name As String) As Object
            If doc Is Nothing OrElse String.IsNullOrEmpty(name) Then Return Nothing
            For Each prop As Object In doc.Properties.Item(collection)
                If String.Equals(prop.Name, name, StringComparison.OrdinalIgnoreCase) Then Return prop
            Next
            Return Nothing
        End Function

        ''' <summary>The value as text, Nothing when the property is missing.</summary>
        Public Function GetDocPropertyByName(doc As Object, collection As String, name As String) As String
            Dim prop As Object = FindProperty(doc, collection, name)
            If prop Is Nothing Then Return Nothing
            Return CStr(prop.Value)
        End Function

        ''' <summary>Sets the value, adding the property when it is missing; False when that fails.</summary>
        Public Function SetDocPropertyByName(doc As Object, collection As String, name As String, value As Object) As Boolean
            If doc Is Nothing OrElse String.IsNullOrEmpty(name) Then Return False
            Try
                Dim prop As Object = FindProperty(doc, collection, name)
                If prop Is Nothing Then
                    doc.Properties.Item(collection).Add(name, value)
                Else
                    prop.Value = value
                End If
                Return True
            Catch ex As Exception
                Return False
            End Try
        End Function

        Public Function GetDocCustomProperty(doc As Object, name As String) As String
            Return GetDocPropertyByName(doc, "Custom", name)
        End Function

        ''' <summary>An empty name does nothing; a name with a leading "!" deletes that property.</summary>
        Public Function SetDocCustomProperty(doc As Object, name As String, value As Object) As Boolean
            If String.IsNullOrEmpty(name) Then Return False
            If name.StartsWith("!") Then Return DeleteDocCustomProperty(doc, name)
            Return SetDocPropertyByName(doc, "Custom", name, value)
        End Function

        ''' <summary>Deletes the property (a leading "!" is left out of the name); False when it was missing.</summary>
        Public Function DeleteDocCustomProperty(doc As Object, name As String) As Boolean
            If name IsNot Nothing AndAlso name.StartsWith("!") Then name = name.Substring(1)
            Dim prop As Object = FindProperty(doc, "Custom", name)
            If prop Is Nothing Then Return False
            prop.Delete()
            Return True
        End Function

        ''' <summary>The property set and the name of each file property.</summary>
        Private ReadOnly FilePropertyPlaces As New Dictionary(Of eFileProperties, String()) From {{eFileProperties.Author, {"SummaryInformation", "Author"}}}

        ''' <summary>The value of the file property, also given back in value.</summary>
        Public Function GetDocPropertyByID(doc As Object, id As eFileProperties, ByRef value As String) As String
            value = GetDocPropertyByName(doc, FilePropertyPlaces(id)(0), FilePropertyPlaces(id)(1))
            Return value
        End Function

        Public Function SetDocPropertyByID(doc As Object, id As eFileProperties, value As String) As Boolean
            Return SetDocPropertyByName(doc, FilePropertyPlaces(id)(0), FilePropertyPlaces(id)(1), value)
        End Function

    End Module

End Namespace
