' Models an abstract link between a Person and some other object, storing a description, an
' optional return description, a "same return relationship" flag and which of the Person's contact
' details to prefer. Setters trim and validate values, then raise change notifications for the
' edited property and for the virtual properties derived from it. Subclasses supply default
' descriptions, the email container and the email source type; the email methods first check that
' a recipient belongs to this Person and only then call those hooks. On server builds the load and
' save builders map the four columns, the Person is saved alongside, and offline saves queue
' sync-log entries. Ending a save or load on this entity also ends it on the Person.
Imports System.Data.SqlClient
Imports System.Text
Imports FenvoRix.Foundation

''' <summary>
''' This class has been painstakingly configured to support offline merge replication.  Once all linked data has been
''' downloaded to the mobile device, cascaded updates to the primary and foreign keys are NOT recommended. This may
''' be considered for single record updates - ie non-cascaded.
''' </summary>
<ClassPermissionToken(PermissionCodeEnum.PersonRelationshipGet), ClassPermissionToken(PermissionCodeEnum.PersonRelationshipSet)> _
Public MustInherit Class PersonRelationship : Inherits OnSiteBusinessEntityBaseWithSavePattern

#Region "Pattern Methods together with Shared Constructors & Static Reader for static fields"
#Region "Constructors"

    'Can be wrapped in custom code and moved to public region of class definition. No xml comments necessary.
    Protected Sub New(person As Person)
        Me.New()
        ' The Person property is read-only, so this protected field is where the Person gets set;
        ' with the parameterless constructor it stays Nothing unless a subclass assigns it, and
        ' the contact properties that dereference it would then throw NullReferenceException.
        m_Person = person
    End Sub

    Protected Sub New()
    End Sub
#End Region
#End Region

#Region "Private Members; Public Properties corresponding to database fields; Other Public Properties"

    ' ***** Declare private member variables through which all public property behaviour is channelled  *****
    Public Shared ReadOnly PersonDescriptor As BusinessEntityPropertyDescriptor = BusinessEntityPropertyDescriptor.GetPropertyDescriptor(Of PersonRelationship, Person)(Function(pr) pr.Person)
    Protected m_Person As Person

    Public Shared ReadOnly DescriptionDescriptor As BusinessEntityPropertyDescriptor = BusinessEntityPropertyDescriptor.GetPropertyDescriptor(Of PersonRelationship, String)(Function(pr) pr.Description)
    <BusinessEntityPropertyDescriptor(SqlDbType.NVarChar, MaxLength:=200, EditableOffline:=True)>
    Public Property Description As String
        <DebuggerStepThrough()>
        Get
            ' Reading has a side effect: an empty value is replaced through the setter, so the
            ' first read of a new entity can raise change notifications and run validation.
            If String.IsNullOrEmpty(m_Description) Then
                'Only load a default value if no existing one is loaded.
                Me.Description = Me.GetDefaultDescription()
            End If

            Return m_Description
        End Get
        Set(value As String)
            'Trim string values
            If Not String.IsNullOrEmpty(value) Then
                ' Trimming happens before the comparison, so assigning " Aunt " over "Aunt" counts
                ' as no change and raises no notifications.
                value = value.Trim()
            End If

            ' The comparison is ordinal and case-sensitive, and Nothing differs from an empty
            ' string, so swapping one for the other still counts as a change.
            If Not String.Equals(value, m_Description) Then
                OnPropertyChanging()
                m_Description = value
                ' Validation runs after the assignment, so an over-long or otherwise invalid value
                ' is still stored; the check reports it but does not reject it.
                ValidateStringProperty(DescriptionDescriptor, m_Description)
                OnPropertyChanged(DescriptionDescriptor)

                'Trigger the reload of the virtual relationship description for the cases where the user must select a code from a domain.
                OnPropertyChanged(RelationshipDescriptionDescriptor)
            End If
        End Set
    End Property
    Private m_Description As String

    Public Shared ReadOnly Description2Descriptor As BusinessEntityPropertyDescriptor = BusinessEntityPropertyDescriptor.GetPropertyDescriptor(Of PersonRelationship, String)(Function(pr) pr.Description2)
    <BusinessEntityPropertyDescriptor(SqlDbType.NVarChar, MaxLength:=200, IsNullable:=True, EditableOffline:=True)>
    Public Property Description2 As String
        <DebuggerStepThrough()>
        Get
            ' And evaluates both operands, so the SameReturnRelationship getter always runs here.
            ' A default is fetched only when a separate return description applies.
            If String.IsNullOrEmpty(m_Description2) And Not Me.SameReturnRelationship Then
                'Only load a default value if no existing one is loaded and a different return relationship will be entered.
                Me.Description2 = Me.GetDefaultDescription()
            End If

            ' When the return relationship is the same, the stored text is kept but hidden: the
            ' getter returns Nothing, and so the save builder writes Nothing for this column.
            If Not Me.SameReturnRelationship Then Return m_Description2
            Return Nothing
        End Get
        Set(value As String)
            'Trim string values
            If Not String.IsNullOrEmpty(value) Then
                value = value.Trim()
            End If

            If Not String.Equals(value, m_Description2) Then
                OnPropertyChanging()
                m_Description2 = value
                ValidateStringProperty(Description2Descriptor, m_Description2)
                OnPropertyChanged(Description2Descriptor)

                'Trigger the reload of the virtual relationship description for the cases where the user must select a code from a domain.
                OnPropertyChanged(RelationshipDescriptionDescriptor)
            End If
        End Set
    End Property
    Private m_Description2 As String

    Public Shared ReadOnly SameReturnRelationshipDescriptor As BusinessEntityPropertyDescriptor = BusinessEntityPropertyDescriptor.GetPropertyDescriptor(Of PersonRelationship, Boolean)(Function(pr) pr.SameReturnRelationship)
    <BusinessEntityPropertyDescriptor(SqlDbType.Bit, EditableOffline:=True)>
    Public Property SameReturnRelationship As Boolean
        <DebuggerStepThrough()>
        Get
            ' The result is True when the flag is set or when this property is not accessible; in
            ' that second case Description2 reads as Nothing and Validate uses the nullable
            ' descriptor.
            Return m_SameReturnRelationship = True Or Not IsPropertyAccessible(SameReturnRelationshipDescriptor)
        End Get
        Set(value As Boolean)
            ' Object.Equals compares the boxed values, so setting the current value raises no
            ' notifications.
            If Not Object.Equals(value, m_SameReturnRelationship) Then
                OnPropertyChanging()
                m_SameReturnRelationship = value
                OnPropertyChanged(SameReturnRelationshipDescriptor)

                'Trigger the reload of the virtual relationship description for the cases where the user must select a code from a domain.
                OnPropertyChanged(RelationshipDescriptionDescriptor)
            End If
        End Set
    End Property
    Private m_SameReturnRelationship As Boolean

    Public Shared ReadOnly PreferredCommunicationGroupDescriptor As BusinessEntityPropertyDescriptor = BusinessEntityPropertyDescriptor.GetPropertyDescriptor(Of PersonRelationship, PreferredCommunicationGroupEnum)(Function(r) r.PreferredCommunicationGroup)
    <BusinessEntityPropertyDescriptor(SqlDbType.Int, EditableOffline:=True)>
    Public Property PreferredCommunicationGroup As PreferredCommunicationGroupEnum
        <DebuggerStepThrough()>
        Get
            Return m_PreferredCommunicationGroup
        End Get
        Set(value As PreferredCommunicationGroupEnum)
            ' ContactPreferredEmail and ContactPreferredPrimaryCommunicationValue choose between
            ' work and personal details based on this value, so bound views are told to re-read
            ' them.
            If Not Object.Equals(value, m_PreferredCommunicationGroup) Then
                OnPropertyChanging()
                m_PreferredCommunicationGroup = value
                OnPropertyChanged(PreferredCommunicationGroupDescriptor)

                'Trigger the reload of the virtual contact boolean and details as the preferred communication group changes.
                OnPropertyChanged(ContactPreferredEmailDescriptor)
                OnPropertyChanged(ContactPreferredPrimaryCommunicationValueDescriptor)
            End If
        End Set
    End Property
    Private m_PreferredCommunicationGroup As PreferredCommunicationGroupEnum

    ' WARNING - As soon as the preferred communication descriptor changes for the Relationship, so must the PU schema
    Public Enum PreferredCommunicationGroupEnum As Integer
        ''' <summary>
        ''' PersonalDetails is 0, the default of the backing field, yet ShouldUseWorkDetails still
        ''' picks work details until this property has been persisted.
        ''' </summary>
        PersonalDetails
        WorkDetails
    End Enum


#End Region

#Region "ReadOnly, Virtual or View only fields "

    Public ReadOnly Property ContactFullName As String
        Get
            Return Me.Person.FullName
        End Get
    End Property

    Public Shared ReadOnly ContactPreferredEmailDescriptor As BusinessEntityPropertyDescriptor = BusinessEntityPropertyDescriptor.GetPropertyDescriptor(Of PersonRelationship, String)(Function(pr) pr.ContactPreferredEmail)
    <BusinessEntityPropertyDescriptor> Public ReadOnly Property ContactPreferredEmail As String
        Get
            ' Example: a persisted PersonalDetails preference makes ShouldUseWorkDetails False, so
            ' this returns the Person's personal email.
            If ShouldUseWorkDetails() Then Return Me.Person.WorkEmail
            Return Me.Person.PersonalEmail
        End Get
    End Property

    Public Shared ReadOnly RelationshipDescriptionDescriptor As BusinessEntityPropertyDescriptor = BusinessEntityPropertyDescriptor.GetPropertyDescriptor(Of PersonRelationship, String)(Function(pr) pr.RelationshipDescription)
    ''' <summary>
    ''' Subclasses may override this to show something other than the raw description; the base
    ''' version goes through Description, so reading it can load the default.
    ''' </summary>
    <BusinessEntityPropertyDescriptor> Public Overridable ReadOnly Property RelationshipDescription As String
        Get
            Return Description
        End Get
    End Property

    Public Shared ReadOnly ContactPreferredPrimaryCommunicationValueDescriptor As BusinessEntityPropertyDescriptor = BusinessEntityPropertyDescriptor.GetPropertyDescriptor(Of PersonRelationship, String)(Function(pr) pr.ContactPreferredPrimaryCommunicationValue)
    <BusinessEntityPropertyDescriptor> Public ReadOnly Property ContactPreferredPrimaryCommunicationValue As String
        Get
            If ShouldUseWorkDetails() Then Return Me.Person.WorkPrimaryCommunicationValue
            Return Me.Person.PersonalPrimaryCommunicationValue
        End Get
    End Property

    ''' <summary>
    ''' Maps to the PersonID column, which GetSaveBuilder marks as a primary-key column.
    ''' </summary>
    <BusinessEntityPropertyDescriptor(SqlDbType.UniqueIdentifier, DatabaseColumnName:="PersonID")>
    Public ReadOnly Property Person As Person
        <DebuggerStepThrough()>
        Get
            Return m_Person
        End Get
    End Property

    Public MustOverride ReadOnly Property RelationshipType As String
    Public MustOverride ReadOnly Property RelationshipAlias As String

#End Region

#Region "Behavioural Methods/ Functions / Subs"

#Region "Email Recipient & Container Object Behaviours"

    ''' <summary>
    ''' The result is Nothing when the recipient's parent is not this Person, so callers can ask
    ''' every relationship and keep only those that answer.
    ''' </summary>
    Public Function CalculateEmailRecipientRelationshipType(emailRecipient As EmailRecipient) As EmailRecipient.EmailSource?
        If Not EmailRecipient.ObjectEquality(Me.Person, emailRecipient.ParentObject) Then Return Nothing

        Return GetEmailSourceType()
    End Function

    Public Function CalculateEmailRecipientRelationshipDescription(emailRecipientWithContainer As EmailRecipientWithContainer) As String
        If Not EmailRecipient.ObjectEquality(Me.Person, emailRecipientWithContainer.EmailSourceObject) Then Return Nothing

        Dim specialAdditions = GetEmailRelationshipSpecialAdditions(emailRecipientWithContainer.EmailRecipient)
        ' Empty parts are dropped before joining: "Mother" with no additions gives "Mother", with
        ' "Emergency" gives "Mother - Emergency", and with both empty gives an empty string.
        Return String.Join(" - ", {Me.RelationshipDescription, specialAdditions}.Where(Function(s) Not String.IsNullOrEmpty(s)))
    End Function

    Public Function GetEmailRecipientObjects() As IEnumerable(Of EmailRecipientWithContainer)
        Dim emailContainer = GetRelatedObjectAsContainer()
        ' A subclass with no related container yields no recipients.
        If emailContainer Is Nothing Then Return Enumerable.Empty(Of EmailRecipientWithContainer)()
        ' Select is deferred, so each enumeration asks the Person again and builds new wrappers,
        ' all sharing the one container.
        Return GetEmailRecipientsFromPerson().Select(Function(er) New EmailRecipientWithContainer(emailContainer, er))
    End Function

    Protected Overridable Function GetEmailRecipientsFromPerson() As IEnumerable(Of EmailRecipient)
        Return Me.Person.GetEmailContainers()
    End Function

    Public Function CalculateAssignedCategorySuffixes(emailRecipient As EmailRecipient) As EmailRecipientWithContainer.CategorySuffixType?
        ' The null-conditional operator lets a Nothing recipient reach ObjectEquality rather than
        ' throwing here.
        If Not EmailRecipient.ObjectEquality(Me.Person, emailRecipient?.ParentObject) Then Return Nothing

        Return GetAssignedCategorySuffixes(emailRecipient)
    End Function

    Protected Overridable Function GetAssignedCategorySuffixes(emailRecipient As EmailRecipient) As EmailRecipientWithContainer.CategorySuffixType
        Return EmailRecipientWithContainer.CategorySuffixType.None
    End Function

    Protected Overridable Function GetEmailRelationshipSpecialAdditions(emailRecipient As EmailRecipient) As String
        Return Nothing
    End Function

#End Region

    Protected Function ShouldUseWorkDetails() As Boolean
        ' Or evaluates both sides. Until the preference has been persisted this returns True, so
        ' unsaved entities show the Person's work details.
        Return Not Me.IsPropertyPersisted(PreferredCommunicationGroupDescriptor) Or Me.PreferredCommunicationGroup = PreferredCommunicationGroupEnum.WorkDetails
    End Function

    ''' <summary>
    ''' Override to provide a default return Description string.
    ''' </summary>
    Protected MustOverride Function GetDefaultDescription() As String

    Protected MustOverride Function GetRelatedObjectAsContainer() As IEmailRecipientContainer
    Protected MustOverride Function GetEmailSourceType() As EmailRecipient.EmailSource

    ''' <summary>
    ''' The IsSaving guard makes repeated or concurrent cancel calls no-ops; the base is cancelled
    ''' before the Person, mirroring the end-save order below.
    ''' </summary>
    Protected Overrides Sub CancelSaveEntityInternal()
        ' If we got a concurrent save request on the Person do nothing
        If Not Me.IsSaving Then Exit Sub

        ' Do all the stuff of the base class
        MyBase.CancelSaveEntityInternal()

        ' Cancel save of my antecedents
        Me.Person.CancelSaveEntity()
    End Sub

    Protected Overrides Sub EndSaveEntityInternal()
        ' If we got a concurrent save request on the Person do nothing
        If Not Me.IsSaving Then Exit Sub

        ' Do all the stuff of the base class
        MyBase.EndSaveEntityInternal()

        ' End save of my antecedents
        Me.Person.EndSaveEntity()
    End Sub

    ''' <summary>
    ''' And evaluates both flags; the Person's end-load call is reached only after the base has
    ''' finished its own end-load work.
    ''' </summary>
    Protected Overrides Sub EndLoadEntityInternal()
        ' Outside a load or reload this returns before the base and Person end-load calls.
        If Not Me.IsLoading And Not Me.IsReloading Then Return

        ' Do all the stuff of the base class
        MyBase.EndLoadEntityInternal()

        ' End load of my antecedents
        Me.Person.EndLoadEntity()
    End Sub

    Protected Shared Function GetContactsWithRelationshipToEntityCTE(relationshipTable As String, entityDescriptor As BusinessEntityPropertyDescriptor) As String
        Dim sb As New StringBuilder(128)
        sb.AppendFormat("cte_DistinctContacts AS").AppendLine()
        sb.AppendFormat("(").AppendLine()
        sb.AppendFormat(vbTab & "SELECT DISTINCT pr.{0} FROM {1} pr", PersonDescriptor.DatabaseColumnName, relationshipTable).AppendLine()
        sb.AppendFormat(vbTab & "WHERE pr.{0} = @{0}", entityDescriptor.DatabaseColumnName).AppendLine()
        sb.AppendFormat(")").AppendLine()

        Return sb.ToString()
    End Function

#If SERVERCODE Then
#Region "Data access"

    ''' <summary>
    ''' Shadows hides the base loader, so the member called depends on the static type at the call
    ''' site. The Person column is not mapped here.
    ''' </summary>
    Public Shared Shadows Function GetLoadBuilder(Of TRelationship As PersonRelationship)() As SqlLoadBuilderWithContext(Of TRelationship)
        Dim lb As SqlLoadBuilderWithContext(Of TRelationship) = OnSiteBusinessEntityBaseWithSavePattern.GetLoadBuilder3G(Of TRelationship)()

        ' These three columns go through the public setters, so loaded text is trimmed, validated
        ' and raises notifications like a user edit.
        lb.AddColumn(Of String, TRelationship)(DescriptionDescriptor, Sub(r As TRelationship, valueFromDatabase As String) r.Description = valueFromDatabase)
        lb.AddColumn(Of String, TRelationship)(Description2Descriptor, Sub(r As TRelationship, valueFromDatabase As String) r.Description2 = valueFromDatabase)
        lb.AddColumn(Of Boolean, TRelationship)(SameReturnRelationshipDescriptor, Sub(r As TRelationship, valueFromDatabase As Boolean) r.SameReturnRelationship = valueFromDatabase)
        ' This column writes the field directly, so loading it raises none of the contact-detail
        ' notifications the setter would.
        lb.AddColumn(Of PreferredCommunicationGroupEnum, TRelationship)(PreferredCommunicationGroupDescriptor, Sub(r As TRelationship, valueFromDatabase As PreferredCommunicationGroupEnum) r.m_PreferredCommunicationGroup = valueFromDatabase)

        Return lb.GetSelf()
    End Function

    Protected Overrides Function GetSaveBuilder() As SqlBuilder
        Dim sb As SqlBuilder = MyBase.GetSaveBuilder()

        Dim column As SqlBuilder.SqlSaveBuilderColumn
        ' PersonID is a key column of the relationship row, so changing the Person on a saved
        ' relationship changes the row's key.
        column = sb.AddColumn(PersonDescriptor, Me.Person.PrimaryKey)
        column.IsPrimaryKeyColumn = True

        ' Values are read through the getters, so a default description may be generated and
        ' stored at save time.
        AddPostSaveFunctionToColumn(sb.AddColumn(DescriptionDescriptor, Me.Description), DescriptionDescriptor)
        AddPostSaveFunctionToColumn(sb.AddColumn(Description2Descriptor, Me.Description2), Description2Descriptor)
        AddPostSaveFunctionToColumn(sb.AddColumn(SameReturnRelationshipDescriptor, Me.SameReturnRelationship), SameReturnRelationshipDescriptor)
        AddPostSaveFunctionToColumn(sb.AddColumn(PreferredCommunicationGroupDescriptor, Me.PreferredCommunicationGroup), PreferredCommunicationGroupDescriptor)

        ' Offline inserts get a single insert log entry, while AddPostSaveFunctionToColumn logs
        ' updates only for rows that are not Unsaved, so the two never both fire for one save.
        If OnSiteBusinessEntityBase.Connectivity.IsOffline And Me.PersistenceState = IPersistenceState.PersistenceStateEnum.Unsaved Then
            sb.AddPostSaveFunction(
                Function(sqlConn As SqlConnection, sqlTrans As SqlTransaction) OfflineSyncLog.InsertContactRelationshipReference(Me.DatabaseTableName(), Me, OfflineSyncLog.ActionEnum.Insert, sqlConn, sqlTrans))
        End If

        Return sb.GetSelf()
    End Function

    ''' <summary>
    ''' Protected so subclasses can attach the same per-column offline update logging to their own
    ''' columns; each entry records the column's descriptor.
    ''' </summary>
    Protected Sub AddPostSaveFunctionToColumn(sqlSaveBuilderColumn As SqlBuilder.SqlSaveBuilderColumn, propertyDescriptor As BusinessEntityPropertyDescriptor)
        If Me.PersistenceState <> IPersistenceState.PersistenceStateEnum.Unsaved And OnSiteBusinessEntityBase.Connectivity.IsOffline Then
            sqlSaveBuilderColumn.AddPostSaveFunction(
                Function(sqlConn As SqlConnection, sqlTrans As SqlTransaction) OfflineSyncLog.InsertContactRelationshipReference(
                    Me.DatabaseTableName(), Me, OfflineSyncLog.ActionEnum.Update, sqlConn, sqlTrans, propertyDescriptor))
        End If
    End Sub

    ''' <summary>
    ''' The return value adds the Person's save count to the base count.
    ''' </summary>
    Protected Overrides Function SaveAntecedences(sqlConn As SqlConnection, Optional sqlTrans As SqlTransaction = Nothing) As Integer
        SaveAntecedences = MyBase.SaveAntecedences(sqlConn, sqlTrans)

        ' Save the Person
        SaveAntecedences += Me.Person.SaveEntity(sqlConn, sqlTrans)
    End Function

    ''' <summary>
    ''' The delete is logged whatever the connectivity, unlike inserts and updates, which are logged
    ''' only offline.
    ''' </summary>
    Protected Overrides Function SaveDeleted(sqlConn As SqlConnection, Optional sqlTrans As SqlTransaction = Nothing) As Integer
        SaveDeleted = MyBase.SaveDeleted(sqlConn, sqlTrans)

        OfflineSyncLog.InsertContactRelationshipReference(Me.DatabaseTableName(), Me, OfflineSyncLog.ActionEnum.Delete, sqlConn, sqlTrans)
    End Function


#End Region
#End If

#End Region

#Region "Business Requirements"

    ''' <summary>
    ''' Validate the relationship.
    ''' </summary>
    Public Overrides Sub Validate()
        ' A Static local in an instance method is created once per entity on the first Validate;
        ' it copies Description2's maximum length but makes the value mandatory.
        Static staticDescription2Descriptor As New BusinessEntityPropertyDescriptor(Description2Descriptor.Name) With {
            .MaxLength = Description2Descriptor.MaxLength,
            .BusinessRequirement = ValidationRequirementEnum.Mandatory}

        MyBase.Validate()

        ' Reading through the getter may generate the default before it is checked.
        ValidateStringProperty(DescriptionDescriptor, Me.Description)
        ' A separate return relationship requires Description2, while a shared one uses the
        ' nullable descriptor; the field is read directly so the getter neither hides nor defaults
        ' it.
        ValidateStringProperty(If(Me.SameReturnRelationship, Description2Descriptor, staticDescription2Descriptor), m_Description2)
    End Sub

    ''' <summary>
    ''' Description2, SameReturnRelationship and PreferredCommunicationGroup are reported as unused,
    ''' creation audit fields as used, and everything else is left to the base rule. Being Shared
    ''' and Shadows, the rule is picked by type name, not overridden.
    ''' </summary>
    Protected Shared Shadows Function IsPropertyUsedInClass(propertyDescriptor As BusinessEntityPropertyDescriptor, intent As BusinessEntityBase.IsPropertyUsedIntentEnum) As Boolean
        If propertyDescriptor Is Description2Descriptor Then Return False
        If propertyDescriptor Is SameReturnRelationshipDescriptor Then Return False
        If propertyDescriptor Is PreferredCommunicationGroupDescriptor Then Return False
        If propertyDescriptor Is CreatedByDescriptor Then Return True
        If propertyDescriptor Is CreatedOnDescriptor Then Return True

        Return OnSiteBusinessEntityBaseWithSavePattern.IsPropertyUsedInClass(propertyDescriptor, intent)
    End Function

#End Region

#Region "Configuration Options"

#If SERVERCODE Then
    Public Shared Shadows Function Options() As PersonRelationshipOptions
        ' A Static local in a Shared method gives one options object per process, created on first
        ' call; Visual Basic guards that first initialisation with a lock.
        Static staticOptions As New PersonRelationshipOptions
        Return staticOptions
    End Function

    Public Class PersonRelationshipOptions : Inherits OnSiteBusinessEntityBase.OnSiteBusinessEntityBaseOptions

        ''' <summary>
        ''' The restricted constructor makes Options the usual way to get an instance outside this
        ''' assembly and its subclasses.
        ''' </summary>
        Protected Friend Sub New()
        End Sub

        ''' <summary>
        ''' The values are powers of two, so a code's Integer2 can carry several types: 5 means
        ''' Client and ServiceProvider.
        ''' </summary>
        Public Enum PersonRelationshipTypesEnum As Integer
            Client = 1
            Person = 2
            ServiceProvider = 4
            Other = 8

            ''' <summary>
            ''' No category selection. Separate domain.
            ''' </summary>
            Job = 16
        End Enum

        ''' <summary>
        ''' Inline domain
        ''' </summary>
        Public ReadOnly Property PersonRelationshipDescriptions As Domain
            Get
                Return GetDomain(DomainEnum.PersonRelationshipDescriptions)
            End Get
        End Property

        ''' <summary>
        ''' Gets all active codes for this domain.
        ''' </summary>
        Public Function GetActiveRelationshipDescriptionCodes() As List(Of Code)
            ' Only active codes are returned, in Sequence order;
            ' GetAllRelationshipDescriptionCodes also includes inactive ones.
            Return (From c In PersonRelationshipDescriptions.GetActiveCodes()
                    Order By c.Sequence).ToList()
        End Function

        Public Function GetAllRelationshipDescriptionCodes() As List(Of Code)
            Return (From c In PersonRelationshipDescriptions
                    Order By c.Sequence).ToList()
        End Function

#Region "Blank Code"
        Public Function GetBlankRelationshipDescriptionCode() As Code
            ' The same object is returned on every call, so any change a caller makes to it is
            ' seen by all later callers.
            Static staticBlankCode As New Code(Nothing, 0) With {.Field1 = " - - - No Description - - - "}
            Return staticBlankCode
        End Function
#End Region

#Region "Default Codes"

        Protected Function GetDefaultRelationshipCode(codeToFind As PersonRelationshipTypesEnum) As Code
            ' Returns the first active code, by Sequence, whose Integer2 contains the requested
            ' flag. A missing Integer2 becomes 0 and matches no type, and Nothing comes back when
            ' no code matches.
            Return GetActiveRelationshipDescriptionCodes().FirstOrDefault(Function(c) CType(c.Integer2.GetValueOrDefault(), PersonRelationshipTypesEnum).HasFlag(codeToFind))
        End Function

#End Region

    End Class

#End If

#End Region

#Region "Permissions - Authorisation"

    Protected Overrides Function IsPermissionRelevant(permissionAssister As PermissionAssister) As Boolean
        IsPermissionRelevant = MyBase.IsPermissionRelevant(permissionAssister)
        If Not IsPermissionRelevant Then Return False
#If CLIENTCODE Then
        ' Web requests also need the salesperson permission check on the Person; CType throws
        ' InvalidCastException if that Person is not a Contact.
        If permissionAssister.PermissionRequest.HasFlag(PermissionRequestEnum.Web) Then
            If Not Contact.AreSalespersonPermissionsRelevent(CType(Me.Person, Contact), permissionAssister, PermissionCodeEnum.PersonRelationshipGet, PermissionCodeEnum.PersonRelationshipSet) Then Return False
        End If
#End If
        Return True
    End Function

    Protected Overrides Function IsBusinessRuleCompliant(permissionAssister As PermissionAssister) As Boolean
        IsBusinessRuleCompliant = MyBase.IsBusinessRuleCompliant(permissionAssister)
        If Not IsBusinessRuleCompliant Then Return False

        ' Save requests are refused for relationships that a gateway synchronises inbound; reads
        ' and other requests still follow the base rule.
        If permissionAssister.PermissionRequest.HasFlag(PermissionRequestEnum.Save) AndAlso Me.SynchronisedByGateway.HasFlag(GatewayApplicationEnum.Inbound) Then Return False

        Return True
    End Function

#End Region
End Class
