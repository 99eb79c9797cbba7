' Holds the validation and permission rules for a person record. Validate checks this person's
' fields and logon-name uniqueness, and GetDataValidationSubCollections adds any relationship
' collections that are loaded so they are validated too. IsPropertyUsedInClass decides which
' inherited properties apply to a person. IsPermissionRelevant and IsBusinessRuleCompliant answer
' permission requests, with the five cached name sets locking fields on records synchronised by a
' gateway. Each override calls its base first, so the Contact rules apply before the person rules,
' and a False from the base ends the check at once.
Imports FenvoRix.Foundation

<ClassPermissionToken(PermissionCodeEnum.DoNotNotify)>
<ClassPermissionToken(PermissionCodeEnum.NotConnectedToAccountingApplication)>
<ClassPermissionToken(PermissionCodeEnum.NotInvolvedInSchedule)>
<ClassPermissionToken(PermissionCodeEnum.NotInvolvedInOtherSchedule)>
<ClassPermissionToken(PermissionCodeEnum.NotInvolvedInBacktoBackWorkOrderArrangement)>
<ClassPermissionToken(PermissionCodeEnum.NotInvolvedInPurchasing)>
Partial Public Class Person
    Inherits Contact
    Implements IEmailRecipientContainer, IRootDocumentContainer

    ''' <summary>
    ''' Builds on the base list of child collections to validate, adding one descriptor/collection
    ''' pair for each of the four person relationship collections that is present.
    ''' </summary>
    Protected Overrides Function GetDataValidationSubCollections() As IEnumerable(Of Tuple(Of BusinessEntityPropertyDescriptor, IEnumerable(Of BusinessEntityBase)))
        Dim result = MyBase.GetDataValidationSubCollections().ToList()

        ' Each test reads the backing field, not the property, so a collection whose field is
        ' still Nothing adds no pair and its members are not validated here.
        If Me.m_PersonClientRelationships IsNot Nothing Then result.Add(New Tuple(Of BusinessEntityPropertyDescriptor, IEnumerable(Of BusinessEntityBase))(Me.PersonClientRelationshipsDescriptor, Me.PersonClientRelationships))
        If Me.m_PersonPersonRelationships IsNot Nothing Then result.Add(New Tuple(Of BusinessEntityPropertyDescriptor, IEnumerable(Of BusinessEntityBase))(Me.PersonPersonRelationshipsDescriptor, Me.PersonPersonRelationships))
        If Me.m_PersonOtherRelationships IsNot Nothing Then result.Add(New Tuple(Of BusinessEntityPropertyDescriptor, IEnumerable(Of BusinessEntityBase))(Me.PersonOtherRelationshipsDescriptor, Me.PersonOtherRelationships))
        If Me.m_PersonServiceProviderRelationships IsNot Nothing Then result.Add(New Tuple(Of BusinessEntityPropertyDescriptor, IEnumerable(Of BusinessEntityBase))(Me.PersonServiceProviderRelationshipsDescriptor, Me.PersonServiceProviderRelationships))

        Return result
    End Function

    ''' <summary>
    ''' Runs the Contact checks first, then the person's own fields. Errors are recorded per
    ''' property through the Validate* helpers and SetError rather than returned.
    ''' </summary>
    Public Overrides Sub Validate()
        MyBase.Validate()

        ' Both logon names are checked against every other user, and each call ends in the
        ' ordinary string check, so they are not listed again with the plain string properties
        ' below.
        Me.ValidateUnique(Me.LogonNameDescriptor, Me.LogonName)
        Me.ValidateUnique(Me.WindowsLogonNameDescriptor, Me.WindowsLogonName)

        Me.ValidateStringProperty(Me.FirstNameDescriptor, Me.FirstName)
        Me.ValidateStringProperty(Me.MiddleNamesDescriptor, Me.MiddleNames)
        Me.ValidateStringProperty(Me.LastNameDescriptor, Me.LastName)
        Me.ValidateStringProperty(Me.JobDescriptionDescriptor, Me.JobDescription)
        ' The personal email goes through the email check rather than the plain string check used
        ' for the fax, mobile and phone numbers around it.
        Me.ValidateEmailProperty(Me.PersonalEmailDescriptor, Me.PersonalEmail)
        Me.ValidateStringProperty(Me.PersonalFaxDescriptor, Me.PersonalFax)
        Me.ValidateStringProperty(Me.PersonalMobileDescriptor, Me.PersonalMobile)
        Me.ValidateStringProperty(Me.PersonalPhoneDescriptor, Me.PersonalPhone)
        Me.ValidateStringProperty(Me.CompanyNameDescriptor, Me.CompanyName)
        Me.ValidateStringProperty(Me.HonorificDescriptor, Me.Honorific)
        Me.ValidateDateProperty(Me.DateOfBirthDescriptor, Me.DateOfBirth)

        ' The address is validated only when its backing field holds one. It validates its own
        ' fields first, and is then checked as a property of this person.
        If Me.m_PersonalAddress IsNot Nothing Then
            Me.PersonalAddress.Validate()
            Me.ValidateAddressProperty(Me.PersonalAddressDescriptor, Me.PersonalAddress)
        End If
    End Sub


    ''' <summary>
    ''' Checks only properties that are persisted and only when User.AllUsers is available. A match
    ''' is any other user object whose logon name of the same kind (its Windows logon name for WindowsLogonName) equals the value, ignoring case under the
    ''' invariant culture. Users sharing this PersonID are excluded, so a person's own user record
    ''' never counts as a duplicate. For example, with the default message and FriendlyName "Logon
    ''' Name", the error reads "Logon Name is not unique."
    ''' </summary>
    Private Sub ValidateUnique(ByVal propertyDescriptor As BusinessEntityPropertyDescriptor, ByVal stringToValidate As String, Optional ByVal customErrorMessage As String = " is not unique", Optional showExistingItem As Boolean = False)
        If Me.IsPropertyPersisted(propertyDescriptor) Then
            Dim users = User.AllUsers

            If users IsNot Nothing Then
                If Not String.IsNullOrEmpty(stringToValidate) Then
                    ' A user counts as a clash only when all three tests hold: it is a different
                    ' object, its matching logon name is equal ignoring case, and it belongs to a
                    ' different PersonID.
                    Dim e = users.FirstOrDefault(Function(u As User) u IsNot Me _
                                                                        AndAlso String.Equals(If(propertyDescriptor Is Me.WindowsLogonNameDescriptor, u.WindowsLogonName, u.LogonName), stringToValidate, StringComparison.InvariantCultureIgnoreCase) _
                                                                        AndAlso u.PersonID <> Me.PersonID)
                    If e IsNot Nothing Then
                        ' The existing user's FullName is added only when showExistingItem is
                        ' True. Validate never passes that argument, so its errors never name the
                        ' other user.
                        Me.SetError(propertyDescriptor, propertyDescriptor.FriendlyName & customErrorMessage & If(showExistingItem = True, e.FullName, String.Empty) & ".")
                    Else
                        ' A unique value still passes through the general string check, so rules
                        ' such as length limits on the descriptor are applied as well.
                        Me.ValidateStringProperty(propertyDescriptor, stringToValidate)
                    End If
                Else
                    ' A null or empty value skips the user lookup and is validated as an empty
                    ' string, so required-field rules still report it.
                    Me.ValidateStringProperty(propertyDescriptor, String.Empty)
                End If
            End If
        End If
    End Sub

    ''' <summary>
    ''' Shadows the Contact version with a fixed answer for a set of descriptors, matched by
    ''' reference. The first eight return False, hiding user, logon, sync and manager properties
    ''' from a person. The next eighteen return True whatever the intent. For example,
    ''' ManagerDescriptor gives False and Contact.WorkEmailDescriptor gives True. Any other
    ''' descriptor falls through to Contact.IsPropertyUsedInClass with the same intent.
    ''' </summary>
    Protected Shared Shadows Function IsPropertyUsedInClass(ByVal propertyDescriptor As BusinessEntityPropertyDescriptor, ByVal intent As BusinessEntityBase.IsPropertyUsedIntentEnum) As Boolean
        Return If(propertyDescriptor Is Person.IsOnSiteUserDescriptor, False,
               If(propertyDescriptor Is Person.LogonNameDescriptor, False,
               If(propertyDescriptor Is Person.LastLogonDescriptor, False,
               If(propertyDescriptor Is Person.LastSyncDataToServerDescriptor, False,
               If(propertyDescriptor Is Person.LastSyncFilesToServerDescriptor, False,
               If(propertyDescriptor Is Person.LastSyncDataToOfflineDescriptor, False,
               If(propertyDescriptor Is Person.LastSyncFilesToOfflineDescriptor, False,
               If(propertyDescriptor Is Person.ManagerDescriptor, False,
               If(propertyDescriptor Is OnSiteBusinessEntityBaseWithSavePattern.CreatedByDescriptor, True,
               If(propertyDescriptor Is OnSiteBusinessEntityBaseWithSavePattern.CreatedOnDescriptor, True,
               If(propertyDescriptor Is Contact.PostalAddressDescriptor, True,
               If(propertyDescriptor Is Contact.ProblemStateDescriptor, True,
               If(propertyDescriptor Is Contact.ProblemStateDomainNumberDescriptor, True,
               If(propertyDescriptor Is Contact.ProblemStateLastUpdatedByDescriptor, True,
               If(propertyDescriptor Is Contact.ProblemStateLastUpdatedOnDescriptor, True,
               If(propertyDescriptor Is Contact.ReferralSourceDescriptor, True,
               If(propertyDescriptor Is Contact.SalespersonDescriptor, True,
               If(propertyDescriptor Is BusinessEntityBase.SynchronisedByGatewayDescriptor, True,
               If(propertyDescriptor Is Contact.WorkAddressDescriptor, True,
               If(propertyDescriptor Is Contact.WorkDirectDescriptor, True,
               If(propertyDescriptor Is Contact.WorkEmailDescriptor, True,
               If(propertyDescriptor Is Contact.WorkFaxDescriptor, True,
               If(propertyDescriptor Is Contact.WorkMobileDescriptor, True,
               If(propertyDescriptor Is Contact.WorkPhoneDescriptor, True,
               If(propertyDescriptor Is Contact.WorkPrimaryCommunicationMethodDescriptor, True,
               If(propertyDescriptor Is Contact.CommentDescriptor, True, Contact.IsPropertyUsedInClass(propertyDescriptor, intent)))))))))))))))))))))))))))
    End Function

    ''' <summary>
    ''' Returns the names of properties that may not be changed while the person is synchronised by
    ''' this gateway. IsBusinessRuleCompliant looks up the requested property name in it.
    ''' </summary>
    Private Shared Function GetGatewayBusinessCraftUnSettableProperties() As HashSet(Of String)
        ' The Static local survives between calls, so the set is built on the first call and the
        ' same instance is returned afterwards.
        Static finalResult As HashSet(Of String)

        If finalResult Is Nothing Then
            Dim newSet = New HashSet(Of String)

            Dim addToHashSet = Sub(propertyDescriptor As BusinessEntityPropertyDescriptor)
                                   newSet.Add(propertyDescriptor.Name)
                               End Sub

            addToHashSet(Person.FirstNameDescriptor)
            addToHashSet(Person.MiddleNamesDescriptor)
            addToHashSet(Person.LastNameDescriptor)
            addToHashSet(Person.FullNameDescriptor)

            addToHashSet(Person.PersonalAddressDescriptor)
            addToHashSet(Person.WorkAddressDescriptor)

            addToHashSet(Person.PersonalEmailDescriptor)
            addToHashSet(Person.PersonalFaxDescriptor)
            addToHashSet(Person.PersonalMobileDescriptor)
            addToHashSet(Person.PersonalPhoneDescriptor)
            addToHashSet(Person.PostalAddressDescriptor)

            addToHashSet(Person.CompanyNameDescriptor)
            addToHashSet(Person.JobDescriptionDescriptor)
            addToHashSet(Person.WorkUrlDescriptor)
            addToHashSet(Person.SalespersonDescriptor)
            addToHashSet(Person.HonorificDescriptor)
            addToHashSet(Person.IsManagerDescriptor)
            addToHashSet(Person.ManagerDescriptor)
            addToHashSet(Person.WorkDirectDescriptor)
            addToHashSet(Person.WorkEmailDescriptor)
            addToHashSet(Person.WorkFaxDescriptor)
            addToHashSet(Person.WorkMobileDescriptor)
            addToHashSet(Person.WorkPhoneDescriptor)
            addToHashSet(Person.DateOfBirthDescriptor)
            addToHashSet(Person.WorkflowsDescriptor)
            addToHashSet(Person.ContactCategoriesDescriptor)
            addToHashSet(Person.PersonSubscriptionsDescriptor)
            addToHashSet(Person.PersonServiceProviderRelationshipsDescriptor)
            addToHashSet(Person.JobEnquiriesDescriptor)
            addToHashSet(Person.ReferralSourceDescriptor)

            addToHashSet(Person.MessageContainerShortDescriptionDescriptor)
            ' The set is assigned only after all names are added, so finalResult never holds a
            ' half-filled set.
            finalResult = newSet
        End If

        Return finalResult
    End Function

    ''' <summary>
    ''' Same role as the set above for a second gateway: fourteen names, mostly name and
    ''' contact-number fields.
    ''' </summary>
    Private Shared Function GetGatewaySapEcmZaldatecUnSettableProperties() As HashSet(Of String)
        ' A Static initializer runs once, so the descriptor names are read and the set is built
        ' only on the first call.
        Static finalResult As HashSet(Of String) = New HashSet(Of String) From {Person.FirstNameDescriptor.Name,
                                                                            Person.MiddleNamesDescriptor.Name,
                                                                            Person.LastNameDescriptor.Name,
                                                                            Person.WorkMobileDescriptor.Name,
                                                                            Person.WorkEmailDescriptor.Name,
                                                                            Person.WorkDirectDescriptor.Name,
                                                                            Person.HonorificDescriptor.Name,
                                                                            Person.PersonalPhoneDescriptor.Name,
                                                                            Person.PersonalMobileDescriptor.Name,
                                                                            Person.PersonalFaxDescriptor.Name,
                                                                            Person.PersonalEmailDescriptor.Name,
                                                                            Person.WorkPhoneDescriptor.Name,
                                                                            Person.WorkFaxDescriptor.Name,
                                                                            Person.FullNameDescriptor.Name}

        Return finalResult
    End Function

    ''' <summary>
    ''' This gateway locks six fields: honorific, the three name parts, personal mobile and personal
    ''' email. Work fields stay editable through this check.
    ''' </summary>
    Private Shared Function GetGatewayCalberoInfinityUnSettableProperties() As HashSet(Of String)
        Static finalResult As HashSet(Of String) = New HashSet(Of String) From {Person.HonorificDescriptor.Name,
                                                                                 Person.FirstNameDescriptor.Name,
                                                                                 Person.MiddleNamesDescriptor.Name,
                                                                                 Person.LastNameDescriptor.Name,
                                                                                 Person.PersonalMobileDescriptor.Name,
                                                                                 Person.PersonalEmailDescriptor.Name}
        Return finalResult
    End Function

    ''' <summary>
    ''' Holds the same eight names as the set for the next gateway. Each gateway keeps its own set,
    ''' so one list can change without affecting the other.
    ''' </summary>
    Private Shared Function GetGatewayAchieveZohoUnSettableProperties() As HashSet(Of String)
        Static finalResult As HashSet(Of String) = New HashSet(Of String) From {Person.HonorificDescriptor.Name,
                                                                                 Person.FirstNameDescriptor.Name,
                                                                                 Person.LastNameDescriptor.Name,
                                                                                 Person.PersonalPhoneDescriptor.Name,
                                                                                 Person.PersonalMobileDescriptor.Name,
                                                                                 Person.PersonalEmailDescriptor.Name,
                                                                                 Person.WorkMobileDescriptor.Name,
                                                                                 Person.WorkEmailDescriptor.Name}
        Return finalResult
    End Function

    Private Shared Function GetGatewayJalretorUnSettableProperties() As HashSet(Of String)
        Static finalResult As HashSet(Of String) = New HashSet(Of String) From {Person.HonorificDescriptor.Name,
                                                                                 Person.FirstNameDescriptor.Name,
                                                                                 Person.LastNameDescriptor.Name,
                                                                                 Person.PersonalPhoneDescriptor.Name,
                                                                                 Person.PersonalMobileDescriptor.Name,
                                                                                 Person.PersonalEmailDescriptor.Name,
                                                                                 Person.WorkMobileDescriptor.Name,
                                                                                 Person.WorkEmailDescriptor.Name}
        Return finalResult
    End Function

    ''' <summary>
    ''' A permission is relevant only when the base agrees and the permission ID equals the one code
    ''' that ContactPermissions picks for this person.
    ''' </summary>
    Protected Overrides Function IsPermissionRelevant(ByVal permissionAssister As PermissionAssister) As Boolean
        If Not MyBase.IsPermissionRelevant(permissionAssister) Then Return False

        Dim permissionCode As PermissionCodeEnum? = ContactPermissions.GetRelevantPermission_Person(Me, permissionAssister)
        ' The nullable enum's ToString gives the member name. If the chosen code is DoNotNotify,
        ' only a permission whose PermissionId is "DoNotNotify" is relevant. A Nothing code makes
        ' every permission irrelevant.
        Return permissionCode IsNot Nothing AndAlso String.Equals(permissionAssister.Permission.PermissionId, permissionCode.ToString)
    End Function

    ''' <summary>
    ''' A request can carry several flags. Each flagged block below may deny it, and the request is
    ''' allowed only if it passes all of them and the final relate/unrelate test.
    ''' </summary>
    Protected Overrides Function IsBusinessRuleCompliant(ByVal permissionAssister As PermissionAssister) As Boolean
        If Not MyBase.IsBusinessRuleCompliant(permissionAssister) Then Return False

        If permissionAssister.PermissionRequest.HasFlag(PermissionRequestEnum.Change) Then
            ' Any Change request is refused while offline, even though IsClassEditableOffline
            ' returns True for this class.
            If OnSiteBusinessEntityBase.Connectivity.IsOffline Then
                Return False
            End If

            ' Editing is refused when any service provider relationship is synchronised by one of
            ' these three gateways. Or evaluates all three Contains calls for each relationship.
            If Me.PersonServiceProviderRelationships.Any(Function(spr) spr.SynchronisedByGateway.Contains(GatewayApplicationEnum.ClientPortal) _
                                    Or spr.SynchronisedByGateway.Contains(GatewayApplicationEnum.BusinessCraft) _
                                    Or spr.SynchronisedByGateway.Contains(GatewayApplicationEnum.SapEcmZaldatec)) Then
                Return False
            End If
        End If

        ' ChangeProperty requests arrive as PropertyPermissionAssister, so the cast exposes the
        ' proposed value and whether it was set.
        If permissionAssister.PermissionRequest.HasFlag(PermissionRequestEnum.ChangeProperty) Then
            Dim propertyAssister = CType(permissionAssister, PropertyPermissionAssister)

            ' Each gateway check needs both conditions: this person is synchronised by that
            ' gateway, and the property name is in that gateway's set. For example, a person
            ' synchronised only by the six-name gateway cannot change PersonalMobile but can
            ' change WorkMobile.
            If Me.SynchronisedByGateway.Contains(GatewayApplicationEnum.BusinessCraft) AndAlso
                GetGatewayBusinessCraftUnSettableProperties.Contains(permissionAssister.Name) Then
                Return False
            End If

            If Me.SynchronisedByGateway.Contains(GatewayApplicationEnum.SapEcmZaldatec) AndAlso
                GetGatewaySapEcmZaldatecUnSettableProperties.Contains(permissionAssister.Name) Then
                Return False
            End If

            If Me.SynchronisedByGateway.Contains(GatewayApplicationEnum.CalberoInfinity) AndAlso
                GetGatewayCalberoInfinityUnSettableProperties.Contains(permissionAssister.Name) Then
                Return False
            End If

            If Me.SynchronisedByGateway.Contains(GatewayApplicationEnum.AchieveZoho) AndAlso
                GetGatewayAchieveZohoUnSettableProperties.Contains(permissionAssister.Name) Then
                Return False
            End If

            If Me.SynchronisedByGateway.Contains(GatewayApplicationEnum.Jalretor) AndAlso
                GetGatewayJalretorUnSettableProperties.Contains(permissionAssister.Name) Then
                Return False
            End If

            ' IsOnSiteUser has extra rules that depend on the direction of the change. If no value
            ' is set, neither branch applies and the change is allowed.
            If String.Equals(permissionAssister.Name, Person.IsOnSiteUserDescriptor.Name) Then
                If propertyAssister.IsValueSet And Object.Equals(propertyAssister.Value, True) Then
                    ' Setting the flag to True is refused for anyone with a service provider
                    ' relationship, or for anyone synchronised by any gateway at all, not only the
                    ' five listed above.
                    If Me.PersonServiceProviderRelationships.Any() Then
                        Return False
                    ElseIf Me.SynchronisedByGateway <> GatewayApplicationEnum.NotSet Then
                        Return False
                    End If

                ElseIf propertyAssister.IsValueSet And Object.Equals(propertyAssister.Value, False) Then
                    'Check that the Person is not a User before they are unflagged as an OnSite User.
                    If Not Me.CanBeUnflaggedAsUser Then
                        Return False
                    End If
                End If
            End If
        End If

        ' For additions, all new children are refused while the person is synchronised by this
        ' gateway. The checks below apply only to the named collections.
        If permissionAssister.PermissionRequest.HasFlag(PermissionRequestEnum.AddNewChildToChildCollection) Then
            If Me.SynchronisedByGateway.Contains(GatewayApplicationEnum.BusinessCraft) Then Return False

            Dim propertyAssister = CType(permissionAssister, PropertyPermissionAssister)
            ' Looks up the descriptor for the requested collection by name. An unknown name gives
            ' Nothing, which matches no branch below, so the addition is allowed.
            Dim propertyDescriptor = IDictionary_Of.GetValueOrDefault(BusinessEntityPropertyDescriptor.GetPropertyDescriptors(Me.GetType), permissionAssister.Name)

            ' The value may be either the Job itself or a PersonJobEnquiry wrapping it. Any other
            ' type is refused.
            If propertyDescriptor Is Me.JobEnquiriesDescriptor And propertyAssister.IsValueSet Then
                Dim enquiryJob As Job = TryCast(propertyAssister.Value, Job)
                If enquiryJob Is Nothing Then
                    Dim jobEnquiry As PersonJobEnquiry = TryCast(propertyAssister.Value, PersonJobEnquiry)
                    If jobEnquiry Is Nothing Then
                        Return False
                    Else
                        enquiryJob = jobEnquiry.Job
                    End If
                End If

                ' Refused when no job can be found, or when an enquiry already refers to the same
                ' Job object. The match is by reference, so a separate instance of the same job
                ' would not count as a duplicate.
                If enquiryJob Is Nothing OrElse Me.JobEnquiries.Any(Function(enquiry As PersonJobEnquiry) enquiry.Job Is enquiryJob) Then
                    Return False
                End If
            End If

            ' Same pattern for clients: a Client or a PersonClientRelationship is accepted, and a
            ' client already linked by reference is refused.
            If propertyDescriptor Is Me.PersonClientRelationshipsDescriptor AndAlso propertyAssister.IsValueSet Then
                Dim relatedClient As Client = TryCast(propertyAssister.Value, Client)
                If relatedClient Is Nothing Then
                    Dim clientRelationship As PersonClientRelationship = TryCast(propertyAssister.Value, PersonClientRelationship)
                    If clientRelationship Is Nothing Then
                        Return False
                    Else
                        relatedClient = clientRelationship.Client
                    End If
                End If

                If relatedClient Is Nothing OrElse Me.PersonClientRelationships.Any(Function(relationship As PersonClientRelationship) relationship.Client Is relatedClient) Then
                    Return False
                End If
            End If

            ' For job relationships, a value of any other type leaves relatedJob as Nothing, so it
            ' is refused by the check below rather than by an early return.
            If propertyDescriptor Is Me.PersonJobRelationshipsDescriptor And propertyAssister.IsValueSet Then
                Dim relatedJob As Job = TryCast(propertyAssister.Value, Job)
                If relatedJob Is Nothing Then
                    Dim jobRelationship As PersonJobRelationship = TryCast(propertyAssister.Value, PersonJobRelationship)
                    If jobRelationship Is Nothing = False Then
                        relatedJob = jobRelationship.Job
                    End If
                End If

                If relatedJob Is Nothing OrElse Me.PersonJobRelationships.Any(Function(relationship As PersonJobRelationship) relationship.Job Is relatedJob) Then
                    Return False
                End If
            End If

            ' For person-to-person links, the related person is taken from Person2 when a
            ' relationship object is passed.
            If propertyDescriptor Is Me.PersonPersonRelationshipsDescriptor AndAlso propertyAssister.IsValueSet Then
                Dim relatedPerson As Person = TryCast(propertyAssister.Value, Person)
                If relatedPerson Is Nothing Then
                    Dim personRelationship As PersonPersonRelationship = TryCast(propertyAssister.Value, PersonPersonRelationship)
                    If personRelationship Is Nothing Then
                        Return False
                    Else
                        relatedPerson = personRelationship.Person2
                    End If
                End If

                ' Refused when the value is missing, when it is this same person (compared by
                ' PrimaryKey), or when that Person object is already linked.
                If relatedPerson Is Nothing OrElse relatedPerson.PrimaryKey = Me.PrimaryKey OrElse Me.PersonPersonRelationships.Any(Function(relationship As PersonPersonRelationship) relationship.Person2 Is relatedPerson) Then
                    Return False
                End If
            End If

            ' A person may have at most one service provider relationship, and on-site users may
            ' have none. Once one exists, further additions are refused.
            If propertyDescriptor Is Me.PersonServiceProviderRelationshipsDescriptor Then
                If Me.PersonServiceProviderRelationships.Any Then Return False
                If Me.IsOnSiteUser Then Return False
            End If
        End If

        ' Relating or unrelating existing children is refused under the same gateway that blocks
        ' new additions. Any other request that got this far is compliant.
        If permissionAssister.PermissionRequest.HasFlag(PermissionRequestEnum.RelateExistingChildToChildCollection) AndAlso Me.SynchronisedByGateway.Contains(GatewayApplicationEnum.BusinessCraft) Then
            Return False
        ElseIf permissionAssister.PermissionRequest.HasFlag(PermissionRequestEnum.UnRelateExistingChildFromChildCollection) AndAlso Me.SynchronisedByGateway.Contains(GatewayApplicationEnum.BusinessCraft) Then
            Return False
        Else
            Return True
        End If
    End Function

    ''' <summary>
    ''' Answers whether IsOnSiteUser may be cleared: only for a current on-site user whose PersonID
    ''' appears as the user in none of the three activity tables.
    ''' </summary>
    Private Function CanBeUnflaggedAsUser(Optional ByVal sqlConnection As Data.SqlClient.SqlConnection = Nothing) As Boolean
        If Not Me.IsOnSiteUser Then Return False

        ' The query gathers distinct non-null user IDs from the three activity tables into a CTE,
        ' then counts rows equal to this person's ID. UNION removes duplicates, so the count is 0
        ' or 1. For example, an ID found only in PersonActivity gives 1 and the method returns
        ' False.
        Dim sqlQuery As New System.Text.StringBuilder(256)
        sqlQuery.AppendLine("WITH UserIDs_CTE AS (")
        sqlQuery.AppendFormat("SELECT DISTINCT {0} FROM {1} WHERE {0} IS NOT NULL", Activity.UserDescriptor.DatabaseColumnName, "JobActivity").AppendLine()
        sqlQuery.AppendLine("UNION")
        sqlQuery.AppendFormat("SELECT DISTINCT {0} FROM {1} WHERE {0} IS NOT NULL", Activity.UserDescriptor.DatabaseColumnName, "PersonActivity").AppendLine()
        sqlQuery.AppendLine("UNION")
        sqlQuery.AppendFormat("SELECT DISTINCT {0} FROM {1} WHERE {0} IS NOT NULL)", Activity.UserDescriptor.DatabaseColumnName, "WorkflowTemplateActivity").AppendLine()
        ' The parameter is named after the PersonID column, and the same "@" plus column name is
        ' used when the parameter is added below.
        sqlQuery.AppendFormat("SELECT COUNT({0}) FROM UserIDs_CTE WHERE {0} = @{1}", Activity.UserDescriptor.DatabaseColumnName, Me.PersonIDDescriptor.DatabaseColumnName)

        ' Without a caller connection, a new one is opened and disposed here, and the method
        ' returns from inside the Using blocks.
        If sqlConnection Is Nothing Then
            Using _sqlConnection = OnSiteBusinessEntityBase.Connectivity.GetSqlConnection
                _sqlConnection.Open()
                Using sqlCmd = _sqlConnection.CreateCommand
                    sqlCmd.CommandText = sqlQuery.ToString
                    sqlCmd.Parameters.Add(New Data.SqlClient.SqlParameter("@" & Me.PersonIDDescriptor.DatabaseColumnName, Me.PersonID))
                    ' CInt converts the scalar COUNT. Only zero references lets the flag be
                    ' cleared.
                    Return CInt(sqlCmd.ExecuteScalar) = 0
                End Using
            End Using
        End If

        ' A caller-supplied connection is used as given and not opened or disposed here, so it
        ' must already be open.
        Using sqlCmd = sqlConnection.CreateCommand
            sqlCmd.CommandText = sqlQuery.ToString
            sqlCmd.Parameters.Add(New Data.SqlClient.SqlParameter("@" & Me.PersonIDDescriptor.DatabaseColumnName, Me.PersonID))
            Return CInt(sqlCmd.ExecuteScalar) = 0
        End Using
    End Function

    ''' <summary>
    ''' The class is editable offline, but IsBusinessRuleCompliant still refuses Change requests
    ''' while offline.
    ''' </summary>
    Protected Overrides Function IsClassEditableOffline() As Boolean
        Return True
    End Function

    ''' <summary>
    ''' The Static instance is created on the first call, and every caller after that gets the same
    ''' PersonOptions object. Changes made through it are shared by all callers.
    ''' </summary>
    Public Shared Function Options() As PersonOptions
        Static _options As PersonOptions = New PersonOptions
        Return _options
    End Function

End Class
