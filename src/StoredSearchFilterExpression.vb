' Persists the named expressions of a stored search filter in one table, as either a single-value
' kind or a collection kind, chosen by an integer type column. The abstract base holds the key,
' identifier, parent filter and stored variant value, builds the save statement, and on load uses
' the type column to decide which concrete class to create. Load joins expressions to their parent
' filters by owner type, loads items for the collection expressions and attaches them, and only
' then ends loading on each expression. Saving a collection expression also saves its items as
' dependencies, and each saved expression writes a sync log entry through its parent filter.
Imports System.Data.SqlClient
Imports FenvoRix.Foundation

''' <summary>
''' Concrete subclasses supply the type value, the fresh instance used for cloning, and how a
''' restored state value is written back.
''' </summary>
Public MustInherit Class StoredSearchFilterExpression
    Inherits OnSiteBusinessEntityBaseWithSavePattern


#Region "Constants"

    Public Const STORED_SEARCH_FILTER_EXPRESSION_DATABASE_TABLE As String = "StoredSearchFilterExpression"

#End Region

#Region "Enums"

    ''' <summary>
    ''' These values are written to the type column and read back by the load factory, so existing
    ''' numbers must not change; any other stored number makes loading throw.
    ''' </summary>
    Public Enum ExpressionTypeEnum As Integer
        [Single] = 0
        Collection = 1
    End Enum

#End Region

#Region "Defined"

    ''' <summary>
    ''' Descriptors are built from property lambdas and act as column keys for the save and load
    ''' builders and as keys for change notification.
    ''' </summary>
    Public Shared ReadOnly StoredSearchFilterExpressionIDDescriptor As BusinessEntityPropertyDescriptor = _
        BusinessEntityPropertyDescriptor.GetPropertyDescriptor(Of StoredSearchFilterExpression, Guid)(Function(cfe) cfe.StoredSearchFilterExpressionID)

    Public Shared ReadOnly IdentifierDescriptor As BusinessEntityPropertyDescriptor = _
        BusinessEntityPropertyDescriptor.GetPropertyDescriptor(Of StoredSearchFilterExpression, String)(Function(cfe) cfe.Identifier)

    Public Shared ReadOnly ParentStoredSearchFilterDescriptor As BusinessEntityPropertyDescriptor = _
        BusinessEntityPropertyDescriptor.GetPropertyDescriptor(Of StoredSearchFilterExpression, StoredSearchFilter)(Function(cfe) cfe.ParentStoredSearchFilter)

    Public Shared ReadOnly ExpressionTypeDescriptor As BusinessEntityPropertyDescriptor = _
        BusinessEntityPropertyDescriptor.GetPropertyDescriptor(Of StoredSearchFilterExpression, StoredSearchFilterExpression.ExpressionTypeEnum)(Function(cfe) cfe.ExpressionType)

    Public Shared ReadOnly StoredValueDescriptor As BusinessEntityPropertyDescriptor = _
        BusinessEntityPropertyDescriptor.GetPropertyDescriptor(Of StoredSearchFilterExpression, Object)(Function(cfe) cfe.StoredValue)

#End Region

#Region "Data Key"

    ''' <summary>
    ''' The key holds one Guid element taken from StoredSearchFilterExpressionID, so building it
    ''' fixes that ID if it has not been resolved yet.
    ''' </summary>
    Protected Overrides Function GetNewDataKey() As DataKey
        Dim dk As DataKey(Of Guid)

        dk = New DataKey(Of Guid)

        dk.Element1 = dk.GetNewElement(StoredSearchFilterExpressionIDDescriptor, StoredSearchFilterExpressionID)

        Return dk
    End Function

#End Region


#Region "Properties"

    Private m_StoredSearchFilterExpressionID As Guid?

    <BusinessEntityPropertyDescriptor(SqlDbType.UniqueIdentifier)> _
    Public ReadOnly Property StoredSearchFilterExpressionID As Guid
        Get
            ' The ID is resolved once and cached: it comes from the data key if one is
            ' initialised, otherwise a new Guid is made, so later reads and the save builder all
            ' see the same value. Loading sets the backing field directly instead.
            If m_StoredSearchFilterExpressionID Is Nothing Then
                m_StoredSearchFilterExpressionID = If(IsDataKeyInitialised(),
                                         GetDataKey(Of Guid).Element1.Value,
                                         Guid.NewGuid())
            End If
            Return m_StoredSearchFilterExpressionID.Value
        End Get
    End Property

    Private m_Identifier As String

    ''' <summary>
    ''' Set only by the public constructor, Clone or load, because the property has no setter.
    ''' </summary>
    <BusinessEntityPropertyDescriptor(SqlDbType.NVarChar, MaxLength:=1000)>
    Public ReadOnly Property Identifier As String
        Get
            Return m_Identifier
        End Get
    End Property

    Private m_ParentStoredSearchFilter As StoredSearchFilter

    <BusinessEntityPropertyDescriptor(SqlDbType.UniqueIdentifier, DatabaseColumnName:="ParentStoredSearchFilterID")>
    Public ReadOnly Property ParentStoredSearchFilter As StoredSearchFilter
        Get
            Return m_ParentStoredSearchFilter
        End Get
    End Property

    Private m_StoredValue As Object

    <BusinessEntityPropertyDescriptor(SqlDbType.Variant, IsNullable:=True)>
    Public Property StoredValue As Object
        Get
            Return m_StoredValue
        End Get

        Set(value As Object)
            ' Object.Equals handles Nothing on either side; assigning an equal value raises no
            ' OnPropertyChanged.
            If Not Object.Equals(m_StoredValue, value) Then
                m_StoredValue = value
                OnPropertyChanged(StoredValueDescriptor)
            End If
        End Set
    End Property

    ''' <summary>
    ''' Each subclass returns a constant; that value is saved in the type column and picks the
    ''' subclass on load.
    ''' </summary>
    <BusinessEntityPropertyDescriptor(SqlDbType.Int)>
    Public MustOverride ReadOnly Property ExpressionType As ExpressionTypeEnum

#End Region

#Region "Cloning"

    ''' <summary>
    ''' Used for new expressions; the parameterless constructor serves the load factory and cloning,
    ''' where fields are filled in afterwards.
    ''' </summary>
    Public Sub New(ByVal identifier As String, ByVal parentStoredFilter As StoredSearchFilter)

        m_Identifier = identifier
        m_ParentStoredSearchFilter = parentStoredFilter

    End Sub

    Protected Sub New()

        MyBase.New()

    End Sub

    Public MustOverride Sub UpdateStoredValue(ByVal storedSearchFilterRestoreItem As StoredSearchFilterStateExpression)

    ''' <summary>
    ''' The subclass builds a fresh instance, and the collection kind copies its items into it; then
    ''' the identifier and stored value are copied and the clone is attached to the given parent
    ''' filter. The ID field is not copied, so the clone resolves its own ID on first read.
    ''' </summary>
    Public Function Clone(parentFilter As StoredSearchFilter) As StoredSearchFilterExpression

        Dim cloned As StoredSearchFilterExpression = Clone_Internal()

        cloned.m_Identifier = Me.Identifier
        cloned.m_ParentStoredSearchFilter = parentFilter
        cloned.m_StoredValue = Me.StoredValue

        Return cloned.GetSelf

    End Function

    Protected MustOverride Function Clone_Internal() As StoredSearchFilterExpression

#End Region

#Region "Loading/Saving"

    Protected Overrides ReadOnly Property DatabaseTableName As String
        Get
            Return STORED_SEARCH_FILTER_EXPRESSION_DATABASE_TABLE
        End Get
    End Property

    ''' <summary>
    ''' Registered as a post-save function, so every expression save writes its log entry through
    ''' the parent filter on the same connection and transaction.
    ''' </summary>
    Public Function InsertOfflineSyncLogEntry(sqlConn As SqlConnection, sqlTrans As SqlTransaction) As Integer

        Return ParentStoredSearchFilter.InsertOfflineSyncLogEntry(sqlConn, sqlTrans)

    End Function

    ''' <summary>
    ''' Writes the ID as primary key, the parent filter's ID into the ParentStoredSearchFilterID
    ''' column, the variant value and the type number.
    ''' </summary>
    Protected Overrides Function GetSaveBuilder() As SqlBuilder
        GetSaveBuilder = MyBase.GetSaveBuilder()

        GetSaveBuilder.AddColumn(StoredSearchFilterExpressionIDDescriptor, StoredSearchFilterExpressionID).IsPrimaryKeyColumn = True
        GetSaveBuilder.AddColumn(StoredSearchFilterExpression.IdentifierDescriptor, Identifier)
        GetSaveBuilder.AddColumn(StoredSearchFilterExpression.ParentStoredSearchFilterDescriptor, ParentStoredSearchFilter.StoredSearchFilterID)
        GetSaveBuilder.AddColumn(StoredSearchFilterExpression.StoredValueDescriptor, StoredValue)
        GetSaveBuilder.AddColumn(StoredSearchFilterExpression.ExpressionTypeDescriptor, ExpressionType)
        GetSaveBuilder.AddPostSaveFunction(AddressOf InsertOfflineSyncLogEntry)
        Return GetSaveBuilder.GetSelf

    End Function

    ''' <summary>
    ''' The factory runs per row before the column setters, so the concrete subclass exists before
    ''' any field is assigned.
    ''' </summary>
    Protected Shared Function GetLoadBuilder(ByVal parentStoredFilters As IEnumerable(Of StoredSearchFilter)) As SqlLoadBuilderWithContext(Of StoredSearchFilterExpression)
        GetLoadBuilder = GetLoadBuilder3G(Of StoredSearchFilterExpression)()

        With GetLoadBuilder
            .DatabaseTable = STORED_SEARCH_FILTER_EXPRESSION_DATABASE_TABLE

            Dim entityFactory As New LoadBuilderColumnEntityFactory(Of DataKey(Of Guid), Integer, StoredSearchFilterExpression)(
                                  Function(valueFromDatabase)
                                      ' For example, a stored 1 creates a
                                      ' StoredSearchFilterExpressionCollection, while a stored 2
                                      ' throws NotImplementedException naming the value.
                                      Dim typeFromDatabase As ExpressionTypeEnum = CType(valueFromDatabase, ExpressionTypeEnum)
                                      Select Case typeFromDatabase
                                          Case ExpressionTypeEnum.Single : Return New StoredSearchFilterExpressionSingle()
                                          Case ExpressionTypeEnum.Collection : Return New StoredSearchFilterExpressionCollection()
                                          Case Else
                                              Throw New NotImplementedException("Value """ & typeFromDatabase.ToString & """ is not supported.")
                                      End Select
                                  End Function, ExpressionTypeDescriptor)

            ' The data key of each loaded entity is filled from the ID column.
            entityFactory.AddDataKeyElement(Of Guid)(StoredSearchFilterExpressionIDDescriptor, Sub(datakey, valueFromDatabase) datakey.Element1 = valueFromDatabase)

            .SetEntityFactory(entityFactory)

            .AddColumn(Of Guid, StoredSearchFilterExpression)(StoredSearchFilterExpressionIDDescriptor, Sub(x, valueFromDatabase) x.m_StoredSearchFilterExpressionID = valueFromDatabase)
            .AddColumn(Of String, StoredSearchFilterExpression)(IdentifierDescriptor, Sub(x, valueFromDatabase) x.m_Identifier = valueFromDatabase)
            .AddColumn(Of Object, StoredSearchFilterExpression)(StoredValueDescriptor, Sub(x, valueFromDatabase) x.m_StoredValue = valueFromDatabase)

            ' Parents are matched by ID: ToDictionary throws if two supplied filters share an ID,
            ' and the lookup below throws KeyNotFoundException if a row names a filter not in the
            ' supplied set, so callers must pass every parent the query can return.
            Dim parentStoredFilterDictionary = parentStoredFilters.ToDictionary(Function(x) x.StoredSearchFilterID)

            .AddColumn(Of Guid, StoredSearchFilterExpression)(ParentStoredSearchFilterDescriptor, Sub(x, valueFromDatabase) x.m_ParentStoredSearchFilter = parentStoredFilterDictionary(valueFromDatabase))

        End With

        Return GetLoadBuilder.GetSelf

    End Function

    Shared Function Load(parentStoredFilters As IEnumerable(Of StoredSearchFilter),
                         filterOwnerType As StoredSearchFilter.FilterOwnerTypeEnum,
                         ByVal loadOptions As StoredSearchFilterLoadOptions,
                         ByVal sqlConn As SqlConnection,
                         ByVal sqlTrans As SqlTransaction) As List(Of StoredSearchFilterExpression)
        Dim lb = GetLoadBuilder(parentStoredFilters)

        ' End-of-load is deferred so collection items can be attached before each expression
        ' finishes loading.
        lb.EndLoadData = False

        Dim loadSql As New System.Text.StringBuilder(54)
        ' Placeholders are replaced only after the optional second join is appended, so the shared
        ' ones are filled in both joins.
        loadSql.AppendLine("INNER JOIN <StoredFilterTable> sf ON <Alias>.<ParentStoredFilterColumn> = sf.<StoredFilterIDColumn>")

        ' When the options name a created filter table, the extra inner join limits results to
        ' filters listed in it.
        If loadOptions.WasFilterTableCreated Then
            loadSql.AppendLine("INNER JOIN <CreatedTable> x ON sf.<StoredFilterIDColumn> = x.<StoredFilterIDColumn>")
            ' Replaced inside the branch because this placeholder exists only when that join was
            ' added.
            loadSql.Replace("<CreatedTable>", loadOptions.FilterTableName)
        End If

        loadSql.Replace("<ParentStoredFilterColumn>", ParentStoredSearchFilterDescriptor.DatabaseColumnName)
        loadSql.Replace("<StoredFilterTable>", "StoredSearchFilter")
        loadSql.Replace("<StoredFilterIDColumn>", StoredSearchFilter.StoredSearchFilterIDDescriptor.DatabaseColumnName)
        loadSql.Replace("<Alias>", lb.DatabaseTableAlias)

        lb.DatabaseTableJoinQuery = loadSql.ToString()
        ' Only expressions whose parent filter has the requested owner type are returned.
        lb.WhereBuilder.Where("sf." & StoredSearchFilter.FilterOwnerTypeDescriptor.DatabaseColumnName, Op.Equals, filterOwnerType)

        Load = lb.Load(sqlConn, sqlTrans)

        lb = Nothing

        ' Only collection expressions are passed on, since only they own item rows.
        Dim loadedCollectionItems = StoredSearchFilterExpressionCollectionItem.Load(Load.OfType(Of StoredSearchFilterExpressionCollection), filterOwnerType, loadOptions, sqlConn, sqlTrans)

        ' Each item is added to its parent expression's StoredValues through AddFromDataBase,
        ' before that expression ends loading.
        loadedCollectionItems.ForEach(Sub(e) e.ParentExpression.StoredValues.AddFromDataBase(e))

        ' Ending the load of a collection expression also ends the load of its items.
        Load.ForEach(Sub(x) x.EndLoadEntity)

    End Function

#End Region

End Class

Public Class StoredSearchFilterExpressionSingle
    Inherits StoredSearchFilterExpression


#Region "Cloning"

    Public Sub New(ByVal identifier As String, ByVal parentStoredFilter As StoredSearchFilter)

        MyBase.New(identifier, parentStoredFilter)

    End Sub

    Protected Friend Sub New()

        MyBase.New()

    End Sub

    Protected Overrides Function Clone_Internal() As StoredSearchFilterExpression

        Return New StoredSearchFilterExpressionSingle().GetSelf

    End Function

#End Region

    ''' <summary>
    ''' The restore item must be the single-value state kind, or DirectCast throws
    ''' InvalidCastException. Going through the property means change notification fires only when
    ''' the value differs.
    ''' </summary>
    Public Overrides Sub UpdateStoredValue(storedSearchFilterRestoreItem As StoredSearchFilterStateExpression)
        Me.StoredValue = DirectCast(storedSearchFilterRestoreItem, StoredSearchFilterStateExpressionSingle).GetValueForDatabaseStorage
    End Sub

    Public Overrides ReadOnly Property ExpressionType As StoredSearchFilterExpression.ExpressionTypeEnum
        Get
            Return ExpressionTypeEnum.Single
        End Get
    End Property

    Public Overrides Function GetAlias() As String

        ' Convert.ToString gives an empty string when StoredValue is Nothing.
        Return String.Format("Identifier: {0} Stored Value: {1}", Me.Identifier, Convert.ToString(Me.StoredValue))

    End Function

End Class

Public Class StoredSearchFilterExpressionCollection
    Inherits StoredSearchFilterExpression


#Region "Properties"

    ''' <summary>
    ''' Created with the instance, so it is never Nothing in this class.
    ''' </summary>
    Private m_StoredValues As New BusinessEntityCollection(Of StoredSearchFilterExpressionCollectionItem)

    Public ReadOnly Property StoredValues() As BusinessEntityCollection(Of StoredSearchFilterExpressionCollectionItem)
        Get
            Return m_StoredValues
        End Get
    End Property

    Public Overrides ReadOnly Property ExpressionType As StoredSearchFilterExpression.ExpressionTypeEnum
        Get
            Return ExpressionTypeEnum.Collection
        End Get
    End Property

#End Region

#Region "State"

    ''' <summary>
    ''' The restore item must be the collection state kind. All current items are removed and one
    ''' new item is added per distinct value; for example, values 5, 5, 7 give two items.
    ''' </summary>
    Public Overrides Sub UpdateStoredValue(storedSearchFilterRestoreItem As StoredSearchFilterStateExpression)
        Dim valuesForDatabase = DirectCast(storedSearchFilterRestoreItem, StoredSearchFilterStateExpressionCollection).GetValuesForDatabaseStorage


        Me.m_StoredValues.RemoveAll()

        Me.m_StoredValues.AddRange(valuesForDatabase.Distinct.Select(Function(x) New StoredSearchFilterExpressionCollectionItem(Me, x)))

    End Sub

#End Region

#Region "Cloning"

    Public Sub New(ByVal identifier As String, ByVal parentStoredFilter As StoredSearchFilter)

        MyBase.New(identifier, parentStoredFilter)

    End Sub

    Protected Friend Sub New()

        MyBase.New()

    End Sub

    Public Overrides Function GetAlias() As String
        Return String.Format("Identifier: {0} Stored Values Count: {1}", Me.Identifier, Me.StoredValues.Count.ToString)
    End Function

    Protected Overrides Function Clone_Internal() As StoredSearchFilterExpression
        Dim clonedSearchFilterExpressionCollection As New StoredSearchFilterExpressionCollection()


        ' Each item is cloned with the new collection expression as its parent.
        clonedSearchFilterExpressionCollection.StoredValues.AddRange(Me.StoredValues.Select(Function(x) x.Clone(clonedSearchFilterExpressionCollection.GetSelf)))

        Return clonedSearchFilterExpressionCollection.GetSelf()
    End Function

#End Region


#Region "Ending Functions"

    ''' <summary>
    ''' Each end-of-load, end-of-save or cancel step runs the base step first and then cascades to
    ''' the items.
    ''' </summary>
    Protected Overrides Sub EndLoadEntityInternal()
        MyBase.EndLoadEntityInternal()
        If m_StoredValues IsNot Nothing Then m_StoredValues.EndLoadEntities()
    End Sub

    Protected Overrides Sub EndSaveEntityInternal()
        MyBase.EndSaveEntityInternal()
        If m_StoredValues IsNot Nothing Then m_StoredValues.EndSaveEntities()
    End Sub

    Protected Overrides Sub CancelSaveEntityInternal()
        MyBase.CancelSaveEntityInternal()
        If m_StoredValues IsNot Nothing Then m_StoredValues.CancelSaveEntities()
    End Sub

#End Region

#Region "Save Pattern"

    ''' <summary>
    ''' All items are marked removed first, so the generic SaveDeleted deletes their rows before the
    ''' base deletes the expression row, and no item row is left referring to it.
    ''' </summary>
    Protected Overrides Function SaveDeleted(sqlConn As SqlClient.SqlConnection, Optional sqlTrans As SqlClient.SqlTransaction = Nothing) As Integer
        Dim savedCount As Integer = 0

        StoredValues.RemoveAll()


        savedCount += SaveDeleted(Of StoredSearchFilterExpressionCollectionItem)(Me.StoredValues, sqlConn, sqlTrans)


        savedCount += MyBase.SaveDeleted(sqlConn, sqlTrans)

        Return savedCount
    End Function

    ''' <summary>
    ''' Current items are saved first and items removed from the collection are deleted next; the
    ''' base dependencies are saved last.
    ''' </summary>
    Protected Overrides Function SaveDependencies(sqlConn As SqlClient.SqlConnection, Optional sqlTrans As SqlClient.SqlTransaction = Nothing) As Integer
        Dim savedCount As Integer = 0

        If Me.StoredValues IsNot Nothing Then


            savedCount += SaveEntities(Of StoredSearchFilterExpressionCollectionItem)(Me.StoredValues, sqlConn, sqlTrans)


            savedCount += SaveDeleted(Of StoredSearchFilterExpressionCollectionItem)(Me.StoredValues, sqlConn, sqlTrans)

        End If

        savedCount += MyBase.SaveDependencies(sqlConn, sqlTrans)

        Return savedCount
    End Function

#End Region


#Region "IsPropertyUsedInClass"

    ''' <summary>
    ''' The collection kind reports StoredValue as unused because its values are held in the items;
    ''' every other descriptor is decided by the base class.
    ''' </summary>
    Protected Shared Function IsPropertyUsedInClass(ByVal propertyDescriptor As BusinessEntityPropertyDescriptor,
                                                    ByVal intent As BusinessEntityBase.IsPropertyUsedIntentEnum) As Boolean

        If propertyDescriptor Is StoredSearchFilterExpression.StoredValueDescriptor Then
            Return False

        End If
        Return OnSiteBusinessEntityBaseWithSavePattern.IsPropertyUsedInClass(propertyDescriptor, intent)
    End Function

#End Region

End Class
