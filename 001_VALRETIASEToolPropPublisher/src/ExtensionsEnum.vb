' Extension methods that map enum members to the text of their Description attribute and back.
' Both reverse lookups scan every value of the receiver's type and compare through
' GetEnumDescription, so a member without the attribute matches on its name.
Imports System

Friend Module ExtensionsEnum

    '  vytazeni descripce z konstanty
    <Runtime.CompilerServices.Extension>
    Friend Function GetEnumDescription(EnumConstant As [Enum]) As String
        Dim fi As Reflection.FieldInfo = EnumConstant.GetType().GetField(EnumConstant.ToString())
        Dim aattr() As System.ComponentModel.DescriptionAttribute = CType(fi.GetCustomAttributes(GetType(System.ComponentModel.DescriptionAttribute), False), System.ComponentModel.DescriptionAttribute())
        If aattr.Length > 0 Then
            Return aattr(0).Description
        Else
            Return EnumConstant.ToString()
        End If
    End Function

    '   najde enum podle desription
    <Runtime.CompilerServices.Extension>
    Friend Function GetByEnumDescription(EnumConstant As [Enum], Descr As String) As Integer

        ' Only the receiver's type is used, not its value, and the first member whose description
        ' equals Descr wins.
        Dim EnumValues As Object = [Enum].GetValues(EnumConstant.GetType())

        For i As Integer = 0 To EnumValues.length - 1
            If GetEnumDescription(CType(EnumValues(i), [Enum])) = Descr Then
                Return CType(EnumValues(i), Integer)
            End If
        Next
        ' No match gives 0, which is the same result as a member whose value is 0.
        Return 0
    End Function

    ' najde enum podle desription
    <Runtime.CompilerServices.Extension>
    Friend Function HasEnumDescription(EnumConstant As [Enum], Descr As String) As Boolean

        Dim EnumValues As Object = [Enum].GetValues(EnumConstant.GetType())

        For i As Integer = 0 To EnumValues.length - 1
            If GetEnumDescription(CType(EnumValues(i), [Enum])) = Descr Then
                Return True
            End If
        Next
        Return False
    End Function

End Module
