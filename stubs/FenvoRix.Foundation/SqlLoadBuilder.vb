' Stand-in for FenvoRix.Foundation (the maker's framework, which can't be had): the load builders that make one SELECT batch for an entity (and its child builders) and map the rows into entities.
Imports System.Data.SqlClient
Imports System.Text
Imports System.Threading

Namespace FenvoRix.Foundation

    Public Enum Op
        Equals
        Equal = Equals
        EqualTo = Equals
        Eq = Equals
        NotEqualTo
        [Like]
    End Enum

    Public Enum NullOp
        IsNull
        IsNotNull
    End Enum

    ''' <summary>Statements (and their parameters) that run in the same batch before the load's SELECTs, or as its CTE list.</summary>
    Public Class SqlQueryBuilder
        Public ReadOnly Property Queries As New List(Of String)
        Public ReadOnly Property Parameters As New List(Of SqlParameter)

        Public Sub AddQuery(query As String)
            Queries.Add(query)
        End Sub

        Public Sub AddParameter(parameterName As String, value As Object)
            Parameters.Add(New SqlParameter(parameterName, DataHelperModule.ToDatabaseValue(value)))
        End Sub

        Public Sub AddParameters(sqlParameters As IEnumerable(Of SqlParameter))
            Parameters.AddRange(sqlParameters)
        End Sub
    End Class

    ''' <summary>The WHERE clause of one load builder: conditions joined by AND / OR, values as parameters.</summary>
    Public Class SqlWhereBuilder
        Private m_Owner As SqlLoadBuilderBase
        Private ReadOnly m_Conditions As New List(Of (Joiner As String, Condition As Func(Of String)))
        Public ReadOnly Property Parameters As New List(Of SqlParameter)

        Public Sub New()
        End Sub

        Public Sub New(owner As SqlLoadBuilderBase)
            m_Owner = owner
        End Sub

        ''' <summary>The builder whose alias qualifies descriptor columns (set when the where builder is given to it).</summary>
        Friend WriteOnly Property Owner As SqlLoadBuilderBase
            Set(value As SqlLoadBuilderBase)
                m_Owner = value
            End Set
        End Property

        ''' <summary>A parameter that a condition written as text names.</summary>
        Public Sub AddParameter(parameterName As String, value As Object)
            Parameters.Add(New SqlParameter(parameterName, DataHelperModule.ToDatabaseValue(value)))
        End Sub

        ''' <summary>Returned by each condition so the next can be chained with And.</summary>
        Public Class SqlWhereComponent
            Private ReadOnly m_Builder As SqlWhereBuilder
            Friend Sub New(builder As SqlWhereBuilder)
                m_Builder = builder
            End Sub
            Public Function [And](propertyDescriptor As BusinessEntityPropertyDescriptor, op As Op, value As Object) As SqlWhereComponent
                Return m_Builder.AndWhere(propertyDescriptor, op, value)
            End Function
            Public Function [And](columnName As String, op As Op, value As Object) As SqlWhereComponent
                Return m_Builder.AndWhere(columnName, op, value)
            End Function
            Public Function [And](condition As String) As SqlWhereComponent
                Return m_Builder.Add(" AND ", Function() condition)
            End Function
        End Class

        Private Function Add(joiner As String, condition As Func(Of String)) As SqlWhereComponent
            m_Conditions.Add((joiner, condition))
            Return New SqlWhereComponent(Me)
        End Function

        Private Function Compare(column As Func(Of String), op As Op, value As Object) As Func(Of String)
            value = DataHelperModule.ToDatabaseValue(value)
            If TypeOf value Is DBNull Then
                Dim nullText = If(op = Op.NotEqualTo, " IS NOT NULL", " IS NULL")
                Return Function() column() & nullText
            End If
            Dim parameter As New SqlParameter(SqlLoadBuilderBase.NewParameterName(), value)
            Parameters.Add(parameter)
            Dim opText = If(op = Op.NotEqualTo, " <> ", If(op = Op.Like, " LIKE ", " = "))
            Return Function() column() & opText & parameter.ParameterName
        End Function

        Private Function ColumnOf(propertyDescriptor As BusinessEntityPropertyDescriptor) As Func(Of String)
            Return Function() m_Owner.DatabaseTableAlias & ".[" & propertyDescriptor.DatabaseColumnName & "]"
        End Function

        Public Function Where(propertyDescriptor As BusinessEntityPropertyDescriptor, op As Op, value As Object) As SqlWhereComponent
            Return Add(" AND ", Compare(ColumnOf(propertyDescriptor), op, value))
        End Function

        Public Function Where(propertyDescriptor As BusinessEntityPropertyDescriptor, nullOp As NullOp) As SqlWhereComponent
            Dim column = ColumnOf(propertyDescriptor)
            Return Add(" AND ", Function() column() & If(nullOp = NullOp.IsNull, " IS NULL", " IS NOT NULL"))
        End Function

        ''' <summary>The column is used as written (it may carry its own table alias).</summary>
        Public Function Where(columnName As String, op As Op, value As Object) As SqlWhereComponent
            Return Add(" AND ", Compare(Function() columnName, op, value))
        End Function

        ''' <summary>A condition in T-SQL, used as written.</summary>
        Public Function Where(condition As String) As SqlWhereComponent
            Return Add(" AND ", Function() condition)
        End Function

        Public Function AndWhere(propertyDescriptor As BusinessEntityPropertyDescriptor, op As Op, value As Object) As SqlWhereComponent
            Return Where(propertyDescriptor, op, value)
        End Function

        Public Function AndWhere(columnName As String, op As Op, value As Object) As SqlWhereComponent
            Return Where(columnName, op, value)
        End Function

        Public Function OrWhere(propertyDescriptor As BusinessEntityPropertyDescriptor, op As Op, value As Object) As SqlWhereComponent
            Return Add(" OR ", Compare(ColumnOf(propertyDescriptor), op, value))
        End Function

        Public Function OrWhere(columnName As String, op As Op, value As Object) As SqlWhereComponent
            Return Add(" OR ", Compare(Function() columnName, op, value))
        End Function

        Public Sub AddParameters(sqlParameters As IEnumerable(Of SqlParameter))
            Parameters.AddRange(sqlParameters)
        End Sub

        ''' <summary>The conditions without the WHERE keyword, or Nothing when there are none.</summary>
        Public Function GetConditionText() As String
            If m_Conditions.Count = 0 Then Return Nothing
            Dim sb As New StringBuilder()
            For i = 0 To m_Conditions.Count - 1
                If i > 0 Then sb.Append(m_Conditions(i).Joiner)
                sb.Append("(").Append(m_Conditions(i).Condition()).Append(")")
            Next
            Return sb.ToString()
        End Function
    End Class

    ''' <summary>
    ''' What every load builder shares: the table, its alias and join text, the WHERE builder, the
    ''' queries that run first, the child builders, the SELECT text, and mapping a result set.
    ''' </summary>
    Public MustInherit Class SqlLoadBuilderBase
        ''' <summary>One selected column of a load builder and what is done with its value.</summary>
        Public Class SqlLoadBuilderColumn
            Public Sub New(columnName As String, propertyDescriptor As BusinessEntityPropertyDescriptor, setter As Action(Of Object, Object))
                Me.ColumnName = columnName
                Me.Setter = setter
            End Sub
            Public ReadOnly Property ColumnName As String
            Public ReadOnly Property Setter As Action(Of Object, Object)
            ''' <summary>The value is set only on an entity made by this load, not on one that existed before.</summary>
            Public Property OnlyLoadOnce As Boolean
            ''' <summary>The alias of the table the column comes from; the builder's own table when Nothing.</summary>
            Public Property TableAlias As String
            Public Property DefaultValue As Object
            ''' <summary>The name the column is selected as (and read by), when it differs from ColumnName.</summary>
            Public Property ColumnAlias As String

            Public ReadOnly Property ResultName As String
                Get
                    Return If(ColumnAlias, ColumnName)
                End Get
            End Property
        End Class

        Private Shared s_ParameterNumber As Integer

        Friend Shared Function NewParameterName() As String
            Return "@lb" & Interlocked.Increment(s_ParameterNumber).ToString()
        End Function

        Protected Friend ReadOnly m_Columns As New List(Of SqlLoadBuilderColumn)
        Protected Friend ReadOnly m_ChildBuilders As New List(Of SqlLoadBuilderBase)
        Protected Friend Parent As SqlLoadBuilderBase
        Private m_WhereBuilder As SqlWhereBuilder

        Protected Sub New()
        End Sub

        Public Property DatabaseTable As String
        Public Property DatabaseTableAlias As String = "t"
        ''' <summary>JOIN text put after the table in the FROM clause.</summary>
        Public Property DatabaseTableJoinQuery As String
        Public Property CommandTimeout As Integer = 30
        Public Property CancellationToken As CancellationToken
        Public Property BeginLoadEntity As Boolean = True
        Public Property EndLoadEntity As Boolean = True

        Public WriteOnly Property SqlTable As String
            Set(value As String)
                DatabaseTable = value
            End Set
        End Property
        Public Property SqlTableAlias As String
            Get
                Return DatabaseTableAlias
            End Get
            Set(value As String)
                DatabaseTableAlias = value
            End Set
        End Property
        Public Property SqlTableJoinQuery As String
            Get
                Return DatabaseTableJoinQuery
            End Get
            Set(value As String)
                DatabaseTableJoinQuery = value
            End Set
        End Property
        ''' <summary>When False the loaded entities are left loading (the caller ends them).</summary>
        Public WriteOnly Property EndLoadData As Boolean
            Set(value As Boolean)
                EndLoadEntity = value
            End Set
        End Property

        Public Property WhereBuilder As SqlWhereBuilder
            Get
                If m_WhereBuilder Is Nothing Then m_WhereBuilder = New SqlWhereBuilder(Me)
                Return m_WhereBuilder
            End Get
            Set(value As SqlWhereBuilder)
                value.Owner = Me
                m_WhereBuilder = value
            End Set
        End Property

        Public ReadOnly Property PreLoadQueryBuilder As New SqlQueryBuilder
        Public ReadOnly Property CommonTableEntityQueryBuilder As New SqlQueryBuilder

        ''' <summary>Adds a builder whose SELECT runs in the same batch, after this one's; returns it.</summary>
        Public Function AddLoadBuilder(Of TBuilder As SqlLoadBuilderBase)(childBuilder As TBuilder) As TBuilder
            Return AddChild(childBuilder)
        End Function

        Protected Function AddChild(Of TBuilder As SqlLoadBuilderBase)(child As TBuilder) As TBuilder
            child.Parent = Me
            m_ChildBuilders.Add(child)
            ' Each builder of the batch gets its own alias, counted over the whole tree.
            child.DatabaseTableAlias = "t" & (GetRoot().AllBuilders().Count() - 1).ToString()
            Return child
        End Function

        Protected Function GetRoot() As SqlLoadBuilderBase
            Dim root = Me
            While root.Parent IsNot Nothing
                root = root.Parent
            End While
            Return root
        End Function

        ''' <summary>This builder and its children, depth first: the order of the SELECTs and of the result sets.</summary>
        Public Function AllBuilders() As IEnumerable(Of SqlLoadBuilderBase)
            Return {Me}.Concat(m_ChildBuilders.SelectMany(Function(c) c.AllBuilders()))
        End Function

        Protected Function AddLoadColumn(propertyDescriptor As BusinessEntityPropertyDescriptor, columnName As String, setter As Action(Of Object, Object)) As SqlLoadBuilderColumn
            Dim column As New SqlLoadBuilderColumn(columnName, propertyDescriptor, setter)
            ' A property that the class does not use for loading (IsPropertyUsedInClass, Load) is not selected.
            If Not IsPropertyUsedForLoad(propertyDescriptor) Then Return column
            m_Columns.Add(column)
            Return column
        End Function

        ''' <summary>Whether the class of the builder's entities uses the property for loading.</summary>
        Protected MustOverride Function IsPropertyUsedForLoad(propertyDescriptor As BusinessEntityPropertyDescriptor) As Boolean

        ''' <summary>The columns named in the SELECT (a column read by several setters is selected once).</summary>
        Protected Overridable Function GetSelectedColumns() As IEnumerable(Of String)
            Return m_Columns.Select(Function(c) If(c.TableAlias, DatabaseTableAlias) & ".[" & c.ColumnName & "]" & If(c.ColumnAlias Is Nothing, "", " AS [" & c.ColumnAlias & "]")).Distinct(StringComparer.OrdinalIgnoreCase)
        End Function

        ''' <summary>The SELECT statement of this builder alone.</summary>
        Public Function GetSelectText() As String
            Dim sb As New StringBuilder(256)
            sb.Append("SELECT ").AppendLine(String.Join(", ", GetSelectedColumns()))
            sb.Append("FROM ").Append(DatabaseTable).Append(" ").AppendLine(DatabaseTableAlias)
            If Not String.IsNullOrWhiteSpace(DatabaseTableJoinQuery) Then sb.AppendLine(DatabaseTableJoinQuery.Trim())
            Dim condition = If(m_WhereBuilder Is Nothing, Nothing, m_WhereBuilder.GetConditionText())
            If condition IsNot Nothing Then sb.Append("WHERE ").AppendLine(condition)
            Return sb.ToString()
        End Function

        ''' <summary>The whole batch: the pre-load queries, then each builder's SELECT (the root's after its CTEs).</summary>
        Public Function GetSqlText() As String
            Dim sb As New StringBuilder(1024)
            For Each b In AllBuilders()
                For Each q In b.PreLoadQueryBuilder.Queries
                    sb.AppendLine(q.TrimEnd().TrimEnd(";"c) & ";")
                Next
            Next
            For Each b In AllBuilders()
                If b.CommonTableEntityQueryBuilder.Queries.Any Then
                    sb.Append(";WITH ").AppendLine(String.Join("," & vbCrLf, b.CommonTableEntityQueryBuilder.Queries.Select(Function(q) q.Trim().TrimEnd(","c))))
                End If
                sb.AppendLine(b.GetSelectText().TrimEnd() & ";")
            Next
            Return sb.ToString()
        End Function

        Public Function GetParameters() As IEnumerable(Of SqlParameter)
            Return AllBuilders().SelectMany(Function(b) b.PreLoadQueryBuilder.Parameters.Concat(b.CommonTableEntityQueryBuilder.Parameters).Concat(If(b.m_WhereBuilder Is Nothing, Enumerable.Empty(Of SqlParameter), b.m_WhereBuilder.Parameters)))
        End Function

        ''' <summary>A new command with the timeout set; overridden to change its settings.</summary>
        Protected Overridable Function GetCommand() As SqlCommand
            Return New SqlCommand With {.CommandTimeout = CommandTimeout}
        End Function

        ''' <summary>The load's command, with its text and parameters, not run.</summary>
        Public Function CreateCommand() As SqlCommand
            Dim sqlCmd = GetCommand()
            sqlCmd.CommandText = GetSqlText()
            For Each p In GetParameters()
                ' A parameter object belongs to one command, so the command gets copies.
                sqlCmd.Parameters.Add(DirectCast(DirectCast(p, ICloneable).Clone(), SqlParameter))
            Next
            Return sqlCmd
        End Function

        ''' <summary>Maps the current result set of the reader into this builder's entities.</summary>
        Protected Friend MustOverride Sub MapResultSet(reader As IDataReader, context As Dictionary(Of Object, Object))

        ''' <summary>Ends the loading of the entities this builder made (when EndLoadEntity).</summary>
        Protected Friend MustOverride Sub FinishLoad()

        ''' <summary>Reads every result set of the batch: one per builder, in AllBuilders order.</summary>
        Protected Sub MapAll(reader As IDataReader)
            Dim context As New Dictionary(Of Object, Object)
            Dim first = True
            For Each b In AllBuilders().ToList()
                If Not first AndAlso Not reader.NextResult() Then Exit For
                first = False
                b.MapResultSet(reader, context)
            Next
            For Each b In AllBuilders().ToList()
                b.FinishLoad()
            Next
        End Sub

        ''' <summary>Stand-in only: when set, a load's command is given to it instead of the server, and the result sets of the reader it returns are mapped.</summary>
        Public Shared Property CommandReader As Func(Of SqlCommand, IDataReader)

        ''' <summary>Runs the batch on the caller's connection and transaction.</summary>
        Protected Sub Execute(sqlConn As SqlConnection, sqlTrans As SqlTransaction)
            Using sqlCmd = CreateCommand()
                sqlCmd.Connection = sqlConn
                sqlCmd.Transaction = sqlTrans
                Using reader = If(CommandReader Is Nothing, sqlCmd.ExecuteReader(), CommandReader(sqlCmd))
                    MapAll(reader)
                End Using
            End Using
        End Sub

        Public Overrides Function ToString() As String
            Return GetSqlText()
        End Function
    End Class

    ''' <summary>The load builder for entities of type T.</summary>
    Public MustInherit Class SqlLoadBuilderBase(Of T As BusinessEntityBase)
        Inherits SqlLoadBuilderBase

        Private m_LoadedItems As New List(Of T)
        Private ReadOnly m_MadeHere As New HashSet(Of T)
        Private m_KeyColumn As SqlLoadBuilderColumn
        Private m_ContextEntities As Dictionary(Of DataKey, T)
        Private m_KeyFunction As Func(Of Object, T)
        Friend m_EntityFactory As LoadBuilderEntityFactory

        Protected Sub New()
        End Sub

        ''' <summary>Makes a new entity for a row that matches no entity yet.</summary>
        Public Property BusinessEntityConstructorFunction As Func(Of T)
        ''' <summary>Entities that exist already, by primary key: a row with such a key updates that entity.</summary>
        Public Property BusinessEntityLookupDictionary As IDictionary(Of Guid, T)
        ''' <summary>The column whose value looks up BusinessEntityLookupDictionary.</summary>
        Public Property BusinessEntityPrimaryKeyColumn As SqlLoadBuilderColumn
        ''' <summary>A collection that gets the entities this load newly made (AddFromDataBase).</summary>
        Public Property ReloadPersistenceCollection As Object

        ''' <summary>The entities mapped by the last load, in row order, each once.</summary>
        Public ReadOnly Property LoadedItems As List(Of T)
            Get
                Return m_LoadedItems
            End Get
        End Property

        Private Shared Function Wrap(Of TE As T, V)(setter As Action(Of TE, V)) As Action(Of Object, Object)
            ' A setter for a derived type is given only the entities of that type.
            Return Sub(e, value)
                       If TypeOf e Is TE Then setter(DirectCast(e, TE), DataHelperModule.FromDatabaseValue(Of V)(value))
                   End Sub
        End Function

        Public Function AddColumn(Of V)(propertyDescriptor As BusinessEntityPropertyDescriptor, setter As Action(Of T, V)) As SqlLoadBuilderColumn
            Return AddLoadColumn(propertyDescriptor, propertyDescriptor.DatabaseColumnName, Wrap(Of T, V)(setter))
        End Function

        Public Function AddUtcDateColumn(propertyDescriptor As BusinessEntityPropertyDescriptor, setter As Action(Of T, Date?)) As SqlLoadBuilderColumn
            Return AddUtcDateColumn(Of T)(propertyDescriptor, setter)
        End Function

        ''' <summary>A UTC date column given to the setter as local time.</summary>
        Public Function AddUtcDateColumn(Of TE As T)(propertyDescriptor As BusinessEntityPropertyDescriptor, setter As Action(Of TE, Date?)) As SqlLoadBuilderColumn
            Return AddLoadColumn(propertyDescriptor, propertyDescriptor.DatabaseColumnName,
                                 Wrap(Of TE, Date?)(Sub(e, value) setter(e, If(value.HasValue, DateTime.SpecifyKind(value.Value, DateTimeKind.Utc).ToLocalTime(), value))))
        End Function

        Protected Function AddTypedColumn(Of TE As T, V)(propertyDescriptor As BusinessEntityPropertyDescriptor, setter As Action(Of TE, V)) As SqlLoadBuilderColumn
            Return AddLoadColumn(propertyDescriptor, propertyDescriptor.DatabaseColumnName, Wrap(Of TE, V)(setter))
        End Function

        ''' <summary>Each row's entity comes from the function given the row's key column value (Nothing skips the row).</summary>
        Public Function SetBusinessEntityConstructorFunction(propertyDescriptor As BusinessEntityPropertyDescriptor, constructorFunction As Func(Of Guid, T)) As SqlLoadBuilderColumn
            Return SetBusinessEntityConstructorFunction(Of Guid)(propertyDescriptor, constructorFunction)
        End Function

        ''' <summary>Returns the key column (e.g. to read it from a joined table's alias).</summary>
        Public Function SetBusinessEntityConstructorFunction(Of K)(propertyDescriptor As BusinessEntityPropertyDescriptor, constructorFunction As Func(Of K, T)) As SqlLoadBuilderColumn
            m_KeyColumn = AddLoadColumn(propertyDescriptor, propertyDescriptor.DatabaseColumnName, Sub(e, v)
                                                                                                       End Sub)
            m_KeyFunction = Function(value) constructorFunction(DataHelperModule.FromDatabaseValue(Of K)(value))
            Return m_KeyColumn
        End Function

        Protected Overrides Function IsPropertyUsedForLoad(propertyDescriptor As BusinessEntityPropertyDescriptor) As Boolean
            Return BusinessEntityBase.IsPropertyUsedInClass(GetType(T), propertyDescriptor, BusinessEntityBase.IsPropertyUsedIntentEnum.Load)
        End Function

        ''' <summary>A new entity for a row; overridden to choose the type from the row.</summary>
        Protected Overridable Function GetNewBusinessEntity(loadedData As IDataRecord) As T
            If BusinessEntityConstructorFunction IsNot Nothing Then Return BusinessEntityConstructorFunction.Invoke()
            Return DirectCast(Activator.CreateInstance(GetType(T), True), T)
        End Function

        Protected Overrides Function GetSelectedColumns() As IEnumerable(Of String)
            Dim keyColumns = If(m_EntityFactory Is Nothing, Enumerable.Empty(Of String), m_EntityFactory.ColumnNames.Select(Function(c) DatabaseTableAlias & ".[" & c & "]"))
            Return keyColumns.Concat(MyBase.GetSelectedColumns()).Distinct(StringComparer.OrdinalIgnoreCase)
        End Function

        ''' <summary>The entity for the current row, Nothing to skip it; isNew tells whether this load made it.</summary>
        Private Function GetEntity(record As IDataRecord, context As Dictionary(Of Object, Object), ByRef isNew As Boolean) As T
            isNew = False
            If m_EntityFactory IsNot Nothing Then
                Dim key = m_EntityFactory.ReadKey(record)
                Dim contextKey As Object = If(m_EntityFactory.ShareWithinLoad, CObj((GetType(T), key)), (Me, key))
                Dim existing As Object = Nothing
                If context.TryGetValue(contextKey, existing) Then Return DirectCast(existing, T)
                Dim entity As T = Nothing
                If m_ContextEntities Is Nothing OrElse Not m_ContextEntities.TryGetValue(key, entity) Then
                    entity = DirectCast(m_EntityFactory.CreateEntity(record), T)
                    entity.SetDataKey(key)
                    isNew = True
                    If m_ContextEntities IsNot Nothing Then
                        DataContext.RegisterEntity(Of T)(entity)
                        m_ContextEntities(key) = entity
                    End If
                End If
                context(contextKey) = entity
                Return entity
            End If
            If m_KeyFunction IsNot Nothing Then
                ' An entity never loaded or saved before (one the function made) counts as made by this load.
                Dim keyed = m_KeyFunction(record(record.GetOrdinal(m_KeyColumn.ResultName)))
                isNew = keyed IsNot Nothing AndAlso keyed.IsNew
                Return keyed
            End If
            If BusinessEntityLookupDictionary IsNot Nothing AndAlso BusinessEntityPrimaryKeyColumn IsNot Nothing Then
                Dim keyValue = DataHelperModule.FromDatabaseValue(Of Guid)(record(record.GetOrdinal(BusinessEntityPrimaryKeyColumn.ColumnName)))
                Dim found As T = Nothing
                If BusinessEntityLookupDictionary.TryGetValue(keyValue, found) Then Return found
            End If
            isNew = True
            Return GetNewBusinessEntity(record)
        End Function

        Protected Friend Overrides Sub MapResultSet(reader As IDataReader, context As Dictionary(Of Object, Object))
            Dim ordinals As New Dictionary(Of String, Integer)(StringComparer.OrdinalIgnoreCase)
            For i = 0 To reader.FieldCount - 1
                If Not ordinals.ContainsKey(reader.GetName(i)) Then ordinals.Add(reader.GetName(i), i)
            Next
            m_LoadedItems = New List(Of T)
            m_MadeHere.Clear()
            m_ContextEntities = Nothing
            If m_EntityFactory IsNot Nothing AndAlso m_EntityFactory.UseDataContext Then
                m_ContextEntities = New Dictionary(Of DataKey, T)
                For Each e In DataContext.GetEntities(Of T)().Where(Function(x) x.IsDataKeyInitialised())
                    m_ContextEntities(e.DataKey) = e
                Next
            End If
            Dim seen As New HashSet(Of T)
            While reader.Read()
                If CancellationToken.IsCancellationRequested Then Exit While
                Dim isNew As Boolean
                Dim entity = GetEntity(reader, context, isNew)
                If entity Is Nothing Then Continue While
                If isNew Then m_MadeHere.Add(entity)
                Dim firstRow = seen.Add(entity)
                If firstRow Then
                    m_LoadedItems.Add(entity)
                    If BeginLoadEntity Then entity.BeginLoadEntity()
                End If
                For Each column In m_Columns
                    If column.OnlyLoadOnce AndAlso Not m_MadeHere.Contains(entity) Then Continue For
                    ' A column the reader lacks is left alone (its setter is not called).
                    If Not ordinals.ContainsKey(column.ResultName) Then Continue For
                    Dim value = reader.GetValue(ordinals(column.ResultName))
                    If (value Is Nothing OrElse TypeOf value Is DBNull) AndAlso column.DefaultValue IsNot Nothing Then value = column.DefaultValue
                    column.Setter.Invoke(entity, value)
                Next
                ' A new entity joins the collection once its row is read, so the rows of the later result sets (child builders) find it.
                If firstRow AndAlso isNew AndAlso ReloadPersistenceCollection IsNot Nothing Then ReloadPersistenceCollection.AddFromDataBase(entity)
            End While
        End Sub

        Protected Friend Overrides Sub FinishLoad()
            If EndLoadEntity AndAlso BeginLoadEntity Then
                For Each entity In m_LoadedItems
                    entity.EndLoadEntity()
                Next
            End If
        End Sub

        ''' <summary>Maps the rows of a reader (the result sets of the batch) into entities without a database.</summary>
        Public Function Load(reader As IDataReader) As List(Of T)
            MapAll(reader)
            Return m_LoadedItems
        End Function

        ''' <summary>Runs the load on the caller's connection and transaction and returns the entities.</summary>
        Public Function Load(sqlConn As SqlConnection, Optional sqlTrans As SqlTransaction = Nothing) As List(Of T)
            Execute(sqlConn, sqlTrans)
            Return m_LoadedItems
        End Function
    End Class

    ''' <summary>Makes the entity of a row from its data key: the key's elements are read from key columns.</summary>
    Public MustInherit Class LoadBuilderEntityFactory
        Protected ReadOnly m_Elements As New List(Of (Descriptor As BusinessEntityPropertyDescriptor, Setter As Action(Of DataKey, Object), ValueType As Type))

        ''' <summary>True: an entity with the same key is shared by all builders of the load; False: only within its builder.</summary>
        Public Property ShareWithinLoad As Boolean
        ''' <summary>True: an entity already in the DataContext with the row's key is reused, and new ones are registered there.</summary>
        Public Property UseDataContext As Boolean = True

        Friend ReadOnly Property ColumnNames As IEnumerable(Of String)
            Get
                Return m_Elements.Select(Function(e) e.Descriptor.DatabaseColumnName).Concat(ExtraColumnNames)
            End Get
        End Property

        Friend Overridable ReadOnly Property ExtraColumnNames As IEnumerable(Of String)
            Get
                Return Enumerable.Empty(Of String)()
            End Get
        End Property

        Friend MustOverride Function CreateEntity(record As IDataRecord) As Object
        Protected MustOverride Function NewKey() As DataKey

        ''' <summary>The row's data key: each element set by its setter; one set from a bare value is then given its descriptor.</summary>
        Friend Function ReadKey(record As IDataRecord) As DataKey
            Dim key = NewKey()
            For i = 0 To m_Elements.Count - 1
                Dim element = m_Elements(i)
                Dim raw = record(record.GetOrdinal(element.Descriptor.DatabaseColumnName))
                Dim value As Object
                If GetType(DataKeyElement).IsAssignableFrom(element.ValueType) Then
                    ' A setter that takes the element itself gets one made from the column.
                    Dim elementValue = DataHelperModule.FromDatabaseValue(raw, element.ValueType.GetGenericArguments()(0))
                    element.Setter.Invoke(key, Activator.CreateInstance(element.ValueType, element.Descriptor, elementValue))
                    value = elementValue
                Else
                    value = DataHelperModule.FromDatabaseValue(raw, element.ValueType)
                    element.Setter.Invoke(key, value)
                End If
                ' The typed ElementN, wherever the key's classes declare it (it shadows the base's untyped one).
                Dim keyProperty = key.GetType().GetProperties().First(Function(p) p.Name = "Element" & (i + 1).ToString() AndAlso p.CanWrite)
                ' An element that the setter made (e.g. the entity the column's ID names) is kept.
                If TryCast(keyProperty.GetValue(key), DataKeyElement)?.PropertyDescriptor IsNot Nothing Then Continue For
                Dim elementType = GetType(DataKeyElement(Of )).MakeGenericType(keyProperty.PropertyType.GetGenericArguments()(0))
                keyProperty.SetValue(key, Activator.CreateInstance(elementType, element.Descriptor, value))
            Next
            Return key
        End Function
    End Class

    Public Class LoadBuilderEntityFactory(Of TKey As {DataKey, New}, T)
        Inherits LoadBuilderEntityFactory

        Private ReadOnly m_ConstructorFunction As Func(Of T)

        Public Sub New(constructorFunction As Func(Of T), shareWithinLoad As Boolean)
            Me.New(shareWithinLoad)
            m_ConstructorFunction = constructorFunction
        End Sub

        Protected Sub New(shareWithinLoad As Boolean)
            Me.ShareWithinLoad = shareWithinLoad
        End Sub

        Public Function AddDataKeyElement(Of V)(propertyDescriptor As BusinessEntityPropertyDescriptor, setter As Action(Of TKey, V)) As LoadBuilderEntityFactory(Of TKey, T)
            m_Elements.Add((propertyDescriptor, Sub(k, value) setter(DirectCast(k, TKey), DirectCast(value, V)), GetType(V)))
            Return Me
        End Function

        ''' <summary>A Guid key element (when the setter does not name its value type).</summary>
        Public Function AddDataKeyElement(propertyDescriptor As BusinessEntityPropertyDescriptor, setter As Action(Of TKey, Guid)) As LoadBuilderEntityFactory(Of TKey, T)
            Return AddDataKeyElement(Of Guid)(propertyDescriptor, setter)
        End Function

        Friend Overrides Function CreateEntity(record As IDataRecord) As Object
            Return m_ConstructorFunction.Invoke()
        End Function

        Protected Overrides Function NewKey() As DataKey
            Return New TKey
        End Function
    End Class

    ''' <summary>An entity factory that chooses the entity from one column's value (e.g. a type code).</summary>
    Public Class LoadBuilderColumnEntityFactory(Of TKey As {DataKey, New}, TColumn, T)
        Inherits LoadBuilderEntityFactory(Of TKey, T)

        Private ReadOnly m_ColumnConstructorFunction As Func(Of TColumn, T)
        Private ReadOnly m_Descriptor As BusinessEntityPropertyDescriptor

        Public Sub New(constructorFunction As Func(Of TColumn, T), propertyDescriptor As BusinessEntityPropertyDescriptor, Optional shareWithinLoad As Boolean = False)
            MyBase.New(shareWithinLoad)
            m_ColumnConstructorFunction = constructorFunction
            m_Descriptor = propertyDescriptor
        End Sub

        Friend Overrides ReadOnly Property ExtraColumnNames As IEnumerable(Of String)
            Get
                Return {m_Descriptor.DatabaseColumnName}
            End Get
        End Property

        Friend Overrides Function CreateEntity(record As IDataRecord) As Object
            Return m_ColumnConstructorFunction(DataHelperModule.FromDatabaseValue(Of TColumn)(record(record.GetOrdinal(m_Descriptor.DatabaseColumnName))))
        End Function
    End Class

    ''' <summary>The load builder with SqlTable naming; AddColumn(Of TEntity, TValue).</summary>
    Public Class NewSqlLoadBuilder(Of T As BusinessEntityBase)
        Inherits SqlLoadBuilderBase(Of T)

        Public Sub New()
        End Sub

        Public Overloads Function AddColumn(Of TE As T, V)(propertyDescriptor As BusinessEntityPropertyDescriptor, setter As Action(Of TE, V)) As SqlLoadBuilderColumn
            Return AddTypedColumn(Of TE, V)(propertyDescriptor, setter)
        End Function

        Public Function Self() As NewSqlLoadBuilder(Of T)
            Return Me
        End Function

        Public Overloads Function AddLoadBuilder(Of TChild As BusinessEntityBase)(childBuilder As NewSqlLoadBuilder(Of TChild)) As NewSqlLoadBuilder(Of TChild)
            Return AddChild(childBuilder)
        End Function
    End Class

    ''' <summary>The load builder with DatabaseTable naming and a data-key entity factory; AddColumn(Of TValue, TEntity).</summary>
    Public Class SqlLoadBuilderWithContext(Of T As BusinessEntityBase)
        Inherits SqlLoadBuilderBase(Of T)

        Public Sub New()
        End Sub

        Public Overloads Function AddColumn(Of V, TE As T)(propertyDescriptor As BusinessEntityPropertyDescriptor, setter As Action(Of TE, V)) As SqlLoadBuilderColumn
            Return AddTypedColumn(Of TE, V)(propertyDescriptor, setter)
        End Function

        Public Sub SetEntityFactory(entityFactory As LoadBuilderEntityFactory)
            m_EntityFactory = entityFactory
        End Sub

        ''' <summary>A factory keyed by one Guid.</summary>
        Public Function GetAndSetEntityFactory(constructorFunction As Func(Of T), Optional readDataKey As Boolean = False) As LoadBuilderEntityFactory(Of DataKey(Of Guid), T)
            Return GetAndSetEntityFactory(Of Guid)(constructorFunction, readDataKey)
        End Function

        Public Function GetAndSetEntityFactory(Of K1)(constructorFunction As Func(Of T), Optional readDataKey As Boolean = False) As LoadBuilderEntityFactory(Of DataKey(Of K1), T)
            Dim factory As New LoadBuilderEntityFactory(Of DataKey(Of K1), T)(constructorFunction, readDataKey)
            m_EntityFactory = factory
            Return factory
        End Function

        Public Function GetAndSetEntityFactory(Of K1, K2, K3)(constructorFunction As Func(Of T), Optional readDataKey As Boolean = False) As LoadBuilderEntityFactory(Of DataKey(Of K1, K2, K3), T)
            Dim factory As New LoadBuilderEntityFactory(Of DataKey(Of K1, K2, K3), T)(constructorFunction, readDataKey)
            m_EntityFactory = factory
            Return factory
        End Function

        Public Function GetSelf() As SqlLoadBuilderWithContext(Of T)
            Return Me
        End Function

        Public Function Self() As SqlLoadBuilderWithContext(Of T)
            Return Me
        End Function

        Public Function GetAndSetEntityFactory(Of K1, K2)(constructorFunction As Func(Of T), Optional readDataKey As Boolean = False) As LoadBuilderEntityFactory(Of DataKey(Of K1, K2), T)
            Dim factory As New LoadBuilderEntityFactory(Of DataKey(Of K1, K2), T)(constructorFunction, readDataKey)
            m_EntityFactory = factory
            Return factory
        End Function

        Public Overloads Function AddLoadBuilder(Of TChild As BusinessEntityBase)(childBuilder As SqlLoadBuilderWithContext(Of TChild)) As SqlLoadBuilderWithContext(Of TChild)
            Return AddChild(childBuilder)
        End Function
    End Class

End Namespace
