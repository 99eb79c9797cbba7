' Defines a persisted lookup entity with a Guid key, a trimmed description and an active flag,
' plus two fixed in-memory instances that act as system filter choices. Rows are read through a
' load builder that writes straight into private fields, and are written through a save builder
' that sends the same three columns. The two fixed instances are placed ahead of the loaded rows
' to build a filter list, and JobMeetsSubJobRelationshipFilter tests a job against such a list.
' Validation combines the shared string checks with a database query that checks the description
' is unique. Deletion is refused while a Jobs row still refers to the key.
Imports System.Data.SqlClient
Imports FenvoRix.Foundation

Public Class SubJobRelationship
    Inherits OnSiteBusinessEntityBaseWithSavePattern
    Implements IPrimaryKey(Of Guid)

#Region "Constants and Descriptors"

    Public Shared ReadOnly SubJobRelationshipIDDescriptor As BusinessEntityPropertyDescriptor
    Public Shared ReadOnly DescriptionDescriptor As BusinessEntityPropertyDescriptor
    Public Shared ReadOnly IsActiveDescriptor As BusinessEntityPropertyDescriptor

    Public Const JOB_SUB_JOB_RELATIONSHIP_DATABASE_TABLE As String = "SubJobRelationship"

#End Region 'Constants and Descriptors

#Region "Init"

    Protected Overrides Function GetNewDataKey() As DataKey

        Dim NewDataKey As New DataKey(Of Guid)
        ' The key element comes from PrimaryKey, so calling this on a new entity also fixes that
        ' entity's Guid.
        NewDataKey.Element1 = NewDataKey.GetNewElement(SubJobRelationshipIDDescriptor, PrimaryKey)
        Return NewDataKey

    End Function

#End Region 'Init

#Region "Properties"

#Region "Regular"

    <BusinessEntityPropertyDescriptor(SqlDbType.UniqueIdentifier)>
    Public ReadOnly Property PrimaryKey As Guid Implements IPrimaryKey(Of Guid).PrimaryKey
        Get
            ' The key is worked out once and then kept. It comes from the data key when one is set
            ' (loaded rows) and is otherwise a fresh Guid, so later data-key changes no longer
            ' affect it.
            If Not m_SubJobRelationshipID.HasValue Then _
                m_SubJobRelationshipID = If(IsDataKeyInitialised(), GetDataKey(Of Guid)().Element1.Value, Guid.NewGuid)
            Return m_SubJobRelationshipID.Value
        End Get
    End Property
    'The private member variable for PrimaryKey
    Private m_SubJobRelationshipID As Guid?

    <BusinessEntityPropertyDescriptor(SqlDbType.NVarChar, MaxLength:=50)>
    Public Property Description As String
        Get
            Return m_Description
        End Get
        Set(ByVal Value As String)
            ' Trimming before the comparison means "abc " assigned over "abc" is not a change, so
            ' no validation or notification happens. Null and empty values are stored as given.
            If Not String.IsNullOrEmpty(Value) Then Value = Value.Trim
            If Not String.Equals(m_Description, Value) Then
                m_Description = Value
                ' Validation runs only after the field holds the new value, so the error state
                ' matches what is stored.
                ValidateStringProperty(DescriptionDescriptor, Description)
                OnPropertyChanged(DescriptionDescriptor, PropertyChangeBehaviourEnum.None)
            End If
        End Set
    End Property
    'The private member variable for Description
    Private m_Description As String

    <BusinessEntityPropertyDescriptor(SqlDbType.Bit)>
    Public Property IsActive As Boolean
        Get
            Return m_IsActive
        End Get
        Set(ByVal Value As Boolean)
            If Not Object.Equals(Value, m_IsActive) Then
                m_IsActive = Value
                OnPropertyChanged(IsActiveDescriptor, PropertyChangeBehaviourEnum.None)
            End If
        End Set
    End Property
    'The private member variable for IsActive
    Private m_IsActive As Boolean = True

#End Region 'Regular

#Region "Constant"
    Public Shared ReadOnly Property AbsoluteMasterJobConstant As SubJobRelationship
        Get
            ' The instance is built on first access and the same object is returned after that.
            ' IsSubJobRelationshipSystemType relies on this because it compares with Is.
            If _AbsoluteMasterJobConstant Is Nothing Then
                _AbsoluteMasterJobConstant = New SubJobRelationship
                _AbsoluteMasterJobConstant.Description = "Absolute Master Jobs"
                ' The key is written to the field directly, so the PrimaryKey getter returns this
                ' fixed Guid and never generates one for the constant.
                _AbsoluteMasterJobConstant.m_SubJobRelationshipID = Guid.Parse("9727169C-8D20-4096-B8CC-00018EB3BD70")
            End If
            Return _AbsoluteMasterJobConstant
        End Get
    End Property

    Public Shared ReadOnly Property StandardJobsConstant As SubJobRelationship
        Get
            If _StandardJobsConstant Is Nothing Then
                _StandardJobsConstant = New SubJobRelationship
                _StandardJobsConstant.Description = "Standard Jobs"
                _StandardJobsConstant.m_SubJobRelationshipID = Guid.Parse("F4528B53-4711-4D41-BD5C-00074B73B020")
            End If
            Return _StandardJobsConstant
        End Get
    End Property

    Private Shared _AbsoluteMasterJobConstant As SubJobRelationship
    Private Shared _StandardJobsConstant As SubJobRelationship
#End Region 'Constant

#End Region 'Properties

#Region "Methods"

    Public Shared Function JobMeetsSubJobRelationshipFilter(jobToCheck As Job,
                                                            subJobRelationshipFilters As IEnumerable(Of SubJobRelationship)) As Boolean
        ' A null or empty filter list accepts every job. Otherwise a top-level master job passes
        ' with the absolute-master constant, and a job that is neither master nor sub passes with
        ' the standard constant.
        If subJobRelationshipFilters.IsNullOrEmpty Then
            Return True
        ElseIf subJobRelationshipFilters.Contains(AbsoluteMasterJobConstant) And jobToCheck.IsMasterJob And Not jobToCheck.IsSubJob Then
            Return True
        ElseIf subJobRelationshipFilters.Contains(StandardJobsConstant) And Not (jobToCheck.IsMasterJob Or jobToCheck.IsSubJob) Then
            Return True
        ElseIf jobToCheck.IsSubJob AndAlso subJobRelationshipFilters.Contains(jobToCheck.MasterJob.SubJobRelationship) Then
            Return True
        End If
        Return False
    End Function

    Public Shared Function IsSubJobRelationshipSystemType(subJobRelationship As SubJobRelationship) As Boolean
        ' This compares references, so only the cached constant objects count. A loaded entity
        ' carrying the same Guid would return False.
        Return subJobRelationship Is SubJobRelationship.AbsoluteMasterJobConstant Or
               subJobRelationship Is SubJobRelationship.StandardJobsConstant
    End Function

    Public Overrides Sub Validate()
        MyBase.Validate()
        ValidateDescription()
    End Sub

    Public Sub ValidateDescription()

        ' The uniqueness query runs only when the basic string rules pass, which avoids a database
        ' call for values already known to be invalid.
        ValidateStringProperty(DescriptionDescriptor, Description)

        If Not HasError(DescriptionDescriptor) Then
            Dim Errortext As String = Nothing

            If Not IsDescrpitionUnique(Me, Nothing, Nothing) Then Errortext = "Value already exists in the Database"

            ' Passing Nothing when the description is unique clears any earlier uniqueness error.
            SetError(DescriptionDescriptor, Errortext)
        End If

        OnPropertyChanged(DescriptionDescriptor, PropertyChangeBehaviourEnum.ForceValidateProperty)
    End Sub

#Region "Database"

    Protected Overrides ReadOnly Property DatabaseTableName As String
        Get
            Return JOB_SUB_JOB_RELATIONSHIP_DATABASE_TABLE
        End Get
    End Property

    Public Shared Function GetLoadBuilder() As SqlLoadBuilderWithContext(Of SubJobRelationship)
        Dim SqlLoadBuilder = GetLoadBuilder3G(Of SubJobRelationship)()
        SqlLoadBuilder.DatabaseTable = JOB_SUB_JOB_RELATIONSHIP_DATABASE_TABLE

        SqlLoadBuilder.GetAndSetEntityFactory(Of Guid)(Function() New SubJobRelationship, True) _
            .AddDataKeyElement(SubJobRelationshipIDDescriptor, Sub(x As DataKey(Of Guid), valueFromDatabase As DataKeyElement(Of Guid)) x.Element1 = valueFromDatabase)

        ' Loaded values go into the fields directly, skipping the setters' trimming, validation
        ' and change notifications.
        SqlLoadBuilder.AddColumn(DescriptionDescriptor, Sub(x As SubJobRelationship, valueFromDatabase As String) x.m_Description = valueFromDatabase)
        SqlLoadBuilder.AddColumn(IsActiveDescriptor, Sub(x As SubJobRelationship, valueFromDatabase As Boolean) x.m_IsActive = valueFromDatabase)

        Return SqlLoadBuilder.GetSelf()
    End Function

    Protected Overrides Function GetSaveBuilder() As SqlBuilder
        Dim saveBuilder = MyBase.GetSaveBuilder()
        ' Only the key column is flagged as the primary key, which identifies the row the save
        ' targets.
        saveBuilder.AddColumn(SubJobRelationshipIDDescriptor, PrimaryKey).IsPrimaryKeyColumn = True
        saveBuilder.AddColumn(DescriptionDescriptor, Description)
        saveBuilder.AddColumn(IsActiveDescriptor, IsActive)
        Return saveBuilder.GetSelf()

    End Function

#Region "Load Requests"
    Public Shared Function LoadSelectableFilterSubJobRelationships(Optional sqlConn As SqlConnection = Nothing,
                                                                   Optional sqlTrans As SqlTransaction = Nothing) As CsBindingList(Of SubJobRelationship)
        ' Inactive rows are included (False), so a filter can still select relationships that are
        ' no longer active.
        Dim SubJobRelationships As CsBindingList(Of SubJobRelationship) = LoadSubJobRelationshipsForDisplay(False, sqlConn, sqlTrans)
        SubJobRelationships.Insert(0, AbsoluteMasterJobConstant)
        ' Both inserts go to index 0, so the final order is StandardJobs, AbsoluteMaster, then the
        ' rows sorted by description.
        SubJobRelationships.Insert(0, StandardJobsConstant)

        Return SubJobRelationships
    End Function

    Public Shared Function LoadSubJobRelationshipsForDisplay(onlyRetrieveActiveItems As Boolean,
                                                             Optional sqlConn As SqlConnection = Nothing,
                                                             Optional sqlTrans As SqlTransaction = Nothing) As CsBindingList(Of SubJobRelationship)
        Dim SubJobRelationships As IEnumerable(Of SubJobRelationship)
        If sqlConn Is Nothing Then
            ' When no connection is supplied, this method opens its own and disposes it here, and
            ' no transaction is used.
            Using localSqlConn As SqlConnection = OnSiteBusinessEntityBase.Connectivity.GetSqlConnection
                localSqlConn.Open()
                SubJobRelationships = Load(localSqlConn, Nothing).ToCsBindingList
            End Using
        Else
            SubJobRelationships = Load(sqlConn, sqlTrans).ToCsBindingList
        End If

        ' The active filter runs after loading, and the result is turned into a new list so it can
        ' be sorted by Description in ascending order.
        If onlyRetrieveActiveItems Then SubJobRelationships = SubJobRelationships.Where(Function(sjr) sjr.IsActive)

        Dim sortedBindingList As CsBindingList(Of SubJobRelationship) = SubJobRelationships.ToCsBindingList
        sortedBindingList.ApplySort(DescriptionDescriptor.Name, System.ComponentModel.ListSortDirection.Ascending)

        Return sortedBindingList
    End Function

    Public Shared Function Load(id As Guid,
                                sqlConn As SqlConnection,
                                Optional sqlTrans As SqlTransaction = Nothing) As SubJobRelationship
        ' Entities already held in the data context are tried first. If the id is not found there
        ' or in the loaded rows, First throws InvalidOperationException.
        Return If(DataContext.GetEntities(Of SubJobRelationship)().FirstOrDefault(Function(sj) sj.PrimaryKey = id),
                  Load(sqlConn, sqlTrans).First(Function(sj) sj.PrimaryKey = id))
    End Function

    Public Shared Function Load(sqlConn As SqlConnection,
                                Optional sqlTrans As SqlTransaction = Nothing) As List(Of SubJobRelationship)
        ' Static makes one preventer shared by every call to this method. When the lock can't be
        ' taken, the caller gets the data context's current entities instead of running a query.
        Static executionPreventer As New SimultanousExecutionPreventer(Nothing)
        Using SimultaneousExecutionSuppressor = executionPreventer.TryTakeLock(Threading.Thread.CurrentThread.ManagedThreadId)
            If SimultaneousExecutionSuppressor Is Nothing Then
                Return DataContext.GetEntities(Of SubJobRelationship)()
            End If
            Return GetLoadBuilder().Load(sqlConn, sqlTrans)
        End Using
    End Function
#End Region 'Load Requests

    Public Shared Function IsDescrpitionUnique(subJobRelationshp As SubJobRelationship, Optional sqlconn As SqlConnection = Nothing, Optional sqlTrans As SqlTransaction = Nothing) As Boolean
        Dim sb As Text.StringBuilder = New Text.StringBuilder(128)
        sb.AppendLine("SELECT COUNT(*) ")
        sb.AppendLine("FROM <DatabaseTable>")
        ' The placeholders are replaced with the table and column names, while the description and
        ' key are sent as @Value and @ID parameters.
        sb.AppendLine("WHERE <Description> = <Value> AND <SubJobRelationshipID> <> <ID>")
        sb.Replace("<DatabaseTable>", subJobRelationshp.DatabaseTableName)
        sb.Replace("<Description>", DescriptionDescriptor.DatabaseColumnName)
        sb.Replace("<Value>", "@Value")
        sb.Replace("<SubJobRelationshipID>", SubJobRelationshipIDDescriptor.DatabaseColumnName)
        sb.Replace("<ID>", "@ID")
        Dim count = 0
        If sqlconn Is Nothing Then
            Using newSqlConn = Connectivity.GetSqlConnection
                newSqlConn.Open()
                Using cmd As SqlCommand = New SqlCommand(sb.ToString, newSqlConn)
                    ' A null description is sent as DBNull.Value because AddWithValue needs a
                    ' database null in place of Nothing.
                    cmd.Parameters.AddWithValue("@Value", If(CObj(subJobRelationshp.Description), DBNull.Value))
                    cmd.Parameters.AddWithValue("@ID", subJobRelationshp.PrimaryKey)
                    count = CType(cmd.ExecuteScalar, Integer)
                End Using
            End Using
        Else
            ' The caller's connection is used as it is, which lets the check run inside the
            ' caller's transaction.
            Using cmd As SqlCommand = New SqlCommand(sb.ToString, sqlconn, sqlTrans)
                cmd.Parameters.AddWithValue("@Value", If(CObj(subJobRelationshp.Description), DBNull.Value))
                cmd.Parameters.AddWithValue("@ID", subJobRelationshp.PrimaryKey)
                count = CType(cmd.ExecuteScalar, Integer)
            End Using
        End If
        ' The description is unique only when no other row holds it. For example, a count of 1
        ' means another key already uses the description.
        Return count = 0
    End Function

    Public Overrides Function CanDeleteFromDatabase(sqlConn As SqlClient.SqlConnection,
                                                    Optional sqlTrans As SqlClient.SqlTransaction = Nothing) As Boolean
        ' Deletion needs both the base class's approval and the absence of the key in the dbo.Jobs
        ' column for this relationship. And evaluates both checks every time.
        Return MyBase.CanDeleteFromDatabase(sqlConn, sqlTrans) And Not DoesValueOccurInTable("Jobs", Job.SubJobRelationshipDescriptor.DatabaseColumnName, PrimaryKey, sqlConn, sqlTrans, "dbo")
    End Function

    Protected Overrides Function IsBusinessRuleCompliant(permissionAssister As PermissionAssister) As Boolean
        If Not MyBase.IsBusinessRuleCompliant(permissionAssister) Then Return False

        ' While this option is set, the entity fails the business-rule check no matter what the
        ' base rules decided.
        If Options.SynchronisedWithSapEcmZaldatecGateway Then Return False

        Return True
    End Function

#End Region 'Database

#End Region 'Methods

End Class
