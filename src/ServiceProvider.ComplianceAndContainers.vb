' Works out a service provider's compliance state and describes it in words, and supplies the
' names and keys it uses as a document container, message container and email-recipient container.
' ComplianceState is computed from ProblemState, OverrideRequirements and the
' StatutoryRequirements collection, and GetComplianceString switches on that same result to
' explain it. Email-recipient questions go to each entry in PersonRelationships, and the first
' relationship that answers wins. The contact-list methods fall back to GetPrimaryContact when no
' relationship matches, and GetDefectWorkReleasePeople falls back further to GetWorkReleasePeople.
' EmptyServiceProvider is one shared placeholder instance, created on first use and then reused.
Imports System.Text
Imports FenvoRix.Foundation

Partial Public Class ServiceProvider
    Inherits Organisation
    Implements IEmailRecipientContainer, IRootDocumentContainer

#Region " Static: Service Provider Compliance "
    ''' <summary>
    ''' The checks run in a fixed order of priority and the first match decides the result. A bad
    ''' problem state beats everything else. Any non-compliant requirement comes next, and
    ''' OverrideRequirements softens it to ComplianceLeeway. After that come leeway, then lead-up,
    ''' then Compliant. For example, one non-compliant and one lead-up requirement with the override
    ''' on gives ComplianceLeeway.
    ''' </summary>
    <BusinessEntityPropertyDescriptor>
    Public ReadOnly Property ComplianceState As ComplianceStateEnum
        Get
            ' IsNot compares references, so ProblemState counts as OK only when it is the same
            ' object as the configured OK code, not an equal copy.
            If ProblemState IsNot Options().EntityOkProblemStateCode Then
                Return ComplianceStateEnum.NonCompliant
            End If

            If StatutoryRequirements.Any(Function(sr) sr.IsNonCompliant) Then
                ' The override only changes the outcome for non-compliant requirements. Leeway and
                ' lead-up requirements are judged the same way whether or not it is set.
                If OverrideRequirements Then
                    Return ComplianceStateEnum.ComplianceLeeway
                End If

                Return ComplianceStateEnum.NonCompliant
            End If

            If StatutoryRequirements.Any(Function(sr) sr.IsInLeeway) Then
                Return ComplianceStateEnum.ComplianceLeeway
            End If

            If StatutoryRequirements.Any(Function(sr) sr.IsInLeadUp) Then
                Return ComplianceStateEnum.CompliantLeadUp
            End If

            Return ComplianceStateEnum.Compliant
        End Get
    End Property
#End Region

#Region " Fake Service Providers For Form Validation "
    ''' <summary>
    ''' Built once, on first read, and cached in _sharedInstance. Every caller gets the same object,
    ''' so any change made to it is seen by all callers.
    ''' </summary>
    Public Shared ReadOnly Property EmptyServiceProvider As ServiceProvider
        Get
            If _sharedInstance Is Nothing Then
                Dim serviceProviderKey As New DataKey(Of Guid)()
                serviceProviderKey.Element1 = serviceProviderKey.GetNewElement(ServiceProviderIDDescriptor, Guid.Empty)

                _sharedInstance = New ServiceProvider With {
                    .DataKey = serviceProviderKey,
                    .OrganisationName = "- - - No Service Provider - - -"
                }

            End If

            Return _sharedInstance
        End Get
    End Property
    Private Shared _sharedInstance As ServiceProvider
#End Region


    Public ReadOnly Property ServiceTypesByDescription As List(Of ServiceType)
        Get
            ' Builds a new list, sorted by Description, each time it is read. Changing the
            ' returned list does not change ServiceTypes.
            Return ServiceTypes.OrderBy(Function(st) st.Description).ToList()
        End Get
    End Property

    Public ReadOnly Property AssignedRegionDescriptionCommaDelimited As String
        Get
            Const delimiter As String = ", "
            ' Regions are sorted by Description and joined with ", ". With no regions, String.Join
            ' returns an empty string.
            Return String.Join(delimiter, Regions.OrderBy(Function(r) r.Description).Select(Function(r) r.Description))
        End Get
    End Property

#Region " ServiceTypes "
    <BusinessEntityPropertyDescriptor>
    Public ReadOnly Property ServiceTypesCommaDelimited() As String
        Get
            Return ServiceTypes.ToCommaSeperatedStringAscending(Function(x) x.Description)
        End Get
    End Property
#End Region

#Region " IRootDocumentContainer Implementation "
    Public Overrides ReadOnly Property DocumentContainerPrefix As String
        Get
            Return DOCUMENT_CONTAINER_PREFIX
        End Get
    End Property

    Public Overrides ReadOnly Property DocumentReferenceTable As String
        Get
            Return "ServiceProviderDocument"
        End Get
    End Property

    ''' <summary>
    ''' Computed on first read and then kept in m_DocumentDirectoryNumber for the life of this
    ''' instance. A database connection is opened only when no value is cached yet.
    ''' </summary>
    Public ReadOnly Property DocumentDirectoryNumber As Integer Implements IRootDocumentContainer.DocumentDirectoryNumber
        Get
            If Not m_DocumentDirectoryNumber.IsSet Then
                Using conn = OnSiteBusinessEntityBase.Connectivity.GetSqlConnection()
                    conn.Open()
                    ' CalculateDocumentDirectoryNumber receives the current offline flag and the
                    ' open connection. The connection is disposed as soon as the value is stored.
                    m_DocumentDirectoryNumber.Value = Me.CalculateDocumentDirectoryNumber(OnSiteBusinessEntityBase.Connectivity.IsOffline(), conn)
                End Using
            End If

            Return m_DocumentDirectoryNumber.Value
        End Get
    End Property

    Public Overrides Function GetPermissionAssister() As IDocumentContainer.DocumentPermissionAssister
        Return New ServiceProviderDocumentPermissionAssister
    End Function

#Region " Methods for IRootDocumentContainerExtensions "
    ''' <summary>
    ''' This method and the ones below give the IRootDocumentContainer extension methods the column,
    ''' sequence, key and table names they need for service providers.
    ''' </summary>
    Public Function GetDocumentDirectoryNumberDatabaseColumnName() As String Implements IRootDocumentContainer.GetDocumentDirectoryNumberDatabaseColumnName
        Return DocumentDirectoryNumberDescriptor.DatabaseColumnName
    End Function

    Public Function GetPrimaryKeyDatabaseTableName() As String Implements IRootDocumentContainer.GetPrimaryKeyDatabaseTableName
        Return ServiceProviderIDDescriptor.DatabaseColumnName
    End Function

    Public Function GetDocumentDirectoryNumberDatabaseSequence() As String Implements IRootDocumentContainer.GetDocumentDirectoryNumberDatabaseSequence
        Return "ServiceProviderDocumentDirectoryNumber"
    End Function

    Public Function GetPrimaryKeyValue() As Guid Implements IRootDocumentContainer.GetPrimaryKeyValue
        Return ServiceProviderID
    End Function

    ''' <summary>
    ''' Defers to the CalculateDocumentDirectory extension. That method presumably draws on the
    ''' directory number and the names supplied above.
    ''' </summary>
    Public Overrides Function GetDocumentDirectory() As String Implements IDocumentContainer.GetDocumentDirectory
        Return Me.CalculateDocumentDirectory()
    End Function

    Private Function GetDatabaseTableName() As String Implements IRootDocumentContainer.GetDatabaseTableName
        Return SERVICE_PROVIDER_DATABASE_TABLE
    End Function
#End Region
#End Region

#Region " MessageContainer "
    Public Overrides ReadOnly Property MessageContainerPrimaryKeyName As String
        Get
            ' Message references are keyed on the same ID column that the document container uses.
            Return ServiceProviderIDDescriptor.DatabaseColumnName
        End Get
    End Property

    Public Overrides ReadOnly Property MessageReferenceTable As String
        Get
            Return "ServiceProviderMessage"
        End Get
    End Property

    Public Overrides ReadOnly Property IsMessageContainerActive As Boolean
        Get
            ' Always True, so a service provider's message container is never treated as inactive.
            Return True
        End Get
    End Property
#End Region

#Region "IEmailReciepientContainer Implementation"
    Public Overrides ReadOnly Property IdentifyingString As String Implements IEmailRecipientContainer.IdentifyingString
        Get
            Return OrganisationPreferredName
        End Get
    End Property

    Public Function GenerateEmailRecipientsWithContainer() As IEnumerable(Of EmailRecipientWithContainer) Implements IEmailRecipientContainer.GenerateEmailRecipientsWithContainer
        ' Flattens each relationship's recipient objects, then adds the custom-control containers
        ' with Union. Union drops any item equal to one already produced, using the default
        ' equality of EmailRecipientWithContainer.
        Return PersonRelationships.SelectMany(Function(r) r.GetEmailRecipientObjects).Union(Me.GetCustomControlEmailContainers)
    End Function

    Public Function CalculateEmailRecipientRelationshipDescription(emailRecipient As EmailRecipientWithContainer) As String Implements IEmailRecipientContainer.CalculateEmailRecipientRelationshipDescription
        ' Asks each relationship in order and returns the first description that is not empty.
        ' Returns Nothing when no relationship recognises the recipient.
        For Each serviceProviderRelationship In Me.PersonRelationships
            Dim nullableRelationshipDescription = serviceProviderRelationship.CalculateEmailRecipientRelationshipDescription(emailRecipient)

            If Not String.IsNullOrEmpty(nullableRelationshipDescription) Then
                Return nullableRelationshipDescription
            End If
        Next

        Return Nothing
    End Function

    Public Function CalculateEmailRecipientRelationshipType(emailRecipientContainer As EmailRecipientWithContainer) As EmailRecipient.EmailSource Implements IEmailRecipientContainer.CalculateEmailRecipientRelationshipType
        ' Select is lazy, so relationships are asked only until one returns a value. That value
        ' wins, and NoContactType is the result when none does.
        Dim emailRelationshipType As EmailRecipient.EmailSource? = Me.PersonRelationships.Select(Function(r) r.CalculateEmailRecipientRelationshipType(emailRecipientContainer.EmailRecipient)).FirstOrDefault(Function(rt) rt.HasValue)

        If Not emailRelationshipType.HasValue Then
            Return EmailRecipient.EmailSource.NoContactType
        End If

        Return emailRelationshipType.Value
    End Function

    Public Function CalculateAssignedCategorySuffixes(emailRecipientWithContainer As EmailRecipientWithContainer) As EmailRecipientWithContainer.CategorySuffixType Implements IEmailRecipientContainer.CalculateAssignedCategorySuffixes

        ' Uses the same first-answer-wins pattern as the relationship type, with None as the
        ' default when no relationship assigns categories.
        Dim assignedCategories As EmailRecipientWithContainer.CategorySuffixType? = PersonRelationships.Select(Function(r) r.CalculateAssignedCategorySuffixes(emailRecipientWithContainer.EmailRecipient)).FirstOrDefault(Function(ac) ac.HasValue)

        If Not assignedCategories.HasValue Then
            Return EmailRecipientWithContainer.CategorySuffixType.None
        End If

        Return assignedCategories.Value
    End Function

    Public Overrides Function CalculateEmailRecipientEmailSource(emailContainer As EmailRecipient) As EmailRecipient.EmailSource
        ' This override throws every time it is called. Callers must not ask a service provider
        ' for an email source.
        Throw New NotImplementedException("Service Providers are not an emailable object.")
    End Function

    Public Overrides ReadOnly Property CustomControlValueDatabaseTable As String
        Get
            Return SERVICE_PROVIDER_CUSTOM_CONTROL_VALUE_DATABASE_TABLE
        End Get
    End Property

    ''' <summary>
    ''' Picks one contact through a series of fallbacks. First it takes a relationship flagged as
    ''' primary contact. If none, it takes the alphabetically first non-empty ContactFullName, then
    ''' the lowest non-empty work email, then the lowest Person.PrimaryKey. For example, with
    ''' unflagged contacts named "Zed" and "Amy", it returns Amy's person.
    ''' </summary>
    Public Function GetPrimaryContact() As Person
        ' This early return for an empty collection is what keeps the First() call in the last
        ' fallback from throwing.
        If Not PersonRelationships.Any Then
            Return Nothing
        End If

        Dim spr As PersonServiceProviderRelationship = PersonRelationships.FirstOrDefault(Function(r) r.IsPrimaryContact)

        If spr Is Nothing Then
            spr = PersonRelationships.Where(Function(c) Not c.ContactFullName.IsNullOrEmpty).OrderBy(Function(c) c.ContactFullName).FirstOrDefault()
        End If

        If spr Is Nothing Then
            spr = PersonRelationships.Where(Function(c) Not c.Person.WorkEmail.IsNullOrEmpty).OrderBy(Function(c) c.Person.WorkEmail).FirstOrDefault()
        End If

        If spr Is Nothing Then
            spr = PersonRelationships.OrderBy(Function(c) c.Person.PrimaryKey).First()
        End If

        Return spr.Person
    End Function


    ''' <summary>
    ''' Get People to be carbon copied on a WorkRelease email.
    ''' </summary>
    ''' <param name="forRegion">If supplied will only return **WorkRelease** CCers in supplied region.</param>
    Public Function GetWorkReleasePeople(Optional forRegion As Region = Nothing, Optional forServiceType As ServiceType = Nothing) As List(Of Person)

        ' Each relationship decides for itself whether it matches the optional region and service
        ' type, which may be Nothing.
        Dim people = (From r In Me.PersonRelationships
                      Where r.IsCarbonCopiedOnWorkRelease(forRegion, forServiceType)
                      Select r.Person).ToList

        'IF there's no CCers, at least send to primary contact.
        If people.IsNullOrEmpty Then
            ' The primary contact is added only if its work email is valid. The list can still
            ' come back empty, for example when there are no relationships or the primary
            ' contact's email is invalid.
            Dim primaryContact As Person = GetPrimaryContact()

            If primaryContact IsNot Nothing Then
                If primaryContact.WorkEmail.IsValidEmailAddress Then
                    people.Add(primaryContact)
                End If
            End If
        End If

        Return people
    End Function

    ''' <summary>
    ''' Get People to be carbon copied on a WorkRelease Defect email.
    ''' </summary>
    ''' <param name="forRegion">If supplied will only return "Carbon Copied On Work Release Defect Emails" where the region is set as "All Regions" or the supplied region.</param>
    Public Function GetDefectWorkReleasePeople(Optional forRegion As Region = Nothing, Optional forServiceType As ServiceType = Nothing) As List(Of Person)

        Dim people = (From r In Me.PersonRelationships
                      Where r.IsCarbonCopiedOnWorkReleaseDefect(forRegion, forServiceType)
                      Select r.Person).ToList

        If people.Any Then
            Return people
        End If

        ' When no defect CCers match, this falls back to the work-release CCers for the same
        ' forRegion and forServiceType.
        Return GetWorkReleasePeople(forRegion, forServiceType)
    End Function

    Public Function GetWhsContacts() As List(Of Person)
        ' WHS contacts must be flagged and must also have a valid work email, because the query
        ' filters on both.
        Dim people = (From r In Me.PersonRelationships
                      Where r.IsWhsContact And r.Person.WorkEmail.IsValidEmailAddress
                      Select r.Person).ToList

        If Not people.Any Then
            ' Uses the same primary-contact fallback as GetWorkReleasePeople, with the same email
            ' check, so the result can still be empty.
            Dim primaryContact As Person = GetPrimaryContact()

            If primaryContact IsNot Nothing Then
                If primaryContact.WorkEmail.IsValidEmailAddress Then
                    people.Add(primaryContact)
                End If
            End If
        End If

        Return people
    End Function
#End Region

#Region "Compliance"
    Public Function GetComplianceString() As String
        Dim complianceString As New StringBuilder()

        ' ComplianceState is read once here. Each branch then recounts the requirements to explain
        ' that state.
        Select Case Me.ComplianceState
            Case ComplianceStateEnum.Compliant
                complianceString.Append("This Service Provider is Compliant.")
            Case ComplianceStateEnum.CompliantLeadUp
                complianceString.Append("This Service Provider's Compliance will expire soon.")
            Case ComplianceStateEnum.ComplianceLeeway
                ' Leeway can come from the override alone, so this count may be zero. For example,
                ' with the override on and 2 expired requirements but none in leeway, the text is
                ' the heading plus only the "2 overriden expired" line.
                Dim leewayRequirementCount = Me.StatutoryRequirements.Where(Function(sr) sr.IsInLeeway).Count()

                complianceString.Append("This Service Provider is in the Compliance Leeway period because:")

                If leewayRequirementCount > 0 Then
                    complianceString.AppendLine().AppendFormat("{0}It has {1:N0} Statutory Requirement(s) in the Leeway Period.", ControlChars.Tab, leewayRequirementCount.ToString())
                End If

                If Me.OverrideRequirements Then
                    ' Override details are listed only when the override is set. These counts use
                    ' GetRequirementState rather than the flags that ComplianceState checks.
                    Dim uncollectedRequirementCount = Me.StatutoryRequirements.Where(Function(sr) sr.GetRequirementState() = ServiceProvider.StatutoryRequirement.RequirementStateEnum.Uncollected).Count()
                    Dim expiredRequirementCount = Me.StatutoryRequirements.Where(Function(sr) sr.GetRequirementState() = ServiceProvider.StatutoryRequirement.RequirementStateEnum.Expired).Count()

                    If uncollectedRequirementCount > 0 Then
                        complianceString.AppendLine().AppendFormat("{0}It has {1:N0} overriden uncollected Statutory Requirement(s).", ControlChars.Tab, uncollectedRequirementCount.ToString)
                    End If

                    If expiredRequirementCount > 0 Then
                        complianceString.AppendLine().AppendFormat("{0}It has {1:N0} overriden expired Statutory Requirement(s).", ControlChars.Tab, expiredRequirementCount.ToString)
                    End If
                End If

            Case ComplianceStateEnum.NonCompliant
                ' Every reason line is tab-indented and sits on its own line after the heading.
                Dim uncollectedRequirementCount = Me.StatutoryRequirements.Where(Function(sr) sr.GetRequirementState() = ServiceProvider.StatutoryRequirement.RequirementStateEnum.Uncollected).Count()
                Dim expiredRequirementCount = Me.StatutoryRequirements.Where(Function(sr) sr.GetRequirementState() = ServiceProvider.StatutoryRequirement.RequirementStateEnum.Expired).Count()

                complianceString.Append("This Service Provider is Non-Compliant because:")

                ' Uses the same reference comparison as ComplianceState, so this line appears
                ' exactly when the problem-state branch decided the result.
                If Me.ProblemState IsNot Options().EntityOkProblemStateCode Then
                    complianceString.AppendLine().AppendFormat("{0}It is in the '{1}' Problem State", ControlChars.Tab, Me.ProblemState.Field1)
                End If

                ' When the override is set, the uncollected and expired lines are left out,
                ' because the override moves those requirements into leeway. In that case a
                ' non-compliant result here is explained only by the problem state.
                If uncollectedRequirementCount > 0 And Not Me.OverrideRequirements Then
                    complianceString.AppendLine().AppendFormat("{0}It has {1:N0} uncollected Statutory Requirement(s).", ControlChars.Tab, uncollectedRequirementCount.ToString)
                End If

                If expiredRequirementCount > 0 And Not Me.OverrideRequirements Then
                    complianceString.AppendLine().AppendFormat("{0}It has {1:N0} expired Statutory Requirement(s).", ControlChars.Tab, expiredRequirementCount.ToString)
                End If
        End Select

        Return complianceString.ToString()
    End Function

#End Region

    Public Function GetWorkReleaseNotificationPreference() As JobActivity.WorkReleaseNotificationOptionEnum
        ' Uses the service provider's own preference when one is set. When it is Nothing, falls
        ' back to the system-wide WorkReleaseNotification option.
        Return If(WorkReleaseNotificationPreference, SMSApi.Options().WorkReleaseNotification)
    End Function

    Public Sub RevertOverrideRequirementsLastUpdatedBy(lastUpdatedBy As String)
        ' Writes the backing field directly, which restores the override audit value without going
        ' through the property.
        Me.m_OverrideRequirementsLastUpdatedBy = lastUpdatedBy
    End Sub

    Public Sub RevertOverrideRequirementsLastUpdatedOn(lastUpdatedOn As Date)
        ' Restores the override audit time in the same way, by writing the backing field directly.
        Me.m_OverrideRequirementsLastUpdatedTime = lastUpdatedOn
    End Sub

    Public Function AreRegionsInstantiated() As Boolean
        ' Tests the backing field rather than reading Regions, so callers can find out whether
        ' regions are loaded without touching the property.
        Return (Me.m_Regions IsNot Nothing)
    End Function

    Protected Overrides Function GetNewPostalAddress() As Address
        Return New ServiceProviderPostalAddress
    End Function

    Protected Overrides Function GetNewWorkAddress() As Address
        ' The work address is editable offline only when both the descriptor and this class allow
        ' offline editing.
        Return New ServiceProviderWorkAddress(Contact.WorkAddressDescriptor.EditableOffline And IsClassEditableOffline())
    End Function

End Class
