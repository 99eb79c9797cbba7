' Represents one service reference owned by a report column (an IServiceFunction) and persists it
' in a table whose name and key, parent and service columns are all supplied by that owning column
' at run time. The load builders turn rows into instances by resolving service and owner IDs
' through dictionaries built from the caller's collections. GetSaveBuilder writes the same columns
' back. CopyColumnServiceReferences mirrors one column's references onto another by sequence.
' GetActivity uses the stored search method to pick the activity for the referenced service. Most
' members read ReferencedReportColumn, so an instance needs its owner set before its table, key or
' save columns are used.
Imports FenvoRix.Foundation
Imports System.ComponentModel
Imports System.Data.SqlClient

Public Class FunctionServiceReference
  Inherits OnSiteBusinessEntityBaseWithSavePattern
  Implements ISequencedItem

#Region " Business Logic "

#Region " Construction "

  ''' <summary>
  ''' Create a new instance off of the database.
  ''' </summary>
  Public Sub New(refernecedExecutiveReportColumn As IServiceFunction)
    ' Chains to the private constructor first so m_Service already holds the empty placeholder
    ' before the owner is assigned.
    Me.New()

    Me.m_ReferencedReportColumn = refernecedExecutiveReportColumn
  End Sub

  ''' <summary>
  ''' Create a new instance off of the database.
  ''' </summary>
  Private Sub New()
    MyBase.New()

    ' Starts with the empty placeholder rather than Nothing, so ServiceDescription can be read at
    ' once and ValidateService can spot an unchosen service by comparing references.
    Me.m_Service = Service.EmptyService
  End Sub

  ''' <summary>
  ''' Override this to return the appropriate DataKey if and only if the DataKey has been set.
  ''' </summary>
  Protected Overrides Function GetNewDataKey() As DataKey
    ' Without an owner there is no primary-key descriptor to build the key from, so no key is
    ' reported yet.
    If Me.ReferencedReportColumn Is Nothing Then
      Return Nothing
    End If

    ' Reading FunctionServiceReferenceID here can create and cache a new Guid, which then becomes
    ' the key that is saved.
    Return (New DataKey(Of Guid) With {.Element1 = .GetNewElement(Of Guid)(Me.ReferencedReportColumn.GetServiceReferenceDatabaseTablePrimaryKeyBepd, Me.FunctionServiceReferenceID)}).GetSelf
  End Function
#End Region


  Private m_FunctionServiceReferenceID As Guid?

  Public ReadOnly Property FunctionServiceReferenceID As Guid
    Get
      If Not Me.m_FunctionServiceReferenceID.HasValue Then
        ' A loaded entity takes its ID from the data key; a new one gets a fresh Guid. Caching it
        ' keeps the same value for every later read and save.
        Me.m_FunctionServiceReferenceID = If(Me.IsDataKeyInitialised, Me.GetDataKey(Of Guid).Element1.Value, Guid.NewGuid)
      End If
      Return Me.m_FunctionServiceReferenceID
    End Get
  End Property
  Public Shared ReadOnly ReferencedServiceDescriptor As BusinessEntityPropertyDescriptor = BusinessEntityPropertyDescriptor.GetPropertyDescriptor(Of FunctionServiceReference, Service)(Function(x As FunctionServiceReference) x.ReferencedService)
  Private m_Service As Service
  <BusinessEntityPropertyDescriptor(SqlDbType.UniqueIdentifier)>
  Public Property ReferencedService As Service
    Get
      Return Me.m_Service
    End Get
    Set(ByVal value As Service)
      ' Skips the work and the change events when the same service is assigned again.
      If Not Object.Equals(value, Me.m_Service) Then
        Me.m_Service = value
        ' Validation runs before the notifications, so the error state is already current when
        ' listeners react. The first notification reads ReferencedReportColumn, so the owner must
        ' be set before this setter is used.
        Me.ValidateService()
        ' The owner's service-ID column descriptor is notified as well, because that column's name
        ' depends on which table the owner uses.
        Me.OnPropertyChanged(Me.ReferencedReportColumn.GetServiceReferenceDatabaseTableServiceIdBepd)
        Me.OnPropertyChanged(FunctionServiceReference.ReferencedServiceDescriptor)
        Me.OnPropertyChanged(FunctionServiceReference.ServiceDescriptionDescriptor)
      End If
    End Set
  End Property

  Public Shared ReadOnly ReferencedReportColumnDescriptor As BusinessEntityPropertyDescriptor = BusinessEntityPropertyDescriptor.GetPropertyDescriptor(Of FunctionServiceReference, IServiceFunction)(Function(x As FunctionServiceReference) x.ReferencedReportColumn)
  Private m_ReferencedReportColumn As IServiceFunction
  <BusinessEntityPropertyDescriptor(SqlDbType.UniqueIdentifier, DatabaseColumnName:="ReportColumnID")>
  Public ReadOnly Property ReferencedReportColumn As IServiceFunction
    Get
      Return Me.m_ReferencedReportColumn
    End Get
  End Property

  ''' <summary>
  ''' The descriptor for the ActivitySearchMethod property of the FunctionServiceReference class.
  ''' </summary>
  Public Shared ReadOnly ActivitySearchMethodDescriptor As BusinessEntityPropertyDescriptor = BusinessEntityPropertyDescriptor.GetPropertyDescriptor(Of FunctionServiceReference, FunctionServiceReference.ActivitySearchMethodEnum)(Function(x As FunctionServiceReference) x.ActivitySearchMethod)
  Private m_ActivitySearchMethod As FunctionServiceReference.ActivitySearchMethodEnum
  ''' <summary>
  ''' Gets/sets the search method that will determine which service section to use when a service is copied forward.
  ''' </summary>
  <BusinessEntityPropertyDescriptor(SqlDbType.Int)>
  Public Property ActivitySearchMethod As FunctionServiceReference.ActivitySearchMethodEnum
    Get
      Return Me.m_ActivitySearchMethod
    End Get
    Set(ByVal value As FunctionServiceReference.ActivitySearchMethodEnum)
      If Not Object.Equals(Me.m_ActivitySearchMethod, value) Then
        Me.m_ActivitySearchMethod = value
        Me.OnPropertyChanged(FunctionServiceReference.ActivitySearchMethodDescriptor)
        Me.OnPropertyChanged(FunctionServiceReference.ActivitySearchMethodDisplayDescriptor)
      End If
    End Set
  End Property

  Public Shared ReadOnly ActivitySearchMethodDisplayDescriptor As BusinessEntityPropertyDescriptor = BusinessEntityPropertyDescriptor.GetPropertyDescriptor(Of FunctionServiceReference, Nullable(Of FunctionServiceReference.ActivitySearchMethodEnum))(Function(x As FunctionServiceReference) x.ActivitySearchMethodDisplay)
  Private m_ActivitySearchMethodDisplayDescriptor As FunctionServiceReference.ActivitySearchMethodEnum

  <BusinessEntityPropertyDescriptor()>
  Public Property ActivitySearchMethodDisplay() As Nullable(Of FunctionServiceReference.ActivitySearchMethodEnum)
    Get
      ' Returns Nothing when the underlying property may not be set, so the value is hidden rather
      ' than shown read-only.
      Return If(Me.CanSetProperty(Function() Me.ActivitySearchMethod), CType(Me.ActivitySearchMethod, Nullable(Of FunctionServiceReference.ActivitySearchMethodEnum)), Nothing)
    End Get
    Set(value As Nullable(Of FunctionServiceReference.ActivitySearchMethodEnum))
      ' Nothing is ignored, and assignment is allowed only when ActivitySearchMethod itself may be
      ' set.
      If Me.CanSetProperty(Function() Me.ActivitySearchMethod) And value.HasValue Then
        Me.ActivitySearchMethod = value
      End If
    End Set
  End Property

  Public Shared ReadOnly ServiceDescriptionDescriptor As BusinessEntityPropertyDescriptor = BusinessEntityPropertyDescriptor.GetPropertyDescriptor(Of FunctionServiceReference, String)(Function(x As FunctionServiceReference) x.ServiceDescription)
  ''' <summary>
  ''' Returns ReferencedService.Description.
  ''' </summary>
  <BusinessEntityPropertyDescriptor()>
  Public ReadOnly Property ServiceDescription As String
    Get
      ' The service comes from the private field. Loads and copies fill that field directly, so it
      ' is never Nothing after construction unless Nothing is assigned through the setter.
      Return Me.ReferencedService.Description
    End Get
  End Property

  Public Shared ReadOnly SequenceDescriptor As BusinessEntityPropertyDescriptor = BusinessEntityPropertyDescriptor.GetPropertyDescriptor(Of FunctionServiceReference, Integer)(Function(x As FunctionServiceReference) x.Sequence)
  ''' <summary>
  ''' Governs Sequence.
  ''' </summary>
  Private m_Sequence As Integer
  ''' <summary>
  '''Integer value used to sequence FunctionServiceReference.  
  ''' </summary>
  <BusinessEntityPropertyDescriptor()>
  Public Property Sequence As Integer Implements ISequencedItem.Sequence
    Get
      Return Me.m_Sequence
    End Get
    Set(ByVal value As Integer)
      If Not Object.Equals(value, Me.m_Sequence) Then
        Me.m_Sequence = value
        Me.OnPropertyChanged(FunctionServiceReference.SequenceDescriptor)
      End If
    End Set
  End Property

  ''' <summary>
  ''' Returns True if the owning Column should be resequenced when this object is added to or loaded in the Column's collection of FunctionServiceReference collection.
  ''' </summary>
  Public Function ShouldResequenceAfterInsert() As Boolean Implements ISequencedItem.ShouldResequenceAfterInsert
    ' While loading, the stored sequences are kept as read. Only references added outside a load
    ' make the owning collection resequence.
    Return Not Me.IsLoading
  End Function

  Protected Overrides ReadOnly Property DatabaseTableName() As String
    Get
      ' The table name is delegated to the owner, so references from different column types can
      ' live in different tables.
      Return Me.ReferencedReportColumn.GetServiceReferenceDatabaseTableName
    End Get
  End Property

#Region " Persistence "

  ''' <summary>
  ''' Returns an instance of the SqlLoadGenerator for the FunctionServiceReference.
  ''' </summary>
  ''' <param name="services">The Services collection to pull from.</param>
  Protected Overloads Shared Function GetLoadBuilder(column As IServiceFunction, ByVal services As IDictionary(Of Guid, Service)) As SqlLoadBuilderWithContext(Of FunctionServiceReference)
    ' Wraps the single column in a one-entry dictionary keyed by its ID and passes the column's
    ' own table and descriptors to the general builder.
    Dim builder As SqlLoadBuilderWithContext(Of FunctionServiceReference) = FunctionServiceReference.GetLoadBuilder((New IServiceFunction() {column}).ToDictionary(Function(c) c.IServiceFunctionID), services, column.GetServiceReferenceDatabaseTableName, column.GetServiceReferenceDatabaseTablePrimaryKeyBepd, column.GetServiceReferenceDatabaseTableServiceIdBepd, column.GetServiceReferenceDatabaseTableParentObjectIdBepd)
    ' Restricts the load to rows whose parent ID is this column; the general overload adds no such
    ' filter.
    builder.WhereBuilder.Where(column.GetServiceReferenceDatabaseTableParentObjectIdBepd, Op.Equals, column.IServiceFunctionID)
    Return builder.GetSelf
  End Function

  ''' <summary>
  ''' Returns an instance of the SqlLoadGenerator for the FunctionServiceReference.
  ''' </summary>
  ''' <param name="serviceFunctions">The Column collection to pull from.</param>
  ''' <param name="services">The Services collection to pull from.</param>
  Public Overloads Shared Function GetLoadBuilder(ByVal serviceFunctions As IDictionary(Of Guid, IServiceFunction), ByVal services As IDictionary(Of Guid, Service), ByVal serviceReferenceTable As String, ByVal intersectTablePrimayKeyColumnName As BusinessEntityPropertyDescriptor, ByVal serviceReferenceColumnName As BusinessEntityPropertyDescriptor, ByVal owningObjectIdColumnName As BusinessEntityPropertyDescriptor) As SqlLoadBuilderWithContext(Of FunctionServiceReference)
    ' Rows are built through the private constructor, so each instance starts with the empty
    ' service until its service column is read.
    Dim generator As SqlLoadBuilderWithContext(Of FunctionServiceReference) = OnSiteBusinessEntityBaseWithSavePattern.GetLoadBuilder3G(Of FunctionServiceReference)()
    With generator
      .DatabaseTable = serviceReferenceTable

      '  Need to load up data key if there is one.
      .GetAndSetEntityFactory(Of Guid)(Function() New FunctionServiceReference(), False).AddDataKeyElement(Of Guid)(intersectTablePrimayKeyColumnName, Sub(dataKey, valueFromDatabase) dataKey.Element1 = valueFromDatabase)

      ' Fields are filled directly, bypassing the setters, so loading raises no change events and
      ' runs no validation. Item throws if a row's service ID is missing from the supplied
      ' services.
      .AddColumn(Of Guid, FunctionServiceReference)(serviceReferenceColumnName, Sub(sr, vfd) sr.m_Service = services.Item(vfd))
      .AddColumn(Of Integer, FunctionServiceReference)(SequenceDescriptor, Sub(sr, vfd) sr.m_Sequence = vfd)
      ' The owner is resolved the same way; an owner ID not in serviceFunctions makes Item throw.
      .AddColumn(Of Guid, FunctionServiceReference)(owningObjectIdColumnName, Sub(sr, vfd) sr.m_ReferencedReportColumn = serviceFunctions.Item(vfd))

      ' Unlike the other columns, the search method goes through its property setter.
      .AddColumn(Of Integer, FunctionServiceReference)(FunctionServiceReference.ActivitySearchMethodDescriptor, Sub(sr, vfd) sr.ActivitySearchMethod = vfd)

    End With
    Return generator.GetSelf
  End Function

  ''' <summary>
  ''' Get the SqlBuilder that contains the insert, or update and delete SQL and parameters.
  ''' </summary>
  Protected Overrides Function GetSaveBuilder() As SqlBuilder
    Dim builder As SqlBuilder = MyBase.GetSaveBuilder()

    ' The cached ID is marked as the primary key, so an update matches the same row the insert
    ' created.
    builder.AddColumn(Me.ReferencedReportColumn.GetServiceReferenceDatabaseTablePrimaryKeyBepd, Me.FunctionServiceReferenceID).IsPrimaryKeyColumn = True
    builder.AddColumn(Me.ReferencedReportColumn.GetServiceReferenceDatabaseTableParentObjectIdBepd, Me.ReferencedReportColumn.IServiceFunctionID)
    builder.AddColumn(FunctionServiceReference.SequenceDescriptor, Me.Sequence)
    ' An unchosen service writes the placeholder's key; ValidateService flags that case with an
    ' error on ServiceDescription.
    builder.AddColumn(Me.ReferencedReportColumn.GetServiceReferenceDatabaseTableServiceIdBepd, Me.ReferencedService.PrimaryKey)
    builder.AddColumn(FunctionServiceReference.ActivitySearchMethodDescriptor, Me.ActivitySearchMethod)

    Return builder.GetSelf
  End Function

  ''' <summary>
  ''' Load FunctionServiceReferences for the given ReportColumn.
  ''' </summary>
  ''' <param name="sqlConn">SQL Connection.</param>
  ''' <param name="sqlTrans">SQL Transaction.</param>
  Public Overloads Shared Function Load(ByVal serviceFunction As IServiceFunction, ByVal services As IEnumerable(Of Service), ByVal sqlConn As SqlConnection, Optional ByVal sqlTrans As SqlTransaction = Nothing) As IEnumerable(Of FunctionServiceReference)
    ' ToDictionary throws if two services share a PrimaryKey.
    Return FunctionServiceReference.GetLoadBuilder(serviceFunction, services.ToDictionary(Function(s) s.PrimaryKey)).Load(sqlConn, sqlTrans)
  End Function

  ''' <summary>
  ''' Load FunctionServiceReferences for the given ReportColumn.
  ''' </summary>
  ''' <param name="sqlConn">SQL Connection.</param>
  ''' <param name="sqlTrans">SQL Transaction.</param>
  ''' <param name="callEndLoadData">WARNING: If true then you MUST call EndLoadData on the generated entities!!  Generic usage directly from original custom code only.</param>
  Public Overloads Shared Function Load(ByVal serviceFunctions As IEnumerable(Of IServiceFunction), ByVal services As IEnumerable(Of Service), ByVal serviceReferenceTable As String, ByVal intersectTablePrimayKeyColumnName As BusinessEntityPropertyDescriptor, ByVal serviceReferenceColumnName As BusinessEntityPropertyDescriptor, ByVal owningObjectIdColumnName As BusinessEntityPropertyDescriptor, ByVal sqlConn As SqlConnection, Optional ByVal sqlTrans As SqlTransaction = Nothing, Optional ByVal callEndLoadData As Boolean = True) As IEnumerable(Of FunctionServiceReference)
    ' Both dictionaries throw on duplicate IDs, and every owner and service referenced by the
    ' loaded rows must be present in them.
    Dim generator As SqlLoadBuilderWithContext(Of FunctionServiceReference) = FunctionServiceReference.GetLoadBuilder(serviceFunctions.ToDictionary(Function(c) c.IServiceFunctionID), services.ToDictionary(Function(s) s.PrimaryKey), serviceReferenceTable, intersectTablePrimayKeyColumnName, serviceReferenceColumnName, owningObjectIdColumnName)
    ' When False, the caller takes on finishing the load of each returned entity by calling
    ' EndLoadData itself.
    generator.EndLoadData = callEndLoadData
    Return generator.Load(sqlConn, sqlTrans)
  End Function

#End Region

  ''' <summary>
  ''' Copy ServiceReference from the source List to the corresponding destination list.
  ''' </summary>
  Public Shared Sub CopyColumnServiceReferences(source As PersistedSequencedList(Of FunctionServiceReference), destination As IServiceFunction)
    ' Both sides are resequenced first so items can be paired by sequence number, and ToDictionary
    ' throws if the destination still has two items with the same sequence.
    source.Resequence()
    destination.ServiceReferenceCollection.Resequence()

    Dim destReferences As Dictionary(Of Integer, FunctionServiceReference) = destination.ServiceReferenceCollection.ToDictionary(Function(x) x.Sequence)
    ' Example: source sequences 1,2,3 with destination 1,2 updates destination 1 and 2 in place
    ' and adds a new reference for 3. Destination items whose sequence has no counterpart in the
    ' source are left as they are.
    For Each srcReference In source.OrderBy(Function(s) s.Sequence)
      Dim destReference As FunctionServiceReference = Nothing
      If Not destReferences.TryGetValue(srcReference.Sequence, destReference) Then
        destReference = New FunctionServiceReference(destination)
        destination.ServiceReferenceCollection.Add(destReference)
      End If

      destReference.ActivitySearchMethod = srcReference.ActivitySearchMethod
      ' The field is assigned directly, so the copy raises no change events and does not
      ' revalidate the service.
      destReference.m_Service = srcReference.ReferencedService
    Next
  End Sub


  ''' <summary>
  ''' This method takes a list of Activities and returns the Activity that should be copied forward to the
  ''' Service tied to the ReferencedService of this FunctionServiceReference.
  ''' </summary>
  Public Function GetActivity(ByVal activitiesToCheck As IEnumerable(Of Activity)) As Activity
    ' Each branch keeps only activities whose Service is equivalent to ReferencedService and
    ' returns Nothing when none match.
    Select Case Me.ActivitySearchMethod

      Case FunctionServiceReference.ActivitySearchMethodEnum.FirstActivityBySequence

        Return activitiesToCheck.OrderBy(Activity.GetSortBySequence).FirstOrDefault(Function(a) IDataKeySupport.Equivalent(a.Service, Me.ReferencedService))

      Case FunctionServiceReference.ActivitySearchMethodEnum.LastActivityBySequence

        ' Sorts ascending and takes the last match, giving the match with the highest sequence.
        Return activitiesToCheck.OrderBy(Activity.GetSortBySequence).LastOrDefault(Function(a) IDataKeySupport.Equivalent(a.Service, Me.ReferencedService))

      Case FunctionServiceReference.ActivitySearchMethodEnum.MostRecentlyCompletedActivity

        ' Takes the first completed match in the order given by GetSortByCompletionDate.
        Return activitiesToCheck.OrderBy(Activity.GetSortByCompletionDate).FirstOrDefault(Function(a) IDataKeySupport.Equivalent(a.Service, Me.ReferencedService) And a.IsComplete)

      Case FunctionServiceReference.ActivitySearchMethodEnum.FirstIncompleteActivityBySequence

        Return activitiesToCheck.OrderBy(Activity.GetSortBySequence).FirstOrDefault(Function(a) IDataKeySupport.Equivalent(a.Service, Me.ReferencedService) And Not a.IsComplete)

      Case Else
        ' Reached for any value that is not one of the four handled members, such as an integer
        ' cast to the enum.
        Throw New NotImplementedException("Service Search Direction """ & Me.ActivitySearchMethod.ToString & """ not implemented.")

    End Select
  End Function

  ''' <summary>
  ''' Override this to perform validation against the business rules - DANGER - only does edit level validation,
  ''' not authorisation based validatation.
  ''' </summary>
  Public Overloads Overrides Sub Validate()
    ' Only the service is checked here; the sequence and search-method limits are enforced in
    ' IsBusinessRuleCompliant.
    Me.ValidateService()
  End Sub


  ''' <summary>
  ''' Validate the referenced Service.
  ''' </summary>
  Private Sub ValidateService()
    ' Compares by reference with the shared placeholder. The error is attached to
    ' ServiceDescription, and passing Nothing clears an earlier error.
    Me.SetError(FunctionServiceReference.ServiceDescriptionDescriptor, If(Me.ReferencedService Is Service.EmptyService, "Must select a Service.", Nothing))
    ' Raises the change with IgnoreForLoad behaviour, so the error display refreshes after each
    ' validation.
    Me.OnPropertyChanged(FunctionServiceReference.ServiceDescriptionDescriptor, BusinessEntityBase.PropertyChangeBehaviourEnum.IgnoreForLoad)
  End Sub

  ''' <summary>
  ''' Returns False if this instance cannot be saved as defined by the business rules enforced by this class.
  ''' </summary>
  Protected Overrides Function IsBusinessRuleCompliant(permissionAssister As PermissionAssister) As Boolean
    ' A base-class refusal always wins; the checks below can only refuse further.
    If Not MyBase.IsBusinessRuleCompliant(permissionAssister) Then Return False

    If permissionAssister.PermissionRequest = PermissionRequestEnum.EditPermission Then
      ' An edit request is expected to carry a property assister; the implicit conversion throws
      ' if it does not.
      Dim propertyAssister As PropertyPermissionAssister = permissionAssister

      ' Applies only when a proposed value is supplied for Sequence.
      If String.Equals(propertyAssister.Name, FunctionServiceReference.SequenceDescriptor.Name) And propertyAssister.IsValueSet Then
        Dim newSequence As Integer = propertyAssister.Value
        ' The new sequence must stay within the current range of the owner's collection. Example:
        ' with sequences 1 to 4, a request for 6 is refused and one for 3 is allowed. Min and Max
        ' throw if the collection is empty.
        If newSequence < Me.m_ReferencedReportColumn.ServiceReferenceCollection.Min(Function(x) x.Sequence) Or newSequence > Me.m_ReferencedReportColumn.ServiceReferenceCollection.Max(Function(x) x.Sequence) Then
          Return False
        End If
      End If

      If String.Equals(propertyAssister.Name, FunctionServiceReference.ActivitySearchMethodDescriptor.Name) Then
        ' Editing the search method is refused when the owner's Function reports that the search
        ' method is not relevant.
        If Not Me.ReferencedReportColumn.Function?.IsActivitySearchMethodRelevent = True Then
          Return False
        End If
      End If
    End If

    Return True
  End Function

  ''' <summary>
  ''' Nested Enum to specify the available Activity Search Methods.
  ''' </summary>
  Public Enum ActivitySearchMethodEnum
    ''' <summary>
    ''' The Description attributes hold the display text for each member.
    ''' </summary>
    <Description("First by Sequence")>
    FirstActivityBySequence
    <Description("Last by Sequence")>
    LastActivityBySequence
    <Description("Most Recently Completed")>
    MostRecentlyCompletedActivity
    <Description("First Incomplete By Sequence")>
    FirstIncompleteActivityBySequence
  End Enum

  ''' <summary>
  ''' Held weakly, so the sorter can be collected when unused and is rebuilt on demand.
  ''' </summary>
  Private Shared m_SortBySequenceAscending As WeakReference
  Public Shared Function GetSortBySequenceAscending() As SortingSupporter(Of FunctionServiceReference)
    ' CompareExchange installs the holder only if none exists yet, so threads racing here end up
    ' sharing one WeakReference.
    If m_SortBySequenceAscending Is Nothing Then System.Threading.Interlocked.CompareExchange(m_SortBySequenceAscending, New WeakReference(Nothing), Nothing)
    Dim retr As SortingSupporter(Of FunctionServiceReference) = CType(m_SortBySequenceAscending.Target, SortingSupporter(Of FunctionServiceReference))
    If retr Is Nothing Then
      retr = SortingSupporter(Of FunctionServiceReference).Create(FunctionServiceReference.SequenceDescriptor.Name, ListSortDirection.Ascending)
      ' The new sorter is passed through StoreUnlessCached, and the value it returns is the one
      ' handed to the caller.
      retr = StoreUnlessCached(m_SortBySequenceAscending, retr)
    End If
    Return retr
  End Function
#End Region

End Class
