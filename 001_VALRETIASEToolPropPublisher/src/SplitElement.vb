' Parses text specifications for a property value, its unit of measure and, in the derived class,
' a variable and the name it is published under. Each name setter keeps the trimmed raw text,
' removes a leading "!" delete marker, and derives the real name and flags. The value name can
' also carry a "collection|" prefix and a ":decimals" suffix. Every setter then re-runs
' validation, so Valid and ErrorMessage describe the latest assignment. VarSplitElement combines
' its own variable check with the base check, but it shadows rather than overrides those members,
' so the result depends on the static type they are read through.
Option Explicit On
Option Strict On
Imports System.ComponentModel

Public Class SplitElement
    Private Const DEF_ROUND As Integer = 6

    Private _SEUnitType As Integer = seUnitOfMeasureTypeConstants.seLinearDistanceUnits
    Private _PValName As String = ""
    Private _PRawValName As String = ""
    Private _PColName As String = "Custom"
    ''' <summary>
    ''' Used when a ":" suffix does not parse; _DefaultRound supplies that fallback. Like _PColName,
    ''' this value persists across later value-name assignments that carry no suffix.
    ''' </summary>
    Private _RoundDecimals As Integer = DEF_ROUND
    Private _PUOMName As String = ""
    Private _PRawUOMName As String = ""
    Private _PValDelete As Boolean = False
    Private _PUOMDelete As Boolean = False

    ''' <summary>
    ''' Stays False after the parameterless constructor until some name setter runs Validate.
    ''' </summary>
    Private _ElementValid As Boolean = False
    Private _ErrorMsg As String = ""

    Private Shared _DefaultRound As Integer = 6

    Public Sub New()
    End Sub

    Public Sub New(ByVal PropertyValueName As String, ByVal PropertyUnitName As String)
        Me.New()
        PropValName = PropertyValueName
        PropUOMName = PropertyUnitName

        Validate()
    End Sub

    Public Function ShallowCopy() As SplitElement
        Return DirectCast(Me.MemberwiseClone(), SplitElement)
    End Function

    ''' <summary>
    ''' The value name is checked first and the collection second; a failed collection check
    ''' overwrites the name error message.
    ''' </summary>
    Private Sub Validate()
        _ElementValid = True
        If _PValName = "" Then
            _ElementValid = False
            _ErrorMsg = "No value for property name."
        Else
            _ErrorMsg = ""
        End If

        ' Uses And rather than AndAlso, so ValidateCollection always runs and can replace the
        ' error message even when the name check already failed.
        _ElementValid = _ElementValid And ValidateCollection(_PColName)
    End Sub

    ''' <summary>
    ''' The Select Case comparison is case-sensitive, so "custom" is rejected.
    ''' </summary>
    Private Function ValidateCollection(ByVal Name As String) As Boolean
        If String.IsNullOrEmpty(Name) Then Return False

        Select Case Name
            Case "Custom"
                Return True
            Case "SummaryInformation", "DocumentSummaryInformation", "ProjectInformation", "MechanicalModeling"
                Return True
            Case Else
                _ErrorMsg = "Wrong property Collection: " & Name
        End Select
        Return False
    End Function

    <Browsable(False)> _
    Public Property UnitType() As Integer
        Get
            Return _SEUnitType
        End Get
        Set(ByVal value As Integer)
            _SEUnitType = value
        End Set
    End Property

    <Browsable(False)> _
    Public ReadOnly Property PropertyEnabled() As Boolean
        Get
            ' Reads the derived name, so a raw value of just "!" counts as disabled.
            Return Not String.IsNullOrEmpty(_PValName)
        End Get
    End Property

    Public Property PropValName() As String
        Get
            Return _PRawValName
        End Get
        Set(ByVal value As String)
            _PRawValName = value.Trim()
            _PValName = _PRawValName
            _PValDelete = False

            ' Example: "!MechanicalModeling|Mass:3" gives delete True, collection
            ' "MechanicalModeling", name "Mass" and 3 decimals. The getter still returns the full
            ' raw text.
            If _PRawValName.StartsWith("!") Then
                _PValDelete = True
                _PValName = _PRawValName.Substring(1)
            End If

            ' A lone "!" leaves nothing to delete, so the flag is cleared.
            If String.IsNullOrEmpty(_PValName) Then
                _PValDelete = False
            Else
                ' Only the first two "|" segments are used. A blank prefix such as "|Mass" keeps
                ' the current collection.
                If _PValName.Contains("|") Then
                    Dim ps() As String = _PValName.Split("|"c)
                    If String.IsNullOrEmpty(ps(0).Trim()) = False Then _PColName = ps(0)
                    _PValName = ps(1)
                End If
                ' Runs after the "|" split, so the suffix is taken from the name part. "Mass:x"
                ' and "Mass:" both fall back to _DefaultRound (6).
                If _PValName.Contains(":") Then
                    Dim ps() As String = _PValName.Split(":"c)
                    _PValName = ps(0)
                    Dim dr As Integer
                    If Integer.TryParse(ps(1), dr) Then
                        _RoundDecimals = dr
                    Else
                        _RoundDecimals = _DefaultRound
                    End If
                End If
            End If

            Validate()
        End Set
    End Property

    <Browsable(False)> _
    Public ReadOnly Property PropValRealName() As String
        Get
            Return _PValName
        End Get
    End Property
    Public Property PropUOMName() As String
        Get
            Return _PRawUOMName
        End Get
        Set(ByVal value As String)
            ' Unlike the value name, the unit name gets no "|" or ":" parsing; only the "!" marker
            ' is handled.
            _PRawUOMName = value.Trim()
            _PUOMName = _PRawUOMName
            _PUOMDelete = False
            If _PRawUOMName.StartsWith("!") Then
                _PUOMDelete = True
                _PUOMName = _PRawUOMName.Substring(1)
                If String.IsNullOrEmpty(_PUOMName) Then _PUOMDelete = False
            End If

            ' Validate checks only the value name and the collection, so a unit change cannot
            ' alter validity.
            Validate()
        End Set
    End Property

    <Browsable(False)> _
    Public ReadOnly Property PropUOMRealName() As String
        Get
            Return _PUOMName
        End Get
    End Property

    <Browsable(False)> _
    Public ReadOnly Property ValueRoundDecimals() As Integer
        Get
            Return _RoundDecimals
        End Get
    End Property

    ''' <summary>
    ''' Setting this flag directly is undone by the next PropValName assignment, which resets it
    ''' from the "!" marker.
    ''' </summary>
    <Browsable(False)> _
    Public Property PropertyValueDelete() As Boolean
        Get
            Return _PValDelete
        End Get
        Set(ByVal value As Boolean)
            _PValDelete = value
        End Set
    End Property

    <Browsable(False)> _
    Public ReadOnly Property PropertyUOMDelete() As Boolean
        Get
            ' Deleting the value implies deleting its unit as well.
            Return _PUOMDelete Or _PValDelete
        End Get
    End Property

    <Browsable(False)> _
    Public ReadOnly Property ErrorMessage() As String
        Get
            Return _ErrorMsg
        End Get
    End Property

    <Browsable(False)> _
    Public ReadOnly Property Valid() As Boolean
        Get
            Return _ElementValid
        End Get
    End Property

    ''' <summary>
    ''' Shows the raw names, including any "!" markers and prefixes.
    ''' </summary>
    Public Overrides Function ToString() As String
        Return String.Format("Property Number:<{0}>{1}, Unit:<{2}>{3}", PropValName, IIf(PropertyValueDelete, "/delete", ""), PropUOMName, IIf(PropertyUOMDelete, "/delete", ""))
    End Function
End Class

Public Class VarSplitElement : Inherits SplitElement
    Private _VName As String = ""
    Private _VRawName As String = ""
    Private _VPublName As String = Nothing
    Private _VRawPublName As String = ""
    Private _VDelete As Boolean = False

    ''' <summary>
    ''' These are separate from the base class's private fields of the same names and hold only the
    ''' variable check.
    ''' </summary>
    Private _ElementValid As Boolean = False
    Private _ErrorMsg As String = ""

    Public Sub New()
        MyBase.New()
    End Sub

    ''' <summary>
    ''' Example with ";": "!Len;Length:2;mm" gives variable "Len" marked for deletion, value
    ''' "Length" rounded to 2 decimals, and unit "mm". Four or more parts give a syntax error.
    ''' </summary>
    Public Sub New(ByVal NameString As String, ByVal Separator As Char)
        MyBase.New()

        Dim vs() As String = Split(NameString, Separator)
        If vs.Length >= 1 And vs.Length <= 3 Then
            VariableName = vs(0)
            ' Assigning the unit runs base validation, so with only a variable part the base
            ' reports "No value for property name."
            PropUOMName = ""

            If vs.Length > 1 Then
                PropValName = vs(1)
                If vs.Length > 2 Then PropUOMName = vs(2)
            End If
            Validate(True)
        Else
            ' No setters run on this branch, so the base Valid keeps its initial False.
            _ElementValid = False
            _ErrorMsg = "Syntax error: <" & NameString & ">, use " & Separator & " as separator"
        End If
    End Sub

    Public Shadows Function ShallowCopy() As VarSplitElement
        Return DirectCast(Me.MemberwiseClone(), VarSplitElement)
    End Function

    ''' <summary>
    ''' Every call shown passes True, so an empty variable name always fails.
    ''' </summary>
    Private Overloads Sub Validate(ByVal ForceVariable As Boolean)
        _ElementValid = True
        If ForceVariable And _VName = "" Then
            _ElementValid = False
            _ErrorMsg = "No value for variable name."
        Else
            _ErrorMsg = ""
        End If
    End Sub

    <Browsable(False)> _
    Public ReadOnly Property VariableEnabled() As Boolean
        Get
            Return Not String.IsNullOrEmpty(_VName)
        End Get
    End Property

    <Browsable(False)> _
    Public ReadOnly Property VariablePublishEnabled() As Boolean
        Get
            ' Publish name is Nothing at first and after a "!" value, and empty after a blank
            ' value; either way publishing is off.
            Return Not String.IsNullOrEmpty(_VPublName)
        End Get
    End Property

    Public Property VariableName() As String
        Get
            Return _VRawName
        End Get
        Set(ByVal value As String)
            _VRawName = value.Trim()
            _VName = _VRawName
            _VDelete = False

            If _VRawName.StartsWith("!") Then
                _VDelete = True
                _VName = _VRawName.Substring(1)
            End If
            If String.IsNullOrEmpty(_VName) Then _VDelete = False

            Validate(True)
        End Set
    End Property

    <Browsable(False)> _
    Public ReadOnly Property VariableRealName() As String
        Get
            Return _VName
        End Get
    End Property

    Public Property VariablePublishName() As String
        Get
            Return _VRawPublName
        End Get
        Set(ByVal value As String)
            _VRawPublName = value.Trim()
            _VPublName = _VRawPublName

            ' A leading "!" turns publishing off instead of marking anything for deletion.
            If _VRawPublName.StartsWith("!") Then
                _VPublName = Nothing
            End If

            ' Re-checks the variable name, which refreshes this class's error message.
            Validate(True)
        End Set
    End Property
    <Browsable(False)> _
    Public ReadOnly Property VariablePublishRealName() As String
        Get
            Return _VPublName
        End Get
    End Property

    <Browsable(False)> _
    Public ReadOnly Property VariableDelete() As Boolean
        Get
            Return _VDelete
        End Get
    End Property

    <Browsable(False)> _
    Public Shadows ReadOnly Property ErrorMessage() As String
        Get
            ' The parts are joined with a space, so a leading or trailing space remains when
            ' either part is empty.
            Return _ErrorMsg & " " & MyBase.ErrorMessage
        End Get
    End Property

    <Browsable(False)> _
    Public Shadows ReadOnly Property Valid() As Boolean
        Get
            ' Both checks must pass: the variable name here and the value name plus collection in
            ' the base.
            Return _ElementValid And MyBase.Valid
        End Get
    End Property

    Public Overrides Function ToString() As String
        Return String.Format("Variable:<{0}>{1}({2}){3} => {4}", VariableName, IIf(VariableDelete, "/delete", ""), UnitType, _
                                           IIf(VariablePublishEnabled, String.Format(" publish:<{0}>", VariablePublishName), " no publish"), _
                                           MyBase.ToString())
    End Function
End Class
