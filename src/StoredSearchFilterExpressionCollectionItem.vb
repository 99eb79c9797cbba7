' Stores one value of a multi-value stored search filter expression, with an optional secondary
' Guid, as a row linked to its parent collection expression. Saving writes the item ID, value,
' parent ID and secondary ID, then asks the parent to write an offline sync log entry in the same
' connection and transaction. Loading maps columns straight into the backing fields and finds each
' parent in a caller-supplied set of collection expressions by ID. The rows are joined through the
' expression and filter tables and limited to one filter owner type. The item ID is created on
' first read and cached afterwards.
Imports FenvoRix.Foundation

Public Class StoredSearchFilterExpressionCollectionItem
    Inherits OnSiteBusinessEntityBaseWithSavePattern

#Region "Table constants"
    ''' <summary>The associated DB table for <see cref="StoredSearchFilterExpressionCollectionItem">StoredSearchFilterExpressionCollectionItems</see>. Used by Save method and all class-specific database calls.</summary>
    Public Const STORED_FILTER_COLLECTION_EXPRESSION_ITEM_DATABASE_TABLE As String = "StoredSearchFilterExpressionCollectionItem"
#End Region

#Region "Property Descriptors"
    ''' <summary>The <see cref="StoredSearchFilterExpressionCollectionItem"/> Identifier.</summary>
    ''' <remarks>This property makes up the DataKey for StoredSearchFilterExpressionCollectionItems.</remarks>
    Public Shared ReadOnly StoredSearchFilterExpressionCollectionItemIDDescriptor As BusinessEntityPropertyDescriptor = BusinessEntityPropertyDescriptor.GetPropertyDescriptor(Of StoredSearchFilterExpressionCollectionItem, Guid)(Function(csfc) csfc.StoredSearchFilterExpressionCollectionItemID)
    ''' <inheritdoc cref="StoredValue"/>
    Public Shared ReadOnly StoredValueDescriptor As BusinessEntityPropertyDescriptor = BusinessEntityPropertyDescriptor.GetPropertyDescriptor(Of StoredSearchFilterExpressionCollectionItem, Object)(Function(csfc) csfc.StoredValue)
    ''' <inheritdoc cref="SecondaryIdentifier"/>
    Public Shared ReadOnly SecondaryIdentifierDescriptor As BusinessEntityPropertyDescriptor = BusinessEntityPropertyDescriptor.GetPropertyDescriptor(Of StoredSearchFilterExpressionCollectionItem, Guid?)(Function(csfc) csfc.SecondaryIdentifier)
    ''' <inheritdoc cref="StoredSearchFilterExpressionCollectionItem.ParentExpression"/>
    Public Shared ReadOnly ParentExpressionDescriptor As BusinessEntityPropertyDescriptor = BusinessEntityPropertyDescriptor.GetPropertyDescriptor(Of StoredSearchFilterExpressionCollectionItem, StoredSearchFilterExpressionCollection)(Function(csfc) csfc.ParentExpression)
#End Region

#Region "Backing Fields"
    ''' <summary>
    ''' Nullable so the ID can be assigned lazily on first read; the load builder sets it directly
    ''' from the database column instead.
    ''' </summary>
    Private m_StoredSearchFilterExpressionCollectionItemID As Guid?
    Private m_StoredValue As Object
    Private m_SecondaryIdentifier As Guid?
    Private m_ParentExpression As StoredSearchFilterExpressionCollection

#End Region

#Region "Primary Key Methods"
    ''' <inheritdoc />
    Protected Overrides Function GetNewDataKey() As DataKey
        Dim oDataKey As New DataKey(Of Guid)
        ' Reading StoredSearchFilterExpressionCollectionItemID here may itself generate the ID, so
        ' a new entity's key and its saved ID column share one Guid.
        oDataKey.Element1 = oDataKey.GetNewElement(StoredSearchFilterExpressionCollectionItemIDDescriptor, StoredSearchFilterExpressionCollectionItemID)
        Return oDataKey
    End Function
#End Region

#Region "Validation"

#End Region

#Region "Public Interface"
    <BusinessEntityPropertyDescriptor(SqlDbType.UniqueIdentifier)>
    Public ReadOnly Property StoredSearchFilterExpressionCollectionItemID As Guid
        Get
            ' On first access a loaded entity reuses Element1 of its initialised data key, while a
            ' new entity gets Guid.NewGuid(); caching the result keeps the key, Save and later
            ' reads consistent.
            If Not m_StoredSearchFilterExpressionCollectionItemID.HasValue Then
                Me.m_StoredSearchFilterExpressionCollectionItemID = If(MyBase.IsDataKeyInitialised(), _
                    MyBase.GetDataKey(Of Guid)().Element1.Value, _
                    Guid.NewGuid())
            End If
            Return m_StoredSearchFilterExpressionCollectionItemID.Value
        End Get
    End Property

    ''' <summary>
    ''' StoredValue goes through its property setter, so it raises a change notification unless
    ''' value is Nothing (Object.Equals(Nothing, Nothing) is True); the secondary identifier is
    ''' written to the field with no notification.
    ''' </summary>
    Public Sub New(parentCollection As StoredSearchFilterExpressionCollection, _
                   Optional value As Object = Nothing, Optional secondaryIdentifier As Guid? = Nothing)
        Me.m_ParentExpression = parentCollection
        Me.StoredValue = value
        Me.m_SecondaryIdentifier = secondaryIdentifier
    End Sub

    Public Sub New(parentCollection As StoredSearchFilterExpressionCollection, collectionValue As CollectionItemValue)
        Me.New(parentCollection, collectionValue.Value, collectionValue.SecondaryIdentifier)
    End Sub

    ''' <summary>
    ''' Parameterless constructor for the load factory; the parent, value and IDs stay unset until
    ''' the load builder's column setters fill the fields.
    ''' </summary>
    Private Sub New()
    End Sub

    <BusinessEntityPropertyDescriptor(SqlDbType.Variant, IsNullable:=True)>
    Public Property StoredValue As Object
        Get
            Return Me.m_StoredValue
        End Get
        Set(value As Object)
            ' Object.Equals copes with Nothing on either side and compares boxed values by
            ' content, so assigning an equal value raises no change notification.
            If Not Object.Equals(value, Me.m_StoredValue) Then
                Me.m_StoredValue = value
                Me.OnPropertyChanged(StoredValueDescriptor)
            End If
        End Set
    End Property

    <BusinessEntityPropertyDescriptor(SqlDbType.UniqueIdentifier, IsNullable:=True)>
    Public Property SecondaryIdentifier As Guid?
        Get
            Return Me.m_SecondaryIdentifier
        End Get
        Set(value As Guid?)
            ' Two Nothing values count as equal here, as do two equal Guids, so only a real change
            ' raises a notification.
            If Not Object.Equals(Me.m_SecondaryIdentifier, value) Then
                Me.m_SecondaryIdentifier = value
                Me.OnPropertyChanged(SecondaryIdentifierDescriptor)
            End If
        End Set
    End Property

    ''' <summary>
    ''' Persisted as the parent's Guid in the ParentExpressionID column (see GetSaveBuilder); the
    ''' parent can only be set by a constructor or by the load builder.
    ''' </summary>
    <BusinessEntityPropertyDescriptor(SqlDbType.UniqueIdentifier, DatabaseColumnName:="ParentExpressionID")>
    Public ReadOnly Property ParentExpression As StoredSearchFilterExpressionCollection
        Get
            Return Me.m_ParentExpression
        End Get
    End Property

    ''' <summary>Clones the current <see cref="StoredSearchFilterExpressionCollectionItem"/> to a new, unsaved instance.</summary>
    Public Function Clone(parentCollection As StoredSearchFilterExpressionCollection) As StoredSearchFilterExpressionCollectionItem
        ' The new instance leaves its ID field unset, so it gets a fresh Guid when first read,
        ' while value and secondary identifier carry over under the given parent.
        Return New StoredSearchFilterExpressionCollectionItem(parentCollection, Me.StoredValue, Me.SecondaryIdentifier)
    End Function

    ''' <summary>Resolves the value contained within the Collection Item based on given resolution functions.</summary>
    ''' <param name="getActualValueFunction">Function to obtain an actual value given the <see cref="StoredSearchFilterExpressionCollectionItem.StoredValue"/>.</param>
    ''' <param name="getSecondaryIdentifierConversionFunction">Function to obtain an actual value given the <see cref="StoredSearchFilterExpressionCollectionItem.SecondaryIdentifier"/> and the <see cref="StoredSearchFilterExpressionCollectionItem.StoredValue"/>.</param>
    ''' <remarks>If a <paramref name="getSecondaryIdentifierConversionFunction"/> is be provided and a secondary identifier is set, the value is obtained via this function. Otherwise, if a <paramref name="getActualValueFunction"/> is provided, the value is obtained via this function. Otherwise, the actual <see cref="StoredSearchFilterExpressionCollectionItem.StoredValue"/> is returned.</remarks>
    Public Function GetValue(getActualValueFunction As Func(Of Object, Object), getSecondaryIdentifierConversionFunction As Func(Of Guid, Object, Object)) As Object
        ' Precedence, for example: with SecondaryIdentifier set but no conversion function,
        ' control falls to getActualValueFunction; with both functions Nothing, the raw
        ' StoredValue is returned whatever the secondary identifier.
        If Me.SecondaryIdentifier.HasValue And getSecondaryIdentifierConversionFunction IsNot Nothing Then
            ' Use SecondaryIdentifierConversion
            Return getSecondaryIdentifierConversionFunction(Me.SecondaryIdentifier.Value, Me.StoredValue)
        ElseIf getActualValueFunction IsNot Nothing Then
            Return getActualValueFunction(Me.StoredValue)
        Else
            ' Use Stored Value
            Return Me.StoredValue
        End If
    End Function

#End Region

#Region "Database Mapping"

    ''' <inheritdoc />
    Protected Overrides ReadOnly Property DatabaseTableName As String
        Get
            Return STORED_FILTER_COLLECTION_EXPRESSION_ITEM_DATABASE_TABLE
        End Get
    End Property

    ''' <inheritdoc />
    Protected Overrides Function GetSaveBuilder() As SqlBuilder
        ' Adds this entity's columns to the base save builder; ParentExpression must not be
        ' Nothing, because its StoredSearchFilterExpressionID is read for the parent column.
        Dim oSqlBuilder As SqlBuilder = MyBase.GetSaveBuilder
        oSqlBuilder.AddColumn(StoredSearchFilterExpressionCollectionItemIDDescriptor, Me.StoredSearchFilterExpressionCollectionItemID)
        oSqlBuilder.AddColumn(StoredValueDescriptor, Me.StoredValue)
        oSqlBuilder.AddColumn(ParentExpressionDescriptor, Me.ParentExpression.StoredSearchFilterExpressionID)
        oSqlBuilder.AddColumn(SecondaryIdentifierDescriptor, Me.SecondaryIdentifier)
        ' Runs after the row is saved, with the same connection and transaction, so the parent's
        ' sync log entry is part of the same save.
        oSqlBuilder.AddPostSaveFunction(Function(sqlConn, sqlTrans) Me.ParentExpression.InsertOfflineSyncLogEntry(sqlConn, sqlTrans))
        Return oSqlBuilder.GetSelf
    End Function

#End Region

#Region "Auxiliary"
    ''' <summary>
    ''' Builds a loader whose parent lookup is limited to collectionExpressions, so every parent ID
    ''' in the loaded rows must be in that set, or the dictionary indexer throws
    ''' KeyNotFoundException.
    ''' </summary>
    Protected Shared Function GetLoadBuilder(collectionExpressions As IEnumerable(Of StoredSearchFilterExpressionCollection)) As SqlLoadBuilderWithContext(Of StoredSearchFilterExpressionCollectionItem)
        Dim oSqlLoadBuilder As SqlLoadBuilderWithContext(Of StoredSearchFilterExpressionCollectionItem) = GetLoadBuilder3G(Of StoredSearchFilterExpressionCollectionItem)()
        oSqlLoadBuilder.DatabaseTable = STORED_FILTER_COLLECTION_EXPRESSION_ITEM_DATABASE_TABLE
        ' Entities come from the private constructor, and Element1 of each data key is filled from
        ' the ID column, which the ID property then reuses.
        oSqlLoadBuilder.GetAndSetEntityFactory(Of Guid)(Function() New StoredSearchFilterExpressionCollectionItem, False).AddDataKeyElement(Of Guid)(StoredSearchFilterExpressionCollectionItemIDDescriptor, Sub(x, y) x.Element1 = y)
        ' These setters write backing fields directly, so loading raises no property change
        ' notifications.
        oSqlLoadBuilder.AddColumn(Of Guid, StoredSearchFilterExpressionCollectionItem)(StoredSearchFilterExpressionCollectionItemIDDescriptor, Sub(x, valueFromDatabase) x.m_StoredSearchFilterExpressionCollectionItemID = valueFromDatabase)
        oSqlLoadBuilder.AddColumn(Of Object, StoredSearchFilterExpressionCollectionItem)(StoredValueDescriptor, Sub(x, valueFromDatabase) x.m_StoredValue = valueFromDatabase)
        oSqlLoadBuilder.AddColumn(Of Guid?, StoredSearchFilterExpressionCollectionItem)(SecondaryIdentifierDescriptor, Sub(x, valueFromDatabase) x.m_SecondaryIdentifier = valueFromDatabase)

        ' Built once per loader and captured by the closure below; duplicate expression IDs in
        ' collectionExpressions make ToDictionary throw.
        Dim oParentExpressionIDLookup As Dictionary(Of Guid, StoredSearchFilterExpressionCollection) = collectionExpressions.ToDictionary(Function(ce) ce.StoredSearchFilterExpressionID)
        oSqlLoadBuilder.AddColumn(Of Guid, StoredSearchFilterExpressionCollectionItem)(ParentExpressionDescriptor, Sub(x, valueFromDatabase) x.m_ParentExpression = oParentExpressionIDLookup(valueFromDatabase))
        Return oSqlLoadBuilder.GetSelf
    End Function

    ''' <summary>
    ''' Loads a collection of <see cref="StoredSearchFilterExpressionCollectionItem"/> objects, specified via the <paramref name="loadOptions"/> specified.
    ''' </summary>
    ''' <param name="loadOptions">The filter, collection of user entities or other options specified in this parameter determines which StoredSearchFilterExpressionCollectionItem to load.</param>
    ''' <inheritdoc select="exception"/>
    Public Shared Function Load(parentCollectionExpressions As IEnumerable(Of StoredSearchFilterExpressionCollection), filterOwnerType As StoredSearchFilter.FilterOwnerTypeEnum, _
                                loadOptions As StoredSearchFilterLoadOptions, sqlConn As SqlClient.SqlConnection, sqlTrans As SqlClient.SqlTransaction) As List(Of StoredSearchFilterExpressionCollectionItem)
        Dim oSqlLoadBuilder As SqlLoadBuilderWithContext(Of StoredSearchFilterExpressionCollectionItem) = StoredSearchFilterExpressionCollectionItem.GetLoadBuilder(parentCollectionExpressions)
        ' The join text is a template whose angle-bracket placeholders are replaced below with
        ' real table names, column names and the loader's alias; 54 is only the initial capacity.
        Dim oRecordJoinsBuilder As New Text.StringBuilder(54)
        oRecordJoinsBuilder.AppendLine("INNER JOIN <StoredFilterExpressionTable> sfe ON <Alias>.<ParentCollectionExpression> = sfe.<StoredExpressionID>")
        oRecordJoinsBuilder.AppendLine("INNER JOIN <StoredFilterTable> sf ON sfe.<ParentStoredFilterColumn> = sf.<StoredFilterIDColumn>")
        ' The extra join to the caller's created table narrows rows to the filters listed there;
        ' its <StoredFilterIDColumn> placeholder is still resolved by the later replacement, which
        ' covers the whole builder.
        If loadOptions.WasFilterTableCreated Then
            oRecordJoinsBuilder.AppendLine("INNER JOIN <CreatedTable> x ON sf.<StoredFilterIDColumn> = x.<StoredFilterIDColumn>")
            oRecordJoinsBuilder.Replace("<CreatedTable>", loadOptions.FilterTableName)
        End If
        oRecordJoinsBuilder.Replace("<StoredFilterExpressionTable>", "StoredSearchFilterExpression")
        oRecordJoinsBuilder.Replace("<Alias>", oSqlLoadBuilder.DatabaseTableAlias)
        oRecordJoinsBuilder.Replace("<ParentCollectionExpression>", StoredSearchFilterExpressionCollectionItem.ParentExpressionDescriptor.DatabaseColumnName)
        oRecordJoinsBuilder.Replace("<StoredExpressionID>", StoredSearchFilterExpression.StoredSearchFilterExpressionIDDescriptor.DatabaseColumnName)
        oRecordJoinsBuilder.Replace("<StoredFilterTable>", "StoredSearchFilter")
        oRecordJoinsBuilder.Replace("<StoredFilterIDColumn>", StoredSearchFilter.StoredSearchFilterIDDescriptor.DatabaseColumnName)
        oRecordJoinsBuilder.Replace("<ParentStoredFilterColumn>", StoredSearchFilterExpression.ParentStoredSearchFilterDescriptor.DatabaseColumnName)
        oSqlLoadBuilder.DatabaseTableJoinQuery = oRecordJoinsBuilder.ToString()

        ' Keeps only items whose owning filter, reached through the sf alias, has the given owner
        ' type.
        oSqlLoadBuilder.WhereBuilder.Where("sf." & StoredSearchFilter.FilterOwnerTypeDescriptor.DatabaseColumnName, Op.Equals, filterOwnerType)
        Return oSqlLoadBuilder.Load(sqlConn, sqlTrans)
    End Function


#End Region

End Class
