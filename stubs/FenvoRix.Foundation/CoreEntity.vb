' Stand-in for FenvoRix.Foundation (the maker's framework, which can't be had): BusinessEntityBase, the base of every entity.
Imports System.ComponentModel
Imports System.Collections.Concurrent
Imports System.Data.SqlClient
Imports System.Reflection

Namespace FenvoRix.Foundation

    ''' <summary>The same states as IPersistenceState.PersistenceStateEnum, for code that names the enum unqualified.</summary>
    Public Enum PersistenceStateEnum
        ' Not yet in the database.
        [New] = 0
        Created = 0 : Add = 0 : Added = 0 : CreateNew = 0 : EntryCreated = 0 : Insert = 0 : InsertPending = 0
        IsNew = 0 : IsNewState = 0 : NeedsInsert = 0 : NewAndNotPersisted = 0 : NewNonPersistent = 0
        NewNotSaved = 0 : NewObject = 0 : NewRecord = 0 : Nonpersistent = 0 : NotPersisted = 0
        NotYetPersisted = 0 : NotYetSaved = 0 : Pending = 0 : Transient = 0 : Unsaved = 0
        Unpersisted = 0 : WaitingToBeFirstSaved = 0 : NotSet = 0
        ' Loaded or saved, unchanged since.
        Clean = 1
        Unmodified = 1 : Loading = 1
        ' Loaded or saved, changed since.
        Modified = 2
        Changed = 2 : Dirty = 2 : IsDirty = 2 : IsModified = 2 : Updated = 2 : Loaded = 2 : Self = 2
        ' Marked for deletion.
        Deleted = 3
        InValid = 3
    End Enum

    Public Interface IPersistenceState
        Enum PersistenceStateEnum
            ' Not yet in the database.
            [New] = 0
            Created = 0 : Add = 0 : Added = 0 : CreateNew = 0 : EntryCreated = 0 : Insert = 0 : InsertPending = 0
            IsNew = 0 : IsNewState = 0 : NeedsInsert = 0 : NewAndNotPersisted = 0 : NewNonPersistent = 0
            NewNotSaved = 0 : NewObject = 0 : NewRecord = 0 : Nonpersistent = 0 : NotPersisted = 0
            NotYetPersisted = 0 : NotYetSaved = 0 : Pending = 0 : Transient = 0 : Unsaved = 0
            Unpersisted = 0 : WaitingToBeFirstSaved = 0 : NotSet = 0
            ' Loaded or saved, unchanged since.
            Clean = 1
            Unmodified = 1 : Loading = 1
            ' Loaded or saved, changed since.
            Modified = 2
            Changed = 2 : Dirty = 2 : IsDirty = 2 : IsModified = 2 : Updated = 2 : Loaded = 2 : Self = 2
            ' Marked for deletion.
            Deleted = 3
            InValid = 3
        End Enum
        ReadOnly Property PersistenceState As PersistenceStateEnum
    End Interface

    ''' <summary>Any entity (every BusinessEntityBase is one).</summary>
    Public Interface BusinessEntity
        Function GetAlias() As String
    End Interface

    ''' <summary>
    ''' Base of every entity: property change notification, persistence state (new, clean,
    ''' modified, deleted), the data key, validation errors and the load/save life cycle.
    ''' </summary>
    Partial Public MustInherit Class BusinessEntityBase
        Implements INotifyPropertyChanged, INotifyPropertyChanging, IDataKey, IAlias, IPersistenceState, IDataErrorInfo, BusinessEntity

#Region "Enumerations"

        ''' <summary>
        ''' How a property change is handled. Zero marks the entity modified and raises
        ''' PropertyChanged; NotifyOnly raises without marking; Suppressed marks without raising.
        ''' </summary>
        <Flags()>
        Public Enum PropertyChangeBehaviourEnum
            None = 0
            Normal = 0 : [Default] = 0 : DefaultBehaviour = 0 : cDefault = 0 : PerformStandardBehaviour = 0
            MarkDirty = 0 : SaveChange = 0 : SaveEntity = 0 : Setting = 0 : AddEntity = 0 : Multiple = 0
            NotifyOnly = 1
            DoNotMarkDirty = 1 : DoNotMarkEntityAsDirty = 1 : DoNotMarkEntityAsModified = 1 : ChangeOnly = 1
            ValueChangeSilent = 1 : Silent = 1 : Refresh = 1 : DoNotUpdatePropertiesForAudit = 1 : IgnoreForLoad = 1
            Suppressed = 2
            NoValidation = 4 : SuspendValidation = 4 : SuspendValidationAndLateLoadable = 4 : InPropertyValidation = 4
            ForceValidateProperty = 8 : FireFielfValidatedEvent = 8 : IncludeError = 8 : SettingWithError = 8
            DoNotNotifyParent = 16 : DoNotCascade = 16
            SendMinimumParameters = 32 : SkipDatabindingBuffer = 32 : DoNotPerformExtraSaveRefreshPass = 32
            NoAuditLog = 64 : NoHistory = 64 : PropertyDescriptorSetPropertyChangeBehaviour = 128
        End Enum

        Public Enum IsPropertyUsedIntentEnum
            None = 0
            Load = 1
            Save = 2
            UsedForSave = 2
            ' What the user can edit is what the class saves: a save asks the same intent.
            CanUserEdit = 2
            Display = 4
            UI = 4
            GridColumnSelector = 8
            PermissionRequest = 32
            AppInterface = 64
            SqlFullTextSearchInclusion = 128
        End Enum

        Public Enum EmailValidationRuleEnum
            SingleEmailAddress = 0
            MultipleEmailAddresses = 1
            NoValidation = 2
        End Enum

#End Region

#Region "Construction"

        ' Before the other Shared fields: making their descriptors already defines others (DefineColumnPropertiesOfLoadedAssemblies).
        Private Shared ReadOnly s_DefinedTypes As New ConcurrentDictionary(Of Type, Boolean)
        Private Shared ReadOnly s_DefinedAssemblies As New ConcurrentDictionary(Of Assembly, Boolean)

        Protected Sub New()
            DefineColumnProperties(Me.GetType())
        End Sub

#End Region

#Region "Property change"

        Public Event PropertyChanged As PropertyChangedEventHandler Implements INotifyPropertyChanged.PropertyChanged
        Public Event PropertyChanging As PropertyChangingEventHandler Implements INotifyPropertyChanging.PropertyChanging

        Private ReadOnly m_ChangedProperties As New HashSet(Of BusinessEntityPropertyDescriptor)

        ''' <summary>
        ''' Records the change and tells listeners. While loading nothing is recorded or raised.
        ''' </summary>
        Protected Overridable Sub OnPropertyChanged(propertyDescriptor As BusinessEntityPropertyDescriptor, Optional behaviour As PropertyChangeBehaviourEnum = PropertyChangeBehaviourEnum.None)
            If IsLoading Then Return
            If (behaviour And PropertyChangeBehaviourEnum.NotifyOnly) = 0 Then
                If propertyDescriptor IsNot Nothing Then m_ChangedProperties.Add(propertyDescriptor)
                If m_PersistenceState = IPersistenceState.PersistenceStateEnum.Clean Then m_PersistenceState = IPersistenceState.PersistenceStateEnum.Modified
            End If
            If (behaviour And PropertyChangeBehaviourEnum.Suppressed) = 0 Then
                RaiseEvent PropertyChanged(Me, New PropertyChangedEventArgs(propertyDescriptor?.Name))
            End If
        End Sub

        ''' <summary>As OnPropertyChanged(descriptor) for the named property; a name without descriptor is still marked and raised.</summary>
        Protected Sub OnPropertyChanged(propertyName As String)
            Dim descriptor = BusinessEntityPropertyDescriptor.GetPropertyDescriptorFromTypeAndPropertyName(Me.GetType(), propertyName)
            If descriptor IsNot Nothing Then
                OnPropertyChanged(descriptor)
            ElseIf Not IsLoading Then
                MarkModified()
                RaiseEvent PropertyChanged(Me, New PropertyChangedEventArgs(propertyName))
            End If
        End Sub

        Protected Overridable Sub OnPropertyChanging(Optional propertyDescriptor As BusinessEntityPropertyDescriptor = Nothing)
            If IsLoading Then Return
            RaiseEvent PropertyChanging(Me, New PropertyChangingEventArgs(propertyDescriptor?.Name))
        End Sub

        ''' <summary>Tells listeners that the entity as a whole changed (PropertyChanged with an empty name).</summary>
        Protected Sub OnEntityChanged()
            If IsLoading Then Return
            RaiseEvent PropertyChanged(Me, New PropertyChangedEventArgs(String.Empty))
        End Sub

        ''' <summary>True when the entity's class stores the property in the database (its IsPropertyUsedInClass for Save).</summary>
        Public Function IsPropertyPersisted(propertyDescriptor As BusinessEntityPropertyDescriptor) As Boolean
            Return IsPropertyUsedInClass(Me.GetType(), propertyDescriptor, IsPropertyUsedIntentEnum.Save)
        End Function

        ''' <summary>True when the property was changed since the entity was loaded or last saved.</summary>
        Public Function HasPropertyChanged(propertyDescriptor As BusinessEntityPropertyDescriptor) As Boolean
            Return m_ChangedProperties.Contains(propertyDescriptor)
        End Function

        ''' <summary>Tells listeners that a late-loaded property now has its value; the entity is not marked modified.</summary>
        Friend Sub NotifyLateLoaded(propertyDescriptor As BusinessEntityPropertyDescriptor)
            If propertyDescriptor IsNot Nothing Then OnPropertyChanged(propertyDescriptor, PropertyChangeBehaviourEnum.NotifyOnly)
        End Sub

#End Region

#Region "Gateway"

        Public Shared ReadOnly SynchronisedByGatewayDescriptor As BusinessEntityPropertyDescriptor = BusinessEntityPropertyDescriptor.GetPropertyDescriptor(Of BusinessEntityBase, GatewayApplicationEnum)(Function(x) x.SynchronisedByGateway)

        Private m_SynchronisedByGateway As GatewayApplicationEnum

        ''' <summary>The gateways that keep this row in step with another application (flags; 0 for none).</summary>
        <BusinessEntityPropertyDescriptor(SqlDbType.Int, IsNullable:=False)>
        Public Property SynchronisedByGateway As GatewayApplicationEnum
            Get
                Return m_SynchronisedByGateway
            End Get
            Set(value As GatewayApplicationEnum)
                If value <> m_SynchronisedByGateway Then
                    m_SynchronisedByGateway = value
                    OnPropertyChanged(SynchronisedByGatewayDescriptor)
                End If
            End Set
        End Property

#End Region

#Region "Persistence state"

        Private m_PersistenceState As IPersistenceState.PersistenceStateEnum = IPersistenceState.PersistenceStateEnum.New
        Private m_LoadDepth As Integer
        Private m_IsReloading As Boolean
        Private m_IsSaving As Boolean
        ' Set while the Internal hooks of an ending load or save run, so that a nested call on the same entity returns.
        Private m_IsEndingLoad As Boolean
        Private m_IsEndingSave As Boolean

        Public ReadOnly Property PersistenceState As IPersistenceState.PersistenceStateEnum Implements IPersistenceState.PersistenceState
            Get
                Return m_PersistenceState
            End Get
        End Property

        Public ReadOnly Property IsNew As Boolean
            Get
                Return m_PersistenceState = IPersistenceState.PersistenceStateEnum.New
            End Get
        End Property

        ''' <summary>
        ''' True unless clean. Setting False accepts the changes (a loaded or saved entity becomes
        ''' clean); setting True marks a clean entity modified.
        ''' </summary>
        Public Property IsDirty As Boolean
            Get
                Return m_PersistenceState <> IPersistenceState.PersistenceStateEnum.Clean
            End Get
            Set(value As Boolean)
                If value Then
                    MarkModified()
                ElseIf m_PersistenceState = IPersistenceState.PersistenceStateEnum.Modified Then
                    m_PersistenceState = IPersistenceState.PersistenceStateEnum.Clean
                    m_ChangedProperties.Clear()
                End If
            End Set
        End Property

        Public ReadOnly Property IsLoading As Boolean
            Get
                Return m_LoadDepth > 0
            End Get
        End Property

        Public ReadOnly Property IsReloading As Boolean
            Get
                Return m_IsReloading
            End Get
        End Property

        Public ReadOnly Property IsSaving As Boolean
            Get
                Return m_IsSaving
            End Get
        End Property

        ''' <summary>Marks the entity for deletion on its next save.</summary>
        Public Overridable Sub MarkDeleted()
            m_PersistenceState = IPersistenceState.PersistenceStateEnum.Deleted
        End Sub

        ''' <summary>Takes back a deletion not yet saved: the entity is written as modified on its next save.</summary>
        Friend Sub UndoMarkDeleted()
            If m_PersistenceState = IPersistenceState.PersistenceStateEnum.Deleted Then m_PersistenceState = IPersistenceState.PersistenceStateEnum.Modified
        End Sub

        ''' <summary>Marks the entity modified, so that it is written on its next save.</summary>
        Public Sub MarkModified()
            If m_PersistenceState = IPersistenceState.PersistenceStateEnum.Clean Then m_PersistenceState = IPersistenceState.PersistenceStateEnum.Modified
        End Sub

        Public Sub BeginLoadEntity()
            m_LoadDepth += 1
            If m_LoadDepth = 1 Then BeginLoadEntityInternal()
        End Sub

        ''' <summary>
        ''' Ends loading: the entity is clean, with no recorded changes. The overrides of
        ''' EndLoadEntityInternal run while it is still loading; the base EndLoadEntityInternal ends the load.
        ''' </summary>
        Public Sub EndLoadEntity()
            If m_LoadDepth = 0 OrElse m_IsEndingLoad Then Return
            If m_LoadDepth > 1 Then m_LoadDepth -= 1 : Return
            m_IsEndingLoad = True
            EndLoadEntityInternal()
            m_IsEndingLoad = False
            FinishLoad(True)
        End Sub

        Public Sub CancelLoadEntity()
            If m_LoadDepth = 0 OrElse m_IsEndingLoad Then Return
            m_IsEndingLoad = True
            CancelLoadEntityInternal()
            m_IsEndingLoad = False
            FinishLoad(False)
        End Sub

        ''' <summary>Leaves loading once: a load that ended well leaves the entity clean.</summary>
        Private Sub FinishLoad(succeeded As Boolean)
            If m_LoadDepth = 0 Then Return
            m_LoadDepth = 0
            m_IsReloading = False
            If Not succeeded Then Return
            m_PersistenceState = IPersistenceState.PersistenceStateEnum.Clean
            m_ChangedProperties.Clear()
        End Sub

        ''' <summary>Starts loading an entity already loaded, to refresh it from the database.</summary>
        Public Sub BeginReloadEntity()
            m_IsReloading = True
            BeginReloadEntityInternal()
            BeginLoadEntity()
        End Sub

        ''' <summary>
        ''' Starts a save. A new or changed entity whose business rules refuse a Save request is not
        ''' saved: this throws before any SQL, so the caller's transaction rolls back.
        ''' </summary>
        Public Sub BeginSaveEntity()
            If (m_PersistenceState = IPersistenceState.PersistenceStateEnum.New OrElse m_PersistenceState = IPersistenceState.PersistenceStateEnum.Modified) AndAlso
                Not AreSaveRulesMet() Then
                Throw New InvalidOperationException(Me.GetType.Name & " cannot be saved: its business rules refuse the save.")
            End If
            m_IsSaving = True
            BeginSaveEntityInternal()
        End Sub

        ''' <summary>Whether the entity's business rules accept a Save request of the whole entity.</summary>
        Private Function AreSaveRulesMet() As Boolean
            Return IsBusinessRuleCompliant(New ClassPermissionAssister(Me.GetType.Name, Nothing, PermissionRequestEnum.Save))
        End Function

        ''' <summary>
        ''' Ends a successful save: a deleted entity stays deleted, any other becomes clean and
        ''' keeps its data key. As for loading, the overrides of EndSaveEntityInternal run while the
        ''' entity is still saving, and the base EndSaveEntityInternal ends the save.
        ''' </summary>
        Public Sub EndSaveEntity()
            If Not m_IsSaving OrElse m_IsEndingSave Then Return
            m_IsEndingSave = True
            EndSaveEntityInternal()
            m_IsEndingSave = False
            FinishSave(True)
        End Sub

        ''' <summary>Ends a failed save: the state stays as it was before the save.</summary>
        Public Sub CancelSaveEntity()
            If Not m_IsSaving OrElse m_IsEndingSave Then Return
            m_IsEndingSave = True
            CancelSaveEntityInternal()
            m_IsEndingSave = False
            FinishSave(False)
        End Sub

        Private Sub FinishSave(succeeded As Boolean)
            If Not m_IsSaving Then Return
            m_IsSaving = False
            If Not succeeded OrElse m_PersistenceState = IPersistenceState.PersistenceStateEnum.Deleted Then Return
            If m_DataKey Is Nothing Then m_DataKey = GetNewDataKey()
            m_PersistenceState = IPersistenceState.PersistenceStateEnum.Clean
            m_ChangedProperties.Clear()
        End Sub

        Protected Overridable Sub BeginLoadEntityInternal()
        End Sub
        Protected Overridable Sub EndLoadEntityInternal()
            FinishLoad(True)
        End Sub
        Protected Overridable Sub CancelLoadEntityInternal()
            FinishLoad(False)
        End Sub
        Protected Overridable Sub BeginReloadEntityInternal()
        End Sub
        Protected Overridable Sub BeginSaveEntityInternal()
        End Sub
        Protected Overridable Sub EndSaveEntityInternal()
            FinishSave(True)
        End Sub
        Protected Overridable Sub CancelSaveEntityInternal()
            FinishSave(False)
        End Sub

        ''' <summary>Whether a save should write this entity. By default, when it is not clean.</summary>
        Public Overridable ReadOnly Property ShouldSaveEntity As Boolean
            Get
                Return m_PersistenceState <> IPersistenceState.PersistenceStateEnum.Clean
            End Get
        End Property

        ''' <summary>The table that holds the entity's rows.</summary>
        Protected Overridable ReadOnly Property DatabaseTableName As String
            Get
                Return Me.GetType().Name
            End Get
        End Property

        Public Function GetDatabaseTableName() As String
            Return DatabaseTableName
        End Function

#End Region

#Region "Data key"

        Private m_DataKey As DataKey

        ''' <summary>
        ''' The key given by the database (on load) or fixed on the first save. Until then a key is
        ''' built from the entity's current values on each read.
        ''' </summary>
        Public Property DataKey As DataKey Implements IDataKey.DataKey
            Get
                Return If(m_DataKey, GetNewDataKey())
            End Get
            Set(value As DataKey)
                m_DataKey = value
            End Set
        End Property

        ''' <summary>Sets the key read from the database. Used by the loaders.</summary>
        Public Sub SetDataKey(key As DataKey)
            m_DataKey = key
        End Sub

        Public Function IsDataKeyInitialised() As Boolean
            Return m_DataKey IsNot Nothing
        End Function

        Public Function GetDataKey(Of T1)() As DataKey(Of T1)
            Return DirectCast(DataKey, DataKey(Of T1))
        End Function

        Public Function GetDataKey(Of T1, T2)() As DataKey(Of T1, T2)
            Return DirectCast(DataKey, DataKey(Of T1, T2))
        End Function

        Public Function GetDataKey(Of T1, T2, T3)() As DataKey(Of T1, T2, T3)
            Return DirectCast(DataKey, DataKey(Of T1, T2, T3))
        End Function

        ''' <summary>
        ''' Builds the key from the entity's own values. By default an IPrimaryKey entity's key is its
        ''' PrimaryKey under that property's descriptor (the column named on its attribute); Nothing for others.
        ''' </summary>
        Protected Overridable Function GetNewDataKey() As DataKey
            Dim primaryKey = Me.GetType().GetInterfaces().FirstOrDefault(Function(i) i.IsGenericType AndAlso i.GetGenericTypeDefinition() Is GetType(IPrimaryKey(Of )))
            If primaryKey Is Nothing Then Return Nothing
            Dim descriptor = BusinessEntityPropertyDescriptor.GetPropertyDescriptorFromTypeAndPropertyName(Me.GetType(), NameOf(IPrimaryKey(Of Object).PrimaryKey))
            Return DirectCast(Activator.CreateInstance(GetType(DataKey(Of )).MakeGenericType(primaryKey.GetGenericArguments()), descriptor, primaryKey.GetProperty(NameOf(IPrimaryKey(Of Object).PrimaryKey)).GetValue(Me)), DataKey)
        End Function

        ''' <summary>A short text that names the entity in messages and logs.</summary>
        Public Overridable Function GetAlias() As String Implements IAlias.GetAlias, BusinessEntity.GetAlias
            Dim key = DataKey
            Return If(key Is Nothing, Me.GetType().Name, Me.GetType().Name & " (" & key.ToString() & ")")
        End Function

#End Region

#Region "Validation"

        Private ReadOnly m_Errors As New Dictionary(Of BusinessEntityPropertyDescriptor, String)

        ''' <summary>Checks the whole entity. Overrides call MyBase first, then check their properties.</summary>
        Public Overridable Sub Validate()
        End Sub

        ''' <summary>
        ''' Child entities whose errors count as this entity's, each with the property that holds
        ''' them. Overrides add theirs to MyBase's list.
        ''' </summary>
        Protected Overridable Function GetDataValidationSubCollections() As IEnumerable(Of Tuple(Of BusinessEntityPropertyDescriptor, IEnumerable(Of BusinessEntityBase)))
            Return New List(Of Tuple(Of BusinessEntityPropertyDescriptor, IEnumerable(Of BusinessEntityBase)))
        End Function

        ''' <summary>True when the entity, or a child listed by GetDataValidationSubCollections, has an error.</summary>
        Public Overridable ReadOnly Property HasErrors As Boolean
            Get
                Return m_Errors.Count > 0 OrElse GetDataValidationSubCollections().Any(Function(t) t.Item2 IsNot Nothing AndAlso t.Item2.Any(Function(c) c IsNot Nothing AndAlso c.HasErrors))
            End Get
        End Property

        Private ReadOnly m_Warnings As New Dictionary(Of BusinessEntityPropertyDescriptor, String)

        ''' <summary>Sets the property's warning (a note that does not stop a save); Nothing or empty text clears it.</summary>
        Public Sub SetWarning(propertyDescriptor As BusinessEntityPropertyDescriptor, warningMessage As String)
            If propertyDescriptor Is Nothing Then Return
            If String.IsNullOrEmpty(warningMessage) Then
                m_Warnings.Remove(propertyDescriptor)
            Else
                m_Warnings(propertyDescriptor) = warningMessage
            End If
        End Sub

        Public Function GetWarning(propertyDescriptor As BusinessEntityPropertyDescriptor) As String
            Dim message As String = Nothing
            If propertyDescriptor IsNot Nothing Then m_Warnings.TryGetValue(propertyDescriptor, message)
            Return message
        End Function

        ''' <summary>The warning set through the descriptor of that name (also one of no registered property, or of no name).</summary>
        Public Function GetWarning(propertyName As String) As String
            Return m_Warnings.FirstOrDefault(Function(w) String.Equals(w.Key.Name, propertyName, StringComparison.OrdinalIgnoreCase)).Value
        End Function

        Public Function HasWarnings() As Boolean
            Return m_Warnings.Count > 0
        End Function

        Public Function HasError(propertyDescriptor As BusinessEntityPropertyDescriptor) As Boolean
            Return propertyDescriptor IsNot Nothing AndAlso m_Errors.ContainsKey(propertyDescriptor)
        End Function

        Public Function GetError(propertyDescriptor As BusinessEntityPropertyDescriptor) As String
            Dim message As String = Nothing
            If propertyDescriptor IsNot Nothing Then m_Errors.TryGetValue(propertyDescriptor, message)
            Return message
        End Function

        ''' <summary>Sets the property's error; Nothing or empty text clears it.</summary>
        Public Sub SetError(propertyDescriptor As BusinessEntityPropertyDescriptor, Optional errorMessage As String = Nothing)
            If propertyDescriptor Is Nothing Then Return
            If String.IsNullOrEmpty(errorMessage) Then
                m_Errors.Remove(propertyDescriptor)
            Else
                m_Errors(propertyDescriptor) = errorMessage
            End If
        End Sub

        Public Sub ClearError(propertyDescriptor As BusinessEntityPropertyDescriptor)
            SetError(propertyDescriptor, Nothing)
        End Sub

        ''' <summary>The errors, one per line as "Property: message", indented by the given depth.</summary>
        Public Overridable Function GetVerboseError(Optional indentation As Integer = 0) As Text.StringBuilder
            Dim sb As New Text.StringBuilder
            For Each kvp In m_Errors
                sb.Append(New String(" "c, indentation * 2)).Append(kvp.Key.FriendlyName).Append(": ").AppendLine(kvp.Value)
            Next
            For Each subCollection In GetDataValidationSubCollections().Where(Function(t) t.Item2 IsNot Nothing)
                Dim children = subCollection.Item2.Where(Function(c) c IsNot Nothing AndAlso c.HasErrors).ToList()
                If children.Count = 0 Then Continue For
                sb.Append(New String(" "c, indentation * 2)).Append(subCollection.Item1?.FriendlyName).AppendLine(":")
                For Each child In children
                    sb.Append(New String(" "c, (indentation + 1) * 2)).AppendLine(child.GetAlias())
                    sb.Append(child.GetVerboseError(indentation + 2).ToString())
                Next
            Next
            Return sb
        End Function

        Private ReadOnly Property IDataErrorInfo_Error As String Implements IDataErrorInfo.Error
            Get
                Return GetVerboseError().ToString()
            End Get
        End Property

        ''' <summary>
        ''' The error set through the descriptor of that name (also one of no registered property, or of
        ''' no name); Nothing when it has none.
        ''' </summary>
        Default Public ReadOnly Property Item(propertyName As String) As String Implements IDataErrorInfo.Item
            Get
                Return m_Errors.FirstOrDefault(Function(e) String.Equals(e.Key.Name, propertyName, StringComparison.OrdinalIgnoreCase)).Value
            End Get
        End Property

        Private Function CheckRequired(propertyDescriptor As BusinessEntityPropertyDescriptor, isEmpty As Boolean) As Boolean
            If isEmpty AndAlso (Not propertyDescriptor.IsNullable OrElse propertyDescriptor.IsDataRequired) Then
                SetError(propertyDescriptor, propertyDescriptor.FriendlyName & " is required.")
                Return False
            End If
            Return True
        End Function

        ''' <summary>
        ''' Required (IsNullable False or Mandatory) and MaxLength checks. Sets or clears the
        ''' property's error; True when valid.
        ''' </summary>
        Protected Function ValidateStringProperty(propertyDescriptor As BusinessEntityPropertyDescriptor, value As String) As Boolean
            ClearError(propertyDescriptor)
            If Not CheckRequired(propertyDescriptor, String.IsNullOrWhiteSpace(value)) Then Return False
            If value IsNot Nothing AndAlso propertyDescriptor.MaxLength > 0 AndAlso value.Length > propertyDescriptor.MaxLength Then
                SetError(propertyDescriptor, $"{propertyDescriptor.FriendlyName} cannot be longer than {propertyDescriptor.MaxLength} characters.")
                Return False
            End If
            Return True
        End Function

        Protected Function ValidateNullableProperty(propertyDescriptor As BusinessEntityPropertyDescriptor, isEmpty As Boolean) As Boolean
            ClearError(propertyDescriptor)
            Return CheckRequired(propertyDescriptor, isEmpty)
        End Function

        Protected Function ValidateNullableProperty(propertyDescriptor As BusinessEntityPropertyDescriptor, value As Object) As Boolean
            Return ValidateNullableProperty(propertyDescriptor, value Is Nothing)
        End Function

        ''' <summary>Range check against MinInteger and MaxInteger.</summary>
        Protected Function ValidateIntegerProperty(propertyDescriptor As BusinessEntityPropertyDescriptor, value As Integer) As Boolean
            ClearError(propertyDescriptor)
            If value < propertyDescriptor.MinInteger OrElse value > propertyDescriptor.MaxInteger Then
                SetError(propertyDescriptor, $"{propertyDescriptor.FriendlyName} must be between {propertyDescriptor.MinInteger} and {propertyDescriptor.MaxInteger}.")
                Return False
            End If
            Return True
        End Function

        ''' <summary>Range check against MinDecimal and MaxDecimal; with checkPrecision also the column's precision and scale.</summary>
        Protected Function ValidateDecimalProperty(propertyDescriptor As BusinessEntityPropertyDescriptor, value As Decimal, Optional checkPrecision As Boolean = True) As Boolean
            ClearError(propertyDescriptor)
            If value < propertyDescriptor.MinDecimal OrElse value > propertyDescriptor.MaxDecimal Then
                SetError(propertyDescriptor, $"{propertyDescriptor.FriendlyName} must be between {propertyDescriptor.MinDecimal} and {propertyDescriptor.MaxDecimal}.")
                Return False
            End If
            If checkPrecision AndAlso propertyDescriptor.Precision > 0 AndAlso Math.Abs(Decimal.Truncate(value)) >= CDec(10 ^ (propertyDescriptor.Precision - propertyDescriptor.Scale)) Then
                SetError(propertyDescriptor, $"{propertyDescriptor.FriendlyName} has too many digits.")
                Return False
            End If
            If checkPrecision AndAlso propertyDescriptor.Scale > 0 AndAlso Decimal.Round(value, propertyDescriptor.Scale) <> value Then
                SetError(propertyDescriptor, $"{propertyDescriptor.FriendlyName} has more than {propertyDescriptor.Scale} decimal places.")
                Return False
            End If
            Return True
        End Function

        ''' <summary>The date must lie in the range of SQL Server's datetime.</summary>
        Protected Function ValidateDateProperty(propertyDescriptor As BusinessEntityPropertyDescriptor, value As Date?) As Boolean
            ClearError(propertyDescriptor)
            If Not value.HasValue Then Return CheckRequired(propertyDescriptor, True)
            If value.Value < Data.SqlTypes.SqlDateTime.MinValue.Value OrElse value.Value > Data.SqlTypes.SqlDateTime.MaxValue.Value Then
                SetError(propertyDescriptor, $"{propertyDescriptor.FriendlyName} is not a valid date.")
                Return False
            End If
            Return True
        End Function

        Protected Overridable Function GetEmailValidationRule() As EmailValidationRuleEnum
            Return EmailValidationRuleEnum.SingleEmailAddress
        End Function

        Private Shared ReadOnly s_EmailPattern As New Text.RegularExpressions.Regex("^[^@\s;,]+@[^@\s;,]+\.[^@\s;,]+$")

        Public Shared Function IsValidEmailAddress(address As String) As Boolean
            Return address IsNot Nothing AndAlso s_EmailPattern.IsMatch(address.Trim())
        End Function

        ''' <summary>
        ''' Checks addresses separated by the separator under the rule (the entity's own rule when none
        ''' is given): several must all be valid, a single-address rule allows one only.
        ''' </summary>
        Protected Function ValidateMultipleEmailProperty(propertyDescriptor As BusinessEntityPropertyDescriptor, value As String, Optional separator As Char = ";"c, Optional rule As EmailValidationRuleEnum? = Nothing) As Boolean
            ClearError(propertyDescriptor)
            If String.IsNullOrWhiteSpace(value) Then Return CheckRequired(propertyDescriptor, True)
            Dim effectiveRule = If(rule, GetEmailValidationRule())
            If effectiveRule = EmailValidationRuleEnum.NoValidation Then Return True
            Dim parts = value.Split(separator).Select(Function(p) p.Trim()).Where(Function(p) p.Length > 0).ToList()
            If parts.Count = 0 OrElse Not parts.All(AddressOf IsValidEmailAddress) OrElse (effectiveRule = EmailValidationRuleEnum.SingleEmailAddress AndAlso parts.Count > 1) Then
                SetError(propertyDescriptor, $"{propertyDescriptor.FriendlyName} is not a valid email address{If(effectiveRule = EmailValidationRuleEnum.SingleEmailAddress, "", " list")}.")
                Return False
            End If
            Return True
        End Function

#End Region

#Region "Descriptors defined by reflection"

        ''' <summary>
        ''' Fills every Shared *Descriptor (and link table *IDColumn) field still Nothing, from the property of the same name and
        ''' its attribute (a method descriptor takes the name): for the type and its bases (closed
        ''' generic types have their own Shared fields), then once for all types of its assembly,
        ''' whose Shared initialisers may read the type's. Each type is done once.
        ''' </summary>
        Public Shared Sub DefineColumnProperties(entityType As Type)
            If entityType Is Nothing Then Return
            Dim baseType = entityType
            Do While baseType IsNot Nothing AndAlso Not baseType.ContainsGenericParameters
                DefineColumnPropertiesOfType(baseType)
                baseType = baseType.BaseType
            Loop
            DefineColumnPropertiesOfAssembly(entityType.Assembly)
        End Sub

        ''' <summary>
        ''' On the framework's first use (BusinessEntityPropertyDescriptor's Shared constructor): defines
        ''' every loaded assembly that uses it, so a descriptor read before any entity is built is set.
        ''' </summary>
        Friend Shared Sub DefineColumnPropertiesOfLoadedAssemblies()
            ' Classes whose Shared initialisers are running come first: the others' initialisers may read theirs.
            For Each initialiser In New StackTrace(False).GetFrames().Select(Function(f) f.GetMethod()).Where(Function(m) TypeOf m Is ConstructorInfo AndAlso m.IsStatic)
                DefineColumnPropertiesOfType(initialiser.DeclaringType)
            Next
            Dim framework = GetType(BusinessEntityBase).Assembly.GetName().Name
            For Each a In AppDomain.CurrentDomain.GetAssemblies().Where(Function(x) Not x.IsDynamic AndAlso x.GetReferencedAssemblies().Any(Function(r) r.Name = framework))
                DefineColumnPropertiesOfAssembly(a)
            Next
        End Sub

        Private Shared Sub DefineColumnPropertiesOfAssembly(entityAssembly As Assembly)
            If Not s_DefinedAssemblies.TryAdd(entityAssembly, True) Then Return
            Dim types As IEnumerable(Of Type)
            Try
                types = entityAssembly.GetTypes()
            Catch ex As ReflectionTypeLoadException
                types = ex.Types.Where(Function(x) x IsNot Nothing)
            End Try
            For Each t In types.Where(Function(x) Not x.ContainsGenericParameters)
                DefineColumnPropertiesOfType(t)
            Next
        End Sub

        ''' <summary>For a Shared Sub New: defines the descriptors of the method's declaring type.</summary>
        Public Shared Sub DefineColumnProperties(sharedConstructor As MethodBase)
            DefineColumnPropertiesOfType(sharedConstructor.DeclaringType)
            DefineColumnProperties(sharedConstructor.DeclaringType)
        End Sub

        Private Shared Sub DefineColumnPropertiesOfType(t As Type)
            If Not s_DefinedTypes.TryAdd(t, True) Then Return
            Try
                For Each f In t.GetFields(BindingFlags.Public Or BindingFlags.NonPublic Or BindingFlags.Static Or BindingFlags.DeclaredOnly)
                    If (f.FieldType IsNot GetType(BusinessEntityPropertyDescriptor) AndAlso f.FieldType IsNot GetType(BusinessEntityMethodDescriptor)) OrElse Not (f.Name.EndsWith("Descriptor") OrElse f.Name.EndsWith("IDColumn")) Then Continue For
                    ' Reading the field first runs the class's Shared initialisers, which may assign it.
                    If f.GetValue(Nothing) IsNot Nothing Then Continue For
                    If f.Name.EndsWith("IDColumn") Then
                        ' A link table's column, as Job.JobLocationLocationIDColumn spells one out: a Guid column named by the
                        ' ID that ends the field's name after its link table, one of the table's two parts (InspectionQuestion|Location + LocationID).
                        Dim link = Text.RegularExpressions.Regex.Match(f.Name, "^([A-Z][A-Za-z0-9]*?)([A-Z][A-Za-z0-9]*?)_?(\1|\2)IDColumn$")
                        If link.Success Then f.SetValue(Nothing, New BusinessEntityPropertyDescriptor With {.Name = link.Groups(3).Value & "ID", .DataType = GetType(Guid)})
                        Continue For
                    End If
                    Dim name = f.Name.Substring(0, f.Name.Length - "Descriptor".Length)
                    If f.FieldType Is GetType(BusinessEntityMethodDescriptor) Then
                        f.SetValue(Nothing, New BusinessEntityMethodDescriptor(name))
                        Continue For
                    End If
                    Dim info = t.GetProperty(name, BindingFlags.Public Or BindingFlags.NonPublic Or BindingFlags.Instance Or BindingFlags.Static Or BindingFlags.DeclaredOnly)
                    If info Is Nothing Then info = t.GetProperties(BindingFlags.Public Or BindingFlags.NonPublic Or BindingFlags.Instance Or BindingFlags.Static).FirstOrDefault(Function(p) p.Name = name)
                    f.SetValue(Nothing, If(info Is Nothing, New BusinessEntityPropertyDescriptor With {.OwnerType = t, .Name = name}, BusinessEntityPropertyDescriptor.ForProperty(info)))
                Next
            Catch ex As TypeInitializationException
                ' A class whose Shared initialisers fail keeps its fields; using the class raises the same error.
            End Try
        End Sub

        Public Shared Function GetPropertyDescriptor(Of TEntity, TProperty)(propertyLambda As Linq.Expressions.Expression(Of Func(Of TEntity, TProperty))) As BusinessEntityPropertyDescriptor
            Return BusinessEntityPropertyDescriptor.GetPropertyDescriptor(propertyLambda)
        End Function

#End Region

#Region "Shared helpers"

        ''' <summary>Drops every cache of persisted data, so the next read goes to the database.</summary>
        Public Shared Sub InvalidatePersistedData()
            DataContext.Clear()
        End Sub

        ''' <summary>
        ''' Whether a property takes part in the given use. By default every property does but
        ''' SynchronisedByGateway, which the classes whose tables hold it claim; each class answers
        ''' for its own exceptions.
        ''' </summary>
        Public Shared Function IsPropertyUsedInClass(propertyDescriptor As BusinessEntityPropertyDescriptor, intent As IsPropertyUsedIntentEnum) As Boolean
            Return propertyDescriptor IsNot Nothing AndAlso propertyDescriptor IsNot SynchronisedByGatewayDescriptor
        End Function

        ''' <summary>Asks the class's own Shared IsPropertyUsedInClass (the most derived one declared on entityType or its bases).</summary>
        Public Shared Function IsPropertyUsedInClass(entityType As Type, propertyDescriptor As BusinessEntityPropertyDescriptor, Optional intent As IsPropertyUsedIntentEnum = IsPropertyUsedIntentEnum.None) As Boolean
            Dim t = entityType
            Do While t IsNot Nothing
                Dim method = t.GetMethod(NameOf(IsPropertyUsedInClass), BindingFlags.Public Or BindingFlags.NonPublic Or BindingFlags.Static Or BindingFlags.DeclaredOnly, Nothing, {GetType(BusinessEntityPropertyDescriptor), GetType(IsPropertyUsedIntentEnum)}, Nothing)
                If method IsNot Nothing Then Return CBool(method.Invoke(Nothing, {propertyDescriptor, intent}))
                t = t.BaseType
            Loop
            Return IsPropertyUsedInClass(propertyDescriptor, intent)
        End Function

        ''' <summary>Whether a save writes the property's column (the entity's IsPropertyUsed for Save).</summary>
        Friend Function IsPropertyUsedForSave(propertyDescriptor As BusinessEntityPropertyDescriptor) As Boolean
            Return IsPropertyUsed(propertyDescriptor, IsPropertyUsedIntentEnum.Save)
        End Function

        ''' <summary>By default the answer of the entity's class (its own Shared IsPropertyUsedInClass).</summary>
        Protected Overridable Function IsPropertyUsed(propertyDescriptor As BusinessEntityPropertyDescriptor, intent As IsPropertyUsedIntentEnum) As Boolean
            Return IsPropertyUsedInClass(Me.GetType(), propertyDescriptor, intent)
        End Function

        ''' <summary>A parameter named and typed after the descriptor's column.</summary>
        Public Shared Function CreateNewSqlParameter(propertyDescriptor As BusinessEntityPropertyDescriptor, value As Object, Optional parameterName As String = Nothing) As SqlParameter
            Dim p As New SqlParameter(If(parameterName, "@" & propertyDescriptor.DatabaseColumnName), If(value, DBNull.Value))
            If propertyDescriptor.DatabaseType.HasValue Then p.SqlDbType = propertyDescriptor.DatabaseType.Value
            If propertyDescriptor.MaxLength > 0 Then p.Size = propertyDescriptor.MaxLength
            Return p
        End Function

#End Region

    End Class

    ''' <summary>
    ''' Options that entities read from the database (codes of domains). The base holds only the
    ''' cache invalidation; the application's subclass adds the options.
    ''' </summary>
    Public Class BusinessEntityBaseOptions
        Public Overridable Sub InvalidatePersistedData()
        End Sub
    End Class

    ''' <summary>Entities already loaded, by type, so loaders and lookups can reuse them.</summary>
    Public NotInheritable Class DataContext
        Private Sub New()
        End Sub

        Private Shared ReadOnly s_Entities As New ConcurrentDictionary(Of Type, ConcurrentDictionary(Of BusinessEntityBase, Boolean))

        Public Shared Sub RegisterEntity(Of T As BusinessEntityBase)(entity As T)
            If entity Is Nothing Then Return
            s_Entities.GetOrAdd(GetType(T), Function(x) New ConcurrentDictionary(Of BusinessEntityBase, Boolean)).TryAdd(entity, True)
        End Sub

        ''' <summary>The registered entities that are of type T, in any registration.</summary>
        Public Shared Function GetEntities(Of T)() As List(Of T)
            Return s_Entities.Values.SelectMany(Function(d) d.Keys).OfType(Of T).Distinct().ToList()
        End Function

        Public Shared Sub Clear()
            s_Entities.Clear()
        End Sub
    End Class

End Namespace
