' Maps a permission request on a user, contact, person or client to a nullable deny code, or to
' Nothing when no rule applies. Each function tests the request's flags in a fixed order against
' the assister's member Name and returns at the first match. The person and client functions first
' call the shared contact function and return its code if it gives one, so contact rules take
' precedence. Most codes are chosen by PickRelevantSalespersonPermission, which compares the
' contact's salesperson with the currently logged-in user by reference. Rules that test
' PersistenceState skip any object still in the Added state.
Imports FenvoRix.Foundation

Public Module ContactPermissions

    ''' <summary>
    ''' Gives the deny code for a request against a user: add, reminder and own-password flags give
    ''' the edit code, and delete gives the delete code. The one exemption is the logged-in user
    ''' working on their own password member.
    ''' </summary>
    Public Function GetRelevantPermission_User(user As User, permissionAssistor As PermissionAssister) As PermissionCodeEnum?

        ' VB's And, Or and Not here do not short-circuit, so every operand is evaluated. The
        ' exemption needs both reference identity with the logged-in user and a Name equal to the
        ' password descriptor's. For example, the logged-in user with CanAdd on the password
        ' member gets no edit code.
        If (permissionAssistor.PermissionRequest.HasFlag(PermissionRequestEnum.CanAdd) _
        Or permissionAssistor.PermissionRequest.HasFlag(PermissionRequestEnum.CanCreateReminders) _
        Or permissionAssistor.PermissionRequest.HasFlag(PermissionRequestEnum.UserMayEditOwnPassword)) _
        And Not (User.CurrentlyLoggedInUser Is user And permissionAssistor.Name = Person.PasswordDescriptor.Name) Then

            Return PermissionCodeEnum.DenyUserEditNotAuthorized

        ElseIf permissionAssistor.PermissionRequest.HasFlag(PermissionRequestEnum.CanDelete) Then

            ' This branch is also reached when an edit-style flag was exempted. For example,
            ' CanAdd plus CanDelete on the logged-in user's own password member yields the delete
            ' code.
            Return PermissionCodeEnum.DenyUserDeleteNotAuthorized

        End If

        Return Nothing

    End Function

    ''' <summary>
    ''' Holds the contact rules shared by the person and client functions. The first If/ElseIf chain
    ''' returns only on a match. When a flag is set but its extra tests fail, control falls through
    ''' to the later independent blocks instead of returning.
    ''' </summary>
    Public Function GetRelevantPermission(contact As Contact, permissionAssistor As PermissionAssister) As PermissionCodeEnum?

        ' CanAdd is tested first with no persistence or Name test, so any request carrying it gets
        ' the add code whatever other flags are set.
        If permissionAssistor.PermissionRequest.HasFlag(PermissionRequestEnum.CanAdd) Then

            Return PermissionCodeEnum.DenyContactAddNotAuthorized

        ElseIf permissionAssistor.PermissionRequest.HasFlag(PermissionRequestEnum.CanCreateReminders) Then

            ' No own-salesperson code is passed, so when the contact's salesperson is the
            ' logged-in user this returns Nothing.
            Return PickRelevantSalespersonPermission(contact,
                                                     PermissionCodeEnum.DenyContactCreateRemindersOtherSalespersonNotAuthorized,
                                                         PermissionCodeEnum.DenyContactCreateRemindersNoSalespersonNotAuthorized)

        ElseIf permissionAssistor.PermissionRequest.HasFlag(PermissionRequestEnum.CanSetCategoriesByUser) And
        contact.PersistenceState <> PersistenceStateEnum.Added AndAlso
        permissionAssistor.Name = Contact.ContactCategoriesDescriptor.Name Then

            ' And and AndAlso share one precedence level and are evaluated left to right. This
            ' rule therefore needs the flag, a state other than Added, and the categories member
            ' Name. If the Name differs, the chain ends and the blocks below are tried.
            Return PickRelevantSalespersonPermission(contact,
                                                     PermissionCodeEnum.DenyContactSetCategoriesByUserOtherSalespersonNotAuthorized,
                                                         PermissionCodeEnum.DenyContactSetCategoriesByUserNoSalespersonNotAuthorized)

        ElseIf permissionAssistor.PermissionRequest.HasFlag(PermissionRequestEnum.ByUserSetCategoryMayBePartiallyReadOnly) And
        contact.PersistenceState <> PersistenceStateEnum.Added AndAlso
        permissionAssistor.Name = Contact.ContactCategoriesDescriptor.Name Then

            ' The partially-read-only flag gives the same pair of codes as setting categories,
            ' under the same state and Name tests.
            Return PickRelevantSalespersonPermission(contact,
                                                     PermissionCodeEnum.DenyContactSetCategoriesByUserOtherSalespersonNotAuthorized,
                                                         PermissionCodeEnum.DenyContactSetCategoriesByUserNoSalespersonNotAuthorized)

        End If

        ' If the Name matches neither case, control leaves this block and the delete and
        ' custom-detail checks below still run.
        If permissionAssistor.PermissionRequest.HasFlag(PermissionRequestEnum.IsContactDetail) And contact.PersistenceState <> PersistenceStateEnum.Added Then

            Select Case permissionAssistor.Name

                ' The work contact fields and the comment share one pair of work-details codes.
                Case Contact.WorkDirectDescriptor.Name,
             Contact.WorkEmailDescriptor.Name,
             Contact.WorkFaxDescriptor.Name,
             Contact.WorkMobileDescriptor.Name,
             Contact.WorkPhoneDescriptor.Name,
             Contact.WorkPrimaryCommunicationMethodDescriptor.Name,
             Contact.WorkUrlDescriptor.Name,
             Contact.CommentDescriptor.Name

                    Return PickRelevantSalespersonPermission(contact,
                                                             PermissionCodeEnum.DenyWorkDetailsEditOtherSalespersonNotAuthorized,
                                                                 PermissionCodeEnum.DenyWorkDetailsEditNoSalespersonNotAuthorized)

                Case Contact.SalespersonDescriptor.Name

                    ' Changing the salesperson member is itself decided by who the current
                    ' salesperson is.
                    Return PickRelevantSalespersonPermission(contact,
                                                             PermissionCodeEnum.DenySetSalespersonOtherSalespersonNotAuthorized,
                                                                 PermissionCodeEnum.DenySetSalespersonNoSalespersonNotAuthorized)

            End Select

        End If

        If permissionAssistor.PermissionRequest.HasFlag(PermissionRequestEnum.CanDelete) And contact.PersistenceState <> PersistenceStateEnum.Added Then

            ' This is the only rule here that passes an own-salesperson code. A persisted contact
            ' whose salesperson is the logged-in user gets
            ' DenyContactDeleteOwnSalespersonNotAuthorized instead of Nothing.
            Return PickRelevantSalespersonPermission(contact,
                                                     PermissionCodeEnum.DenyContactDeleteOtherSalespersonNotAuthorized,
                                                             PermissionCodeEnum.DenyContactDeleteNoSalespersonNotAuthorized,
                                                             PermissionCodeEnum.DenyContactDeleteOwnSalespersonNotAuthorized)

        ElseIf permissionAssistor.PermissionRequest.HasFlag(PermissionRequestEnum.IsCustomDetail) And contact.PersistenceState <> PersistenceStateEnum.Added Then

            ' Custom details are checked only when the delete branch was not taken, and only for
            ' the custom control values member.
            If permissionAssistor.Name = Contact.CustomControlValuesDescriptor.Name Then

                Return PickRelevantSalespersonPermission(contact,
                                                         PermissionCodeEnum.DenyContactSetCustomControlValuesOtherSalespersonNotAuthorized,
                                                             PermissionCodeEnum.DenyContactSetCustomControlValuesNoSalespersonNotAuthorized)

            End If

        End If

        Return Nothing

    End Function

    ''' <summary>
    ''' Adds person-specific rules after the contact rules. A non-Nothing result from
    ''' GetRelevantPermission is returned unchanged.
    ''' </summary>
    Public Function GetRelevantPermission_Person(person As Person, permissionAssistor As PermissionAssister) As PermissionCodeEnum?

        Dim permission = GetRelevantPermission(person, permissionAssistor)

        If permission IsNot Nothing Then

            Return permission

        ElseIf permissionAssistor.PermissionRequest.HasFlag(PermissionRequestEnum.ShortList) And person.PersistenceState <> PersistenceStateEnum.Added Then

            ' This ElseIf chain consults only the first flag that matches on a persisted person.
            ' For example, ShortList plus IsContactDetail with the personal email Name returns
            ' Nothing, because the ShortList branch matches no case and the later branches are
            ' never evaluated.
            Select Case permissionAssistor.Name

                Case Person.PersonOtherRelationshipsDescriptor.Name,
             Person.PersonPersonRelationshipsDescriptor.Name,
             Person.PersonServiceProviderRelationshipsDescriptor.Name,
             Person.PersonClientRelationshipsDescriptor.Name

                    Return PickRelevantSalespersonPermission(person,
                                                             PermissionCodeEnum.DenyOtherRelationshipsOtherSalespersonNotAuthorized,
                                                                 PermissionCodeEnum.DenyOtherRelationshipsNoSalespersonNotAuthorized)

                Case Person.PersonSubscriptionsDescriptor.Name

                    Return PickRelevantSalespersonPermission(person,
                                                             PermissionCodeEnum.DenySubscriptionsOtherSalespersonNotAuthorized,
                                                                 PermissionCodeEnum.DenySubscriptionsNoSalespersonNotAuthorized)

                Case Person.JobEnquiriesDescriptor.Name

                    Return PickRelevantSalespersonPermission(person,
                                                             PermissionCodeEnum.DenyJobEnquiriesOtherSalespersonNotAuthorized,
                                                                 PermissionCodeEnum.DenyJobEnquiriesNoSalespersonNotAuthorized)

            End Select

        ElseIf permissionAssistor.PermissionRequest.HasFlag(PermissionRequestEnum.MayEdit) And person.PersistenceState <> PersistenceStateEnum.Added Then

            ' MayEdit maps the same members to the same codes as ShortList, but it is reached only
            ' when ShortList did not qualify.
            Select Case permissionAssistor.Name

                Case Person.PersonOtherRelationshipsDescriptor.Name,
             Person.PersonPersonRelationshipsDescriptor.Name,
             Person.PersonServiceProviderRelationshipsDescriptor.Name,
             Person.PersonClientRelationshipsDescriptor.Name

                    Return PickRelevantSalespersonPermission(person,
                                                             PermissionCodeEnum.DenyOtherRelationshipsOtherSalespersonNotAuthorized,
                                                                 PermissionCodeEnum.DenyOtherRelationshipsNoSalespersonNotAuthorized)

                Case Person.PersonSubscriptionsDescriptor.Name

                    Return PickRelevantSalespersonPermission(person,
                                                             PermissionCodeEnum.DenySubscriptionsOtherSalespersonNotAuthorized,
                                                                 PermissionCodeEnum.DenySubscriptionsNoSalespersonNotAuthorized)

                Case Person.JobEnquiriesDescriptor.Name

                    Return PickRelevantSalespersonPermission(person,
                                                             PermissionCodeEnum.DenyJobEnquiriesOtherSalespersonNotAuthorized,
                                                                 PermissionCodeEnum.DenyJobEnquiriesNoSalespersonNotAuthorized)

            End Select

        ElseIf permissionAssistor.PermissionRequest.HasFlag(PermissionRequestEnum.IsContactDetail) And person.PersistenceState <> PersistenceStateEnum.Added Then

            Select Case permissionAssistor.Name

                ' Personal contact fields and identity fields such as date of birth, company name,
                ' job description and full name share one pair of person-details codes.
                Case Person.PersonalEmailDescriptor.Name,
             Person.PersonalFaxDescriptor.Name,
             Person.PersonalMobileDescriptor.Name,
             Person.PersonalPhoneDescriptor.Name,
             Person.PersonalPrimaryCommunicationMethodDescriptor.Name,
             Person.DateOfBirthDescriptor.Name,
             Person.CompanyNameDescriptor.Name,
             Person.JobDescriptionDescriptor.Name,
             Person.FullNameDescriptor.Name

                    Return PickRelevantSalespersonPermission(person,
                                                             PermissionCodeEnum.DenyPersonDetailsEditOtherSalespersonNotAuthorized,
                                                                 PermissionCodeEnum.DenyPersonDetailsEditNoSalespersonNotAuthorized)

                ' The referral source member is named through the Contact descriptor, so its Name
                ' is the same one the client function tests.
                Case Contact.ReferralSourceDescriptor.Name

                    Return PickRelevantSalespersonPermission(person,
                                                             PermissionCodeEnum.DenySetReferralSourceOtherSalespersonNotAuthorized,
                                                                 PermissionCodeEnum.DenySetReferralSourceNoSalespersonNotAuthorized)

            End Select

        ElseIf permissionAssistor.PermissionRequest.HasFlag(PermissionRequestEnum.MayExport) AndAlso
        permissionAssistor.Name = Person.ExportPeopleToCsvFileDescriptor.Name Then

            Return PermissionCodeEnum.DenyPersonExportToCsvNotAuthorized

        Else

            Return Nothing

        End If

    End Function


    ''' <summary>
    ''' Unlike the person function, the checks after the contact rules are independent If blocks.
    ''' When one block's Select matches no case, the next flag is still tried. For example,
    ''' ShortList plus IsContactDetail with the entity code Name gives the work-details code.
    ''' </summary>
    Public Function GetRelevantPermission_Client(client As Client, permissionAssistor As PermissionAssister) As PermissionCodeEnum?

        Dim permission = GetRelevantPermission(client, permissionAssistor)

        If permission IsNot Nothing Then

            Return permission

        End If

        If permissionAssistor.PermissionRequest.HasFlag(PermissionRequestEnum.ShortList) And client.PersistenceState <> PersistenceStateEnum.Added Then

            Select Case permissionAssistor.Name

                ' Client person relationships reuse the other-relationships codes used for person
                ' relationships.
                Case Client.PersonRelationshipsDescriptor.Name

                    Return PickRelevantSalespersonPermission(client,
                                                             PermissionCodeEnum.DenyOtherRelationshipsOtherSalespersonNotAuthorized,
                                                                 PermissionCodeEnum.DenyOtherRelationshipsNoSalespersonNotAuthorized)

                Case Client.ClientSubscriptionsDescriptor.Name

                    Return PickRelevantSalespersonPermission(client,
                                                             PermissionCodeEnum.DenySubscriptionsOtherSalespersonNotAuthorized,
                                                                 PermissionCodeEnum.DenySubscriptionsNoSalespersonNotAuthorized)

                Case Client.JobEnquiriesDescriptor.Name

                    Return PickRelevantSalespersonPermission(client,
                                                             PermissionCodeEnum.DenyJobEnquiriesOtherSalespersonNotAuthorized,
                                                                 PermissionCodeEnum.DenyJobEnquiriesNoSalespersonNotAuthorized)

            End Select

        End If

        If permissionAssistor.PermissionRequest.HasFlag(PermissionRequestEnum.MayEdit) And client.PersistenceState <> PersistenceStateEnum.Added Then

            Select Case permissionAssistor.Name

                Case Client.PersonRelationshipsDescriptor.Name

                    Return PickRelevantSalespersonPermission(client,
                                                             PermissionCodeEnum.DenyOtherRelationshipsOtherSalespersonNotAuthorized,
                                                                 PermissionCodeEnum.DenyOtherRelationshipsNoSalespersonNotAuthorized)

                Case Client.ClientSubscriptionsDescriptor.Name

                    Return PickRelevantSalespersonPermission(client,
                                                             PermissionCodeEnum.DenySubscriptionsOtherSalespersonNotAuthorized,
                                                                 PermissionCodeEnum.DenySubscriptionsNoSalespersonNotAuthorized)

                Case Client.JobEnquiriesDescriptor.Name

                    Return PickRelevantSalespersonPermission(client,
                                                             PermissionCodeEnum.DenyJobEnquiriesOtherSalespersonNotAuthorized,
                                                                 PermissionCodeEnum.DenyJobEnquiriesNoSalespersonNotAuthorized)

            End Select

        End If

        If permissionAssistor.PermissionRequest.HasFlag(PermissionRequestEnum.IsContactDetail) And client.PersistenceState <> PersistenceStateEnum.Added Then

            Select Case permissionAssistor.Name

                ' Client codes and organisation identity fields are treated as work details for
                ' permission purposes.
                Case Client.EntityCodeDescriptor.Name, Client.DatabuildCodeDescriptor.Name,
             Organisation.OrganisationTypeDescriptor.Name, Organisation.OrganisationTradingAsNameDescriptor.Name, Organisation.OrganisationNameDescriptor.Name, Organisation.OrganisationCodeDescriptor.Name, Organisation.ABNDescriptor.Name

                    Return PickRelevantSalespersonPermission(client,
                                                             PermissionCodeEnum.DenyWorkDetailsEditOtherSalespersonNotAuthorized,
                                                                 PermissionCodeEnum.DenyWorkDetailsEditNoSalespersonNotAuthorized)

                Case Contact.ReferralSourceDescriptor.Name

                    Return PickRelevantSalespersonPermission(client,
                                                             PermissionCodeEnum.DenySetReferralSourceOtherSalespersonNotAuthorized,
                                                                 PermissionCodeEnum.DenySetReferralSourceNoSalespersonNotAuthorized)

            End Select

        End If

        Return Nothing

    End Function

    ''' <summary>
    ''' Chooses between the codes by the contact's salesperson: none gives the no-salesperson code,
    ''' another user gives the other-salesperson code, and the logged-in user gives the own code or
    ''' Nothing. Salespeople are compared by reference identity, not by value.
    ''' </summary>
    Public Function PickRelevantSalespersonPermission(contact As Contact,
                                                      otherSalespersonPermission As PermissionCodeEnum,
                                                      noSalespersonPermission As PermissionCodeEnum,
                                                      Optional ownSalespersonPermission As PermissionCodeEnum = Nothing) As PermissionCodeEnum?

        If contact.Salesperson Is Nothing Then

            Return noSalespersonPermission

        ElseIf contact.Salesperson IsNot Nothing And contact.Salesperson IsNot User.CurrentlyLoggedInUser Then

            ' The IsNot Nothing operand repeats what the first branch already established. The
            ' decisive test is whether the salesperson is a different object from the logged-in
            ' user.
            Return otherSalespersonPermission

        ElseIf contact.Salesperson IsNot Nothing And contact.Salesperson Is User.CurrentlyLoggedInUser Then

            ' The optional parameter defaults to the enum's zero value, and this comparison tests
            ' for that value. An omitted argument therefore yields Nothing rather than a deny
            ' code.
            If ownSalespersonPermission = Nothing Then Return Nothing
            Return ownSalespersonPermission

        End If

        Return Nothing

    End Function

End Module
