' Stand-in for FenvoRix.Foundation (the maker's framework, which can't be had): suppressors, late loading, comparers and dynamic entities of the entity core.
Imports System.ComponentModel
Imports System.Data.SqlClient
Imports System.Reflection
Imports System.Threading

Namespace FenvoRix.Foundation

#Region "Suppressors"

    ''' <summary>Runs its action once, when disposed (the end of a Using block).</summary>
    Public Class Suppressor
        Implements IDisposable

        Private m_DisposeAction As Action

        Public Sub New(disposeAction As Action)
            m_DisposeAction = disposeAction
        End Sub

        Public Sub Dispose() Implements IDisposable.Dispose
            Interlocked.Exchange(m_DisposeAction, Nothing)?.Invoke()
        End Sub
    End Class

    ''' <summary>
    ''' Hands out nested suppressors. The first one taken runs the suppress action; when the last
    ''' one is released the release action runs. IsSuppressed is True while any is held.
    ''' </summary>
    Public Class SuppressorGenerator
        Private ReadOnly m_OnSuppress As Action
        Private ReadOnly m_OnRelease As Action
        Private m_Count As Integer

        Public Sub New(Optional onSuppress As Action = Nothing, Optional onRelease As Action = Nothing)
            m_OnSuppress = onSuppress
            m_OnRelease = onRelease
        End Sub

        Public ReadOnly Property IsSuppressed As Boolean
            Get
                Return m_Count > 0
            End Get
        End Property

        Public Function GetSuppressor() As Suppressor
            If Interlocked.Increment(m_Count) = 1 Then m_OnSuppress?.Invoke()
            Return New Suppressor(Sub()
                                      If Interlocked.Decrement(m_Count) = 0 Then m_OnRelease?.Invoke()
                                  End Sub)
        End Function
    End Class

#End Region

    ''' <summary>An equality comparer made of two functions.</summary>
    Public Class CustomisableEqualityComparer(Of T)
        Implements IEqualityComparer(Of T), IEqualityComparer

        Public Property ValueEqualsFunction As Func(Of T, T, Boolean)
        Public Property GetHashCodeFunction As Func(Of T, Integer)

        ''' <summary>Same object or both Nothing are equal; Nothing never equals a value.</summary>
        Public Overloads Function Equals(x As T, y As T) As Boolean Implements IEqualityComparer(Of T).Equals
            If Object.ReferenceEquals(x, y) Then Return True
            If x Is Nothing OrElse y Is Nothing Then Return False
            Return If(ValueEqualsFunction Is Nothing, Object.Equals(x, y), ValueEqualsFunction(x, y))
        End Function

        Public Overloads Function GetHashCode(obj As T) As Integer Implements IEqualityComparer(Of T).GetHashCode
            If obj Is Nothing Then Return 0
            Return If(GetHashCodeFunction Is Nothing, obj.GetHashCode(), GetHashCodeFunction(obj))
        End Function

        Private Function NonGenericEquals(x As Object, y As Object) As Boolean Implements IEqualityComparer.Equals
            If TypeOf x Is T AndAlso TypeOf y Is T Then Return Equals(DirectCast(x, T), DirectCast(y, T))
            Return Object.Equals(x, y)
        End Function

        Private Function NonGenericGetHashCode(obj As Object) As Integer Implements IEqualityComparer.GetHashCode
            Return If(TypeOf obj Is T, GetHashCode(DirectCast(obj, T)), If(obj?.GetHashCode(), 0))
        End Function
    End Class

    ''' <summary>Names the property of another class that this property depends on.</summary>
    <AttributeUsage(AttributeTargets.Property Or AttributeTargets.Method, AllowMultiple:=True)>
    Public Class DependentPropertyAttribute
        Inherits Attribute
        Public Sub New(propertyName As String)
            Me.PropertyName = propertyName
        End Sub
        Public ReadOnly Property PropertyName As String
    End Class

    Public Module BusinessEntityExtensions

        <Runtime.CompilerServices.Extension()>
        Public Sub EndLoadEntities(Of T As BusinessEntityBase)(entities As IEnumerable(Of T))
            For Each e In entities.ToList()
                e.EndLoadEntity()
            Next
        End Sub

        <Runtime.CompilerServices.Extension()>
        Public Function ToCsBindingList(Of T)(items As IEnumerable(Of T)) As CsBindingList(Of T)
            Return New CsBindingList(Of T)(items)
        End Function

        <Runtime.CompilerServices.Extension()>
        Public Function ToDynamicEntityBindingList(Of T)(items As IEnumerable(Of T)) As DynamicEntityBindingList(Of T)
            Return New DynamicEntityBindingList(Of T)(items)
        End Function

    End Module

#Region "Late loading"

    ''' <summary>
    ''' Fills an entity's field on first use. An entity not yet in the database gets the factory's
    ''' value (collections: an empty one) without a query; otherwise the loader runs on the given
    ''' connection, or on a new one opened from the connectivity and closed afterwards. Each
    ''' method returns True when it assigned the field, False when it was already set.
    ''' </summary>
    Public Module LateLoadHelper

        Private Function Run(Of TResult)(loader As Func(Of SqlConnection, SqlTransaction, CancellationToken, TResult), connectivity As ConnectivitySqlConnection, sqlConn As SqlConnection, sqlTrans As SqlTransaction, token As CancellationToken) As TResult
            If sqlConn IsNot Nothing Then Return loader(sqlConn, sqlTrans, token)
            Using newConn As SqlConnection = connectivity.GetSqlConnection()
                newConn.Open()
                Return loader(newConn, Nothing, token)
            End Using
        End Function

        Public Function EnsureObjectIsLateLoaded(Of T)(owner As BusinessEntityBase, loader As Func(Of SqlConnection, SqlTransaction, CancellationToken, T), ByRef field As T, propertyDescriptor As BusinessEntityPropertyDescriptor, connectivity As ConnectivitySqlConnection, Optional sqlConn As SqlConnection = Nothing, Optional sqlTrans As SqlTransaction = Nothing, Optional token As CancellationToken = Nothing, Optional newEntityFactory As Func(Of T) = Nothing) As Boolean
            If field IsNot Nothing Then Return False
            Dim value As T
            If owner IsNot Nothing AndAlso owner.IsNew AndAlso newEntityFactory IsNot Nothing Then
                value = newEntityFactory()
            Else
                value = Run(loader, connectivity, sqlConn, sqlTrans, token)
                If value Is Nothing AndAlso newEntityFactory IsNot Nothing Then value = newEntityFactory()
            End If
            If value Is Nothing Then Return False
            field = value
            owner?.NotifyLateLoaded(propertyDescriptor)
            Return True
        End Function

        Private Function Fill(Of TItem, TCollection As ICollection(Of TItem))(owner As BusinessEntityBase, loader As Func(Of SqlConnection, SqlTransaction, CancellationToken, IEnumerable(Of TItem)), ByRef field As TCollection, factory As Func(Of TCollection), propertyDescriptor As BusinessEntityPropertyDescriptor, connectivity As ConnectivitySqlConnection, sqlConn As SqlConnection, sqlTrans As SqlTransaction, token As CancellationToken, suppressorFactory As Func(Of TCollection, IDisposable)) As Boolean
            If field IsNot Nothing Then Return False
            Dim items As IEnumerable(Of TItem) = Nothing
            If owner Is Nothing OrElse Not owner.IsNew Then items = Run(loader, connectivity, sqlConn, sqlTrans, token)
            Dim collection = factory()
            Using If(suppressorFactory?.Invoke(collection), New Suppressor(Nothing))
                ' Loaded items go in as read from the database: not new to the collection, not renumbered.
                If TypeOf collection Is BusinessEntityCollection(Of TItem) Then
                    DirectCast(DirectCast(collection, Object), BusinessEntityCollection(Of TItem)).AddRangeFromDatabase(If(items, Enumerable.Empty(Of TItem)()))
                ElseIf TypeOf collection Is PersistedList(Of TItem) Then
                    DirectCast(DirectCast(collection, Object), PersistedList(Of TItem)).AddRangeFromDatabase(If(items, Enumerable.Empty(Of TItem)()))
                Else
                    For Each item In If(items, Enumerable.Empty(Of TItem)())
                        collection.Add(item)
                    Next
                End If
            End Using
            field = collection
            owner?.NotifyLateLoaded(propertyDescriptor)
            Return True
        End Function

        Public Function EnsureCollectionIsLateLoaded(Of TItem, TCollection As {ICollection(Of TItem), New})(owner As BusinessEntityBase, loader As Func(Of SqlConnection, SqlTransaction, CancellationToken, IEnumerable(Of TItem)), ByRef field As TCollection, propertyDescriptor As BusinessEntityPropertyDescriptor, connectivity As ConnectivitySqlConnection, Optional sqlConn As SqlConnection = Nothing, Optional sqlTrans As SqlTransaction = Nothing, Optional token As CancellationToken = Nothing, Optional suppressorFactory As Func(Of TCollection, IDisposable) = Nothing) As Boolean
            Return Fill(Of TItem, TCollection)(owner, loader, field, Function() New TCollection, propertyDescriptor, connectivity, sqlConn, sqlTrans, token, suppressorFactory)
        End Function

        Public Function EnsureCollectionIsLateLoaded(Of TItem, TCollection As ICollection(Of TItem))(owner As BusinessEntityBase, loader As Func(Of SqlConnection, SqlTransaction, CancellationToken, IEnumerable(Of TItem)), ByRef field As TCollection, factory As Func(Of TCollection), propertyDescriptor As BusinessEntityPropertyDescriptor, connectivity As ConnectivitySqlConnection, Optional sqlConn As SqlConnection = Nothing, Optional sqlTrans As SqlTransaction = Nothing, Optional token As CancellationToken = Nothing, Optional suppressorFactory As Func(Of TCollection, IDisposable) = Nothing) As Boolean
            Return Fill(Of TItem, TCollection)(owner, loader, field, factory, propertyDescriptor, connectivity, sqlConn, sqlTrans, token, suppressorFactory)
        End Function

        Public Function EnsureCollectionIsLateLoaded(Of TItem, TCollectionBase As ICollection(Of TItem), TCollection As TCollectionBase)(owner As BusinessEntityBase, loader As Func(Of SqlConnection, SqlTransaction, CancellationToken, IEnumerable(Of TItem)), ByRef field As TCollection, factory As Func(Of TCollection), propertyDescriptor As BusinessEntityPropertyDescriptor, connectivity As ConnectivitySqlConnection, Optional sqlConn As SqlConnection = Nothing, Optional sqlTrans As SqlTransaction = Nothing, Optional token As CancellationToken = Nothing, Optional suppressorFactory As Func(Of TCollection, IDisposable) = Nothing) As Boolean
            Return Fill(Of TItem, TCollection)(owner, loader, field, factory, propertyDescriptor, connectivity, sqlConn, sqlTrans, token, suppressorFactory)
        End Function

        Public Function EnsurePersistedListIsLateLoaded(Of TItem)(owner As BusinessEntityBase, loader As Func(Of SqlConnection, SqlTransaction, CancellationToken, IEnumerable(Of TItem)), ByRef field As PersistedList(Of TItem), propertyDescriptor As BusinessEntityPropertyDescriptor, connectivity As ConnectivitySqlConnection, Optional sqlConn As SqlConnection = Nothing, Optional sqlTrans As SqlTransaction = Nothing, Optional token As CancellationToken = Nothing, Optional suppressorFactory As Func(Of PersistedList(Of TItem), IDisposable) = Nothing) As Boolean
            Return Fill(Of TItem, PersistedList(Of TItem))(owner, loader, field, Function() New PersistedList(Of TItem), propertyDescriptor, connectivity, sqlConn, sqlTrans, token, suppressorFactory)
        End Function

        ''' <summary>A sequenced list field gets a sequenced list.</summary>
        Public Function EnsurePersistedListIsLateLoaded(Of TItem As ISequencedItem)(owner As BusinessEntityBase, loader As Func(Of SqlConnection, SqlTransaction, CancellationToken, IEnumerable(Of TItem)), ByRef field As PersistedSequencedList(Of TItem), propertyDescriptor As BusinessEntityPropertyDescriptor, connectivity As ConnectivitySqlConnection, Optional sqlConn As SqlConnection = Nothing, Optional sqlTrans As SqlTransaction = Nothing, Optional token As CancellationToken = Nothing) As Boolean
            Return Fill(Of TItem, PersistedSequencedList(Of TItem))(owner, loader, field, Function() New PersistedSequencedList(Of TItem), propertyDescriptor, connectivity, sqlConn, sqlTrans, token, Nothing)
        End Function

        Public Function EnsurePersistedListIsLateLoaded(Of TItem, TList As PersistedList(Of TItem))(owner As BusinessEntityBase, loader As Func(Of SqlConnection, SqlTransaction, CancellationToken, IEnumerable(Of TItem)), ByRef field As TList, factory As Func(Of TList), propertyDescriptor As BusinessEntityPropertyDescriptor, connectivity As ConnectivitySqlConnection, Optional sqlConn As SqlConnection = Nothing, Optional sqlTrans As SqlTransaction = Nothing, Optional token As CancellationToken = Nothing, Optional suppressorFactory As Func(Of TList, IDisposable) = Nothing) As Boolean
            Return Fill(Of TItem, TList)(owner, loader, field, factory, propertyDescriptor, connectivity, sqlConn, sqlTrans, token, suppressorFactory)
        End Function

        Public Function EnsureListIsLateLoaded(Of TItem, TList As {IList(Of TItem), New})(owner As BusinessEntityBase, loader As Func(Of SqlConnection, SqlTransaction, CancellationToken, IEnumerable(Of TItem)), ByRef field As TList, propertyDescriptor As BusinessEntityPropertyDescriptor, connectivity As ConnectivitySqlConnection, Optional sqlConn As SqlConnection = Nothing, Optional sqlTrans As SqlTransaction = Nothing, Optional token As CancellationToken = Nothing) As Boolean
            Return Fill(Of TItem, TList)(owner, loader, field, Function() New TList, propertyDescriptor, connectivity, sqlConn, sqlTrans, token, Nothing)
        End Function
    End Module

#End Region

#Region "Dynamic entities"

    ''' <summary>
    ''' An object for binding whose properties are its own plus those from
    ''' GetDynamicPropertyDescriptors (ICustomTypeDescriptor).
    ''' </summary>
    Public Class DynamicEntity
        Implements INotifyPropertyChanged, ICustomTypeDescriptor

        Public Const Entity1Alias As String = "Entity1"
        Public Const Entity2Alias As String = "Entity2"
        Public Const Entity3Alias As String = "Entity3"

        Public Event PropertyChanged As PropertyChangedEventHandler Implements INotifyPropertyChanged.PropertyChanged

        Protected Overridable Sub OnPropertyChanged(propertyName As String)
            RaiseEvent PropertyChanged(Me, New PropertyChangedEventArgs(propertyName))
        End Sub

        Protected Sub OnPropertyChanged(propertyDescriptor As BusinessEntityPropertyDescriptor)
            OnPropertyChanged(propertyDescriptor?.Name)
        End Sub

        Protected Overridable Function GetDynamicPropertyDescriptors() As IEnumerable(Of PropertyDescriptor)
            Return Enumerable.Empty(Of PropertyDescriptor)()
        End Function

        ''' <summary>
        ''' A descriptor named alias_property that reads the property of the entity held under the
        ''' alias (Entity1, Entity2 ...).
        ''' </summary>
        Public Shared Function GetDynamicBusinessEntityPropertyDescriptor(entityAlias As String, propertyDescriptor As BusinessEntityPropertyDescriptor) As BusinessEntityPropertyDescriptor
            Return New BusinessEntityPropertyDescriptor With {
                .Name = entityAlias & "_" & propertyDescriptor.Name,
                .OwnerType = propertyDescriptor.OwnerType,
                .PropertyInfo = propertyDescriptor.PropertyInfo,
                .DataType = propertyDescriptor.DataType,
                .CommonName = propertyDescriptor.CommonName,
                .FriendlyName = propertyDescriptor.FriendlyName,
                .ColumnName = propertyDescriptor.DatabaseColumnName,
                .SourceEntityAlias = entityAlias}
        End Function

        ''' <summary>A bindable property that reads (and writes) through functions.</summary>
        Public Class DynamicPropertyDescriptor
            Inherits PropertyDescriptor

            Private ReadOnly m_PropertyType As Type

            Public Sub New(name As String, propertyType As Type)
                MyBase.New(name, Nothing)
                m_PropertyType = propertyType
            End Sub

            Public Property GetValueFunction As Func(Of Object, Object)
            Public Property DisplayNameText As String

            Public Overrides ReadOnly Property DisplayName As String
                Get
                    Return If(DisplayNameText, MyBase.DisplayName)
                End Get
            End Property

            Public Overrides ReadOnly Property ComponentType As Type
                Get
                    Return GetType(Object)
                End Get
            End Property

            Public Overrides ReadOnly Property IsReadOnly As Boolean
                Get
                    Return True
                End Get
            End Property

            Public Overrides ReadOnly Property PropertyType As Type
                Get
                    Return m_PropertyType
                End Get
            End Property

            Public Overrides Function CanResetValue(component As Object) As Boolean
                Return False
            End Function

            Public Overrides Function GetValue(component As Object) As Object
                Return GetValueFunction?.Invoke(component)
            End Function

            Public Overrides Sub ResetValue(component As Object)
            End Sub

            Public Overrides Sub SetValue(component As Object, value As Object)
                OnValueChanged(component, EventArgs.Empty)
            End Sub

            Public Overrides Function ShouldSerializeValue(component As Object) As Boolean
                Return False
            End Function
        End Class

#Region "ICustomTypeDescriptor"

        Public Function GetProperties() As PropertyDescriptorCollection Implements ICustomTypeDescriptor.GetProperties
            Dim own = TypeDescriptor.GetProperties(Me, True).Cast(Of PropertyDescriptor)()
            Return New PropertyDescriptorCollection(own.Concat(GetDynamicPropertyDescriptors()).ToArray())
        End Function

        Private Function GetProperties1(attributes() As Attribute) As PropertyDescriptorCollection Implements ICustomTypeDescriptor.GetProperties
            Return GetProperties()
        End Function

        Private Function GetAttributes() As AttributeCollection Implements ICustomTypeDescriptor.GetAttributes
            Return TypeDescriptor.GetAttributes(Me, True)
        End Function

        Private Function GetClassName() As String Implements ICustomTypeDescriptor.GetClassName
            Return TypeDescriptor.GetClassName(Me, True)
        End Function

        Private Function GetComponentName() As String Implements ICustomTypeDescriptor.GetComponentName
            Return TypeDescriptor.GetComponentName(Me, True)
        End Function

        Private Function GetConverter() As TypeConverter Implements ICustomTypeDescriptor.GetConverter
            Return TypeDescriptor.GetConverter(Me, True)
        End Function

        Private Function GetDefaultEvent() As EventDescriptor Implements ICustomTypeDescriptor.GetDefaultEvent
            Return TypeDescriptor.GetDefaultEvent(Me, True)
        End Function

        Private Function GetDefaultProperty() As PropertyDescriptor Implements ICustomTypeDescriptor.GetDefaultProperty
            Return TypeDescriptor.GetDefaultProperty(Me, True)
        End Function

        Private Function GetEditor(editorBaseType As Type) As Object Implements ICustomTypeDescriptor.GetEditor
            Return TypeDescriptor.GetEditor(Me, editorBaseType, True)
        End Function

        Private Function GetEvents() As EventDescriptorCollection Implements ICustomTypeDescriptor.GetEvents
            Return TypeDescriptor.GetEvents(Me, True)
        End Function

        Private Function GetEvents1(attributes() As Attribute) As EventDescriptorCollection Implements ICustomTypeDescriptor.GetEvents
            Return TypeDescriptor.GetEvents(Me, attributes, True)
        End Function

        Private Function GetPropertyOwner(pd As PropertyDescriptor) As Object Implements ICustomTypeDescriptor.GetPropertyOwner
            Return Me
        End Function

#End Region

        ''' <summary>The entity held under an alias (Entity1 ...), Nothing here.</summary>
        Protected Overridable Function GetAliasedEntity(entityAlias As String) As Object
            Return Nothing
        End Function

        ''' <summary>
        ''' Properties for the Shared descriptors of the concrete type made by
        ''' GetDynamicBusinessEntityPropertyDescriptor: each reads its aliased entity.
        ''' </summary>
        Protected Function GetAliasedPropertyDescriptors() As IEnumerable(Of PropertyDescriptor)
            Return Me.GetType().GetFields(BindingFlags.Public Or BindingFlags.Static Or BindingFlags.FlattenHierarchy).
                Where(Function(f) f.FieldType Is GetType(BusinessEntityPropertyDescriptor)).
                Select(Function(f) TryCast(f.GetValue(Nothing), BusinessEntityPropertyDescriptor)).
                Where(Function(d) d IsNot Nothing AndAlso d.SourceEntityAlias IsNot Nothing).
                Select(Function(d) DirectCast(New DynamicPropertyDescriptor(d.Name, If(d.DataType, GetType(Object))) With {
                    .DisplayNameText = d.FriendlyName,
                    .GetValueFunction = Function(o)
                                            Dim entity = DirectCast(o, DynamicEntity).GetAliasedEntity(d.SourceEntityAlias)
                                            Return If(entity Is Nothing OrElse d.PropertyInfo Is Nothing OrElse Not d.PropertyInfo.DeclaringType.IsInstanceOfType(entity), Nothing, d.PropertyInfo.GetValue(entity, Nothing))
                                        End Function}, PropertyDescriptor)).ToList()
        End Function

    End Class

    Public Class DynamicEntity(Of T1)
        Inherits DynamicEntity

        Public Property Entity1 As T1

        Public Shared Function GetEntity1Alias() As String
            Return Entity1Alias
        End Function

        Protected Overrides Function GetAliasedEntity(entityAlias As String) As Object
            Return If(entityAlias = Entity1Alias, CObj(Entity1), Nothing)
        End Function

        Protected Overrides Function GetDynamicPropertyDescriptors() As IEnumerable(Of PropertyDescriptor)
            Return GetAliasedPropertyDescriptors()
        End Function
    End Class

    Public Class DynamicEntity(Of T1, T2)
        Inherits DynamicEntity(Of T1)

        Public Property Entity2 As T2

        Protected Overrides Function GetAliasedEntity(entityAlias As String) As Object
            Return If(entityAlias = Entity2Alias, CObj(Entity2), MyBase.GetAliasedEntity(entityAlias))
        End Function
    End Class

    Public Class DynamicEntity(Of T1, T2, T3)
        Inherits DynamicEntity(Of T1, T2)

        Public Property Entity3 As T3

        Protected Overrides Function GetAliasedEntity(entityAlias As String) As Object
            Return If(entityAlias = Entity3Alias, CObj(Entity3), MyBase.GetAliasedEntity(entityAlias))
        End Function
    End Class

    ''' <summary>A binding list that reports the items' own (dynamic) properties to bound grids.</summary>
    Public Class DynamicEntityBindingList(Of T)
        Inherits CsBindingList(Of T)
        Implements ITypedList

        Public Sub New()
            MyBase.New()
        End Sub

        Public Sub New(items As IEnumerable(Of T))
            MyBase.New(items)
        End Sub

        Public Function GetItemProperties(listAccessors() As PropertyDescriptor) As PropertyDescriptorCollection Implements ITypedList.GetItemProperties
            If Count > 0 Then Return TypeDescriptor.GetProperties(Me(0))
            Return TypeDescriptor.GetProperties(GetType(T))
        End Function

        Public Function GetListName(listAccessors() As PropertyDescriptor) As String Implements ITypedList.GetListName
            Return GetType(T).Name
        End Function

        Public Overrides Function GetPropertyDescriptor(propertyName As String) As PropertyDescriptor
            Return GetItemProperties(Nothing).Find(propertyName, False)
        End Function
    End Class

#End Region

End Namespace
