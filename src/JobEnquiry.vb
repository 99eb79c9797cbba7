' Models an enquiry that links one Job to one contact of type TContact, identified by a composite
' Guid key of job ID then contact ID. Until the data key is set, both IDs are read from the
' attached Job and Contact objects, so those must be assigned before the key is built or the row
' is saved. Saving writes both IDs as primary key columns. After every insert, update or delete,
' it records an offline sync log entry in the same connection and transaction.
Option Strict On
Imports FenvoRix.Foundation

Public MustInherit Class JobEnquiry(Of TContact As Contact)
    Inherits OnSiteBusinessEntityBaseWithSavePattern

#Region "Key Column Descriptors"
    Public shared ReadOnly JobIDDescriptor As BusinessEntityPropertyDescriptor = BusinessEntityPropertyDescriptor.GetPropertyDescriptor(Of JobEnquiry(Of TContact), Guid)(Function(je As JobEnquiry(Of TContact)) je.JobID)
    ''' <summary>
    ''' Each subclass supplies the contact ID column, because the contact column depends on the
    ''' concrete contact type.
    ''' </summary>
    Protected MustOverride Function GetContactIDDescriptor() As BusinessEntityPropertyDescriptor
#End Region

#Region "Constructors"
    Protected Sub New()
        'do nothing
    End Sub
#End Region

    ''' <summary>
    ''' Element1 holds the job ID and Element2 the contact ID, the same order that JobID and
    ''' ContactID read back.
    ''' </summary>
    Protected Overrides Function GetNewDataKey() As DataKey
        Dim result = New DataKey(Of Guid, Guid)
        result.Element1 = result.GetNewElement(Of Guid)(JobIDDescriptor, JobID)
        result.Element2 = result.GetNewElement(Of Guid)(GetContactIDDescriptor, ContactID)
        Return result
    End Function

#Region "Properties/Parent Accessors"

    <BusinessEntityPropertyDescriptor(SqlDbType.UniqueIdentifier)>
    public ReadOnly Property JobID As Guid
        Get
            ' A new enquiry has no key yet, so the ID comes from the linked Job. Job must not be
            ' Nothing here.
            If IsDataKeyInitialised() = False Then
                Return Job.JobID
            Else
                Return GetDataKey(Of Guid, Guid)().Element1.Value
            End If
        End Get
    End Property

    Public ReadOnly Property ContactID As Guid
        Get
            ' Before the key exists, the contact's primary key is used, so Contact must already be
            ' assigned.
            If IsDataKeyInitialised() = False Then
                REturn Contact.PrimaryKey
            else
                Return GetDataKey(Of Guid, Guid)().Element2.Value
            End If
        End Get
    End Property

    Dim _Job As Job
    Property Job As Job
        Get
            return _Job
        End Get
        Set(value As Job)
            _Job = value
        End Set
    End Property

    Dim _Contact As TContact
    Property Contact As TContact
        Get
            Return _Contact
        End Get
        Set(value As TContact)
            _Contact = value
        End Set
    End Property

    ''' <summary>
    ''' This and the next two properties read through to Job and fail if no Job is attached.
    ''' </summary>
    Public ReadOnly Property JobContractNumber As String
        Get
            Return Job.ContractNo
        End Get
    End Property

    Public ReadOnly Property JobSiteAddress As String
        Get
            Return Job.SingleLineAddress
        End Get
    End Property

    Public ReadOnly Property ClientName As String
        Get
            Return Job.ClientName
        End Get
    End Property

    Public Function GetEmailRecipients() As IEnumerable(Of EmailRecipientWithContainer)
        ' A contact type that does not implement IEmailRecipient yields an empty sequence rather
        ' than an error.
        Dim er = TryCast(Contact, IEmailRecipient)
        If er Is Nothing Then
            Return Enumerable.Empty(Of EmailRecipientWithContainer)
        Else
            ' Pairs each of the contact's email containers with this enquiry's Job.
            Return er.GetEmailContainers.Select(Function(ec) New EmailRecipientWithContainer(Job, ec))
        End If
    End Function

    Public Overloads Function CalculateEmailRecipientRelationshipType(emailRecipientContainer As EmailRecipientWithContainer) As EmailRecipient.EmailSource
        ' Object.Equals also handles a Nothing key. Only a container whose source has the same
        ' data key as this contact counts as an expression of interest.
        If Object.Equals(Contact.DataKey, emailRecipientContainer.EmailSourceObject.DataKey) Then
            Return EmailRecipient.EmailSource.ExpressionsOfInterest
        Else
            Return EmailRecipient.EmailSource.NoContactType
        End If
    End Function

#End Region

    Public Function GetJobEnquiryDatabaseTableName() As String
        Return DatabaseTableName
    End Function

#Region "Save"

    Protected Overrides Function GetSaveBuilder() As SqlBuilder
        Dim sb = MyBase.GetSaveBuilder()

        ' Both columns form the composite primary key, mirroring the order of the data key
        ' elements.
        sb.AddColumn(GetContactIDDescriptor, ContactID).IsPrimaryKeyColumn = True
        sb.AddColumn(JobIDDescriptor, JobID).IsPrimaryKeyColumn = True

        Dim action As OfflineSyncLog.ActionEnum
        If PersistenceState = IPersistenceState.PersistenceStateEnum.Added Then
            action = OfflineSyncLog.ActionEnum.Insert
        ElseIf PersistenceState = IPersistenceState.PersistenceStateEnum.Changed Then
            action = OfflineSyncLog.ActionEnum.Update
        End If
        ' The lambda captures action and runs after the row is saved, using the same connection
        ' and transaction as the save.
        sb.AddPostSaveFunction(Function(sqlConn As SqlClient.SqlConnection, sqlTrans As SqlClient.SqlTransaction) OfflineSyncLog.InsertJobEnquiry(Me, action, sqlConn, sqlTrans))

        Return sb.GetSelf()
    End Function

    Protected Overrides Function SaveDeleted(sqlConn As SqlClient.SqlConnection, Optional sqlTrans As SqlClient.SqlTransaction = Nothing) As Integer
        ' The base delete runs first, then the deletion is logged in the same transaction. The
        ' base row count is returned.
        SaveDeleted = MyBase.SaveDeleted(sqlConn, sqlTrans)

        OfflineSyncLog.InsertJobEnquiry(Me, OfflineSyncLog.ActionEnum.Delete, sqlConn, sqlTrans)
    End Function

#End Region

#Region "IsPropertyUsedInClass"

    Protected Overloads Shared Function IsPropertyUsedInClass(propertyDescriptor As BusinessEntityPropertyDescriptor, intent As BusinessEntityBase.IsPropertyUsedIntentEnum) As Boolean
        ' CreatedOn and CreatedBy are reported as used for every intent. Descriptors are matched
        ' by reference.
        If propertyDescriptor Is OnSiteBusinessEntityBaseWithSavePattern.CreatedOnDescriptor Then
            Return True
        ElseIf propertyDescriptor Is OnSiteBusinessEntityBaseWithSavePattern.CreatedByDescriptor Then
            Return True
        Else
            Return OnSiteBusinessEntityBaseWithSavePattern.IsPropertyUsedInClass(propertyDescriptor, intent)
        End If
    End Function

#End Region

End Class
