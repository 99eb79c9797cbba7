' Registers named restore expressions for a search filter's state and pushes stored values back
' through them. Each expression is a single or collection expression. It holds delegates that read
' a value from a control, optionally convert it for the database, and convert it back and apply it
' when restoring. RestoreValues walks a stored filter's expressions and matches each one to a
' registered expression by identifier. It casts both to the matching kind, applies the stored
' value, then invokes the optional after-restore callback. Expressions must be registered before
' RestoreValues runs, and stored expressions with no registered identifier are skipped.
Imports System.Collections.ObjectModel
Imports FenvoRix.Foundation

Public Class StoredSearchFilterState
	''' <summary>
	''' Keyed by expression identifier, the same key RestoreValues uses to match stored expressions.
	''' </summary>
	Private m_StoredFilterRestoreExpressions As New Dictionary(Of String, StoredSearchFilterStateExpression)


#Region "Public Interface"
	''' <summary>Method that is called with the stored filter after it is restored. Used for performing any necessary post processing after filters are restored.</summary>
	Public Property AfterFilterRestoredAction As Action(Of StoredSearchFilter)

       ''' <summary>Collection of stored filter expressions that will be used to restore values when filter is restored.</summary>
       Public ReadOnly Property StoredFilterRestoreExpressions As ReadOnlyCollection(Of StoredSearchFilterStateExpression)
           Get
               ' Returns a fresh read-only snapshot on each call, so later registrations do not
               ' show up in a list already obtained.
               Return m_StoredFilterRestoreExpressions.Values.ToList().AsReadOnly()
           End Get
       End Property

       ''' <summary>Given particular stored search filter, restores expression values based on restore expressions.</summary>
       Public Sub RestoreValues(storedSearchToRestore As StoredSearchFilter)
           ' Restore Expression Values
           For Each oStoredFilterExpression As StoredSearchFilterExpression In storedSearchToRestore.StoredFilterRestoreExpressions

               ' Stored expressions with no registered counterpart get Nothing here and are
               ' skipped.
               Dim oRestoreExpression As StoredSearchFilterStateExpression = TryGetRestoreExpression(oStoredFilterExpression.Identifier)
               If oRestoreExpression IsNot Nothing Then
                   ' Restore layout values to current layout
                   Select Case oRestoreExpression.ExpressionType

                       Case StoredSearchFilterExpression.ExpressionTypeEnum.Single

                           Dim oStoredFilterExpressionSingle As StoredSearchFilterExpressionSingle = DirectCast(oStoredFilterExpression, StoredSearchFilterExpressionSingle)
                           Dim oRestoreExpressionSingle As StoredSearchFilterStateExpressionSingle = DirectCast(oRestoreExpression, StoredSearchFilterStateExpressionSingle)
                           oRestoreExpressionSingle.RestoreValue(oStoredFilterExpressionSingle.StoredValue)

                       Case StoredSearchFilterExpression.ExpressionTypeEnum.Collection
                           Dim oStoredFilterExpressionCollection As StoredSearchFilterExpressionCollection = DirectCast(oStoredFilterExpression, StoredSearchFilterExpressionCollection)
                           Dim oRestoreExpressionCollection As StoredSearchFilterStateExpressionCollection = DirectCast(oRestoreExpression, StoredSearchFilterStateExpressionCollection)
                           oRestoreExpressionCollection.RestoreValue(oStoredFilterExpressionCollection.StoredValues)

                       Case Else
                           Throw New NotImplementedException("Expression Type """ & oRestoreExpression.ExpressionType.ToString() & """ not implemented.")

                   End Select

               End If
           Next

           ' Runs once after the loop, even when no expression matched.
           If AfterFilterRestoredAction IsNot Nothing Then
               AfterFilterRestoredAction.Invoke(storedSearchToRestore)
           End If
       End Sub

       ''' <summary>Adds a single expression to be used for stored filter state restoration.</summary>
       Public Function AddSingleExpression(identifier As String) As StoredSearchFilterStateExpressionSingle
           ' Whatever the dictionary holds for identifier is cast to the single type, so an
           ' identifier already registered as a collection expression makes the cast fail.
           Return CreateRestoreExpression(Of StoredSearchFilterStateExpressionSingle)( _
               identifier, Function(x) New StoredSearchFilterStateExpressionSingle(x, Me))
       End Function

       ''' <summary>Adds a collection expression to be used for stored filter state restoration.</summary>
       Public Function AddCollectionExpression(identifier As String) As StoredSearchFilterStateExpressionCollection
           Return CreateRestoreExpression(Of StoredSearchFilterStateExpressionCollection)( _
               identifier, Function(x) New StoredSearchFilterStateExpressionCollection(x, Me))
       End Function
#End Region

#Region "Private Methods"

       Private Function TryGetRestoreExpression(identifier As String) As StoredSearchFilterStateExpression
           Dim oExpression As StoredSearchFilterStateExpression = Nothing
           m_StoredFilterRestoreExpressions.TryGetValue(identifier, oExpression)
           Return oExpression
       End Function

       Private Function CreateRestoreExpression(Of TExpression As StoredSearchFilterStateExpression) _
           (identifier As String, constructorFunction As Func(Of String, TExpression)) As TExpression

           ' Widens the typed constructor to the base-type delegate by covariance, which the class
           ' constraint on TExpression allows.
           Dim oConstructorFunction As Func(Of String, StoredSearchFilterStateExpression) = constructorFunction
           Dim oExpression As StoredSearchFilterStateExpression = m_StoredFilterRestoreExpressions.GetOrAdd(identifier, oConstructorFunction)
           ' Casts the stored entry back to the requested kind; an entry of another kind throws
           ' InvalidCastException.
           Return DirectCast(oExpression, TExpression)
       End Function

#End Region
End Class

Public MustInherit Class StoredSearchFilterStateExpression

#Region "Public Interface"
	Public Sub New(identifier As String, parentStoredFilter As StoredSearchFilterState)
		Me.m_Identifier = identifier
		Me.m_ParentStoredSearchFilter = parentStoredFilter
	End Sub

	Public MustOverride ReadOnly Property ExpressionType As StoredSearchFilterExpression.ExpressionTypeEnum

	''' <summary>Function to convert value to be stored in the database.</summary>
	Public Property ConvertForDatabaseFunc As Func(Of Object, Object)

	''' <summary>Function to reverse the database converted version of the value to reinstate original value.</summary>
	Public Property DatabaseConversionReversionFunc As Func(Of Object, Object)

	''' <inheritdoc cref="StoredSearchFilterState"/>
	Public ReadOnly Property ParentStoredSearchFilter As StoredSearchFilterState
		Get
			Return Me.m_ParentStoredSearchFilter
		End Get
	End Property
	Private m_ParentStoredSearchFilter As StoredSearchFilterState

	Public ReadOnly Property Identifier As String
		Get
			Return Me.m_Identifier
		End Get
	End Property
	Private m_Identifier As String

	''' <summary>Sets database value conversion methods for the expression.</summary>
	Public Function SetConversionMethods(Of TOriginal, TDatabase) _
		(convertForDatabaseFunc As Func(Of TOriginal, TDatabase), databaseConversionReversionFunc As Func(Of TDatabase, TOriginal)) _
		As StoredSearchFilterStateExpression
		' Wraps the typed converter so it accepts Object; a value that is not a TOriginal makes
		' DirectCast throw.
		Me.ConvertForDatabaseFunc = Function(x) convertForDatabaseFunc(DirectCast(x, TOriginal))
		' A value that is already a TOriginal is returned unchanged; anything else is cast to
		' TDatabase and reversed. For example, with TOriginal Integer and TDatabase String, 5
		' passes through and "5" goes to the reversion function.
		Me.DatabaseConversionReversionFunc = Function(x) If(TypeOf x Is TOriginal, x, databaseConversionReversionFunc(DirectCast(x, TDatabase)))
           Return Me
	End Function
#End Region
End Class

   ''' <summary>Used to save and restore the state of a single filter expression.</summary>
   Public Class StoredSearchFilterStateExpressionSingle
       Inherits StoredSearchFilterStateExpression

#Region "Public Interface"

       Public Sub New(identifier As String, parentStoredFilter As StoredSearchFilterState)
           MyBase.New(identifier, parentStoredFilter)
       End Sub

       ''' <summary>Function to retrieve value from control.</summary>
       Public ReadOnly Property GetValueFunction As Func(Of Object)
		Get
			Return Me.m_GetValueFunction
		End Get
	End Property
	Private m_GetValueFunction As Func(Of Object)

	''' <summary>Action to restore value on control.</summary>
	Public Property ValueRestoreFunction As Action(Of Object)

       Public Overrides ReadOnly Property ExpressionType As StoredSearchFilterExpression.ExpressionTypeEnum
           Get
               Return StoredSearchFilterExpression.ExpressionTypeEnum.Single
           End Get
       End Property


       Public Function Initialize(Of TType) _
		(getValueFunction As Func(Of TType), restoreValueAction As Action(Of TType)) _
		As StoredSearchFilterStateExpressionSingle

		' Boxes the typed getter as Func(Of Object) so GetValueForDatabaseStorage can call it
		' without knowing TType.
		Me.m_GetValueFunction = Function() getValueFunction()
		' Casts the stored value back to TType before the typed action runs, so a value of another
		' type throws InvalidCastException.
		Me.ValueRestoreFunction = Sub(x) restoreValueAction(DirectCast(x, TType))
		Return Me
	End Function

	Public Function GetValueForDatabaseStorage() As Object
		' GetValueFunction is only set by Initialize, so calling this before Initialize fails on a
		' Nothing delegate.
		Dim oValue As Object = Me.GetValueFunction.Invoke()
           If Me.ConvertForDatabaseFunc IsNot Nothing Then
               Return Me.ConvertForDatabaseFunc(oValue)
           Else
               Return oValue
           End If
       End Function

	Public Sub RestoreValue(value As Object)
           ' The reversion is applied before restoring, so a database form written by
           ' ConvertForDatabaseFunc is converted back first; with no reversion, the stored value
           ' is passed through as is.
           Dim oRestoreValue As Object = If(Me.DatabaseConversionReversionFunc Is Nothing, value, Me.DatabaseConversionReversionFunc(value))
           ' ValueRestoreFunction must already be set, either by Initialize or directly.
           Me.ValueRestoreFunction.Invoke(oRestoreValue)
	End Sub
#End Region
End Class
