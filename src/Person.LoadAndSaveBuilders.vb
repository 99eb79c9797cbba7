' Maps Person objects to and from the database through the framework's SQL load and save builders.
' GetLoadBuilder extends the Contact load builder with the person table and one setter per person
' column. Load wraps that builder with a filter table built from PersonOldLoadOptions and adds
' three Address sub-builders that fill the personal, work and postal address objects each loaded
' person already holds. After the load, it links salespeople using User.AllUsers.
' GetPersonContactCategoryReferenceLoadBuilder reads category links into people already in a
' supplied dictionary, and GetSaveBuilder adds the person columns to Contact's save builder.
Imports FenvoRix.Foundation

<ClassPermissionToken(PermissionCodeEnum.ManageUsersPassword)>
<ClassPermissionToken(PermissionCodeEnum.ManageUsers)>
<ClassPermissionToken(PermissionCodeEnum.ViewUsers)>
<ClassPermissionToken(PermissionCodeEnum.ManageManagers)>
<ClassPermissionToken(PermissionCodeEnum.ManageDocumentOwners)>
<ClassPermissionToken(PermissionCodeEnum.ManagePersons)>
Partial Public Class Person
    Inherits Contact
    Implements IEmailRecipientContainer
    Implements IRootDocumentContainer

    ''' <summary>
    ''' Generic over TPerson so that a derived type can reuse the same column mapping and get back
    ''' its own type. The connection and optional transaction go to the Contact builder, and nothing
    ''' is queried here.
    ''' </summary>
    Public Shared Function GetLoadBuilder(Of TPerson As {New, Person})(sqlConn As SqlClient.SqlConnection, Optional sqlTrans As SqlClient.SqlTransaction = Nothing) As NewOnSiteSqlLoadBuilder(Of TPerson)
        ' The base builder is built first, and this method then changes its table and entity
        ' constructor, so the order of these steps matters.
        Dim lb = Contact.GetLoadBuilder(Of TPerson)(sqlConn, sqlTrans)
        lb.SqlTable = PERSON_DATABASE_TABLE
        ' Every person row gets a new TPerson keyed by the row's ID. Contact's columns come
        ' from the base builder, and only the table is switched here.
        lb.SetBusinessEntityConstructorFunction(PersonIDDescriptor, Function(id) New TPerson() With {.DataKey = New DataKey(Of Guid)(PersonIDDescriptor, id)})
        lb.AddColumn(Of TPerson, String)(JobDescriptionDescriptor, Sub(p, s) p.m_JobDescription = s)
        lb.AddColumn(Of TPerson, Boolean)(IsActiveDescriptor, Sub(p, b) p.m_IsActive = b)
        lb.AddColumn(Of TPerson, Boolean)(CanSyncOfflineDescriptor, Sub(p, b) p.m_CanSyncOffline = b)
        ' Nullable column types turn a database NULL into Nothing on the field (NoScreen for the
        ' logon screen), unlike the non-nullable Boolean and DateTime columns.
        lb.AddColumn(Of TPerson, Integer?)(AutoScreenOpenOnLogonDescriptor, Sub(p, ainteger) p.m_AutoScreenOpenOnLogon = ainteger.GetValueOrDefault)
        lb.AddColumn(Of TPerson, Boolean)(LoggedOnDescriptor, Sub(p, b) p.m_LoggedOn = b)
        lb.AddColumn(Of TPerson, Date?)(LastLogonDescriptor, Sub(p, d) p.m_LastLogon = d)
        lb.AddColumn(Of TPerson, Date?)(DateOfBirthDescriptor, Sub(p, dob) p.m_DateOfBirth = dob)

        lb.AddColumn(Of TPerson, Boolean)(IsOnSiteUserDescriptor, Sub(u, b) u.m_IsOnSiteUser = b)
        lb.AddColumn(Of TPerson, String)(LogonNameDescriptor, Sub(u, s) u.m_LogonName = s)

        lb.AddColumn(Of TPerson, String)(PersonalEmailDescriptor, Sub(p, s) p.m_PersonalEmail = s)
        lb.AddColumn(Of TPerson, String)(PersonalFaxDescriptor, Sub(p, s) p.m_PersonalFax = s)
        lb.AddColumn(Of TPerson, String)(PersonalMobileDescriptor, Sub(p, s) p.m_PersonalMobile = s)
        lb.AddColumn(Of TPerson, String)(PersonalPhoneDescriptor, Sub(p, s) p.m_PersonalPhone = s)
        ' This column maps to a non-nullable Integer, so the setter expects a value on every row.
        lb.AddColumn(Of TPerson, Integer)(PersonalPrimaryCommunicationMethodDescriptor, Sub(p, int) p.m_PersonalPrimaryCommunicationMethod = int)

        lb.AddColumn(Of TPerson, String)(HonorificDescriptor, Sub(p, s) p.m_Honorific = s)
        lb.AddColumn(Of TPerson, String)(CompanyNameDescriptor, Sub(p, s) p.m_CompanyName = s)
        lb.AddColumn(Of TPerson, String)(FirstNameDescriptor, Sub(p, s) p.m_FirstName = s)
        lb.AddColumn(Of TPerson, String)(MiddleNamesDescriptor, Sub(p, s) p.m_MiddleNames = s)
        lb.AddColumn(Of TPerson, String)(LastNameDescriptor, Sub(p, s) p.m_LastName = s)
        lb.AddColumn(Of TPerson, String)(PasswordDescriptor, Sub(p, s) p.m_Password = s)
        lb.AddColumn(Of TPerson, String)(WindowsLogonNameDescriptor, Sub(p, s) p.m_WindowsLogonName = s)
        lb.AddColumn(Of TPerson, Boolean)(IsDefaultManagerDescriptor, Sub(p, b) p.m_IsDefaultManager = b)
        lb.AddColumn(Of TPerson, Boolean)(IsPlaceholderDescriptor, Sub(p, b) p.m_IsPlaceholder = b)
        ' The nullable value is stored as read, so a NULL zoom stays Nothing. The logon-screen
        ' column above uses GetValueOrDefault instead, which turns NULL into 0.
        lb.AddColumn(Of TPerson, Integer?)(ZoomPercentageDescriptor, Sub(p, i) p.m_ZoomPercentage = i)
        lb.AddColumn(Of TPerson, Boolean)(IsManagerDescriptor, Sub(p, b) p.m_IsManager = b)
        ' The four sync timestamps load as non-nullable DateTime. GetSaveBuilder writes
        ' DateTime.MinValue back as NULL for these columns.
        lb.AddColumn(Of TPerson, DateTime)(LastSyncDataToServerDescriptor, Sub(p, d) p.m_LastSyncDataToServer = d)
        lb.AddColumn(Of TPerson, DateTime)(LastSyncFilesToServerDescriptor, Sub(p, d) p.m_LastSyncFilesToServer = d)
        lb.AddColumn(Of TPerson, DateTime)(LastSyncDataToOfflineDescriptor, Sub(p, d) p.m_LastSyncDataToOffline = d)
        lb.AddColumn(Of TPerson, DateTime)(LastSyncFilesToOfflineDescriptor, Sub(p, d) p.m_LastSyncFilesToOffline = d)
        ' Only the manager's ID is kept on load. No Person object for the manager is built here.
        lb.AddColumn(Of TPerson, Guid?)(ManagerDescriptor, Sub(p, g) p.m_ManagerID = g)
        lb.AddColumn(Of TPerson, Guid?)(PersonalAddressDescriptor, Sub(p, g) p.m_PersonalAddressID = g)
        ' A NULL directory number leaves m_DocumentDirectoryNumber untouched rather than clearing
        ' it. Its set state then decides whether GetSaveBuilder writes the column.
        lb.AddColumn(Of TPerson, Integer?)(DocumentDirectoryNumberDescriptor, Sub(p, i) If i.HasValue Then p.m_DocumentDirectoryNumber.Value = i.Value)
        GetLoadBuilder = ObjectExtensions.GetSelf(Of NewOnSiteSqlLoadBuilder(Of TPerson))(lb)
    End Function

    ''' <summary>
    ''' Link rows are mapped onto Person objects that must already be in loadedPeople, keyed by
    ''' person ID. The dictionary indexer throws KeyNotFoundException for a person ID that is not
    ''' present.
    ''' </summary>
    Public Shared Function GetPersonContactCategoryReferenceLoadBuilder(loadedPeople As Concurrent.ConcurrentDictionary(Of Guid, Person), sqlConn As SqlClient.SqlConnection, Optional sqlTrans As SqlClient.SqlTransaction = Nothing) As NewOnSiteSqlLoadBuilder(Of Person)
        Dim lb As New NewOnSiteSqlLoadBuilder(Of Person)
        lb.SqlTable = PERSON_CONTACT_CATEGORY_DATABASE_TABLE
        ' Rows are not turned into new entities. The constructor function returns the existing
        ' person, so each link row adds to that person's ContactCategories.
        lb.SetBusinessEntityConstructorFunction(PersonContactCategory_PersonID, Function(personID) loadedPeople(personID))

        'Load the categories and create a lookup dictionary.
        Dim lookupDictionary = Linq.Enumerable.ToDictionary(Of ContactCategory, Guid)(ContactCategory.Load(sqlConn, sqlTrans), Function(cc) cc.PrimaryKey)
        'Pass a category to the user if we find it in the lookup dictionary. If not, just don't pass it.
        lb.AddColumn(Of Person, Guid)(ContactCategory.ContactCategoryIDDescriptor, Sub(p, ccID)
                                                                                       Dim cc As ContactCategory = Nothing
                                                                                       If lookupDictionary.TryGetValue(ccID, cc) Then
                                                                                           ' AddIfNew keeps a category from being added twice
                                                                                           ' when the same link appears in more than one row.
                                                                                           p.ContactCategories.AddIfNew(cc)
                                                                                       End If
                                                                                   End Sub)
        GetPersonContactCategoryReferenceLoadBuilder = ObjectExtensions.GetSelf(Of NewOnSiteSqlLoadBuilder(Of Person))(lb)
    End Function

    ''' <summary>
    ''' Starts from Contact's save builder and appends the person columns. The returned builder is
    ''' the one the base class uses to save.
    ''' </summary>
    Protected Overrides Function GetSaveBuilder() As SqlBuilder
        GetSaveBuilder = MyBase.GetSaveBuilder
        ' The person ID is the primary key of the saved row.
        GetSaveBuilder.AddColumn(PersonIDDescriptor, PersonID).IsPrimaryKeyColumn = True
        ' Both address keys are passed as delegates rather than values. The key is therefore read
        ' when the builder calls the delegate, not while this builder is being assembled.
        GetSaveBuilder.AddColumn(Of Guid)(PersonalAddressDescriptor, Function() PersonalAddress.PrimaryKey)
        GetSaveBuilder.AddColumn(PersonalEmailDescriptor, PersonalEmail)
        GetSaveBuilder.AddColumn(PersonalFaxDescriptor, PersonalFax)
        GetSaveBuilder.AddColumn(PersonalMobileDescriptor, PersonalMobile)
        GetSaveBuilder.AddColumn(PersonalPhoneDescriptor, PersonalPhone)
        GetSaveBuilder.AddColumn(PersonalPrimaryCommunicationMethodDescriptor, PersonalPrimaryCommunicationMethod)
        GetSaveBuilder.AddColumn(Of Guid)(PostalAddressDescriptor, Function() PostalAddress.PrimaryKey)

        GetSaveBuilder.AddColumn(DateOfBirthDescriptor, DateOfBirth)
        GetSaveBuilder.AddColumn(FirstNameDescriptor, FirstName)
        GetSaveBuilder.AddColumn(MiddleNamesDescriptor, MiddleNames)
        GetSaveBuilder.AddColumn(LastNameDescriptor, LastName)
        GetSaveBuilder.AddColumn(HonorificDescriptor, Honorific)
        GetSaveBuilder.AddColumn(CompanyNameDescriptor, CompanyName)
        GetSaveBuilder.AddColumn(JobDescriptionDescriptor, JobDescription)
        GetSaveBuilder.AddColumn(LogonNameDescriptor, LogonName)
        GetSaveBuilder.AddColumn(PasswordDescriptor, Password)
        GetSaveBuilder.AddColumn(WindowsLogonNameDescriptor, WindowsLogonName)
        GetSaveBuilder.AddColumn(IsManagerDescriptor, IsManager)
        ' When there is no manager, Guid.Empty is written. SaveGuidEmptyAsNull then stores it as
        ' NULL, which loads back as a Nothing m_ManagerID.
        GetSaveBuilder.AddColumn(ManagerDescriptor, If(Manager Is Nothing, Guid.Empty, Manager.PrimaryKey)).SaveGuidEmptyAsNull = True
        GetSaveBuilder.AddColumn(IsPlaceholderDescriptor, IsPlaceholder)
        GetSaveBuilder.AddColumn(ZoomPercentageDescriptor, ZoomPercentage)
        GetSaveBuilder.AddColumn(IsDefaultManagerDescriptor, IsDefaultManager)
        GetSaveBuilder.AddColumn(IsOnSiteUserDescriptor, IsOnSiteUser)
        GetSaveBuilder.AddColumn(LastLogonDescriptor, LastLogon)
        GetSaveBuilder.AddColumn(IsActiveDescriptor, IsActive)
        GetSaveBuilder.AddColumn(CanSyncOfflineDescriptor, CanSyncOffline)
        GetSaveBuilder.AddColumn(AutoScreenOpenOnLogonDescriptor, AutoScreenOpenOnLogon)
        GetSaveBuilder.AddColumn(LoggedOnDescriptor, LoggedOn)
        ' Sync times that were never set hold DateTime.MinValue, and they are saved as NULL
        ' instead of that date.
        GetSaveBuilder.AddColumn(LastSyncDataToServerDescriptor, LastSyncDataToServer).SaveDateTimeMinValueAsNull = True
        GetSaveBuilder.AddColumn(LastSyncFilesToServerDescriptor, LastSyncFilesToServer).SaveDateTimeMinValueAsNull = True
        GetSaveBuilder.AddColumn(LastSyncDataToOfflineDescriptor, LastSyncDataToOffline).SaveDateTimeMinValueAsNull = True
        GetSaveBuilder.AddColumn(LastSyncFilesToOfflineDescriptor, LastSyncFilesToOffline).SaveDateTimeMinValueAsNull = True
        ' The directory number is written only when it has been set and PersistenceState is Self.
        ' Both conditions are evaluated, because And does not short-circuit.
        If m_DocumentDirectoryNumber.IsSet And Me.PersistenceState = IPersistenceState.PersistenceStateEnum.Self Then
            GetSaveBuilder.AddColumn(DocumentDirectoryNumberDescriptor, DocumentDirectoryNumber)
        End If
        GetSaveBuilder = ObjectExtensions.GetSelf(Of SqlBuilder)(GetSaveBuilder)
    End Function


    ''' <summary>
    ''' Returns every person matched by the filter, with addresses filled and salespeople linked. A
    ''' Nothing filter falls back to default PersonOldLoadOptions.
    ''' </summary>
    Public Shared Function Load(Of TPerson As {New, Person})(sqlConn As SqlClient.SqlConnection, Optional sqlTrans As SqlClient.SqlTransaction = Nothing, Optional personDatabaseFilter As PersonOldLoadOptions = Nothing) As List(Of TPerson)
        ' Each person is stored here by DataKey as its ID column is read. This is the kind of
        ' lookup GetPersonContactCategoryReferenceLoadBuilder expects.
        Dim loadedPeople As New Concurrent.ConcurrentDictionary(Of DataKey, ICustomControlValueContainer)

        If personDatabaseFilter Is Nothing Then personDatabaseFilter = New PersonOldLoadOptions

        Dim lb = GetLoadBuilder(Of TPerson)(sqlConn, sqlTrans)

        'Get the filter table.
        Dim filterInfo = personDatabaseFilter.GenerateFilterTableInformation
        ' The filter's query (Item1) and its parameters (Item2) run before the main select. They
        ' fill @PersonFilterTable, which the joins below restrict rows against.
        lb.PreLoadQueryBuilder.AddQuery(filterInfo.Item1)
        lb.PreLoadQueryBuilder.AddParameters(filterInfo.Item2)
        'Build the join table.
        lb.SqlTableJoinQuery = String.Format("INNER JOIN {0} tf ON {1}.{2} = tf.{2}", "@PersonFilterTable", lb.SqlTableAlias, PersonIDDescriptor.DatabaseColumnName)
        'Build the address join logic.
        Dim addressJoinBuilder As New Text.StringBuilder(256)
        ' Template shared by the three address sub-builders. <Address> is left unreplaced here,
        ' and each sub-builder later fills it with its own person address column.
        addressJoinBuilder.AppendLine("INNER JOIN <PersonTable> pt ON <Alias>.<AddressID> = pt.<Address>")
        addressJoinBuilder.AppendLine("INNER JOIN <PersonFilterTable> ft ON pt.<PersonID> = ft.<PersonID>")
        addressJoinBuilder.Replace("<PersonTable>", Person.PERSON_DATABASE_TABLE)
        addressJoinBuilder.Replace("<Alias>", lb.SqlTableAlias)
        addressJoinBuilder.Replace("<AddressID>", Address.AddressIDDescriptor.DatabaseColumnName)
        addressJoinBuilder.Replace("<PersonFilterTable>", "@PersonFilterTable")
        addressJoinBuilder.Replace("<PersonID>", Person.PersonIDDescriptor.DatabaseColumnName)
        Dim addressJoinQuery = addressJoinBuilder.ToString
        ' Address ID to owning person. When two people share an address ID, the later row
        ' overwrites the earlier entry.
        Dim personalAddresses As New Concurrent.ConcurrentDictionary(Of Guid, Person)
        lb.AddColumn(Of TPerson, Guid?)(Person.PersonalAddressDescriptor, Sub(p, g)
                                                                              If g.HasValue Then
                                                                                  personalAddresses(g.Value) = p
                                                                              End If
                                                                          End Sub)
        Dim personalAddressLB = lb.AddLoadBuilder(Of Address)(Address.GetLoadBuilder)
        ' The constructor returns the person's existing PersonalAddress object, so address columns
        ' fill that object in place. The lookup depends on the column setter above having recorded
        ' the address ID.
        personalAddressLB.SetBusinessEntityConstructorFunction(Address.AddressIDDescriptor, Function(id) personalAddresses(id).PersonalAddress)
        personalAddressLB.SqlTableJoinQuery = addressJoinQuery.Replace("<Address>", Person.PersonalAddressDescriptor.DatabaseColumnName)
        personalAddressLB.EndLoadEntity = True

        Dim workAddresses As New Concurrent.ConcurrentDictionary(Of Guid, Person)
        lb.AddColumn(Of TPerson, Guid?)(Person.WorkAddressDescriptor, Sub(p, g)
                                                                          If g.HasValue Then
                                                                              workAddresses(g.Value) = p
                                                                          End If
                                                                      End Sub)
        Dim customerAddressLB = lb.AddLoadBuilder(Of Address)(Address.GetLoadBuilder)
        ' Same pattern as the personal address, but filling each person's WorkAddress.
        customerAddressLB.SetBusinessEntityConstructorFunction(Address.AddressIDDescriptor, Function(id) workAddresses(id).WorkAddress)
        customerAddressLB.SqlTableJoinQuery = addressJoinQuery.Replace("<Address>", Person.WorkAddressDescriptor.DatabaseColumnName)
        customerAddressLB.EndLoadEntity = True


        Dim postalAddresses As New Concurrent.ConcurrentDictionary(Of Guid, Person)
        lb.AddColumn(Of TPerson, Guid?)(Person.PostalAddressDescriptor, Sub(p, g)
                                                                            If g.HasValue Then
                                                                                postalAddresses(g.Value) = p
                                                                            End If
                                                                        End Sub)
        Dim postalAddressLB = lb.AddLoadBuilder(Of Address)(Address.GetLoadBuilder)
        ' Same pattern again for PostalAddress, keyed by the postal address column.
        postalAddressLB.SetBusinessEntityConstructorFunction(Address.AddressIDDescriptor, Function(id) postalAddresses(id).PostalAddress)
        postalAddressLB.SqlTableJoinQuery = addressJoinQuery.Replace("<Address>", Person.PostalAddressDescriptor.DatabaseColumnName)
        postalAddressLB.EndLoadEntity = True

        ' The Guid value is not used. The person's DataKey, set by the constructor function, is
        ' the key.
        lb.AddColumn(Of TPerson, Guid)(PersonIDDescriptor, Sub(p, g) loadedPeople(p.DataKey) = p)

        ' The main select and the three address sub-builders all run in this call. Salespeople are
        ' resolved only after it returns.
        Load = lb.Load(sqlConn, sqlTrans)

        ' ToDictionary throws if User.AllUsers holds two users with the same UserID.
        Dim userLookupDictionary = Linq.Enumerable.ToDictionary(Of User, Guid)(User.AllUsers, Function(u) u.UserID)
        For Each aSalesperson In Load.Where(Function(p) p.m_SalespersonID.HasValue)
            Dim s As User = Nothing
            ' For an ID that matches no user, TryGetValue leaves s as Nothing. The person's
            ' m_Salesperson is then set to Nothing rather than left as before.
            userLookupDictionary.TryGetValue(aSalesperson.m_SalespersonID.Value, s)
            aSalesperson.m_Salesperson = s
        Next
        Return Load
    End Function

End Class
