' Lets a stored search filter save and restore a collection-valued setting. A caller first sets up
' typed delegates through SetRestoreFunctionality or InitializeForIPrimaryKey, and these are
' wrapped to work on Object. GetValuesForDatabaseStorage reads the current items and turns each
' into a CollectionItemValue with an optional second Guid. RestoreValue goes the other way: it
' converts stored items back and hands them to the restore action.
Imports FenvoRix.Foundation

''' <summary>
''' This object is for allowing to set the value state that will be run for search for a collection type.
''' </summary>
Public Class StoredSearchFilterStateExpressionCollection
	Inherits StoredSearchFilterStateExpression


	Public Sub New(identifier As String, parentStoredFilter As StoredSearchFilterState)
		MyBase.New(identifier, parentStoredFilter)
	End Sub

	''' <summary>
	''' The function that will give all the values that are available
	''' </summary>
	Private m_GetValuesFunction As System.Func(Of IEnumerable(Of Object))
	''' <summary>
	''' This function that will give the second identifier of an item
	''' </summary>
	Private m_GetSecondIdentifierFunc As Func(Of Object, Guid)
	''' <summary>
	''' This is for converting back from the database to the original value
	''' </summary>
	Private m_DatabaseTwoIdentifierReversionFunc As Func(Of Guid, Object, Object)

	Public ReadOnly Property GetValuesFunction As Func(Of IEnumerable(Of Object))
		Get
			Return m_GetValuesFunction
		End Get
	End Property

	Public ReadOnly Property GetSecondIdentifierFunc As Func(Of Object, Guid)
		Get
			Return m_GetSecondIdentifierFunc
		End Get
	End Property

	Public ReadOnly Property DatabaseTwoIdentifierReversionFunc As Func(Of Guid, Object, Object)
		Get
			Return m_DatabaseTwoIdentifierReversionFunc
		End Get
	End Property

	Public Overrides ReadOnly Property ExpressionType As StoredSearchFilterExpression.ExpressionTypeEnum
		Get
			Return StoredSearchFilterExpression.ExpressionTypeEnum.Collection
		End Get
	End Property

	Public Property RestoreValuesAction As Action(Of IEnumerable(Of Object))

	''' <summary>
	''' Sets up items keyed by a Guid primary key. Only each PrimaryKey is stored, and a restore
	''' refills the list from getValueFunction in place. Returns Me so calls can be chained.
	''' </summary>
	Public Function InitializeForIPrimaryKey(Of TPrimarykey As IPrimaryKey(Of Guid))(getValueFunction As Func(Of IList(Of TPrimarykey)), getRestoreCollection As Func(Of IEnumerable(Of TPrimarykey))) As StoredSearchFilterStateExpressionCollection

		SetRestoreFunctionality(Of TPrimarykey)(getValueFunction, Sub(i)
																	  Dim selectedAddresses As IList(Of TPrimarykey) = getValueFunction.Invoke()
																	  ' The list is cleared before any stored item is
																	  ' converted. RestoreValue builds its sequence
																	  ' lazily, so the lookups only run when ToList
																	  ' enumerates i below.
																	  selectedAddresses.Clear()
																	  ' Keys that were not found arrive as Nothing and are
																	  ' dropped here. For example, restoring three keys
																	  ' with one missing leaves two items.
																	  i.Where(Function(x) x IsNot Nothing).ToList().ForEach(Sub(x)
																							 selectedAddresses.Add(x)
																						 End Sub)
																  End Sub)

		SetConversionMethods(Of TPrimarykey, Guid)(Function(x) x.PrimaryKey, Function(x)
																				  ' When no item in the restore collection has the
																				  ' stored key, the lookup returns Nothing. That
																				  ' Nothing is then skipped by the restore action. The
																				  ' restore collection is re-invoked for every stored
																				  ' item.
																				  Return getRestoreCollection.Invoke().FirstOrDefault(Function(y) y.PrimaryKey = x)
																			  End Function)

		Return Me

	End Function


	Public Sub RestoreValue(values As IEnumerable(Of StoredSearchFilterExpressionCollectionItem))
		' Select is deferred, so each item is converted only when the restore action enumerates
		' the sequence. This throws if RestoreValuesAction was never set.
		Dim convertedItems As IEnumerable(Of Object) = values.Select(Function(x) x.GetValue(DatabaseConversionReversionFunc, DatabaseTwoIdentifierReversionFunc))
		RestoreValuesAction.Invoke(convertedItems)
	End Sub

	Public Function GetValuesForDatabaseStorage() As List(Of CollectionItemValue)
		' The values function is invoked afresh on every call and must have been set first.
		Return m_GetValuesFunction.Invoke().Select(Function(x) ConvertItemToCollection(x)).ToList()
	End Function

	Private Function ConvertItemToCollection(valueToConvert As Object) As CollectionItemValue
		' With no conversion function the item is stored unchanged. SecondaryIdentifier stays
		' Nothing unless GetSecondIdentifierFunc is set.
		Dim convertedValue As Object = If(ConvertForDatabaseFunc Is Nothing, valueToConvert, ConvertForDatabaseFunc.Invoke(valueToConvert))
		Dim additionalIdentifier As Guid?
		If (GetSecondIdentifierFunc IsNot Nothing) Then additionalIdentifier = GetSecondIdentifierFunc.Invoke(valueToConvert)
		Return New CollectionItemValue(convertedValue, additionalIdentifier)
	End Function

	Public Function SetRestoreFunctionality(Of TType)(getValuesFunction As Func(Of IEnumerable(Of TType)), restoreValuesAction As Action(Of IEnumerable(Of TType))) As StoredSearchFilterStateExpressionCollection
		Return SetRestoreFunctionality(Of TType, TType)(getValuesFunction, restoreValuesAction)
	End Function

	''' <summary>
	''' Each typed delegate is wrapped so it fits an Object-based member. DirectCast fails at call
	''' time if an item is not of the expected type.
	''' </summary>
	Public Function SetRestoreFunctionality(Of TOriginalValue, TDatabaseValue)(getValuesFunction As Func(Of IEnumerable(Of TOriginalValue)), convertForDatabaseFunc As Func(Of TOriginalValue, TDatabaseValue), restoreValuesAction As Action(Of IEnumerable(Of TOriginalValue)), getSecondIdentifierFunc As Func(Of TOriginalValue, Guid), databaseTwoIdentifierReversionFunc As Func(Of Guid, TDatabaseValue, TOriginalValue)) As StoredSearchFilterStateExpressionCollection
		Me.ConvertForDatabaseFunc = Function(x) convertForDatabaseFunc.Invoke(DirectCast(x, TOriginalValue))
		m_GetSecondIdentifierFunc = Function(x) getSecondIdentifierFunc.Invoke(DirectCast(x, TOriginalValue))
		m_DatabaseTwoIdentifierReversionFunc = Function(x, y) databaseTwoIdentifierReversionFunc.Invoke(x, DirectCast(y, TDatabaseValue))

		Return SetRestoreFunctionality(Of TOriginalValue, TOriginalValue)(getValuesFunction, restoreValuesAction)
	End Function

	''' <summary>
	''' Every public overload ends here. OfType(Of Object) boxes value types and skips Nothing
	''' elements, so null items are never stored. CType throws for an element that cannot be
	''' converted, but only once the sequence is enumerated.
	''' </summary>
	Private Function SetRestoreFunctionality(Of TOriginalValue, TDatabaseValue)(getValuesFunction As Func(Of IEnumerable(Of TDatabaseValue)), restoreValuesAction As Action(Of IEnumerable(Of TOriginalValue))) As StoredSearchFilterStateExpressionCollection
		m_GetValuesFunction = Function() getValuesFunction.Invoke().OfType(Of Object)()
		Me.RestoreValuesAction = Sub(x)
									 restoreValuesAction(x.Select(Of TOriginalValue)(Function(y) CType(y, TOriginalValue)))
								 End Sub
		Return Me
	End Function

End Class

''' <summary>
''' Holds one stored entry. SecondaryIdentifier is Nothing when the item carries no second Guid.
''' </summary>
Public Structure CollectionItemValue

	Public Sub New(value As Object)
		Me.Value = value
	End Sub

	Public Sub New(value As Object, secondaryIdentifier As Guid?)
		Me.New(value)
		Me.SecondaryIdentifier = secondaryIdentifier
	End Sub

	Private _Value As Object
	Private _SecondaryIdentifier As Guid?

	Public Property Value As Object
		Get
			Return _Value
		End Get
		Set(value As Object)
			_Value = value
		End Set
	End Property

	Public Property SecondaryIdentifier As Guid?
		Get
			Return _SecondaryIdentifier
		End Get
		Set(value As Guid?)
			_SecondaryIdentifier = value
		End Set
	End Property

End Structure
