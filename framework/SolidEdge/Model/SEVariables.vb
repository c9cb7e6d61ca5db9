Namespace VALRETIA.SolidEdge.Model

    ''' <summary>
    ''' The variable table of a Solid Edge document (late bound): look-up, creation and publishing
    ''' of variables.
    ''' </summary>
    Public Module SEVariables

        ''' <summary>True when the document has a variable or dimension of that name.</summary>
        Public Function bTestVariableExists(doc As Object, name As String) As Boolean
            If doc Is Nothing OrElse String.IsNullOrEmpty(name) Then Return False
            Return doc.Variables.Translate(name) IsNot Nothing
        End Function

        ''' <summary>
        ''' The variable of that name; a missing one is created (value 0) only with doCreate, else
        ''' Nothing is returned. A publish name exposes the variable under that name as a file
        ''' property, and a comment replaces the variable's comment.
        ''' </summary>
        Public Function CreateVariable(doc As Object, name As String, unitType As Integer, publishName As String,
                                       comment As String, doCreate As Boolean) As Object
            Dim var As Object = Nothing
            If bTestVariableExists(doc, name) Then
                var = doc.Variables.Translate(name)
            ElseIf doCreate AndAlso doc IsNot Nothing AndAlso Not String.IsNullOrEmpty(name) Then
                var = doc.Variables.Add(name, "0", unitType)
            End If
            If var Is Nothing Then Return Nothing
            If Not String.IsNullOrEmpty(publishName) Then
                var.ExposeName = publishName
                var.Expose = True
            End If
            If Not String.IsNullOrEmpty(comment) Then var.SetComment(comment)
            Return var
        End Function

    End Module

End Namespace
