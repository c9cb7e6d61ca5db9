Namespace VALRETIA.SolidEdge.Model

    ''' <summary>
    ''' String attributes that a tool keeps on a Solid Edge object (a sheet) in the attribute set
    ''' named AttributeListName.
    ''' </summary>
    Public Class SEAttributes

        Public Property AttributeListName As String = ""

        Private Function GetSet(seObject As Object, create As Boolean) As Object
            If seObject Is Nothing Then Return Nothing
            Dim attrSet As Object = seObject.AttributeSets.Item(AttributeListName)
            If attrSet Is Nothing AndAlso create Then attrSet = seObject.AttributeSets.Add(AttributeListName)
            Return attrSet
        End Function

        ''' <summary>The number of attributes in the list, 0 when the object has no such list.</summary>
        Public Function AttributesCount(seObject As Object) As Integer
            Dim attrSet As Object = GetSet(seObject, False)
            Return If(attrSet Is Nothing, 0, CInt(attrSet.Count))
        End Function

        ''' <summary>The value of the attribute, Nothing when it is missing.</summary>
        Public Function GetAttributeByName(seObject As Object, name As String) As String
            Dim attrSet As Object = GetSet(seObject, False)
            If attrSet Is Nothing Then Return Nothing
            Dim attr As Object = attrSet.Item(name)
            Return If(attr Is Nothing, Nothing, CStr(attr.Value))
        End Function

        ''' <summary>Sets the attribute, replacing a stored value; the list is created when missing.</summary>
        Public Sub SetAttributeByName(seObject As Object, name As String, value As String)
            Dim attrSet As Object = GetSet(seObject, True)
            If attrSet Is Nothing Then Return
            Dim attr As Object = attrSet.Item(name)
            If attr Is Nothing Then
                attrSet.Add(name, value)
            Else
                attr.Value = value
            End If
        End Sub

        Public Sub DeleteAttributeByName(seObject As Object, name As String)
            Dim attrSet As Object = GetSet(seObject, False)
            If attrSet IsNot Nothing Then attrSet.Remove(name)
        End Sub

        ''' <summary>True when the attribute is in the list; index is its 1-based position.</summary>
        Public Function IsAttributePresent(seObject As Object, name As String, ByRef index As Integer) As Boolean
            index = 0
            Dim attrSet As Object = GetSet(seObject, False)
            If attrSet Is Nothing Then Return False
            For i As Integer = 1 To CInt(attrSet.Count)
                If attrSet.Item(i).Name = name Then
                    index = i
                    Return True
                End If
            Next
            Return False
        End Function

    End Class

End Namespace
