''' <summary>
''' Typed base for filter states that compare values of TFilterType. It turns the untyped value
''' handed to MeetsFitler_Internal into TFilterType and then calls the typed MeetsFilter. There are
''' three conversion routes, tried in order: a direct Convert.ChangeType for types the subclass
''' supports, the subclass's string parser, and an overridable last attempt. If conversion gives
''' Nothing, the value fails the filter.
''' </summary>
Public MustInherit Class GenericExecutiveReportColumnFilterState(Of TFilterType)
	Inherits ExecutiveReportColumnFilterState

#Region "MustOverride"
	Public MustOverride Function MeetsFilter(valueToCheck As TFilterType) As Boolean

	Protected MustOverride Function TryParseString(value As String) As TFilterType

	Protected MustOverride Function IsTypeSupported(nonNullableType As Type) As Boolean

#End Region 'MustOverride

#Region "Methods"
	''' <summary>
	''' Nothing counts as convertible. For any other value, the subclass's IsTypeSupported decides,
	''' after a Nullable type is unwrapped to its underlying type.
	''' </summary>
	Public Function IsObjectEasilyConverted(objectToCheck As Object) As Boolean
		If objectToCheck Is Nothing Then
			Return True
		End If
		Return IsTypeSupported(If(Nullable.GetUnderlyingType(objectToCheck.GetType), objectToCheck.GetType))
	End Function

	''' <summary>
	''' Strings that are not a supported type go to the subclass's parser. Other unsupported values
	''' go to PerformLastAttemptConversion, which returns Nothing unless it is overridden.
	''' </summary>
	Private Function TryConvertObject(value As Object) As TFilterType
		If IsObjectEasilyConverted(value) Then
			Return PerformEasyObjectConversion(value)
		ElseIf TypeOf value Is String Then
			Return TryParseString(If(value Is Nothing, String.Empty, value.ToString))
		Else
			Return PerformLastAttemptConversion(value)
		End If
	End Function

	''' <summary>
	''' NotOverridable, so every subclass goes through the same conversion before its typed
	''' MeetsFilter runs. A Nothing value skips conversion and is passed straight to MeetsFilter.
	''' </summary>
	Protected NotOverridable Overrides Function MeetsFitler_Internal(valueToCheck As Object) As Boolean
		If valueToCheck Is Nothing Then
			Return MeetsFilter(valueToCheck)
		End If

		Dim ConvertedObject As TFilterType = TryConvertObject(valueToCheck)
		Return (ConvertedObject IsNot Nothing AndAlso MeetsFilter(ConvertedObject))
	End Function

	Protected Overridable Function PerformLastAttemptConversion(value As Object) As TFilterType
		Return Nothing
	End Function

	''' <summary>
	''' Converts to TFilterType, unwrapping a Nullable target first. An infinite Double cannot
	''' become a Decimal, so when the target is Decimal it is replaced by Decimal.MaxValue before
	''' ChangeType runs.
	''' </summary>
	Protected Overridable Function PerformEasyObjectConversion(value As Object) As TFilterType
		Dim UnderlyingType As Type = If(Nullable.GetUnderlyingType(GetType(TFilterType)), GetType(TFilterType))
		If UnderlyingType = GetType(Decimal) AndAlso Double.IsInfinity(CDbl(value)) Then
			value = Decimal.MaxValue
		End If

		Return DirectCast(Convert.ChangeType(value, UnderlyingType), TFilterType)
	End Function
#End Region 'Methods

End Class
