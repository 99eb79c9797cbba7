Imports System.IO
Imports FenvoRix.Foundation

''' <summary>
''' Represents a person (aka contact).
''' </summary>
<ClassPermissionToken(PermissionCodeEnum.GroupAdmin)>
<ClassPermissionToken(PermissionCodeEnum.GroupManager)>
<ClassPermissionToken(PermissionCodeEnum.GroupSales)>
<ClassPermissionToken(PermissionCodeEnum.BookingKeeper)>
<ClassPermissionToken(PermissionCodeEnum.ScheduleManager)>
<ClassPermissionToken(PermissionCodeEnum.UserAdmin)>
Partial Public Class Person
  Inherits Contact
  Implements IEmailRecipientContainer
  Implements IRootDocumentContainer

#Region " Importing CSV File "

  ''' <summary>
  ''' Generates a List of <see cref="Person"/> objects from the data contained in a CSV file.
  ''' </summary>
  ''' <param name="csvFileLocation">The file location of the CSV File.</param>
  ''' <param name="errorString">An optional string parameter into which this function will store the error message for any error that occurs in reading the CSV file.</param>
  Public Shared Function GeneratePeopleFromCsvFile(ByVal csvFileLocation As String, Optional ByRef errorString As String = Nothing) As List(Of Person)

    ' A blank path or a path with no existing file returns Nothing rather than an empty list, and
    ' errorString is left untouched in that case, so callers must check for Nothing as well as for
    ' an error message.
    If String.IsNullOrWhiteSpace(csvFileLocation) OrElse Not FileIO.FileSystem.FileExists(csvFileLocation) Then Return Nothing

    ' The importer is configured entirely through the registrations below and does nothing until
    ' ReadCsvFile is called at the end, so every column handler must be added before that call.
    Dim importer As CsvImporter(Of Person) = New CsvImporter(Of Person)

    ' Supplies the fresh Person that the load actions below write into; the actions only assign
    ' properties and never create the object themselves.
    importer.ConstructorFunction = Function() New Person

    importer.AddLoadAction(FirstNameDescriptor, Sub(person, value) person.FirstName = value)
    importer.AddLoadAction(MiddleNamesDescriptor, Sub(person, value) person.MiddleNames = value)
    importer.AddLoadAction(LastNameDescriptor, Sub(person, value) person.LastName = value)
    importer.AddLoadAction(CommentDescriptor, Sub(person, value) person.Comment = value)
    ' The binary If keeps the person's current ReferralSource when no referral source has the
    ' given Field1, so an unknown value leaves the field as it was. The export writes Field1, so
    ' exported files map back to the same source.
    importer.AddLoadAction(ReferralSourceDescriptor, Sub(objectInstance, value) objectInstance.ReferralSource = If(Options.FindReferralSourceWithField1(value), objectInstance.ReferralSource))
    ' Only Nothing clears the date. Any other text, including an empty string, goes to
    ' DateTime.Parse, which uses the current culture and throws FormatException on text it cannot
    ' read. The export writes ToShortDateString in the current culture, so a file read back on a
    ' machine with the same culture settings parses cleanly.
    importer.AddLoadAction(DateOfBirthDescriptor, Sub(objectInstance, value)
                                                    If value Is Nothing Then
                                                      objectInstance.dateOfBirth = Nothing
                                                    Else
                                                      objectInstance.dateOfBirth = DateTime.Parse(value)
                                                    End If
                                                  End Sub)
    importer.AddLoadAction(HonorificDescriptor, Sub(person, value) person.Honorific = value)
    importer.AddLoadAction(PersonalEmailDescriptor, Sub(person, value) person.PersonalEmail = value)
    importer.AddLoadAction(PersonalFaxDescriptor, Sub(person, value) person.PersonalFax = value)
    importer.AddLoadAction(PersonalMobileDescriptor, Sub(person, value) person.PersonalMobile = value)
    importer.AddLoadAction(PersonalPhoneDescriptor, Sub(person, value) person.PersonalPhone = value)
    importer.AddLoadAction(CompanyNameDescriptor, Sub(person, value) person.CompanyName = value)
    importer.AddLoadAction(JobDescriptionDescriptor, Sub(person, value) person.JobDescription = value)
    ' Salesperson text is resolved against the existing users by exact full name, so the column
    ' must hold what CalculateFullName produces, as the export writes it; a name with no match
    ' sets Salesperson to Nothing.
    importer.AddLoadAction(SalespersonDescriptor, Sub(person, value) person.Salesperson = FindSalespersonByFullName(value))
    importer.AddLoadAction(WorkDirectDescriptor, Sub(person, value) person.WorkDirect = value)
    importer.AddLoadAction(WorkEmailDescriptor, Sub(person, value) person.WorkEmail = value)
    importer.AddLoadAction(WorkFaxDescriptor, Sub(person, value) person.WorkFax = value)
    importer.AddLoadAction(WorkMobileDescriptor, Sub(person, value) person.WorkMobile = value)
    importer.AddLoadAction(WorkPhoneDescriptor, Sub(person, value) person.WorkPhone = value)
    importer.AddLoadAction(WorkUrlDescriptor, Sub(person, value) person.WorkUrl = value)
    ' The export writes category descriptions joined by semicolons, for example "VIP;Supplier",
    ' and that whole string is handed to LoadDescriptions.
    importer.AddLoadAction(ContactCategoriesDescriptor, Sub(contact, value) contact.ContactCategories.LoadDescriptions(value))

    ' The same twelve address descriptors are registered twice, once per address, with Item1
    ' choosing which Address object of the person is written and Item2 giving the column prefix
    ' that tells the two sets of columns apart. Visual Basic gives each For Each iteration its own
    ' addressDetails variable, so each lambda keeps the tuple of the pass that created it.
    For Each addressDetails In New Tuple(Of ParameterSelector(Of Person, Address), String)() {
                                                                                Tuple.Create(Of ParameterSelector(Of Person, Address), String)(Function(Person) Person.WorkAddress, WORK_ADDRESS_PREFIX),
                                                                                Tuple.Create(Of ParameterSelector(Of Person, Address), String)(Function(Person) Person.PersonalAddress, PERSONAL_ADDRESS_PREFIX)
                                                                              }

      importer.AddLoadAction(Address.Address1Descriptor, Sub(Person, value) addressDetails.Item1(Person).Address1 = value, addressDetails.Item2)
      importer.AddLoadAction(Address.Address2Descriptor, Sub(Person, value) addressDetails.Item1(Person).Address2 = value, addressDetails.Item2)
      importer.AddLoadAction(Address.SuburbDescriptor, Sub(Person, value) addressDetails.Item1(Person).Suburb = value, addressDetails.Item2)
      importer.AddLoadAction(Address.StateDescriptor, Sub(Person, value) addressDetails.Item1(Person).State = value, addressDetails.Item2)
      importer.AddLoadAction(Address.PostCodeDescriptor, Sub(Person, value) addressDetails.Item1(Person).PostCode = value, addressDetails.Item2)
      importer.AddLoadAction(Address.CountryDescriptor, Sub(Person, value) addressDetails.Item1(Person).Country = value, addressDetails.Item2)

      importer.AddLoadAction(Address.LotNumberDescriptor, Sub(Person, value) addressDetails.Item1(Person).LotNumber = value, addressDetails.Item2)
      importer.AddLoadAction(Address.DpLotNumberDescriptor, Sub(Person, value) addressDetails.Item1(Person).DpLotNumber = value, addressDetails.Item2)
      importer.AddLoadAction(Address.BlockNumberDescriptor, Sub(Person, value) addressDetails.Item1(Person).BlockNumber = value, addressDetails.Item2)
      importer.AddLoadAction(Address.SectionNumberDescriptor, Sub(Person, value) addressDetails.Item1(Person).SectionNumber = value, addressDetails.Item2)
      importer.AddLoadAction(Address.PoBoxNumberDescriptor, Sub(Person, value) addressDetails.Item1(Person).PoBoxNumber = value, addressDetails.Item2)
      importer.AddLoadAction(Address.PropertyNameDescriptor, Sub(Person, value) addressDetails.Item1(Person).PropertyName = value, addressDetails.Item2)

    Next

    ' errorString is passed on by reference, so any message the importer stores reaches this
    ' method's caller.
    Return importer.ReadCsvFile(csvFileLocation, errorString)

  End Function

  ''' <summary>
  ''' The user whose full name equals the text exactly, as the export writes it; the first match
  ''' wins, and Nothing when none matches.
  ''' </summary>
  Public Shared Function FindSalespersonByFullName(fullName As String) As Person
    ' String.Equals here is ordinal and case-sensitive, so "ann lee" does not match "Ann Lee".
    ' When two users share a full name, the one earlier in AllUsers is always returned.
    Return User.AllUsers.FirstOrDefault(Function(u) String.Equals(u.CalculateFullName, fullName))
  End Function

#End Region

#Region " Exporting CSV File "

  ''' <summary>
  ''' Exports the given <see cref="Person"/> objects to a CSV File.
  ''' </summary>
  ''' <param name="People">An <see cref="IEnumerable"/> of <see cref="Person"/> objects to export.</param>
  ''' <param name="csvFileLocation">The file location to which to write the output.</param>
  <MethodPermissionToken(PermissionCodeEnum.ExportData)>
  Public Shared Sub ExportPeopleToCsvFile(ByVal people As IEnumerable(Of Person), ByVal csvFileLocation As String)

    ' Columns are registered with the same descriptors and the same address prefixes as the
    ' import, so a file written here can be read back by GeneratePeopleFromCsvFile.
    Dim exporter As CsvExporter(Of Person) = New CsvExporter(Of Person)

    exporter.AddExportFunction(FirstNameDescriptor, Function(person) person.FirstName)
    exporter.AddExportFunction(MiddleNamesDescriptor, Function(person) person.MiddleNames)
    exporter.AddExportFunction(LastNameDescriptor, Function(person) person.LastName)
    exporter.AddExportFunction(CommentDescriptor, Function(person) person.Comment)
    ' A missing referral source becomes an empty cell instead of a null dereference; otherwise
    ' Field1 is written, which is the value the import looks up.
    exporter.AddExportFunction(ReferralSourceDescriptor, Function(person) If(person.ReferralSource Is Nothing, Nothing, person.ReferralSource.Field1))
    ' ToShortDateString follows the current culture, so the cell text depends on the exporting
    ' machine's settings.
    exporter.AddExportFunction(DateOfBirthDescriptor, Function(person) If(Not person.DateOfBirth.HasValue,
                                                                          Nothing, person.DateOfBirth.Value.ToShortDateString))
    exporter.AddExportFunction(HonorificDescriptor, Function(person) person.Honorific)
    exporter.AddExportFunction(PersonalEmailDescriptor, Function(person) person.PersonalEmail)
    exporter.AddExportFunction(PersonalFaxDescriptor, Function(person) person.PersonalFax)
    exporter.AddExportFunction(PersonalMobileDescriptor, Function(person) person.PersonalMobile)
    exporter.AddExportFunction(PersonalPhoneDescriptor, Function(person) person.PersonalPhone)
    exporter.AddExportFunction(CompanyNameDescriptor, Function(person) person.CompanyName)
    exporter.AddExportFunction(JobDescriptionDescriptor, Function(person) person.JobDescription)
    ' Writes the salesperson's CalculateFullName, the exact text that FindSalespersonByFullName
    ' compares against on import.
    exporter.AddExportFunction(SalespersonDescriptor, Function(person) If(person.Salesperson Is Nothing, Nothing, person.Salesperson.CalculateFullName))
    exporter.AddExportFunction(WorkDirectDescriptor, Function(person) person.WorkDirect)
    exporter.AddExportFunction(WorkEmailDescriptor, Function(person) person.WorkEmail)
    exporter.AddExportFunction(WorkFaxDescriptor, Function(person) person.WorkFax)
    exporter.AddExportFunction(WorkMobileDescriptor, Function(person) person.WorkMobile)
    exporter.AddExportFunction(WorkPhoneDescriptor, Function(person) person.WorkPhone)
    exporter.AddExportFunction(WorkUrlDescriptor, Function(person) person.WorkUrl)
    ' Category descriptions are joined with ";", for example two categories "VIP" and "Supplier"
    ' give "VIP;Supplier", and no categories give an empty string.
    exporter.AddExportFunction(Contact.ContactCategoriesDescriptor, Function(person) String.Join(";", person.ContactCategories.Select(Of String)(Function(cc) cc.Description)))

    ' The same selector-and-prefix pairs as the import, in the same order, so each address column
    ' name matches on both sides.
    For Each addressDetails In New Tuple(Of ParameterSelector(Of Person, Address), String)() {
                                                                                Tuple.Create(Of ParameterSelector(Of Person, Address), String)(Function(Person) Person.WorkAddress, WORK_ADDRESS_PREFIX),
                                                                                Tuple.Create(Of ParameterSelector(Of Person, Address), String)(Function(Person) Person.PersonalAddress, PERSONAL_ADDRESS_PREFIX)
                                                                              }

      exporter.AddExportFunction(Address.Address1Descriptor, Function(Person) addressDetails.Item1(Person).Address1, addressDetails.Item2)
      exporter.AddExportFunction(Address.Address2Descriptor, Function(Person) addressDetails.Item1(Person).Address2, addressDetails.Item2)
      exporter.AddExportFunction(Address.SuburbDescriptor, Function(Person) addressDetails.Item1(Person).Suburb, addressDetails.Item2)
      exporter.AddExportFunction(Address.StateDescriptor, Function(Person) addressDetails.Item1(Person).State, addressDetails.Item2)
      exporter.AddExportFunction(Address.PostCodeDescriptor, Function(Person) addressDetails.Item1(Person).PostCode, addressDetails.Item2)
      exporter.AddExportFunction(Address.CountryDescriptor, Function(Person) addressDetails.Item1(Person).Country, addressDetails.Item2)

      exporter.AddExportFunction(Address.LotNumberDescriptor, Function(Person) addressDetails.Item1(Person).LotNumber, addressDetails.Item2)
      exporter.AddExportFunction(Address.DpLotNumberDescriptor, Function(Person) addressDetails.Item1(Person).DpLotNumber, addressDetails.Item2)
      exporter.AddExportFunction(Address.BlockNumberDescriptor, Function(Person) addressDetails.Item1(Person).BlockNumber, addressDetails.Item2)
      exporter.AddExportFunction(Address.SectionNumberDescriptor, Function(Person) addressDetails.Item1(Person).SectionNumber, addressDetails.Item2)
      exporter.AddExportFunction(Address.PoBoxNumberDescriptor, Function(Person) addressDetails.Item1(Person).PoBoxNumber, addressDetails.Item2)
      exporter.AddExportFunction(Address.PropertyNameDescriptor, Function(Person) addressDetails.Item1(Person).PropertyName, addressDetails.Item2)

    Next

    ' All columns must be registered before this call, because the exporter writes only the
    ' functions it has at that point.
    exporter.GenerateCsvFile(people, csvFileLocation)

    exporter = Nothing

  End Sub

#End Region

#Region " Search "

  ''' <summary>
  ''' Returns a <see cref="Boolean"/> indicating whether the contact information (including name) of this object instance contains the specified value.
  ''' </summary>
  Public Overrides Function DoesContactInformationContain(ByVal thisString As String) As Boolean

    ' OrElse stops at the first match, checking the base contact information first. Email is
    ' matched as a case-insensitive substring, while the three personal phone fields use
    ' ContainsPhoneNumber instead of a plain text search.
    Return MyBase.DoesContactInformationContain(thisString) OrElse
           PersonalEmail.Contains(thisString, StringComparison.CurrentCultureIgnoreCase) OrElse
           PersonalFax.ContainsPhoneNumber(thisString) OrElse
           PersonalMobile.ContainsPhoneNumber(thisString) OrElse
           PersonalPhone.ContainsPhoneNumber(thisString)

  End Function

#End Region

#Region " Password "

  ''' <summary>
  ''' Sets the password to the specified encrypted value.
  ''' </summary>
  Public Function SetPassword(encryptedPassword As String) As Boolean

    ' Visual Basic's = treats Nothing and "" as equal strings, so setting "" when no password is
    ' stored counts as no change and returns False without raising any events.
    If encryptedPassword = m_Password Then Return False

    ' The changing notification is raised before the field changes and the changed notification
    ' after it, so listeners see the old value first and then the new one; the True result tells
    ' the caller a change happened.
    MyBase.OnPropertyChanging()

    m_Password = encryptedPassword

    OnPropertyChanged(PasswordDescriptor)

    Return True

  End Function

  ''' <summary>
  ''' Given a password, computes the SHA512 hash of that password and returns it as a <see cref="String"/>.
  ''' </summary>
  ''' <param name="unencryptedPassword">The password to encrypt.</param>
  Protected Shared Function ComputePasswordHash(ByVal unencryptedPassword As String) As String

    ' The text is encoded as UTF-8 before hashing, so the same password always gives the same
    ' hash. Encoding.GetBytes throws ArgumentNullException for Nothing.
    Dim byteArray As Byte() = System.Text.Encoding.UTF8.GetBytes(unencryptedPassword)
    Dim sha512 As New Security.Cryptography.SHA512Managed()
    ' SHA-512 always yields 64 bytes, which Base64 encodes as an 88-character string ending in
    ' "==", whatever the password length.
    Dim hash As Byte() = sha512.ComputeHash(byteArray)

    Return Convert.ToBase64String(hash)

  End Function

#End Region

#Region " Child Objects "

  ''' <summary>
  ''' This function should be overridden descendents of this class in order to get the Person Address of the correct type.
  ''' </summary>
  Protected Overridable Function GetNewPersonalAddress() As Address
    ' The address is offline-editable only when both the descriptor's flag and the class-level
    ' flag are True; And on Booleans evaluates both operands.
    Return New PersonAddress(Me, PersonalAddressDescriptor.EditableOffline And IsClassEditableOffline())
  End Function

  ''' <summary>
  ''' Creates and returns a new Postal Address for this Person.
  ''' </summary>
  Protected Overrides Function GetNewPostalAddress() As Address
    ' Uses the same rule as the personal address: the postal descriptor's offline flag combined
    ' with the class's offline editability.
    Return New PersonAddress(Me, PostalAddressDescriptor.EditableOffline And IsClassEditableOffline())
  End Function

  ''' <summary>
  ''' Creates and returns a new Work Address for this Person.
  ''' </summary>
  Protected Overrides Function GetNewWorkAddress() As Address
    ' Uses the same offline rule, taking its flag from the work address descriptor.
    Return New PersonAddress(Me, WorkAddressDescriptor.EditableOffline And IsClassEditableOffline())
  End Function

  ''' <summary>
  ''' Creates and returns a new <see cref="Workflow"/> object for this person.
  ''' </summary>
  Protected Overrides Function GetNewWorkflow() As ContactWorkflow
    ' Creating the workflow is left entirely to PersonWorkflow.GetNewPersonWorkflow, which
    ' receives this person.
    Return PersonWorkflow.GetNewPersonWorkflow(Me)
  End Function

#End Region

  ''' <summary>
  ''' Returns the <see cref="String"/> containing the display text of the person.
  ''' </summary>
  Public Function CalculateFullName() As String
    ' Parts that are Nothing or empty are dropped before joining, so Honorific "Dr", FirstName
    ' "Ann", MiddleNames Nothing and LastName "Lee" give "Dr Ann Lee"; whitespace-only parts are
    ' kept. The CSV export and the salesperson lookup both rely on this exact format.
    Return String.Join(" ", New String() {Honorific, FirstName, MiddleNames, LastName}.Where(Function(s) Not String.IsNullOrEmpty(s)))
  End Function

End Class
