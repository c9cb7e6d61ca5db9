' Extends the base dimension tolerance info with the dimension's style name and a validation step
' that sorts unusable tolerance settings into an error code. ValidateTolerance only writes
' ValidateError when a check fails and never sets it back to NoError. The value read afterwards is
' therefore the first failing check of a call, or whatever was stored before.
Imports SolidEdgeFramework_VALRETIA
Imports SolidEdgeFrameworkSupport_VALRETIA

Class SEDimTolInfoEx
    Inherits VALRETIA.SolidEdge.Basic.SEDimToleranceInfo

    Private _StyleName As String
    Public Enum EValidateError
        NoError
        CustomClassEmpty
        UpperAndLowerZero
        LowerGreaterThanUpper
        NoAngularAllowed
        NoCoordinateAllowed
        DimTypeNotAllowed
    End Enum
    ''' <summary>
    ''' Starts as NoError and is changed only by ValidateTolerance through the private setter.
    ''' </summary>
    Private _validateError As EValidateError = EValidateError.NoError

    Sub New(ByVal SEDim As SolidEdgeFrameworkSupport_VALRETIA.Dimension, ByVal DoGetDisplayValue As Boolean)
        MyBase.New(SEDim, DoGetDisplayValue)
        ' The style name is read once here, so later style changes on the dimension are not
        ' reflected.
        _StyleName = SEDim.Style.Name
    End Sub

    Sub New(ByVal SEDim As SolidEdgeFrameworkSupport_VALRETIA.Dimension, ByVal DoGetDisplayValue As Boolean, ByVal ClassReadMode As VALRETIA.SolidEdge.Basic.SEDimToleranceInfo.ToleranceClassReadMode)
        MyBase.New(SEDim, DoGetDisplayValue, ClassReadMode)
        _StyleName = SEDim.Style.Name
    End Sub

    ReadOnly Property StyleName As String
        Get
            Return _StyleName
        End Get
    End Property

    Property ValidateError As EValidateError
        Get
            Return _validateError
        End Get
        Private Set(value As EValidateError)
            _validateError = value
        End Set
    End Property

    ''' <summary>
    ''' Nothing is checked when TolError is set. With a tolerance class, the dimension-type rules
    ''' come first, then an empty class name, then both limits zero; lower greater than upper is an
    ''' error only for a user-defined class. Without a class but with a tolerance, only the zero and
    ''' ordering checks apply, e.g. upper 0.1 and lower 0.2 gives LowerGreaterThanUpper.
    ''' </summary>
    Sub ValidateTolerance()
        If Not TolError Then
            If HasClass Then
                If Me.DimType = DimTypeConstants.igDimTypeAngular Then
                    ValidateError = EValidateError.NoAngularAllowed
                ElseIf Me.DimType = DimTypeConstants.igDimTypeAngularCoordinate Or Me.DimType = DimTypeConstants.igDimTypeCoordinate Then
                    ValidateError = EValidateError.NoCoordinateAllowed
                ElseIf Me.DimType = DimTypeConstants.igDimTypeArcAngle Or Me.DimType = DimTypeConstants.igDimTypeArcLength Or Me.DimType = DimTypeConstants.igDimTypeChamfer Or Me.DimType = DimTypeConstants.igDimTypeCurveLength Then
                    ValidateError = EValidateError.DimTypeNotAllowed
                ElseIf String.IsNullOrEmpty(Me.Class) Then
                    ValidateError = EValidateError.CustomClassEmpty
                ElseIf Me.UpperTol = 0 And Me.LowerTol = 0 Then
                    ValidateError = EValidateError.UpperAndLowerZero
                ElseIf HasUserDefinedClass AndAlso (Me.LowerTol > Me.UpperTol) Then
                    ValidateError = EValidateError.LowerGreaterThanUpper
                End If
            ElseIf HasTolerance Then
                If Me.UpperTol = 0 And Me.LowerTol = 0 Then
                    ValidateError = EValidateError.UpperAndLowerZero
                ElseIf Me.LowerTol > Me.UpperTol Then
                    ValidateError = EValidateError.LowerGreaterThanUpper
                End If
            End If
        End If
    End Sub

End Class
