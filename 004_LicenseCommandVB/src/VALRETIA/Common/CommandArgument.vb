' Describes one command-line option for a CommandParser: names, help text, bit flags, parameter
' name, and an action called with the parser and a string.
Namespace VALRETIA.Common
	Friend Class CommandArgument
		Implements IEquatable(Of CommandArgument)
        Public Property Name() As String

        Public Property LongName() As String

        Public Property Description() As String

        Public Property Flags() As UInteger

        Public Property ParameterName() As String

        Public Property PropAction() As Action(Of CommandParser, String)

        ''' <summary>
        ''' PropAction is ignored. All comparisons run because And does not short-circuit, and this
        ''' instance's string properties must be non-Nothing.
        ''' </summary>
        Public Overloads Function Equals(other As CommandArgument) As Boolean Implements IEquatable(Of CommandArgument).Equals
			Dim isEqual As Boolean = False
			If Me.Name.Equals(other.Name) And Me.LongName.Equals(other.LongName) And Me.Description.Equals(other.Description) And Me.Flags.Equals(other.Flags) And Me.ParameterName.Equals(other.ParameterName) Then
				isEqual = True
			End If
			Return isEqual
		End Function

	End Class

	Public Class CommandArgumentFlags
		Public Const None As UInt32 = 0
		''' <summary>
		''' Powers of two, so flags combine with Or: TakesParameter Or Required = 3.
		''' </summary>
		Public Const TakesParameter As UInt32 = 1
		Public Const Required As UInt32 = 2
		Public Const HideInUsage As UInt32 = 4

		''' <summary>
		''' FlagEnabled(3, Required) gives 3 And 2 = 2, which is True. FlagDisabled is its exact
		''' negation.
		''' </summary>
		Public Shared Function FlagEnabled(f0 As UInt32, f1 As UInt32) As Boolean
			Return (f0 And f1) <> 0
		End Function

		Public Shared Function FlagDisabled(f0 As UInt32, f1 As UInt32) As Boolean
			Return (f0 And f1) = 0
		End Function
	End Class

End Namespace
