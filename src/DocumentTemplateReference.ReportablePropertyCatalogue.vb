' Builds, in one shared pass, the catalogue of values that document templates can report: fifteen
' named groups, each holding entries that pair a ReportablePropertyEnum value with the display
' text offered for it. CreateReportableProperties first replaces the two shared lists, then
' creates and registers every group, and only afterwards fills the groups one by one through With
' blocks. Most entries are fixed, but several groups also append entries returned by
' ReportableCustomControls or ReportableStatutoryRequirements. Some display names embed the
' current vocabulary terms or examples of today's date, so those texts are fixed at the moment the
' method runs.
Imports FenvoRix.Foundation

Partial Public MustInherit Class DocumentTemplateReference
    Inherits OnSiteBusinessEntityBaseWithSavePattern
    Implements IPrimaryKey(Of Guid)

    ''' <summary>
    ''' Private and Shared, so it can only be called from inside this class, and it acts on
    ''' class-wide state rather than on any one template instance. Each call rebuilds everything
    ''' from scratch: new lists, new group objects and new entry objects. The creation and
    ''' registration lines come first and the filling With blocks after them. Keep that order when
    ''' adding a group, because the filling code adds to groups that must already exist.
    ''' </summary>
    Private Shared Sub CreateReportableProperties()

        ' Assigning a new list, rather than clearing the old one, means a repeated call leaves any
        ' earlier list object unchanged for code that still holds a reference to it, while the
        ' shared field points at the fresh, empty list. Groups are added to it below in the order
        ' they are created. That creation order, not the order in which the groups are filled
        ' further down, becomes the order of this list.
        s_AllReportablePropertyGroups = New List(Of ReportablePropertyGroupClass)
        ' Starts empty on every call. Nothing in this method adds to it directly; each entry built
        ' below is passed only to the Add of its own group.
        s_AllReportableProperties = New List(Of ReportablePropertyClass)

        ' Each group is constructed with its name text and registered in the shared list straight
        ' away, two lines per group. Job is registered first, even though Person is the first
        ' group filled further down. Both lines are needed for a new group: a group that is
        ' created but never added to s_AllReportablePropertyGroups will not be reached by code
        ' that walks that list.
        s_JobReportablePropertyGroup = New ReportablePropertyGroupClass("Job")
        s_AllReportablePropertyGroups.Add(s_JobReportablePropertyGroup)
        s_JobVariationReportablePropertyGroup = New ReportablePropertyGroupClass("Job Variation")
        s_AllReportablePropertyGroups.Add(s_JobVariationReportablePropertyGroup)
        s_ActivityReportablePropertyGroup = New ReportablePropertyGroupClass("Job Activity")
        s_AllReportablePropertyGroups.Add(s_ActivityReportablePropertyGroup)
        ' Defect Activity is a separate group from Job Activity, with its own enum values for
        ' fields such as sequence number, duration, and the start and completion dates. The same
        ' kind of field can therefore be offered from both groups without the two sharing an enum
        ' value.
        s_DefectActivityReportablePropertyGroup = New ReportablePropertyGroupClass("Defect Activity")
        s_AllReportablePropertyGroups.Add(s_DefectActivityReportablePropertyGroup)
        s_PersonReportablePropertyGroup = New ReportablePropertyGroupClass("Person")
        s_AllReportablePropertyGroups.Add(s_PersonReportablePropertyGroup)
        ' Person Workflow and Client Workflow are registered as separate groups, even though
        ' further down they are filled with the same layout and the same display texts.
        s_PersonWorkflowReportablePropertyGroup = New ReportablePropertyGroupClass("Person Workflow")
        s_AllReportablePropertyGroups.Add(s_PersonWorkflowReportablePropertyGroup)
        s_ClientReportablePropertyGroup = New ReportablePropertyGroupClass("Client")
        s_AllReportablePropertyGroups.Add(s_ClientReportablePropertyGroup)
        s_ClientWorkflowReportablePropertyGroup = New ReportablePropertyGroupClass("Client Workflow")
        s_AllReportablePropertyGroups.Add(s_ClientWorkflowReportablePropertyGroup)
        ' The two client contact address groups hold only address fields. The name, phone and
        ' email entries for the same contacts are placed in the Client group itself, further down.
        s_ClientPrimaryContactAddressReportableGroup = New ReportablePropertyGroupClass("Client Primary Contact Address")
        s_AllReportablePropertyGroups.Add(s_ClientPrimaryContactAddressReportableGroup)
        s_ClientSecondaryContactAddressReportableGroup = New ReportablePropertyGroupClass("Client Secondary Contact Address")
        s_AllReportablePropertyGroups.Add(s_ClientSecondaryContactAddressReportableGroup)
        s_CreateUserReportablePropertyGroup = New ReportablePropertyGroupClass("Create User")
        s_AllReportablePropertyGroups.Add(s_CreateUserReportablePropertyGroup)
        s_ServiceProviderReportablePropertyGroup = New ReportablePropertyGroupClass("Service Provider")
        s_AllReportablePropertyGroups.Add(s_ServiceProviderReportablePropertyGroup)
        ' Creation Date is the thirteenth group registered, ahead of Message and Inspection, even
        ' though it is the last group filled in this method. Its place in
        ' s_AllReportablePropertyGroups comes from these registration lines, not from the filling
        ' order.
        s_CreationDatePropertyGroup = New ReportablePropertyGroupClass("Creation Date")
        s_AllReportablePropertyGroups.Add(s_CreationDatePropertyGroup)
        s_MessageReportablePropertyGroup = New ReportablePropertyGroupClass("Message")
        s_AllReportablePropertyGroups.Add(s_MessageReportablePropertyGroup)
        ' Inspection is the fifteenth and last group registered, so it ends up last in the shared
        ' group list.
        s_InspectionReportablePropertyGroup = New ReportablePropertyGroupClass("Inspection")
        s_AllReportablePropertyGroups.Add(s_InspectionReportablePropertyGroup)

        ' The Person group is filled first and has the largest fixed block. Its entries run in
        ' sets: name parts, personal contact, personal address, work details, work address, postal
        ' address, salesperson, referral source, birthday formats, and finally the person
        ' custom-control entries. Each Add receives a newly constructed ReportablePropertyClass,
        ' so no entry object is shared between groups, even where two groups use the same display
        ' text.
        With PersonReportablePropertyGroup
            ' Full Name is offered alongside the separate honourific, first, middle and last name
            ' entries. Each has its own enum value, so a template can choose either the combined
            ' value or a single part.
            .Add(New ReportablePropertyClass(ReportablePropertyEnum.PersonFullName, "Full Name"))
            .Add(New ReportablePropertyClass(ReportablePropertyEnum.PersonHonourific, "Honourific"))
            .Add(New ReportablePropertyClass(ReportablePropertyEnum.PersonFirstName, "First Name"))
            .Add(New ReportablePropertyClass(ReportablePropertyEnum.PersonMiddleNames, "Middle Name"))
            .Add(New ReportablePropertyClass(ReportablePropertyEnum.PersonLastName, "Last Name"))
            .Add(New ReportablePropertyClass(ReportablePropertyEnum.PersonPersonalMobileNumber, "Personal Mobile Number"))
            .Add(New ReportablePropertyClass(ReportablePropertyEnum.PersonPersonalPhoneNumber, "Personal Phone Number"))
            .Add(New ReportablePropertyClass(ReportablePropertyEnum.PersonPersonalFaxNumber, "Personal Fax Number"))
            .Add(New ReportablePropertyClass(ReportablePropertyEnum.PersonPersonalEmail, "Personal Email"))
            ' The primary communication appears as two entries with separate enum values: one
            ' named for the communication itself and one for its value. The work details below
            ' repeat the same pair.
            .Add(New ReportablePropertyClass(ReportablePropertyEnum.PersonPersonalPrimaryCommunication, "Personal Primary Communication"))
            .Add(New ReportablePropertyClass(ReportablePropertyEnum.PersonPersonalPrimaryCommunicationValue, "Personal Primary Communication Value"))
            ' The personal address set starts here. Lot, DP lot, block, section and post office
            ' box each appear twice: a plain entry and an "(Including Label)" entry with its own
            ' enum value, so a template chooses one per placeholder. The same ordering repeats for
            ' the work and postal sets and for most other address blocks in this method.
            .Add(New ReportablePropertyClass(ReportablePropertyEnum.PersonPersonalAddressLotNumber, "Personal Lot Number"))
            .Add(New ReportablePropertyClass(ReportablePropertyEnum.PersonPersonalAddressLotNumberAndLabel, "Personal Lot Number (Including Label)"))
            .Add(New ReportablePropertyClass(ReportablePropertyEnum.PersonPersonalAddressDpLotNumber, "Personal DP Lot Number"))
            .Add(New ReportablePropertyClass(ReportablePropertyEnum.PersonPersonalAddressDpLotNumberAndLabel, "Personal DP Lot Number (Including Label)"))
            .Add(New ReportablePropertyClass(ReportablePropertyEnum.PersonPersonalAddressBlockNumber, "Personal Block Number"))
            .Add(New ReportablePropertyClass(ReportablePropertyEnum.PersonPersonalAddressBlockNumberAndLabel, "Personal Block Number (Including Label)"))
            .Add(New ReportablePropertyClass(ReportablePropertyEnum.PersonPersonalAddressSectionNumber, "Personal Section Number"))
            .Add(New ReportablePropertyClass(ReportablePropertyEnum.PersonPersonalAddressSectionNumberAndLabel, "Personal Section Number (Including Label)"))
            ' Besides the separate block and section entries, a combined block-and-section entry
            ' has its own enum value. Only its display text distinguishes it from the two entries
            ' beside it.
            .Add(New ReportablePropertyClass(ReportablePropertyEnum.PersonPersonalAddressBlockAndSection, "Personal Combined Block and Section"))
            .Add(New ReportablePropertyClass(ReportablePropertyEnum.PersonPersonalAddressPoBoxNumber, "Personal Post Office Box Number"))
            .Add(New ReportablePropertyClass(ReportablePropertyEnum.PersonPersonalAddressPostOfficeBoxNumberAndLabel, "Personal Post Office Box Number (Including Label)"))
            .Add(New ReportablePropertyClass(ReportablePropertyEnum.PersonPersonalAddressPropertyName, "Personal Property Name"))
            .Add(New ReportablePropertyClass(ReportablePropertyEnum.PersonPersonalAddressAddress1, "Personal Address 1"))
            .Add(New ReportablePropertyClass(ReportablePropertyEnum.PersonPersonalAddressAddress2, "Personal Address 2"))
            .Add(New ReportablePropertyClass(ReportablePropertyEnum.PersonPersonalAddressSuburb, "Personal Suburb"))
            .Add(New ReportablePropertyClass(ReportablePropertyEnum.PersonPersonalAddressState, "Personal State"))
            .Add(New ReportablePropertyClass(ReportablePropertyEnum.PersonPersonalAddressPostalCode, "Personal Postal Code"))
            .Add(New ReportablePropertyClass(ReportablePropertyEnum.PersonPersonalAddressCountry, "Personal Country"))
            ' Each Person address set ends with a maps link entry, a hyperlinked single-line
            ' address, and the complete single-line and multi-line forms. Other groups, such as
            ' Job, list these in a different order; within a group, the position of an entry
            ' follows only the order of the Add calls.
            .Add(New ReportablePropertyClass(ReportablePropertyEnum.PersonPersonalAddressGoogleMapsUrl, "Personal Google Maps URL"))
            .Add(New ReportablePropertyClass(ReportablePropertyEnum.PersonPersonalHyperlinkedSingleLineAddress, "Personal Hyperlinked Single Line Address"))
            .Add(New ReportablePropertyClass(ReportablePropertyEnum.PersonPersonalAddressSingleLineAddress, "Personal Complete Single Line Address"))
            .Add(New ReportablePropertyClass(ReportablePropertyEnum.PersonPersonalAddressMultiLineAddress, "Personal Complete Multi-Line Address"))
            ' Work details start here: company name and job description, then work mobile, phone,
            ' direct, fax, email and URL entries, then the work primary communication pair, and
            ' only then the work address set.
            .Add(New ReportablePropertyClass(ReportablePropertyEnum.PersonWorkCompanyName, "Company Name"))
            .Add(New ReportablePropertyClass(ReportablePropertyEnum.PersonWorkJobDescription, "Job Description"))
            .Add(New ReportablePropertyClass(ReportablePropertyEnum.PersonWorkMobileNumber, "Work Mobile Number"))
            .Add(New ReportablePropertyClass(ReportablePropertyEnum.PersonWorkPhoneNumber, "Work Phone Number"))
            .Add(New ReportablePropertyClass(ReportablePropertyEnum.PersonWorkDirectNumber, "Work Direct Number"))
            .Add(New ReportablePropertyClass(ReportablePropertyEnum.PersonWorkFaxNumber, "Work Fax Number"))
            .Add(New ReportablePropertyClass(ReportablePropertyEnum.PersonWorkEmail, "Work Email"))
            .Add(New ReportablePropertyClass(ReportablePropertyEnum.PersonWorkUrl, "Work URL"))
            .Add(New ReportablePropertyClass(ReportablePropertyEnum.PersonWorkPrimaryCommunication, "Work Primary Communication"))
            .Add(New ReportablePropertyClass(ReportablePropertyEnum.PersonWorkPrimaryCommunicationValue, "Work Primary Communication Value"))
            ' The work address set mirrors the personal set entry for entry. Each display name
            ' starts with "Work" instead of "Personal", and each enum value is a PersonWorkAddress
            ' value instead of a PersonPersonalAddress one.
            .Add(New ReportablePropertyClass(ReportablePropertyEnum.PersonWorkAddressLotNumber, "Work Lot Number"))
            .Add(New ReportablePropertyClass(ReportablePropertyEnum.PersonWorkAddressLotNumberAndLabel, "Work Lot Number (Including Label)"))
            .Add(New ReportablePropertyClass(ReportablePropertyEnum.PersonWorkAddressDpLotNumber, "Work DP Lot Number"))
            .Add(New ReportablePropertyClass(ReportablePropertyEnum.PersonWorkAddressDpLotNumberAndLabel, "Work DP Lot Number (Including Label)"))
            .Add(New ReportablePropertyClass(ReportablePropertyEnum.PersonWorkAddressBlockNumber, "Work Block Number"))
            .Add(New ReportablePropertyClass(ReportablePropertyEnum.PersonWorkAddressBlockNumberAndLabel, "Work Block Number (Including Label)"))
            .Add(New ReportablePropertyClass(ReportablePropertyEnum.PersonWorkAddressSectionNumber, "Work Section Number"))
            .Add(New ReportablePropertyClass(ReportablePropertyEnum.PersonWorkAddressSectionNumberAndLabel, "Work Section Number (Including Label)"))
            .Add(New ReportablePropertyClass(ReportablePropertyEnum.PersonWorkAddressBlockAndSection, "Work Combined Block and Section"))
            .Add(New ReportablePropertyClass(ReportablePropertyEnum.PersonWorkAddressPoBoxNumber, "Work Post Office Box Number"))
            .Add(New ReportablePropertyClass(ReportablePropertyEnum.PersonWorkAddressPostOfficeBoxNumberAndLabel, "Work Post Office Box Number (Including Label)"))
            .Add(New ReportablePropertyClass(ReportablePropertyEnum.PersonWorkAddressPropertyName, "Work Property Name"))
            .Add(New ReportablePropertyClass(ReportablePropertyEnum.PersonWorkAddressAddress1, "Work Address 1"))
            .Add(New ReportablePropertyClass(ReportablePropertyEnum.PersonWorkAddressAddress2, "Work Address 2"))
            .Add(New ReportablePropertyClass(ReportablePropertyEnum.PersonWorkAddressSuburb, "Work Suburb"))
            .Add(New ReportablePropertyClass(ReportablePropertyEnum.PersonWorkAddressState, "Work State"))
            .Add(New ReportablePropertyClass(ReportablePropertyEnum.PersonWorkAddressPostalCode, "Work Postal Code"))
            .Add(New ReportablePropertyClass(ReportablePropertyEnum.PersonWorkAddressCountry, "Work Country"))
            .Add(New ReportablePropertyClass(ReportablePropertyEnum.PersonWorkAddressGoogleMapsUrl, "Work Google Maps URL"))
            .Add(New ReportablePropertyClass(ReportablePropertyEnum.PersonWorkAddressHyperlinkedSingleLineAddress, "Work Hyperlinked Single Line Address"))
            .Add(New ReportablePropertyClass(ReportablePropertyEnum.PersonWorkAddressSingleLineAddress, "Work Complete Single Line Address"))
            .Add(New ReportablePropertyClass(ReportablePropertyEnum.PersonWorkAddressMultiLineAddress, "Work Complete Multi-Line Address"))
            ' The postal set is a third copy of the same address layout. A display text such as
            ' "Postal Postal Code" comes from joining the "Postal" prefix to the "Postal Code"
            ' field name used in the personal and work sets.
            .Add(New ReportablePropertyClass(ReportablePropertyEnum.PersonPostalAddressLotNumber, "Postal Lot Number"))
            .Add(New ReportablePropertyClass(ReportablePropertyEnum.PersonPostalAddressLotNumberAndLabel, "Postal Lot Number (Including Label)"))
            .Add(New ReportablePropertyClass(ReportablePropertyEnum.PersonPostalAddressDpLotNumber, "Postal DP Lot Number"))
            .Add(New ReportablePropertyClass(ReportablePropertyEnum.PersonPostalAddressDpLotNumberAndLabel, "Postal DP Lot Number (Including Label)"))
            .Add(New ReportablePropertyClass(ReportablePropertyEnum.PersonPostalAddressBlockNumber, "Postal Block Number"))
            .Add(New ReportablePropertyClass(ReportablePropertyEnum.PersonPostalAddressBlockNumberAndLabel, "Postal Block Number (Including Label)"))
            .Add(New ReportablePropertyClass(ReportablePropertyEnum.PersonPostalAddressSectionNumber, "Postal Section Number"))
            .Add(New ReportablePropertyClass(ReportablePropertyEnum.PersonPostalAddressSectionNumberAndLabel, "Postal Section Number (Including Label)"))
            .Add(New ReportablePropertyClass(ReportablePropertyEnum.PersonPostalAddressBlockAndSection, "Postal Combined Block and Section"))
            .Add(New ReportablePropertyClass(ReportablePropertyEnum.PersonPostalAddressPoBoxNumber, "Postal Post Office Box Number"))
            .Add(New ReportablePropertyClass(ReportablePropertyEnum.PersonPostalAddressPostOfficeBoxNumberAndLabel, "Postal Post Office Box Number (Including Label)"))
            .Add(New ReportablePropertyClass(ReportablePropertyEnum.PersonPostalAddressPropertyName, "Postal Property Name"))
            .Add(New ReportablePropertyClass(ReportablePropertyEnum.PersonPostalAddressAddress1, "Postal Address 1"))
            .Add(New ReportablePropertyClass(ReportablePropertyEnum.PersonPostalAddressAddress2, "Postal Address 2"))
            .Add(New ReportablePropertyClass(ReportablePropertyEnum.PersonPostalAddressSuburb, "Postal Suburb"))
            .Add(New ReportablePropertyClass(ReportablePropertyEnum.PersonPostalAddressState, "Postal State"))
            .Add(New ReportablePropertyClass(ReportablePropertyEnum.PersonPostalAddressPostalCode, "Postal Postal Code"))
            .Add(New ReportablePropertyClass(ReportablePropertyEnum.PersonPostalAddressCountry, "Postal Country"))
            .Add(New ReportablePropertyClass(ReportablePropertyEnum.PersonPostalAddressGoogleMapsUrl, "Postal Google Maps URL"))
            .Add(New ReportablePropertyClass(ReportablePropertyEnum.PersonPostalAddressHyperlinkedSingleLineAddress, "Postal Hyperlinked Single Line Address"))
            .Add(New ReportablePropertyClass(ReportablePropertyEnum.PersonPostalAddressSingleLineAddress, "Postal Complete Single Line Address"))
            .Add(New ReportablePropertyClass(ReportablePropertyEnum.PersonPostalAddressMultiLineAddress, "Postal Complete Multi-Line Address"))
            ' Salesperson entries have their own PersonSalesperson enum values, separate from the
            ' person's own name and work entries above. The Client group has a matching set of
            ' ClientSalesperson entries with the same display texts.
            .Add(New ReportablePropertyClass(ReportablePropertyEnum.PersonSalespersonLogonName, "Salesperson Logon Name"))
            .Add(New ReportablePropertyClass(ReportablePropertyEnum.PersonSalespersonFullName, "Salesperson Full Name"))
            .Add(New ReportablePropertyClass(ReportablePropertyEnum.PersonSalespersonFirstName, "Salesperson First Name"))
            .Add(New ReportablePropertyClass(ReportablePropertyEnum.PersonSalespersonSurname, "Salesperson Surname"))
            .Add(New ReportablePropertyClass(ReportablePropertyEnum.PersonSalespersonJobDescription, "Salesperson Job Description"))
            .Add(New ReportablePropertyClass(ReportablePropertyEnum.PersonSalespersonWorkPrimaryCommunicationValue, "Salesperson Work Primary Communication Value"))
            .Add(New ReportablePropertyClass(ReportablePropertyEnum.PersonSalespersonWorkDirectNumber, "Salesperson Work Direct Number"))
            .Add(New ReportablePropertyClass(ReportablePropertyEnum.PersonSalespersonWorkMobile, "Salesperson Work Mobile"))
            .Add(New ReportablePropertyClass(ReportablePropertyEnum.PersonSalespersonWorkEmail, "Salesperson Work Email"))
            .Add(New ReportablePropertyClass(ReportablePropertyEnum.PersonSalespersonWorkPhone, "Salesperson Work Phone"))
            .Add(New ReportablePropertyClass(ReportablePropertyEnum.PersonSalespersonManager, "Salesperson Manager"))
            ' Referral Source closes the fixed contact entries, just before the date formats. The
            ' Client group ends with its own ClientReferralSource entry.
            .Add(New ReportablePropertyClass(ReportablePropertyEnum.PersonReferralSource, "Referral Source"))
            ' The birthday entries put a live example into the display text. ToShortDateString
            ' formats today's date with the current culture's short pattern, evaluated once when
            ' this line runs. The example therefore shows the date and culture of that moment and
            ' stays the same until the catalogue is rebuilt.
            .Add(New ReportablePropertyClass(ReportablePropertyEnum.PersonDateOfBirthSystemDateShort, "Person's Birthday, Short System Date (eg " & Date.Today.ToShortDateString & ")"))
            ' In a .NET custom format, "/" is the culture's date separator, not a literal slash.
            ' So "dd/MM/yyyy" renders a two-digit day, a two-digit month and a four-digit year
            ' joined by that separator. For day 5 of month 3, a culture using "/" gives an example
            ' beginning 05/03/, and a culture using "-" gives one beginning 05-03-.
            .Add(New ReportablePropertyClass(ReportablePropertyEnum.PersonDateOfBirthDate1Short, "Person's Birthday, Short Date 1 (eg " & Date.Today.ToString("dd/MM/yyyy") & ")"))
            ' "MMM" inserts the culture's abbreviated month name instead of the month number. The
            ' "/" separators follow the same culture rule as in the line above.
            .Add(New ReportablePropertyClass(ReportablePropertyEnum.PersonDateOfBirthDate2Short, "Person's Birthday, Short Date 2 (eg " & Date.Today.ToString("dd/MMM/yyyy") & ")"))
            ' ToLongDateString uses the current culture's long date pattern. Unlike the fixed
            ' custom patterns that follow, this example therefore changes its layout with the
            ' culture the process runs under.
            .Add(New ReportablePropertyClass(ReportablePropertyEnum.PersonDateOfBirthSystemDateLong, "Person's Birthday, Long System Date (eg " & Date.Today.ToLongDateString & ")"))
            ' "dddd" inserts the full weekday name and "MMMM" the full month name, both from the
            ' current culture, while "dd" still pads the day to two digits.
            .Add(New ReportablePropertyClass(ReportablePropertyEnum.PersonDateOfBirthDate1Long, "Person's Birthday, Long Date 1 (eg " & Date.Today.ToString("dddd, dd MMMM yyyy") & ")"))
            ' This pattern is assembled at run time. The text returned by
            ' Day(Now).ToStringWithSuffix() is wrapped in single quotes, so the date formatter
            ' copies it unchanged. Without the quotes, letters in that text such as d, h, s or t
            ' would be read as day, hour, second or AM/PM specifiers. Day returns the day-of-month
            ' number, from 1 to 31.
            .Add(New ReportablePropertyClass(ReportablePropertyEnum.PersonDateOfBirthDate2Long, "Person's Birthday, Long Date 2 (eg " & Date.Today.ToString("dddd, '" & Day(Now).ToStringWithSuffix() & "' MMMM, yyyy") & ")"))
            ' Long Date 3 drops the weekday and the comma, giving a two-digit day, the full month
            ' name and a four-digit year separated by spaces.
            .Add(New ReportablePropertyClass(ReportablePropertyEnum.PersonDateOfBirthDate3Long, "Person's Birthday, Long Date 3 (eg " & Date.Today.ToString("dd MMMM yyyy") & ")"))
            ' Long Date 4 uses the same quoted-day technique as Long Date 2 but leaves out the
            ' weekday. The example starts with the quoted day text, followed by the full month
            ' name, a comma and the year.
            .Add(New ReportablePropertyClass(ReportablePropertyEnum.PersonDateOfBirthDate4Long, "Person's Birthday, Long Date 4 (eg " & Date.Today.ToString("'" & Day(Now).ToStringWithSuffix() & "' MMMM, yyyy") & ")"))
            ' Custom-control entries are appended last. ReportableCustomControls receives the
            ' person custom control region, the PersonCustomControl enum value and a pattern text.
            ' The lambda's .Add still targets the Person group because a With member access inside
            ' a lambda resolves to the With expression. Both arguments to
            ' GetPersonCustomControlRegion are Nothing. The number of entries added depends on
            ' what ReportableCustomControls returns, so the size of this group is not fixed.
            ReportableCustomControls(CustomControl.GetPersonCustomControlRegion(Nothing, Nothing), ReportablePropertyEnum.PersonCustomControl, "Person <Label>").ForEach(Sub(c) .Add(c))
        End With

        ' The Job group runs through address entries, the start date, contract figures,
        ' custom-control entries, percentage, region and status, stoppage and day counts,
        ' latest-date entries, accepted variation totals and databuild order entries, in that
        ' order.
        With JobReportablePropertyGroup
            .Add(New ReportablePropertyClass(ReportablePropertyEnum.JobContractNo, "Contract No"))
            ' Here the complete single-line and multi-line addresses come before the individual
            ' address parts, whereas the Person group places them at the end of each address set.
            .Add(New ReportablePropertyClass(ReportablePropertyEnum.JobCompleteAddress, "Complete Single Line Address"))
            .Add(New ReportablePropertyClass(ReportablePropertyEnum.JobMultiLineAddress, "Complete Multi-Line Address"))
            .Add(New ReportablePropertyClass(ReportablePropertyEnum.JobLot, "Lot Number"))
            .Add(New ReportablePropertyClass(ReportablePropertyEnum.JobLotNumberAndLabel, "Lot Number (Including Label)"))
            .Add(New ReportablePropertyClass(ReportablePropertyEnum.JobDpLotNumber, "DP Lot Number"))
            .Add(New ReportablePropertyClass(ReportablePropertyEnum.JobDpLotNumberAndLabel, "DP Lot Number (Including Label)"))
            .Add(New ReportablePropertyClass(ReportablePropertyEnum.JobBlockNumber, "Block Number"))
            .Add(New ReportablePropertyClass(ReportablePropertyEnum.JobBlockNumberAndLabel, "Block Number (Including Label)"))
            .Add(New ReportablePropertyClass(ReportablePropertyEnum.JobSectionNumber, "Section Number"))
            .Add(New ReportablePropertyClass(ReportablePropertyEnum.JobSectionNumberAndLabel, "Section Number (Including Label)"))
            .Add(New ReportablePropertyClass(ReportablePropertyEnum.JobBlockAndSection, "Combined Block and Section"))
            .Add(New ReportablePropertyClass(ReportablePropertyEnum.JobPoBoxNumber, "Post Office Box Number"))
            .Add(New ReportablePropertyClass(ReportablePropertyEnum.JobPostOfficeBoxNumberAndLabel, "Post Office Box Number (Including Label)"))
            .Add(New ReportablePropertyClass(ReportablePropertyEnum.JobPropertyName, "Property Name"))
            .Add(New ReportablePropertyClass(ReportablePropertyEnum.JobAddress1, "Address Line 1"))
            .Add(New ReportablePropertyClass(ReportablePropertyEnum.JobAddress2, "Address Line 2"))
            .Add(New ReportablePropertyClass(ReportablePropertyEnum.JobSuburb, "Suburb"))
            .Add(New ReportablePropertyClass(ReportablePropertyEnum.JobState, "State"))
            .Add(New ReportablePropertyClass(ReportablePropertyEnum.JobPostcode, "Postcode"))
            .Add(New ReportablePropertyClass(ReportablePropertyEnum.JobCountry, "Country"))
            .Add(New ReportablePropertyClass(ReportablePropertyEnum.JobHyperlinkedSingleLineAddress, "Hyperlinked Single Line Address"))
            .Add(New ReportablePropertyClass(ReportablePropertyEnum.JobGoogleUrl, "Google Maps URL"))
            ' Only the job start date carries a date example in this part of the group. The
            ' contract start and end date entries below have plain display texts.
            .Add(New ReportablePropertyClass(ReportablePropertyEnum.JobStartDate, "Job Start Date (eg " & Date.Today.ToShortDateString & ")"))
            ' Contract value appears as two separate enum values, including and excluding GST.
            ' This catalogue only names them and computes neither figure.
            .Add(New ReportablePropertyClass(ReportablePropertyEnum.JobContractValueIncGst, "Contract Value Including GST"))
            .Add(New ReportablePropertyClass(ReportablePropertyEnum.JobContractValueExGst, "Contract Value Excluding GST"))
            .Add(New ReportablePropertyClass(ReportablePropertyEnum.JobContractStartDate, "Contract Start Date"))
            .Add(New ReportablePropertyClass(ReportablePropertyEnum.JobContractEndDate, "Contract End Date"))
            ' Contract duration, included EOT allowance days and the duration adjustment each get
            ' their own entry. The display text for JobContractDurationAdjustment reads "Contract
            ' Extension Days" rather than following the enum's wording.
            .Add(New ReportablePropertyClass(ReportablePropertyEnum.JobContractDuration, "Contract Duration"))
            .Add(New ReportablePropertyClass(ReportablePropertyEnum.JobContractEotAllowanceDays, "Contract Included EOT Days"))
            .Add(New ReportablePropertyClass(ReportablePropertyEnum.JobContractDurationAdjustment, "Contract Extension Days"))
            ' Job custom-control entries go in the middle of the group, after the contract entries
            ' and before Percentage Complete. This block uses a For Each loop where the Person
            ' block used a ForEach lambda; both add each returned ReportablePropertyClass in the
            ' order the collection yields it. Moving this loop changes where the custom entries
            ' fall relative to the fixed ones.
            For Each CustomControlProperty As ReportablePropertyClass In ReportableCustomControls(CustomControl.GetJobCustomControlRegion(Nothing, Nothing), ReportablePropertyEnum.JobCustomControl, "Job <Label>")
                .Add(CustomControlProperty)
            Next
            .Add(New ReportablePropertyClass(ReportablePropertyEnum.JobPercentageComplete, "Percentage Complete"))
            .Add(New ReportablePropertyClass(ReportablePropertyEnum.JobRegion, "Region"))
            .Add(New ReportablePropertyClass(ReportablePropertyEnum.JobStatus, "Status"))
            ' Stoppage entries come in three families: all stoppages, claimable stoppages and
            ' non-reportable stoppages. Each family has a count here and, below, totals in both
            ' work days and calendar days.
            .Add(New ReportablePropertyClass(ReportablePropertyEnum.JobStoppageCount, "Stoppage Count"))
            .Add(New ReportablePropertyClass(ReportablePropertyEnum.JobClaimableStoppageCount, "Claimable Stoppage Count"))
            .Add(New ReportablePropertyClass(ReportablePropertyEnum.JobNonReportableStoppageCount, "Non-Reportable Stoppage Count"))
            ' Work-day and calendar-day totals are separate entries. The plain stoppage total
            ' lists calendar days first, while the claimable and non-reportable families list work
            ' days first.
            .Add(New ReportablePropertyClass(ReportablePropertyEnum.JobTotalStoppageCalendarDays, "Total Stoppage Calendar Days"))
            .Add(New ReportablePropertyClass(ReportablePropertyEnum.JobTotalStoppageWorkDays, "Total Stoppage Work Days"))
            .Add(New ReportablePropertyClass(ReportablePropertyEnum.JobTotalClaimableStoppageWorkDays, "Total Claimable Stoppage Work Days"))
            .Add(New ReportablePropertyClass(ReportablePropertyEnum.JobTotalClaimableStoppageCalendarDays, "Total Claimable Stoppage Calendar Days"))
            .Add(New ReportablePropertyClass(ReportablePropertyEnum.JobTotalNonReportableStoppageWorkDays, "Total Non-Reportable Stoppage Work Days"))
            .Add(New ReportablePropertyClass(ReportablePropertyEnum.JobTotalNonReportableStoppageCalendarDays, "Total Non-Reportable Stoppage Calendar Days"))
            ' The progress day figures end the fixed counts. The forecast entry is labelled as
            ' relative to the baseline and measured in work days, while the entries around it are
            ' labelled as plain totals.
            .Add(New ReportablePropertyClass(ReportablePropertyEnum.JobRunningTotalActualDays, "Running Total Actual Days"))
            .Add(New ReportablePropertyClass(ReportablePropertyEnum.JobTotalBaselineDays, "Total Baseline Days"))
            .Add(New ReportablePropertyClass(ReportablePropertyEnum.JobForecastRelativeToBaselineInWorkDays, "Forecast Relative To Baseline In Work Days"))
            .Add(New ReportablePropertyClass(ReportablePropertyEnum.JobEstimatedTotalWorkDays, "Estimated Total Work Days"))
            .Add(New ReportablePropertyClass(ReportablePropertyEnum.JobRunningTotalWorkDays, "Running Total Work Days"))

            ' The three maximum-date entries cover actual completion, forecasted completion and
            ' baseline forecasted completion. Each carries a short-date example in the current
            ' culture, taken when this line runs.
            .Add(New ReportablePropertyClass(ReportablePropertyEnum.JobMaxActivityCompletionDate, "Max Activity Completion Date (eg " & Date.Today.ToShortDateString & ")"))
            .Add(New ReportablePropertyClass(ReportablePropertyEnum.JobMaxActivityForecastedCompletionDate, "Max Activity Forecasted Completion Date (eg " & Date.Today.ToShortDateString & ")"))
            .Add(New ReportablePropertyClass(ReportablePropertyEnum.JobMaxBaselineActivityForecastedCompletionDate, "Max Baseline Activity Forecasted Completion Date (eg " & Date.Today.ToShortDateString & ")"))
            ' These two entries use full sentences as display text rather than the short field
            ' names used in the rest of the group.
            .Add(New ReportablePropertyClass(ReportablePropertyEnum.JobAcceptedVariationCount, "The number of Accepted Variations in the Job."))
            ' Inside a VB string literal, a doubled quote stands for one quote character. This
            ' display text therefore contains Final Cost wrapped in ordinary double quotes, with a
            ' full stop after the closing quote.
            .Add(New ReportablePropertyClass(ReportablePropertyEnum.JobAcceptedVariationTotalFinalCostSum, "The sum of all Accepted Variation's ""Final Cost""."))
            ' Databuild order data is offered in two shapes: the order numbers as a
            ' comma-separated string, and the order information inserted as a table. The Activity
            ' group has a parallel pair with its own enum values.
            .Add(New ReportablePropertyClass(ReportablePropertyEnum.JobDatabuildOrderNumberCommaDelimited, "Associated Job Databuild Order Numbers, comma separated"))
            .Add(New ReportablePropertyClass(ReportablePropertyEnum.JobDatabuildOrderTable, "Associated Job Databuild Order Information, Inserted as a Table"))
        End With

        ' The Job Variation group covers identity and text fields, the cost chain and the audit
        ' fields. None of its entries comes from a custom-control or statutory helper, so it
        ' always holds exactly fifteen entries.
        With JobVariationReportablePropertyGroup
            .Add(New ReportablePropertyClass(ReportablePropertyEnum.JobVariationVariationNumber, "Variation Number"))
            .Add(New ReportablePropertyClass(ReportablePropertyEnum.JobVariationReference, "Reference"))
            .Add(New ReportablePropertyClass(ReportablePropertyEnum.JobVariationSummary, "Summary"))
            .Add(New ReportablePropertyClass(ReportablePropertyEnum.JobVariationDescription, "Description"))
            .Add(New ReportablePropertyClass(ReportablePropertyEnum.JobVariationApprovalState, "Approval State"))
            .Add(New ReportablePropertyClass(ReportablePropertyEnum.JobVariationReason, "Reason"))
            ' The cost entries are listed in this order: cost excluding GST, mark-up percentage,
            ' marked-up cost excluding GST, GST, and final cost including GST. Each is a separate
            ' enum value, and this method computes none of them.
            .Add(New ReportablePropertyClass(ReportablePropertyEnum.JobVariationCostExGST, "Cost Ex GST"))
            .Add(New ReportablePropertyClass(ReportablePropertyEnum.JobVariationMarkUpPercentage, "Mark Up Percentage"))
            .Add(New ReportablePropertyClass(ReportablePropertyEnum.JobVariationMarkedUpCostExGst, "Marked Up Cost Ex Gst"))
            .Add(New ReportablePropertyClass(ReportablePropertyEnum.JobVariationGST, "GST"))
            .Add(New ReportablePropertyClass(ReportablePropertyEnum.JobVariationFinalCostIncGst, "Final Cost Inc Gst"))
            ' The creation and last-updated time examples join the culture's short date and short
            ' time with a space. Date.Today supplies the date part and Date.Now the time part,
            ' both read when this line runs.
            .Add(New ReportablePropertyClass(ReportablePropertyEnum.JobVariationCreationTime, "Creation Time (eg " & Date.Today.ToShortDateString & " " & Date.Now.ToShortTimeString & ")"))
            .Add(New ReportablePropertyClass(ReportablePropertyEnum.JobVariationCreatedBy, "Created By"))
            .Add(New ReportablePropertyClass(ReportablePropertyEnum.JobVariationLastUpdatedTime, "Last Updated Time (eg " & Date.Today.ToShortDateString & " " & Date.Now.ToShortTimeString & ")"))
            .Add(New ReportablePropertyClass(ReportablePropertyEnum.JobVariationLastUpdatedBy, "Last Updated By"))
        End With

        ' The Activity group holds the activity's dates, then service provider names, address,
        ' contact, custom-control, statutory requirement, licence and tax number entries. After
        ' those come stoppage reason and cost code, the user entries, the descriptive and
        ' scheduling fields, and the databuild order entries.
        With ActivityReportablePropertyGroup

            ' Every activity date entry shows a short-date example built from Date.Today in the
            ' current culture. Because the example is part of the display name, two runs on
            ' different days produce different names for the same enum value. Any comparison by
            ' display text across days will therefore fail.
            .Add(New ReportablePropertyClass(ReportablePropertyEnum.ActivityBookedStartDate, "Booked Start Date (eg " & Date.Today.ToShortDateString & ")"))
            .Add(New ReportablePropertyClass(ReportablePropertyEnum.ActivityForecastedStartDate, "Forecasted Start Date (eg " & Date.Today.ToShortDateString & ")"))
            .Add(New ReportablePropertyClass(ReportablePropertyEnum.ActivityStartDate, "Start Date (eg " & Date.Today.ToShortDateString & ")"))
            .Add(New ReportablePropertyClass(ReportablePropertyEnum.ActivityForecastedCompletionDate, "Forecasted Completion Date (eg " & Date.Today.ToShortDateString & ")"))
            .Add(New ReportablePropertyClass(ReportablePropertyEnum.ActivityBookedCompletionDate, "Booked Completion Date (eg " & Date.Today.ToShortDateString & ")"))
            .Add(New ReportablePropertyClass(ReportablePropertyEnum.ActivityCompletionDate, "Completion Date (eg " & Date.Today.ToShortDateString & ")"))
            ' The example for the N/A display entry shows either a date or the literal text N/A.
            ' This separates it in the list from the completion date entry above it, whose example
            ' shows only a date.
            .Add(New ReportablePropertyClass(ReportablePropertyEnum.ActivityNaCompletionDisplay, "N/A Completion Display (eg " & Date.Today.ToShortDateString & " OR N/A)"))
            .Add(New ReportablePropertyClass(ReportablePropertyEnum.ActivityPreferredStartDate, "Preferred Start Date (eg " & Date.Today.ToShortDateString & ")"))
            ' Preferred Completion Date includes "OR N/A" in its example, while Preferred Start
            ' Date above does not. The two are separate enum values.
            .Add(New ReportablePropertyClass(ReportablePropertyEnum.ActivityPreferredCompletionDate, "Preferred Completion Date (eg " & Date.Today.ToShortDateString & " OR N/A)"))

            ' These service provider fields use ActivityServiceProvider enum values, which are
            ' distinct from the values in the Service Provider group. The same kind of field can
            ' therefore appear in both groups without clashing.
            .Add(New ReportablePropertyClass(ReportablePropertyEnum.ActivityServiceProviderOrganisationName, "Service Provider Organisation Name"))
            .Add(New ReportablePropertyClass(ReportablePropertyEnum.ActivityServiceProviderOrganizationTradingAsName, "Service Provider Trading As Name"))
            .Add(New ReportablePropertyClass(ReportablePropertyEnum.ActivityServiceProviderOrganisationPreferredName, "Service Provider Preferred Name"))
            .Add(New ReportablePropertyClass(ReportablePropertyEnum.ActivityServiceProviderContactFullName, "Service Provider Contact Full Name"))
            ' ChrW(160) is the no-break space character. Display names built with it contain that
            ' character instead of an ordinary space, so comparing them with the same words typed
            ' with normal spaces will not match, and text renderers keep the words together on one
            ' line. Only some entries here use it; the "(Including Label)" entries beside them use
            ' normal spaces.
            .Add(New ReportablePropertyClass(ReportablePropertyEnum.ActivityServiceProviderAddress, "Complete" & ChrW(160) & "Single" & ChrW(160) & "Line" & ChrW(160) & "Address"))
            .Add(New ReportablePropertyClass(ReportablePropertyEnum.ActivityServiceProviderMultiLineAddress, "Complete" & ChrW(160) & "Multi-Line" & ChrW(160) & "Address"))
            .Add(New ReportablePropertyClass(ReportablePropertyEnum.ActivityServiceProviderLotNumber, "Lot" & ChrW(160) & "Number"))
            .Add(New ReportablePropertyClass(ReportablePropertyEnum.ActivityServiceProviderLotNumberAndLabel, "Lot Number (Including Label)"))
            .Add(New ReportablePropertyClass(ReportablePropertyEnum.ActivityServiceProviderDpLotNumber, "DP" & ChrW(160) & "Lot" & ChrW(160) & "Number"))
            .Add(New ReportablePropertyClass(ReportablePropertyEnum.ActivityServiceProviderDpLotNumberAndLabel, "DP Lot Number (Including Label)"))
            .Add(New ReportablePropertyClass(ReportablePropertyEnum.ActivityServiceProviderBlockNumber, "Block" & ChrW(160) & "Number"))
            .Add(New ReportablePropertyClass(ReportablePropertyEnum.ActivityServiceProviderBlockNumberAndLabel, "Block Number (Including Label)"))
            .Add(New ReportablePropertyClass(ReportablePropertyEnum.ActivityServiceProviderSectionNumber, "Section" & ChrW(160) & "Number"))
            .Add(New ReportablePropertyClass(ReportablePropertyEnum.ActivityServiceProviderSectionNumberAndLabel, "Section Number (Including Label)"))
            .Add(New ReportablePropertyClass(ReportablePropertyEnum.ActivityServiceProviderBlockAndSection, "Combined Block and Section"))
            .Add(New ReportablePropertyClass(ReportablePropertyEnum.ActivityServiceProviderPostalBoxNumber, "Post" & ChrW(160) & "Office" & ChrW(160) & "Box" & ChrW(160) & "Number"))
            .Add(New ReportablePropertyClass(ReportablePropertyEnum.ActivityServiceProviderPostOfficeBoxNumberAndLabel, "Post Office Box Number (Including Label)"))
            .Add(New ReportablePropertyClass(ReportablePropertyEnum.ActivityServiceProviderPropertyName, "Property" & ChrW(160) & "Name"))
            .Add(New ReportablePropertyClass(ReportablePropertyEnum.ActivityServiceProviderAddress1, "Address" & ChrW(160) & "Line" & ChrW(160) & "1"))
            .Add(New ReportablePropertyClass(ReportablePropertyEnum.ActivityServiceProviderAddress2, "Address" & ChrW(160) & "Line" & ChrW(160) & "2"))
            .Add(New ReportablePropertyClass(ReportablePropertyEnum.ActivityServiceProviderSuburb, "Suburb"))
            .Add(New ReportablePropertyClass(ReportablePropertyEnum.ActivityServiceProviderState, "State"))
            .Add(New ReportablePropertyClass(ReportablePropertyEnum.ActivityServiceProviderPostalCode, "Postcode"))
            .Add(New ReportablePropertyClass(ReportablePropertyEnum.ActivityServiceProviderCountry, "Country"))
            .Add(New ReportablePropertyClass(ReportablePropertyEnum.ActivityServiceProviderGoogleMapsUrl, "Google" & ChrW(160) & "Maps" & ChrW(160) & "URL"))
            ' The hyperlinked address and the contact entries after it use ordinary spaces. The
            ' contact entries also carry a "Service Provider" prefix in their display text, which
            ' the address entries above do not.
            .Add(New ReportablePropertyClass(ReportablePropertyEnum.ActivityServiceProviderHyperlinkedSingleLineAddress, "Hyperlinked Single Line Address"))
            .Add(New ReportablePropertyClass(ReportablePropertyEnum.ActivityServiceProviderWorkPhone, "Service Provider Phone Number"))
            .Add(New ReportablePropertyClass(ReportablePropertyEnum.ActivityServiceProviderWorkFaxNo, "Service Provider Fax Number"))
            .Add(New ReportablePropertyClass(ReportablePropertyEnum.ActivityServiceProviderMobileNo, "Service Provider Mobile Number"))
            .Add(New ReportablePropertyClass(ReportablePropertyEnum.ActivityServiceProviderWorkEmail, "Service Provider Email Address"))

            ' Activity service provider custom-control entries use the service provider region,
            ' the ActivityServiceProviderCustomControl enum value and a pattern text prefixed with
            ' "Service Provider". The Service Provider group makes the same region call with its
            ' own enum value and a bare pattern, so the two groups get separate entries from one
            ' region.
            For Each CustomControlProperty As ReportablePropertyClass In ReportableCustomControls(CustomControl.GetServiceProviderCustomControlRegion(Nothing, Nothing), ReportablePropertyEnum.ActivityServiceProviderCustomControl, "Service Provider <Label>")
                .Add(CustomControlProperty)
            Next

            ' ReportableStatutoryRequirements receives four enum values in a fixed order: expiry,
            ' policy number, company and comment. A List keeps that insertion order. How many
            ' entries come back depends on what the helper returns, so the group's size varies
            ' with it. The Service Provider group passes the matching four values in the same
            ' order.
            For Each StatutoryRequirementProperty As ReportablePropertyClass In ReportableStatutoryRequirements(New List(Of ReportablePropertyEnum) From {ReportablePropertyEnum.ActivityServiceProviderStatutoryRequirementStartRange_Expiry,
                                                                                                                     ReportablePropertyEnum.ActivityServiceProviderStatutoryRequirementStartRange_PolicyNumber,
                                                                                                                     ReportablePropertyEnum.ActivityServiceProviderStatutoryRequirementStartRange_Company,
                                                                                                                     ReportablePropertyEnum.ActivityServiceProviderStatutoryRequirementStartRange_Comment})
                ' Each returned entry is added as is, in the order the collection yields it. This
                ' places all statutory entries between the custom-control entries and the licence
                ' number entries.
                .Add(StatutoryRequirementProperty)
            Next

            ' Licence numbers 1 and 2 are separate entries with their own enum values, in the same
            ' places as in the Service Provider group.
            .Add(New ReportablePropertyClass(ReportablePropertyEnum.ActivityServiceProviderLicenseNo1, "Service Provider License Number 1"))
            .Add(New ReportablePropertyClass(ReportablePropertyEnum.ActivityServiceProviderLicenseNo2, "Service Provider License Number 2"))
            ' This display text joins "Service Provider " with VocabularyCustomisation.Abn.Term as
            ' it reads at this moment. If that term changes later, this display text keeps the old
            ' wording until the catalogue is rebuilt.
            .Add(New ReportablePropertyClass(ReportablePropertyEnum.ActivityServiceProviderABN, "Service Provider " & VocabularyCustomisation.Abn.Term))

            ' Stoppage reason and cost code come after the whole service provider block and before
            ' the user entries.
            .Add(New ReportablePropertyClass(ReportablePropertyEnum.ActivityStoppageReason, "Stoppage Reason"))
            .Add(New ReportablePropertyClass(ReportablePropertyEnum.ActivityCostCode, "Cost Code"))
            ' Some user display texts do not follow their enum names. ActivityUserJobDescription
            ' shows as "Users Title", ActivityUserWorkDirectNumber as "Users After Hours Contact
            ' Number", and ActivityUserWorkPrimaryCommunicationValue as "Users Preferred Contact".
            ' A search by display text will not find the enum wording.
            .Add(New ReportablePropertyClass(ReportablePropertyEnum.ActivityLogonName, "Users Logon Name"))
            .Add(New ReportablePropertyClass(ReportablePropertyEnum.ActivityUserFullName, "Users Full Name"))
            .Add(New ReportablePropertyClass(ReportablePropertyEnum.ActivityUserFirstName, "Users First Name"))
            .Add(New ReportablePropertyClass(ReportablePropertyEnum.ActivityUserSurname, "Users Surname"))
            .Add(New ReportablePropertyClass(ReportablePropertyEnum.ActivityUserJobDescription, "Users Title"))
            .Add(New ReportablePropertyClass(ReportablePropertyEnum.ActivityUserWorkMobile, "Users Mobile Number"))
            .Add(New ReportablePropertyClass(ReportablePropertyEnum.ActivityUserWorkPhone, "Users Phone Number"))
            .Add(New ReportablePropertyClass(ReportablePropertyEnum.ActivityUserWorkDirectNumber, "Users After Hours Contact Number"))
            .Add(New ReportablePropertyClass(ReportablePropertyEnum.ActivityUserWorkPrimaryCommunicationValue, "Users Preferred Contact"))
            .Add(New ReportablePropertyClass(ReportablePropertyEnum.ActivityUserWorkEmail, "Users Email"))
            .Add(New ReportablePropertyClass(ReportablePropertyEnum.ActivityUserManager, "Users Manager"))
            .Add(New ReportablePropertyClass(ReportablePropertyEnum.ActivityDescription, "Description"))
            .Add(New ReportablePropertyClass(ReportablePropertyEnum.ActivityClientPortalFriendlyName, "Client Portal Friendly Name"))
            .Add(New ReportablePropertyClass(ReportablePropertyEnum.ActivityClientPortalDetailedDescription, "Client Portal Detailed Description"))
            ' Duration, total calendar days and total work days are three separate entries.
            ' Milestone, offset, sequence number and type follow them.
            .Add(New ReportablePropertyClass(ReportablePropertyEnum.ActivityDuration, "Duration"))
            .Add(New ReportablePropertyClass(ReportablePropertyEnum.ActivityTotalCalendarDays, "Total Calendar Days"))
            .Add(New ReportablePropertyClass(ReportablePropertyEnum.ActivityTotalWorkDays, "Total Work Days"))
            .Add(New ReportablePropertyClass(ReportablePropertyEnum.ActivityMilestone, "Milestone"))
            .Add(New ReportablePropertyClass(ReportablePropertyEnum.ActivityOffset, "Offset"))
            .Add(New ReportablePropertyClass(ReportablePropertyEnum.ActivitySequenceNo, "Sequence Number"))
            .Add(New ReportablePropertyClass(ReportablePropertyEnum.ActivityType, "Type"))
            ' The activity databuild order pair mirrors the Job pair, with one comma-separated
            ' list of order numbers and one table, under Activity enum values.
            .Add(New ReportablePropertyClass(ReportablePropertyEnum.ActivityDatabuildOrderNumberCommaDelimited, "Associated Activity Databuild Order Numbers, comma separated"))
            .Add(New ReportablePropertyClass(ReportablePropertyEnum.ActivityDatabuildOrderTable, "Associated Activity Databuild Order Information, Inserted as a Table"))
        End With

        ' All Defect Activity entries are fixed, and none is built from a date example or a helper
        ' call. This group therefore always holds exactly nineteen entries.
        With DefectActivityReportablePropertyGroup
            .Add(New ReportablePropertyClass(ReportablePropertyEnum.DefectActivitySequenceNo, "Sequence Number"))
            .Add(New ReportablePropertyClass(ReportablePropertyEnum.DefectActivityCreatedDate, "Created Date"))
            .Add(New ReportablePropertyClass(ReportablePropertyEnum.DefectActivityCreatedBy, "Created By"))
            .Add(New ReportablePropertyClass(ReportablePropertyEnum.DefectActivityServiceType, "Service Type"))
            .Add(New ReportablePropertyClass(ReportablePropertyEnum.DefectActivityUser, "User"))
            .Add(New ReportablePropertyClass(ReportablePropertyEnum.DefectActivityLocations, "Locations"))
            .Add(New ReportablePropertyClass(ReportablePropertyEnum.DefectActivityCategory, "Category"))
            .Add(New ReportablePropertyClass(ReportablePropertyEnum.DefectActivityDuration, "Duration"))
            ' Unlike the Job Activity date entries, these date entries carry no example in their
            ' display text, so their names do not change from day to day.
            .Add(New ReportablePropertyClass(ReportablePropertyEnum.DefectActivityBookedStartDate, "Booked Start Date"))
            .Add(New ReportablePropertyClass(ReportablePropertyEnum.DefectActivityForecastedStartDate, "Forecasted Start Date"))
            .Add(New ReportablePropertyClass(ReportablePropertyEnum.DefectActivityStartDate, "Start Date"))
            .Add(New ReportablePropertyClass(ReportablePropertyEnum.DefectActivityBookedCompletionDate, "Booked Completion Date"))
            .Add(New ReportablePropertyClass(ReportablePropertyEnum.DefectActivityForecastedCompletionDate, "Forecasted Completion Date"))
            .Add(New ReportablePropertyClass(ReportablePropertyEnum.DefectActivityCompletionDate, "Completion Date"))
            .Add(New ReportablePropertyClass(ReportablePropertyEnum.DefectActivityDescription, "Description"))
            .Add(New ReportablePropertyClass(ReportablePropertyEnum.DefectActivityDetail, "Detail"))
            .Add(New ReportablePropertyClass(ReportablePropertyEnum.DefectActivityAction, "Action"))
            .Add(New ReportablePropertyClass(ReportablePropertyEnum.DefectActivityBackChargeAmount, "Back Charge Amount"))
            .Add(New ReportablePropertyClass(ReportablePropertyEnum.DefectActivityBackChargeTo, "Back Charge To"))
        End With

        ' The Client group holds the client's own contact entries and tax number, the street and
        ' postal address sets, and the client custom-control entries. Then come the contact-name
        ' summaries, the primary and secondary contact details with their person custom-control
        ' entries, the salesperson entries, and record details such as creation date, creator,
        ' codes and note.
        With ClientReportablePropertyGroup
            .Add(New ReportablePropertyClass(ReportablePropertyEnum.ClientName, "Name"))
            .Add(New ReportablePropertyClass(ReportablePropertyEnum.ClientPhone, "Phone Number"))
            .Add(New ReportablePropertyClass(ReportablePropertyEnum.ClientDirect, "Direct Number"))
            .Add(New ReportablePropertyClass(ReportablePropertyEnum.ClientFax, "Fax Number"))
            .Add(New ReportablePropertyClass(ReportablePropertyEnum.ClientEmail, "Email Address"))
            .Add(New ReportablePropertyClass(ReportablePropertyEnum.ClientUrl, "URL"))
            .Add(New ReportablePropertyClass(ReportablePropertyEnum.ClientPrimaryCommunicationMethod, "Primary Communication Method"))
            .Add(New ReportablePropertyClass(ReportablePropertyEnum.ClientPrimaryCommunicationValue, "Primary Communication Value"))
            ' This display text is the current VocabularyCustomisation.Abn.Term alone, with no
            ' prefix, evaluated once when this line runs.
            .Add(New ReportablePropertyClass(ReportablePropertyEnum.ClientAbn, VocabularyCustomisation.Abn.Term))
            .Add(New ReportablePropertyClass(ReportablePropertyEnum.ClientCompleteAddress, "Complete Single Line Address"))
            .Add(New ReportablePropertyClass(ReportablePropertyEnum.ClientMultiLineCompleteAddress, "Complete Multi Line Address"))
            .Add(New ReportablePropertyClass(ReportablePropertyEnum.ClientLotNumber, "Lot Number"))
            .Add(New ReportablePropertyClass(ReportablePropertyEnum.ClientLotNumberAndLabel, "Lot Number (Including Label)"))
            .Add(New ReportablePropertyClass(ReportablePropertyEnum.ClientDpLotNumber, "DP Lot Number"))
            .Add(New ReportablePropertyClass(ReportablePropertyEnum.ClientDpLotNumberAndLabel, "DP Lot Number (Including Label)"))
            .Add(New ReportablePropertyClass(ReportablePropertyEnum.ClientBlockNumber, "Block Number"))
            .Add(New ReportablePropertyClass(ReportablePropertyEnum.ClientBlockNumberAndLabel, "Block Number (Including Label)"))
            .Add(New ReportablePropertyClass(ReportablePropertyEnum.ClientSectionNumber, "Section Number"))
            .Add(New ReportablePropertyClass(ReportablePropertyEnum.ClientSectionNumberAndLabel, "Section Number (Including Label)"))
            .Add(New ReportablePropertyClass(ReportablePropertyEnum.ClientBlockAndSection, "Combined Block and Section"))
            .Add(New ReportablePropertyClass(ReportablePropertyEnum.ClientPostOfficeBoxNumber, "Post Office Box Number"))
            .Add(New ReportablePropertyClass(ReportablePropertyEnum.ClientPostOfficeBoxNumberAndLabel, "Post Office Box Number (Including Label)"))
            .Add(New ReportablePropertyClass(ReportablePropertyEnum.ClientPropertyName, "Property Name"))
            .Add(New ReportablePropertyClass(ReportablePropertyEnum.ClientAddress1, "Address Line 1"))
            .Add(New ReportablePropertyClass(ReportablePropertyEnum.ClientAddress2, "Address Line 2"))
            .Add(New ReportablePropertyClass(ReportablePropertyEnum.ClientSuburb, "Suburb"))
            .Add(New ReportablePropertyClass(ReportablePropertyEnum.ClientState, "State"))
            .Add(New ReportablePropertyClass(ReportablePropertyEnum.ClientPostcode, "Postcode"))
            .Add(New ReportablePropertyClass(ReportablePropertyEnum.ClientCountry, "Country"))
            .Add(New ReportablePropertyClass(ReportablePropertyEnum.ClientGoogleMapsUrl, "Google Maps URL"))
            .Add(New ReportablePropertyClass(ReportablePropertyEnum.ClientHyperlinkedSingleLineAddress, "Hyperlinked Single Line Address"))
            ' The postal set repeats the street address layout with a "Postal" prefix and
            ' ClientPostal enum values, and starts with the complete single-line and multi-line
            ' forms.
            .Add(New ReportablePropertyClass(ReportablePropertyEnum.ClientPostalSingleLine, "Complete Single Line Postal Address"))
            .Add(New ReportablePropertyClass(ReportablePropertyEnum.ClientPostalMultiline, "Complete Multi Line Postal Address"))
            .Add(New ReportablePropertyClass(ReportablePropertyEnum.ClientPostalLotNumber, "Postal Lot Number"))
            .Add(New ReportablePropertyClass(ReportablePropertyEnum.ClientPostalLotNumberAndLabel, "Postal Lot Number (Including Label)"))
            .Add(New ReportablePropertyClass(ReportablePropertyEnum.ClientPostalDpLotNumber, "Postal DP Lot Number"))
            .Add(New ReportablePropertyClass(ReportablePropertyEnum.ClientPostalDpLotNumberAndLabel, "Postal DP Lot Number (Including Label)"))
            .Add(New ReportablePropertyClass(ReportablePropertyEnum.ClientPostalBlockNumber, "Postal Block Number"))
            .Add(New ReportablePropertyClass(ReportablePropertyEnum.ClientPostalBlockNumberAndLabel, "Postal Block Number (Including Label)"))
            .Add(New ReportablePropertyClass(ReportablePropertyEnum.ClientPostalSectionNumber, "Postal Section Number"))
            .Add(New ReportablePropertyClass(ReportablePropertyEnum.ClientPostalSectionNumberAndLabel, "Postal Section Number (Including Label)"))
            .Add(New ReportablePropertyClass(ReportablePropertyEnum.ClientPostalBlockAndSection, "Postal Combined Block and Section"))
            .Add(New ReportablePropertyClass(ReportablePropertyEnum.ClientPostalPoBoxNumber, "Postal Post Office Box Number"))
            .Add(New ReportablePropertyClass(ReportablePropertyEnum.ClientPostalPostOfficeBoxNumberAndLabel, "Postal Post Office Box Number (Including Label)"))
            .Add(New ReportablePropertyClass(ReportablePropertyEnum.ClientPostalPropertyName, "Postal Property Name"))
            .Add(New ReportablePropertyClass(ReportablePropertyEnum.ClientPostalAddress1, "Postal Address Line 1"))
            .Add(New ReportablePropertyClass(ReportablePropertyEnum.ClientPostalAddress2, "Postal Address Line 2"))
            .Add(New ReportablePropertyClass(ReportablePropertyEnum.ClientPostalSuburb, "Postal Suburb"))
            .Add(New ReportablePropertyClass(ReportablePropertyEnum.ClientPostalState, "Postal State"))
            .Add(New ReportablePropertyClass(ReportablePropertyEnum.ClientPostalPostCode, "Postal Postcode"))
            .Add(New ReportablePropertyClass(ReportablePropertyEnum.ClientPostalCountry, "Postal Country"))
            .Add(New ReportablePropertyClass(ReportablePropertyEnum.ClientPostalGoogleMapsUrl, "Postal Google Maps URL"))
            .Add(New ReportablePropertyClass(ReportablePropertyEnum.ClientPostalHyperlinkedSingleLineAddress, "Postal Hyperlinked Single Line Address"))
            ' Client custom-control entries use the client region with the ClientCustomControl
            ' enum value. They are placed after the postal set and before the contact entries.
            For Each CustomControlProperty As ReportablePropertyClass In ReportableCustomControls(CustomControl.GetClientCustomControlRegion(Nothing, Nothing), ReportablePropertyEnum.ClientCustomControl, "Client <Label>")
                .Add(CustomControlProperty)
            Next
            ' Contact-name summaries come in two scopes, all contacts and only the primary and
            ' secondary contacts. Each scope has a first-name entry and a full-name entry.
            .Add(New ReportablePropertyClass(ReportablePropertyEnum.ClientAllContactsFirstName, "All Contacts - First Name"))
            .Add(New ReportablePropertyClass(ReportablePropertyEnum.ClientAllContactsFullName, "All Contacts - Full Name"))
            .Add(New ReportablePropertyClass(ReportablePropertyEnum.ClientPrimaryAndSecondaryContactsFirstName, "Primary & Secondary Contact - First Name"))
            .Add(New ReportablePropertyClass(ReportablePropertyEnum.ClientPrimaryAndSecondaryContactsFullName, "Primary & Secondary Contact - Full Name"))
            ' The primary contact block lists name, personal contact and work contact entries. Its
            ' address entries are in the Client Primary Contact Address group instead.
            .Add(New ReportablePropertyClass(ReportablePropertyEnum.ClientPrimaryContactFirstName, "Primary Contact - First Name"))
            .Add(New ReportablePropertyClass(ReportablePropertyEnum.ClientPrimaryContactLastName, "Primary Contact - Last Name"))
            .Add(New ReportablePropertyClass(ReportablePropertyEnum.ClientPrimaryContactFullName, "Primary Contact - Full Name"))
            .Add(New ReportablePropertyClass(ReportablePropertyEnum.ClientPrimaryContactPersonalPhone, "Primary Contact - Personal Phone Number"))
            .Add(New ReportablePropertyClass(ReportablePropertyEnum.ClientPrimaryContactPersonalMobile, "Primary Contact - Personal Mobile Number"))
            .Add(New ReportablePropertyClass(ReportablePropertyEnum.ClientPrimaryContactPersonalFax, "Primary Contact - Personal Fax Number"))
            .Add(New ReportablePropertyClass(ReportablePropertyEnum.ClientPrimaryContactPersonalEmail, "Primary Contact - Personal Email Address"))
            .Add(New ReportablePropertyClass(ReportablePropertyEnum.ClientPrimaryContactWorkCompanyName, "Primary Contact - Work Company Name"))
            .Add(New ReportablePropertyClass(ReportablePropertyEnum.ClientPrimaryContactWorkJobDescription, "Primary Contact - Work Job Description"))
            .Add(New ReportablePropertyClass(ReportablePropertyEnum.ClientPrimaryContactWorkPhone, "Primary Contact - Work Phone Number"))
            .Add(New ReportablePropertyClass(ReportablePropertyEnum.ClientPrimaryContactWorkDirect, "Primary Contact - Work Direct Number"))
            .Add(New ReportablePropertyClass(ReportablePropertyEnum.ClientPrimaryContactWorkMobile, "Primary Contact - Work Mobile Number"))
            .Add(New ReportablePropertyClass(ReportablePropertyEnum.ClientPrimaryContactWorkFax, "Primary Contact - Work Fax Number"))
            .Add(New ReportablePropertyClass(ReportablePropertyEnum.ClientPrimaryContactWorkEmail, "Primary Contact - Work Email Address"))
            ' This call uses the person custom control region, not the client region, together
            ' with the ClientPrimaryContactCustomControl enum value. The Person group and the
            ' secondary contact block use the same region with their own enum values, so one
            ' region yields three separate sets of entries.
            For Each CustomControlProperty As ReportablePropertyClass In ReportableCustomControls(CustomControl.GetPersonCustomControlRegion(Nothing, Nothing), ReportablePropertyEnum.ClientPrimaryContactCustomControl, "Primary Contact - <Label>")
                .Add(CustomControlProperty)
            Next
            ' The secondary contact block has the same layout and display texts as the primary
            ' one, with "Secondary Contact" in place of "Primary Contact" and
            ' ClientSecondaryContact enum values.
            .Add(New ReportablePropertyClass(ReportablePropertyEnum.ClientSecondaryContactFirstName, "Secondary Contact - First Name"))
            .Add(New ReportablePropertyClass(ReportablePropertyEnum.ClientSecondaryContactLastName, "Secondary Contact - Last Name"))
            .Add(New ReportablePropertyClass(ReportablePropertyEnum.ClientSecondaryContactFullName, "Secondary Contact - Full Name"))
            .Add(New ReportablePropertyClass(ReportablePropertyEnum.ClientSecondaryContactPersonalPhone, "Secondary Contact - Personal Phone Number"))
            .Add(New ReportablePropertyClass(ReportablePropertyEnum.ClientSecondaryContactPersonalMobile, "Secondary Contact - Personal Mobile Number"))
            .Add(New ReportablePropertyClass(ReportablePropertyEnum.ClientSecondaryContactPersonalFax, "Secondary Contact - Personal Fax Number"))
            .Add(New ReportablePropertyClass(ReportablePropertyEnum.ClientSecondaryContactPersonalEmail, "Secondary Contact - Personal Email Address"))
            .Add(New ReportablePropertyClass(ReportablePropertyEnum.ClientSecondaryContactWorkCompanyName, "Secondary Contact - Work Company Name"))
            .Add(New ReportablePropertyClass(ReportablePropertyEnum.ClientSecondaryContactWorkJobDescription, "Secondary Contact - Work Job Description"))
            .Add(New ReportablePropertyClass(ReportablePropertyEnum.ClientSecondaryContactWorkPhone, "Secondary Contact - Work Phone Number"))
            .Add(New ReportablePropertyClass(ReportablePropertyEnum.ClientSecondaryContactWorkDirect, "Secondary Contact - Work Direct Number"))
            .Add(New ReportablePropertyClass(ReportablePropertyEnum.ClientSecondaryContactWorkMobile, "Secondary Contact - Work Mobile Number"))
            .Add(New ReportablePropertyClass(ReportablePropertyEnum.ClientSecondaryContactWorkFax, "Secondary Contact - Work Fax Number"))
            .Add(New ReportablePropertyClass(ReportablePropertyEnum.ClientSecondaryContactWorkEmail, "Secondary Contact - Work Email Address"))
            ' Secondary contact custom-control entries repeat the primary contact call with
            ' ClientSecondaryContactCustomControl and their own pattern text.
            For Each CustomControlProperty As ReportablePropertyClass In ReportableCustomControls(CustomControl.GetPersonCustomControlRegion(Nothing, Nothing), ReportablePropertyEnum.ClientSecondaryContactCustomControl, "Secondary Contact - <Label>")
                .Add(CustomControlProperty)
            Next
            ' The client salesperson entries share their display texts with the PersonSalesperson
            ' entries but use ClientSalesperson enum values. The entries stay distinct by enum
            ' value even though their names match.
            .Add(New ReportablePropertyClass(ReportablePropertyEnum.ClientSalespersonLogonName, "Salesperson Logon Name"))
            .Add(New ReportablePropertyClass(ReportablePropertyEnum.ClientSalespersonFullName, "Salesperson Full Name"))
            .Add(New ReportablePropertyClass(ReportablePropertyEnum.ClientSalespersonFirstName, "Salesperson First Name"))
            .Add(New ReportablePropertyClass(ReportablePropertyEnum.ClientSalespersonSurname, "Salesperson Surname"))
            .Add(New ReportablePropertyClass(ReportablePropertyEnum.ClientSalespersonJobDescription, "Salesperson Job Description"))
            .Add(New ReportablePropertyClass(ReportablePropertyEnum.ClientSalespersonWorkPrimaryCommunicationValue, "Salesperson Work Primary Communication Value"))
            .Add(New ReportablePropertyClass(ReportablePropertyEnum.ClientSalespersonWorkDirectNumber, "Salesperson Work Direct Number"))
            .Add(New ReportablePropertyClass(ReportablePropertyEnum.ClientSalespersonWorkMobile, "Salesperson Work Mobile"))
            .Add(New ReportablePropertyClass(ReportablePropertyEnum.ClientSalespersonWorkEmail, "Salesperson Work Email"))
            .Add(New ReportablePropertyClass(ReportablePropertyEnum.ClientSalespersonWorkPhone, "Salesperson Work Phone"))
            .Add(New ReportablePropertyClass(ReportablePropertyEnum.ClientSalespersonManager, "Salesperson Manager"))
            ' The closing client entries are record details: a creation date without a date
            ' example, the creator's name, the code entries and the note. ClientEntityCode shows
            ' as "Client Code" and ClientComment as "Special Note".
            .Add(New ReportablePropertyClass(ReportablePropertyEnum.ClientCreationDate, "Creation Date of Client"))
            .Add(New ReportablePropertyClass(ReportablePropertyEnum.ClientCreatedBy, "Name of User who created Client"))
            .Add(New ReportablePropertyClass(ReportablePropertyEnum.ClientDatbuildCode, "Databuild Code"))
            .Add(New ReportablePropertyClass(ReportablePropertyEnum.ClientReferralSource, "Referral Source"))
            .Add(New ReportablePropertyClass(ReportablePropertyEnum.ClientEntityCode, "Client Code"))
            .Add(New ReportablePropertyClass(ReportablePropertyEnum.ClientComment, "Special Note"))
        End With

        ' The primary contact address group holds three address sets: personal, work and postal.
        ' Each starts with the complete single-line and multi-line forms and ends with the
        ' hyperlinked address and the maps link. The group has sixty-six fixed entries and no
        ' helper calls.
        With ClientPrimaryContactAddressReportablePropertyGroup
            .Add(New ReportablePropertyClass(ReportablePropertyEnum.ClientPrimaryContactPersonalCompleteAddress, "Personal Complete Single Line Address"))
            .Add(New ReportablePropertyClass(ReportablePropertyEnum.ClientPrimaryContactPersonalMultiLineAddress, "Personal Complete Multi-Line Address"))
            .Add(New ReportablePropertyClass(ReportablePropertyEnum.ClientPrimaryContactPersonalLot, "Personal Lot Number"))
            .Add(New ReportablePropertyClass(ReportablePropertyEnum.ClientPrimaryContactPersonalLotNumberAndLabel, "Personal Lot Number (Including Label)"))
            .Add(New ReportablePropertyClass(ReportablePropertyEnum.ClientPrimaryContactPersonalDpLotNumber, "Personal DP Lot Number"))
            .Add(New ReportablePropertyClass(ReportablePropertyEnum.ClientPrimaryContactPersonalDpLotNumberAndLabel, "Personal DP Lot Number (Including Label)"))
            .Add(New ReportablePropertyClass(ReportablePropertyEnum.ClientPrimaryContactPersonalBlockNumber, "Personal Block Number"))
            .Add(New ReportablePropertyClass(ReportablePropertyEnum.ClientPrimaryContactPersonalBlockNumberAndLabel, "Personal Block Number (Including Label)"))
            .Add(New ReportablePropertyClass(ReportablePropertyEnum.ClientPrimaryContactPersonalSectionNumber, "Personal Section Number"))
            .Add(New ReportablePropertyClass(ReportablePropertyEnum.ClientPrimaryContactPersonalSectionNumberAndLabel, "Personal Section Number (Including Label)"))
            .Add(New ReportablePropertyClass(ReportablePropertyEnum.ClientPrimaryContactPersonalBlockAndSection, "Personal Combined Block and Section"))
            .Add(New ReportablePropertyClass(ReportablePropertyEnum.ClientPrimaryContactPersonalPoBoxNumber, "Personal Post Office Box Number"))
            .Add(New ReportablePropertyClass(ReportablePropertyEnum.ClientPrimaryContactPersonalPostOfficeBoxNumberAndLabel, "Personal Post Office Box Number (Including Label)"))
            .Add(New ReportablePropertyClass(ReportablePropertyEnum.ClientPrimaryContactPersonalPropertyName, "Personal Property Name"))
            .Add(New ReportablePropertyClass(ReportablePropertyEnum.ClientPrimaryContactPersonalAddress1, "Personal Address Line 1"))
            .Add(New ReportablePropertyClass(ReportablePropertyEnum.ClientPrimaryContactPersonalAddress2, "Personal Address Line 2"))
            .Add(New ReportablePropertyClass(ReportablePropertyEnum.ClientPrimaryContactPersonalSuburb, "Personal Suburb"))
            .Add(New ReportablePropertyClass(ReportablePropertyEnum.ClientPrimaryContactPersonalState, "Personal State"))
            .Add(New ReportablePropertyClass(ReportablePropertyEnum.ClientPrimaryContactPersonalPostcode, "Personal Postcode"))
            .Add(New ReportablePropertyClass(ReportablePropertyEnum.ClientPrimaryContactPersonalCountry, "Personal Country"))
            .Add(New ReportablePropertyClass(ReportablePropertyEnum.ClientPrimaryContactPersonalHyperlinkedSingleLineAddress, "Personal Hyperlinked Single Line Address"))
            .Add(New ReportablePropertyClass(ReportablePropertyEnum.ClientPrimaryContactPersonalGoogleUrl, "Personal Google Maps URL"))
            ' The work set repeats the personal layout with "Work" prefixes and
            ' ClientPrimaryContactWork enum values.
            .Add(New ReportablePropertyClass(ReportablePropertyEnum.ClientPrimaryContactWorkCompleteAddress, "Work Complete Single Line Address"))
            .Add(New ReportablePropertyClass(ReportablePropertyEnum.ClientPrimaryContactWorkMultiLineAddress, "Work Complete Multi-Line Address"))
            .Add(New ReportablePropertyClass(ReportablePropertyEnum.ClientPrimaryContactWorkLot, "Work Lot Number"))
            .Add(New ReportablePropertyClass(ReportablePropertyEnum.ClientPrimaryContactWorkLotNumberAndLabel, "Work Lot Number (Including Label)"))
            .Add(New ReportablePropertyClass(ReportablePropertyEnum.ClientPrimaryContactWorkDpLotNumber, "Work DP Lot Number"))
            .Add(New ReportablePropertyClass(ReportablePropertyEnum.ClientPrimaryContactWorkDpLotNumberAndLabel, "Work DP Lot Number (Including Label)"))
            .Add(New ReportablePropertyClass(ReportablePropertyEnum.ClientPrimaryContactWorkBlockNumber, "Work Block Number"))
            .Add(New ReportablePropertyClass(ReportablePropertyEnum.ClientPrimaryContactWorkBlockNumberAndLabel, "Work Block Number (Including Label)"))
            .Add(New ReportablePropertyClass(ReportablePropertyEnum.ClientPrimaryContactWorkSectionNumber, "Work Section Number"))
            .Add(New ReportablePropertyClass(ReportablePropertyEnum.ClientPrimaryContactWorkSectionNumberAndLabel, "Work Section Number (Including Label)"))
            .Add(New ReportablePropertyClass(ReportablePropertyEnum.ClientPrimaryContactWorkBlockAndSection, "Work Combined Block and Section"))
            .Add(New ReportablePropertyClass(ReportablePropertyEnum.ClientPrimaryContactWorkPoBoxNumber, "Work Post Office Box Number"))
            .Add(New ReportablePropertyClass(ReportablePropertyEnum.ClientPrimaryContactWorkPostOfficeBoxNumberAndLabel, "Work Post Office Box Number (Including Label)"))
            .Add(New ReportablePropertyClass(ReportablePropertyEnum.ClientPrimaryContactWorkPropertyName, "Work Property Name"))
            .Add(New ReportablePropertyClass(ReportablePropertyEnum.ClientPrimaryContactWorkAddress1, "Work Address Line 1"))
            .Add(New ReportablePropertyClass(ReportablePropertyEnum.ClientPrimaryContactWorkAddress2, "Work Address Line 2"))
            .Add(New ReportablePropertyClass(ReportablePropertyEnum.ClientPrimaryContactWorkSuburb, "Work Suburb"))
            .Add(New ReportablePropertyClass(ReportablePropertyEnum.ClientPrimaryContactWorkState, "Work State"))
            .Add(New ReportablePropertyClass(ReportablePropertyEnum.ClientPrimaryContactWorkPostcode, "Work Postcode"))
            .Add(New ReportablePropertyClass(ReportablePropertyEnum.ClientPrimaryContactWorkCountry, "Work Country"))
            .Add(New ReportablePropertyClass(ReportablePropertyEnum.ClientPrimaryContactWorkHyperlinkedSingleLineAddress, "Work Hyperlinked Single Line Address"))
            .Add(New ReportablePropertyClass(ReportablePropertyEnum.ClientPrimaryContactWorkGoogleUrl, "Work Google Maps URL"))
            ' The postal set completes the three-part layout with "Postal" prefixes and
            ' ClientPrimaryContactPostal enum values.
            .Add(New ReportablePropertyClass(ReportablePropertyEnum.ClientPrimaryContactPostalCompleteAddress, "Postal Complete Single Line Address"))
            .Add(New ReportablePropertyClass(ReportablePropertyEnum.ClientPrimaryContactPostalMultiLineAddress, "Postal Complete Multi-Line Address"))
            .Add(New ReportablePropertyClass(ReportablePropertyEnum.ClientPrimaryContactPostalLot, "Postal Lot Number"))
            .Add(New ReportablePropertyClass(ReportablePropertyEnum.ClientPrimaryContactPostalLotNumberAndLabel, "Postal Lot Number (Including Label)"))
            .Add(New ReportablePropertyClass(ReportablePropertyEnum.ClientPrimaryContactPostalDpLotNumber, "Postal DP Lot Number"))
            .Add(New ReportablePropertyClass(ReportablePropertyEnum.ClientPrimaryContactPostalDpLotNumberAndLabel, "Postal DP Lot Number (Including Label)"))
            .Add(New ReportablePropertyClass(ReportablePropertyEnum.ClientPrimaryContactPostalBlockNumber, "Postal Block Number"))
            .Add(New ReportablePropertyClass(ReportablePropertyEnum.ClientPrimaryContactPostalBlockNumberAndLabel, "Postal Block Number (Including Label)"))
            .Add(New ReportablePropertyClass(ReportablePropertyEnum.ClientPrimaryContactPostalSectionNumber, "Postal Section Number"))
            .Add(New ReportablePropertyClass(ReportablePropertyEnum.ClientPrimaryContactPostalSectionNumberAndLabel, "Postal Section Number (Including Label)"))
            .Add(New ReportablePropertyClass(ReportablePropertyEnum.ClientPrimaryContactPostalBlockAndSection, "Postal Combined Block and Section"))
            .Add(New ReportablePropertyClass(ReportablePropertyEnum.ClientPrimaryContactPostalPoBoxNumber, "Postal Post Office Box Number"))
            .Add(New ReportablePropertyClass(ReportablePropertyEnum.ClientPrimaryContactPostalPostOfficeBoxNumberAndLabel, "Postal Post Office Box Number (Including Label)"))
            .Add(New ReportablePropertyClass(ReportablePropertyEnum.ClientPrimaryContactPostalPropertyName, "Postal Property Name"))
            .Add(New ReportablePropertyClass(ReportablePropertyEnum.ClientPrimaryContactPostalAddress1, "Postal Address Line 1"))
            .Add(New ReportablePropertyClass(ReportablePropertyEnum.ClientPrimaryContactPostalAddress2, "Postal Address Line 2"))
            .Add(New ReportablePropertyClass(ReportablePropertyEnum.ClientPrimaryContactPostalSuburb, "Postal Suburb"))
            .Add(New ReportablePropertyClass(ReportablePropertyEnum.ClientPrimaryContactPostalState, "Postal State"))
            .Add(New ReportablePropertyClass(ReportablePropertyEnum.ClientPrimaryContactPostalPostcode, "Postal Postcode"))
            .Add(New ReportablePropertyClass(ReportablePropertyEnum.ClientPrimaryContactPostalCountry, "Postal Country"))
            .Add(New ReportablePropertyClass(ReportablePropertyEnum.ClientPrimaryContactPostalHyperlinkedSingleLineAddress, "Postal Hyperlinked Single Line Address"))
            .Add(New ReportablePropertyClass(ReportablePropertyEnum.ClientPrimaryContactPostalGoogleUrl, "Postal Google Maps URL"))
        End With

        ' The secondary contact address group mirrors the primary one line for line, with the same
        ' display texts and ClientSecondaryContact enum values. Because the display texts are
        ' identical in both groups, only the group tells them apart.
        With ClientSecondaryContactAddressReportablePropertyGroup
            .Add(New ReportablePropertyClass(ReportablePropertyEnum.ClientSecondaryContactPersonalCompleteAddress, "Personal Complete Single Line Address"))
            .Add(New ReportablePropertyClass(ReportablePropertyEnum.ClientSecondaryContactPersonalMultiLineAddress, "Personal Complete Multi-Line Address"))
            .Add(New ReportablePropertyClass(ReportablePropertyEnum.ClientSecondaryContactPersonalLot, "Personal Lot Number"))
            .Add(New ReportablePropertyClass(ReportablePropertyEnum.ClientSecondaryContactPersonalLotNumberAndLabel, "Personal Lot Number (Including Label)"))
            .Add(New ReportablePropertyClass(ReportablePropertyEnum.ClientSecondaryContactPersonalDpLotNumber, "Personal DP Lot Number"))
            .Add(New ReportablePropertyClass(ReportablePropertyEnum.ClientSecondaryContactPersonalDpLotNumberAndLabel, "Personal DP Lot Number (Including Label)"))
            .Add(New ReportablePropertyClass(ReportablePropertyEnum.ClientSecondaryContactPersonalBlockNumber, "Personal Block Number"))
            .Add(New ReportablePropertyClass(ReportablePropertyEnum.ClientSecondaryContactPersonalBlockNumberAndLabel, "Personal Block Number (Including Label)"))
            .Add(New ReportablePropertyClass(ReportablePropertyEnum.ClientSecondaryContactPersonalSectionNumber, "Personal Section Number"))
            .Add(New ReportablePropertyClass(ReportablePropertyEnum.ClientSecondaryContactPersonalSectionNumberAndLabel, "Personal Section Number (Including Label)"))
            .Add(New ReportablePropertyClass(ReportablePropertyEnum.ClientSecondaryContactPersonalBlockAndSection, "Personal Combined Block and Section"))
            .Add(New ReportablePropertyClass(ReportablePropertyEnum.ClientSecondaryContactPersonalPoBoxNumber, "Personal Post Office Box Number"))
            .Add(New ReportablePropertyClass(ReportablePropertyEnum.ClientSecondaryContactPersonalPostOfficeBoxNumberAndLabel, "Personal Post Office Box Number (Including Label)"))
            .Add(New ReportablePropertyClass(ReportablePropertyEnum.ClientSecondaryContactPersonalPropertyName, "Personal Property Name"))
            .Add(New ReportablePropertyClass(ReportablePropertyEnum.ClientSecondaryContactPersonalAddress1, "Personal Address Line 1"))
            .Add(New ReportablePropertyClass(ReportablePropertyEnum.ClientSecondaryContactPersonalAddress2, "Personal Address Line 2"))
            .Add(New ReportablePropertyClass(ReportablePropertyEnum.ClientSecondaryContactPersonalSuburb, "Personal Suburb"))
            .Add(New ReportablePropertyClass(ReportablePropertyEnum.ClientSecondaryContactPersonalState, "Personal State"))
            .Add(New ReportablePropertyClass(ReportablePropertyEnum.ClientSecondaryContactPersonalPostcode, "Personal Postcode"))
            .Add(New ReportablePropertyClass(ReportablePropertyEnum.ClientSecondaryContactPersonalCountry, "Personal Country"))
            .Add(New ReportablePropertyClass(ReportablePropertyEnum.ClientSecondaryContactPersonalHyperlinkedSingleLineAddress, "Personal Hyperlinked Single Line Address"))
            .Add(New ReportablePropertyClass(ReportablePropertyEnum.ClientSecondaryContactPersonalGoogleUrl, "Personal Google Maps URL"))
            .Add(New ReportablePropertyClass(ReportablePropertyEnum.ClientSecondaryContactWorkCompleteAddress, "Work Complete Single Line Address"))
            .Add(New ReportablePropertyClass(ReportablePropertyEnum.ClientSecondaryContactWorkMultiLineAddress, "Work Complete Multi-Line Address"))
            .Add(New ReportablePropertyClass(ReportablePropertyEnum.ClientSecondaryContactWorkLot, "Work Lot Number"))
            .Add(New ReportablePropertyClass(ReportablePropertyEnum.ClientSecondaryContactWorkLotNumberAndLabel, "Work Lot Number (Including Label)"))
            .Add(New ReportablePropertyClass(ReportablePropertyEnum.ClientSecondaryContactWorkDpLotNumber, "Work DP Lot Number"))
            .Add(New ReportablePropertyClass(ReportablePropertyEnum.ClientSecondaryContactWorkDpLotNumberAndLabel, "Work DP Lot Number (Including Label)"))
            .Add(New ReportablePropertyClass(ReportablePropertyEnum.ClientSecondaryContactWorkBlockNumber, "Work Block Number"))
            .Add(New ReportablePropertyClass(ReportablePropertyEnum.ClientSecondaryContactWorkBlockNumberAndLabel, "Work Block Number (Including Label)"))
            .Add(New ReportablePropertyClass(ReportablePropertyEnum.ClientSecondaryContactWorkSectionNumber, "Work Section Number"))
            .Add(New ReportablePropertyClass(ReportablePropertyEnum.ClientSecondaryContactWorkSectionNumberAndLabel, "Work Section Number (Including Label)"))
            .Add(New ReportablePropertyClass(ReportablePropertyEnum.ClientSecondaryContactWorkBlockAndSection, "Work Combined Block and Section"))
            .Add(New ReportablePropertyClass(ReportablePropertyEnum.ClientSecondaryContactWorkPoBoxNumber, "Work Post Office Box Number"))
            .Add(New ReportablePropertyClass(ReportablePropertyEnum.ClientSecondaryContactWorkPostOfficeBoxNumberAndLabel, "Work Post Office Box Number (Including Label)"))
            .Add(New ReportablePropertyClass(ReportablePropertyEnum.ClientSecondaryContactWorkPropertyName, "Work Property Name"))
            .Add(New ReportablePropertyClass(ReportablePropertyEnum.ClientSecondaryContactWorkAddress1, "Work Address Line 1"))
            .Add(New ReportablePropertyClass(ReportablePropertyEnum.ClientSecondaryContactWorkAddress2, "Work Address Line 2"))
            .Add(New ReportablePropertyClass(ReportablePropertyEnum.ClientSecondaryContactWorkSuburb, "Work Suburb"))
            .Add(New ReportablePropertyClass(ReportablePropertyEnum.ClientSecondaryContactWorkState, "Work State"))
            .Add(New ReportablePropertyClass(ReportablePropertyEnum.ClientSecondaryContactWorkPostcode, "Work Postcode"))
            .Add(New ReportablePropertyClass(ReportablePropertyEnum.ClientSecondaryContactWorkCountry, "Work Country"))
            .Add(New ReportablePropertyClass(ReportablePropertyEnum.ClientSecondaryContactWorkHyperlinkedSingleLineAddress, "Work Hyperlinked Single Line Address"))
            .Add(New ReportablePropertyClass(ReportablePropertyEnum.ClientSecondaryContactWorkGoogleUrl, "Work Google Maps URL"))
            .Add(New ReportablePropertyClass(ReportablePropertyEnum.ClientSecondaryContactPostalCompleteAddress, "Postal Complete Single Line Address"))
            .Add(New ReportablePropertyClass(ReportablePropertyEnum.ClientSecondaryContactPostalMultiLineAddress, "Postal Complete Multi-Line Address"))
            .Add(New ReportablePropertyClass(ReportablePropertyEnum.ClientSecondaryContactPostalLot, "Postal Lot Number"))
            .Add(New ReportablePropertyClass(ReportablePropertyEnum.ClientSecondaryContactPostalLotNumberAndLabel, "Postal Lot Number (Including Label)"))
            .Add(New ReportablePropertyClass(ReportablePropertyEnum.ClientSecondaryContactPostalDpLotNumber, "Postal DP Lot Number"))
            .Add(New ReportablePropertyClass(ReportablePropertyEnum.ClientSecondaryContactPostalDpLotNumberAndLabel, "Postal DP Lot Number (Including Label)"))
            .Add(New ReportablePropertyClass(ReportablePropertyEnum.ClientSecondaryContactPostalBlockNumber, "Postal Block Number"))
            .Add(New ReportablePropertyClass(ReportablePropertyEnum.ClientSecondaryContactPostalBlockNumberAndLabel, "Postal Block Number (Including Label)"))
            .Add(New ReportablePropertyClass(ReportablePropertyEnum.ClientSecondaryContactPostalSectionNumber, "Postal Section Number"))
            .Add(New ReportablePropertyClass(ReportablePropertyEnum.ClientSecondaryContactPostalSectionNumberAndLabel, "Postal Section Number (Including Label)"))
            .Add(New ReportablePropertyClass(ReportablePropertyEnum.ClientSecondaryContactPostalBlockAndSection, "Postal Combined Block and Section"))
            .Add(New ReportablePropertyClass(ReportablePropertyEnum.ClientSecondaryContactPostalPoBoxNumber, "Postal Post Office Box Number"))
            .Add(New ReportablePropertyClass(ReportablePropertyEnum.ClientSecondaryContactPostalPostOfficeBoxNumberAndLabel, "Postal Post Office Box Number (Including Label)"))
            .Add(New ReportablePropertyClass(ReportablePropertyEnum.ClientSecondaryContactPostalPropertyName, "Postal Property Name"))
            .Add(New ReportablePropertyClass(ReportablePropertyEnum.ClientSecondaryContactPostalAddress1, "Postal Address Line 1"))
            .Add(New ReportablePropertyClass(ReportablePropertyEnum.ClientSecondaryContactPostalAddress2, "Postal Address Line 2"))
            .Add(New ReportablePropertyClass(ReportablePropertyEnum.ClientSecondaryContactPostalSuburb, "Postal Suburb"))
            .Add(New ReportablePropertyClass(ReportablePropertyEnum.ClientSecondaryContactPostalState, "Postal State"))
            .Add(New ReportablePropertyClass(ReportablePropertyEnum.ClientSecondaryContactPostalPostcode, "Postal Postcode"))
            .Add(New ReportablePropertyClass(ReportablePropertyEnum.ClientSecondaryContactPostalCountry, "Postal Country"))
            .Add(New ReportablePropertyClass(ReportablePropertyEnum.ClientSecondaryContactPostalHyperlinkedSingleLineAddress, "Postal Hyperlinked Single Line Address"))
            .Add(New ReportablePropertyClass(ReportablePropertyEnum.ClientSecondaryContactPostalGoogleUrl, "Postal Google Maps URL"))
        End With

        ' The Person Workflow group starts with workflow progress and audit entries, then the
        ' workflow's address set, then custom-control entries. The Client Workflow group below has
        ' the same layout and display texts under ClientWorkflow enum values.
        With PersonWorkflowReportablePropertyGroup
            .Add(New ReportablePropertyClass(ReportablePropertyEnum.PersonWorkflowWorkflowName, "Workflow Name"))
            .Add(New ReportablePropertyClass(ReportablePropertyEnum.PersonWorkflowCompletionPercentage, "Completion Percentage"))
            .Add(New ReportablePropertyClass(ReportablePropertyEnum.PersonWorkflowEstimatedTotalWorkDays, "Estimated Total Work Days"))
            .Add(New ReportablePropertyClass(ReportablePropertyEnum.PersonWorkflowMaximumActivityCompletion, "Maximum Activity Completion"))
            .Add(New ReportablePropertyClass(ReportablePropertyEnum.PersonWorkflowMaximumActivityForecastedCompletion, "Maximum Activity Forecasted Completion"))
            .Add(New ReportablePropertyClass(ReportablePropertyEnum.PersonWorkflowRunningTotalCalendarDays, "Running total Calendar Days"))
            .Add(New ReportablePropertyClass(ReportablePropertyEnum.PersonWorkflowRunningTotalWorkDays, "Running total Work Days"))
            .Add(New ReportablePropertyClass(ReportablePropertyEnum.PersonWorkflowLastUpdatedOn, "Last updated On"))
            .Add(New ReportablePropertyClass(ReportablePropertyEnum.PersonWorkflowLastUpdatedBy, "Last updated By"))
            .Add(New ReportablePropertyClass(ReportablePropertyEnum.PersonWorkflowWorkflowStatusName, "Workflow Status"))
            ' Converted Job Contract Number and Detailed Description sit between the status entry
            ' and the address set.
            .Add(New ReportablePropertyClass(ReportablePropertyEnum.PersonWorkflowConvertedJobContractNo, "Converted Job Contract Number"))
            .Add(New ReportablePropertyClass(ReportablePropertyEnum.PersonWorkflowDetailedDescription, "Detailed Description"))
            .Add(New ReportablePropertyClass(ReportablePropertyEnum.PersonWorkflowCompleteAddress, "Complete Single Line Address"))
            .Add(New ReportablePropertyClass(ReportablePropertyEnum.PersonWorkflowMultiLineAddress, "Complete Multi-Line Address"))
            .Add(New ReportablePropertyClass(ReportablePropertyEnum.PersonWorkflowLot, "Lot Number"))
            .Add(New ReportablePropertyClass(ReportablePropertyEnum.PersonWorkflowLotNumberAndLabel, "Lot Number (Including Label)"))
            .Add(New ReportablePropertyClass(ReportablePropertyEnum.PersonWorkflowDpLotNumber, "DP Lot Number"))
            .Add(New ReportablePropertyClass(ReportablePropertyEnum.PersonWorkflowDpLotNumberAndLabel, "DP Lot Number (Including Label)"))
            .Add(New ReportablePropertyClass(ReportablePropertyEnum.PersonWorkflowBlockNumber, "Block Number"))
            .Add(New ReportablePropertyClass(ReportablePropertyEnum.PersonWorkflowBlockNumberAndLabel, "Block Number (Including Label)"))
            .Add(New ReportablePropertyClass(ReportablePropertyEnum.PersonWorkflowSectionNumber, "Section Number"))
            .Add(New ReportablePropertyClass(ReportablePropertyEnum.PersonWorkflowSectionNumberAndLabel, "Section Number (Including Label)"))
            .Add(New ReportablePropertyClass(ReportablePropertyEnum.PersonWorkflowBlockAndSection, "Combined Block and Section"))
            .Add(New ReportablePropertyClass(ReportablePropertyEnum.PersonWorkflowPoBoxNumber, "Post Office Box Number"))
            .Add(New ReportablePropertyClass(ReportablePropertyEnum.PersonWorkflowPostOfficeBoxNumberAndLabel, "Post Office Box Number (Including Label)"))
            .Add(New ReportablePropertyClass(ReportablePropertyEnum.PersonWorkflowPropertyName, "Property Name"))
            .Add(New ReportablePropertyClass(ReportablePropertyEnum.PersonWorkflowAddress1, "Address Line 1"))
            .Add(New ReportablePropertyClass(ReportablePropertyEnum.PersonWorkflowAddress2, "Address Line 2"))
            .Add(New ReportablePropertyClass(ReportablePropertyEnum.PersonWorkflowSuburb, "Suburb"))
            .Add(New ReportablePropertyClass(ReportablePropertyEnum.PersonWorkflowState, "State"))
            .Add(New ReportablePropertyClass(ReportablePropertyEnum.PersonWorkflowPostcode, "Postcode"))
            .Add(New ReportablePropertyClass(ReportablePropertyEnum.PersonWorkflowCountry, "Country"))
            .Add(New ReportablePropertyClass(ReportablePropertyEnum.PersonWorkflowGoogleUrl, "Google Maps URL"))
            .Add(New ReportablePropertyClass(ReportablePropertyEnum.PersonWorkflowHyperlinkedSingleLineAddress, "Hyperlinked Single Line Address"))
            ' Both the Person Workflow and Client Workflow entries come from the contact workflow
            ' custom control region. The enum value and pattern text passed with it differ between
            ' the two calls.
            For Each CustomControlProperty As ReportablePropertyClass In ReportableCustomControls(CustomControl.GetContactWorkflowCustomControlRegion(Nothing, Nothing), ReportablePropertyEnum.PersonWorkflowCustomControl, "Person Workflow <Label>")
                .Add(CustomControlProperty)
            Next
        End With

        ' Client Workflow mirrors Person Workflow entry for entry. A change made to only one of
        ' them leaves the two groups different.
        With ClientWorkflowReportablePropertyGroup
            .Add(New ReportablePropertyClass(ReportablePropertyEnum.ClientWorkflowWorkflowName, "Workflow Name"))
            .Add(New ReportablePropertyClass(ReportablePropertyEnum.ClientWorkflowCompletionPercentage, "Completion Percentage"))
            .Add(New ReportablePropertyClass(ReportablePropertyEnum.ClientWorkflowEstimatedTotalWorkDays, "Estimated Total Work Days"))
            .Add(New ReportablePropertyClass(ReportablePropertyEnum.ClientWorkflowMaximumActivityCompletion, "Maximum Activity Completion"))
            .Add(New ReportablePropertyClass(ReportablePropertyEnum.ClientWorkflowMaximumActivityForecastedCompletion, "Maximum Activity Forecasted Completion"))
            .Add(New ReportablePropertyClass(ReportablePropertyEnum.ClientWorkflowRunningTotalCalendarDays, "Running total Calendar Days"))
            .Add(New ReportablePropertyClass(ReportablePropertyEnum.ClientWorkflowRunningTotalWorkDays, "Running total Work Days"))
            .Add(New ReportablePropertyClass(ReportablePropertyEnum.ClientWorkflowLastUpdatedOn, "Last updated On"))
            .Add(New ReportablePropertyClass(ReportablePropertyEnum.ClientWorkflowLastUpdatedBy, "Last updated By"))
            .Add(New ReportablePropertyClass(ReportablePropertyEnum.ClientWorkflowWorkflowStatusName, "Workflow Status"))
            .Add(New ReportablePropertyClass(ReportablePropertyEnum.ClientWorkflowConvertedJobContractNo, "Converted Job Contract Number"))
            .Add(New ReportablePropertyClass(ReportablePropertyEnum.ClientWorkflowDetailedDescription, "Detailed Description"))
            .Add(New ReportablePropertyClass(ReportablePropertyEnum.ClientWorkflowCompleteAddress, "Complete Single Line Address"))
            .Add(New ReportablePropertyClass(ReportablePropertyEnum.ClientWorkflowMultiLineAddress, "Complete Multi-Line Address"))
            .Add(New ReportablePropertyClass(ReportablePropertyEnum.ClientWorkflowLot, "Lot Number"))
            .Add(New ReportablePropertyClass(ReportablePropertyEnum.ClientWorkflowLotNumberAndLabel, "Lot Number (Including Label)"))
            .Add(New ReportablePropertyClass(ReportablePropertyEnum.ClientWorkflowDpLotNumber, "DP Lot Number"))
            .Add(New ReportablePropertyClass(ReportablePropertyEnum.ClientWorkflowDpLotNumberAndLabel, "DP Lot Number (Including Label)"))
            .Add(New ReportablePropertyClass(ReportablePropertyEnum.ClientWorkflowBlockNumber, "Block Number"))
            .Add(New ReportablePropertyClass(ReportablePropertyEnum.ClientWorkflowBlockNumberAndLabel, "Block Number (Including Label)"))
            .Add(New ReportablePropertyClass(ReportablePropertyEnum.ClientWorkflowSectionNumber, "Section Number"))
            .Add(New ReportablePropertyClass(ReportablePropertyEnum.ClientWorkflowSectionNumberAndLabel, "Section Number (Including Label)"))
            .Add(New ReportablePropertyClass(ReportablePropertyEnum.ClientWorkflowBlockAndSection, "Combined Block and Section"))
            .Add(New ReportablePropertyClass(ReportablePropertyEnum.ClientWorkflowPoBoxNumber, "Post Office Box Number"))
            .Add(New ReportablePropertyClass(ReportablePropertyEnum.ClientWorkflowPostOfficeBoxNumberAndLabel, "Post Office Box Number (Including Label)"))
            .Add(New ReportablePropertyClass(ReportablePropertyEnum.ClientWorkflowPropertyName, "Property Name"))
            .Add(New ReportablePropertyClass(ReportablePropertyEnum.ClientWorkflowAddress1, "Address Line 1"))
            .Add(New ReportablePropertyClass(ReportablePropertyEnum.ClientWorkflowAddress2, "Address Line 2"))
            .Add(New ReportablePropertyClass(ReportablePropertyEnum.ClientWorkflowSuburb, "Suburb"))
            .Add(New ReportablePropertyClass(ReportablePropertyEnum.ClientWorkflowState, "State"))
            .Add(New ReportablePropertyClass(ReportablePropertyEnum.ClientWorkflowPostcode, "Postcode"))
            .Add(New ReportablePropertyClass(ReportablePropertyEnum.ClientWorkflowCountry, "Country"))
            .Add(New ReportablePropertyClass(ReportablePropertyEnum.ClientWorkflowGoogleUrl, "Google Maps URL"))
            .Add(New ReportablePropertyClass(ReportablePropertyEnum.ClientWorkflowHyperlinkedSingleLineAddress, "Hyperlinked Single Line Address"))
            ' This uses the same region as the Person Workflow call, with
            ' ClientWorkflowCustomControl and a "Client Workflow" pattern text.
            For Each CustomControlProperty As ReportablePropertyClass In ReportableCustomControls(CustomControl.GetContactWorkflowCustomControlRegion(Nothing, Nothing), ReportablePropertyEnum.ClientWorkflowCustomControl, "Client Workflow <Label>")
                .Add(CustomControlProperty)
            Next
        End With

        ' The Create User group holds eleven fixed entries. Several display texts differ from
        ' their enum names: job description shows as "Title", work direct number as "After Hours
        ' Number", and work primary communication value as "Preferred Contact". This matches the
        ' wording of the activity user entries.
        With CreateUserReportablePropertyGroup
            .Add(New ReportablePropertyClass(ReportablePropertyEnum.CreateUserLogonName, "Logon Name"))
            .Add(New ReportablePropertyClass(ReportablePropertyEnum.CreateUserFullName, "Full Name"))
            .Add(New ReportablePropertyClass(ReportablePropertyEnum.CreateUserFirstName, "First Name"))
            .Add(New ReportablePropertyClass(ReportablePropertyEnum.CreateUserSurname, "Surname"))
            .Add(New ReportablePropertyClass(ReportablePropertyEnum.CreateUserWorkEmail, "Email Address"))
            .Add(New ReportablePropertyClass(ReportablePropertyEnum.CreateUserJobDescription, "Title"))
            .Add(New ReportablePropertyClass(ReportablePropertyEnum.CreateUserManager, "Manager"))
            ' The direct number appears as "After Hours Number" here, while the activity user
            ' entry for the same kind of field reads "Users After Hours Contact Number".
            .Add(New ReportablePropertyClass(ReportablePropertyEnum.CreateUserWorkDirectNumber, "After Hours Number"))
            .Add(New ReportablePropertyClass(ReportablePropertyEnum.CreateUserWorkMobile, "Mobile Number"))
            .Add(New ReportablePropertyClass(ReportablePropertyEnum.CreateUserWorkPhone, "Phone Number"))
            .Add(New ReportablePropertyClass(ReportablePropertyEnum.CreateUserWorkPrimaryCommunicationValue, "Preferred Contact"))
        End With

        ' The Service Provider group starts with the code entry, the names and the address set.
        ' Then come contact numbers, custom-control entries and statutory requirement entries, and
        ' it ends with the licence numbers and the tax number.
        With ServiceProviderReportablePropertyGroup
            ' The code entry's display text is the current VocabularyCustomisation.Entity.Term
            ' followed by " Code", fixed when this line runs.
            .Add(New ReportablePropertyClass(ReportablePropertyEnum.ServiceProviderEntityCode, VocabularyCustomisation.Entity.Term & " Code"))
            .Add(New ReportablePropertyClass(ReportablePropertyEnum.ServiceProviderOrganisationName, "Organisation Name"))
            .Add(New ReportablePropertyClass(ReportablePropertyEnum.ServiceProviderOrganizationTradingAsName, "Trading As Name"))
            .Add(New ReportablePropertyClass(ReportablePropertyEnum.ServiceProviderOrganisationPreferredName, "Preferred Name"))
            .Add(New ReportablePropertyClass(ReportablePropertyEnum.ServiceProviderContactFullName, "Contact Full Name"))
            .Add(New ReportablePropertyClass(ReportablePropertyEnum.ServiceProviderAddress, "Complete Single Line Address"))
            .Add(New ReportablePropertyClass(ReportablePropertyEnum.ServiceProviderAddressMultiline, "Complete Multi Line Address"))
            ' As in the activity service provider entries, some address display texts join their
            ' words with ChrW(160), while the "(Including Label)" entries and others use ordinary
            ' spaces. Keep the exact characters when matching these names.
            .Add(New ReportablePropertyClass(ReportablePropertyEnum.ServiceProviderLotNumber, "Lot" & ChrW(160) & "Number"))
            .Add(New ReportablePropertyClass(ReportablePropertyEnum.ServiceProviderLotNumberAndLabel, "Lot Number (Including Label)"))
            .Add(New ReportablePropertyClass(ReportablePropertyEnum.ServiceProviderDpLotNumber, "DP" & ChrW(160) & "Lot" & ChrW(160) & "Number"))
            .Add(New ReportablePropertyClass(ReportablePropertyEnum.ServiceProviderDpLotNumberAndLabel, "DP Lot Number (Including Label)"))
            .Add(New ReportablePropertyClass(ReportablePropertyEnum.ServiceProviderBlockNumber, "Block" & ChrW(160) & "Number"))
            .Add(New ReportablePropertyClass(ReportablePropertyEnum.ServiceProviderBlockNumberAndLabel, "Block Number (Including Label)"))
            .Add(New ReportablePropertyClass(ReportablePropertyEnum.ServiceProviderSectionNumber, "Section" & ChrW(160) & "Number"))
            .Add(New ReportablePropertyClass(ReportablePropertyEnum.ServiceProviderSectionNumberAndLabel, "Section Number (Including Label)"))
            .Add(New ReportablePropertyClass(ReportablePropertyEnum.ServiceProviderBlockAndSection, "Combined Block and Section"))
            .Add(New ReportablePropertyClass(ReportablePropertyEnum.ServiceProviderPostOfficeBoxNumber, "Post" & ChrW(160) & "Office" & ChrW(160) & "Box" & ChrW(160) & "Number"))
            .Add(New ReportablePropertyClass(ReportablePropertyEnum.ServiceProviderPostOfficeBoxNumberAndLabel, "Post Office Box Number (Including Label)"))
            .Add(New ReportablePropertyClass(ReportablePropertyEnum.ServiceProviderPropertyName, "Property" & ChrW(160) & "Name"))
            .Add(New ReportablePropertyClass(ReportablePropertyEnum.ServiceProviderAddress1, "Address" & ChrW(160) & "Line" & ChrW(160) & "1"))
            .Add(New ReportablePropertyClass(ReportablePropertyEnum.ServiceProviderAddress2, "Address" & ChrW(160) & "Line" & ChrW(160) & "2"))
            .Add(New ReportablePropertyClass(ReportablePropertyEnum.ServiceProviderSuburb, "Suburb"))
            .Add(New ReportablePropertyClass(ReportablePropertyEnum.ServiceProviderState, "State"))
            .Add(New ReportablePropertyClass(ReportablePropertyEnum.ServiceProviderPostcode, "Postcode"))
            .Add(New ReportablePropertyClass(ReportablePropertyEnum.ServiceProviderCountry, "Country"))
            .Add(New ReportablePropertyClass(ReportablePropertyEnum.ServiceProviderGoogleMapsUrl, "Google" & ChrW(160) & "Maps" & ChrW(160) & "URL"))
            .Add(New ReportablePropertyClass(ReportablePropertyEnum.ServiceProviderHyperlinkedSingleLineAddress, "Hyperlinked Single Line Address"))
            .Add(New ReportablePropertyClass(ReportablePropertyEnum.ServiceProviderWorkPhoneNo, "Phone Number"))
            .Add(New ReportablePropertyClass(ReportablePropertyEnum.ServiceProviderWorkFaxNo, "Fax Number"))
            .Add(New ReportablePropertyClass(ReportablePropertyEnum.ServiceProviderWorkMobile, "Mobile Number"))
            .Add(New ReportablePropertyClass(ReportablePropertyEnum.ServiceProviderWorkEmail, "Email Address"))
            ' Here the pattern text is just "<Label>" with no group prefix, unlike every other
            ' custom-control call in this method.
            For Each CustomControlProperty As ReportablePropertyClass In ReportableCustomControls(CustomControl.GetServiceProviderCustomControlRegion(Nothing, Nothing), ReportablePropertyEnum.ServiceProviderCustomControl, "<Label>")
                .Add(CustomControlProperty)
            Next
            ' These are the same four statutory requirement kinds, in the same order as in the
            ' Activity group, but taken from the ServiceProvider values.
            For Each StatutoryRequirementProperty As ReportablePropertyClass In ReportableStatutoryRequirements(New List(Of ReportablePropertyEnum) From {ReportablePropertyEnum.ServiceProviderStatutoryRequirementStartRange_Expiry,
                                                                                                                     ReportablePropertyEnum.ServiceProviderStatutoryRequirementStartRange_PolicyNumber,
                                                                                                                     ReportablePropertyEnum.ServiceProviderStatutoryRequirementStartRange_Company,
                                                                                                                     ReportablePropertyEnum.ServiceProviderStatutoryRequirementStartRange_Comment})
                .Add(StatutoryRequirementProperty)
            Next
            ' The licence numbers and the tax number close the group, after the statutory entries.
            ' Here the tax number's display text is the vocabulary term alone.
            .Add(New ReportablePropertyClass(ReportablePropertyEnum.ServiceProviderLicenseNo1, "License Number 1"))
            .Add(New ReportablePropertyClass(ReportablePropertyEnum.ServiceProviderLicenseNo2, "License Number 2"))
            .Add(New ReportablePropertyClass(ReportablePropertyEnum.ServiceProviderABN, VocabularyCustomisation.Abn.Term))
        End With

        ' The Message group has only two entries, subject and text, and no helper calls.
        With MessageReportablePropertyGroup
            .Add(New ReportablePropertyClass(ReportablePropertyEnum.MessageSubject, "Message's Subject"))
            .Add(New ReportablePropertyClass(ReportablePropertyEnum.MessageText, "Message's Text"))
        End With

        ' Inspection entries cover the inspection's name, who created and completed it and when,
        ' its defect category, the location and question counts, and the sign-off details.
        With InspectionReportablePropertyGroup
            .Add(New ReportablePropertyClass(ReportablePropertyEnum.InspectionName, "Name"))
            .Add(New ReportablePropertyClass(ReportablePropertyEnum.InspectionCreatedBy, "Created By"))
            .Add(New ReportablePropertyClass(ReportablePropertyEnum.InspectionCreatedOn, "Created Date"))
            .Add(New ReportablePropertyClass(ReportablePropertyEnum.InspectionCompletedBy, "Completed By"))
            .Add(New ReportablePropertyClass(ReportablePropertyEnum.InspectionCompletedOn, "Completed Date"))
            .Add(New ReportablePropertyClass(ReportablePropertyEnum.InspectionDefectCategory, "Defect Category"))
            .Add(New ReportablePropertyClass(ReportablePropertyEnum.InspectionLocationCount, "Total Locations Count"))
            .Add(New ReportablePropertyClass(ReportablePropertyEnum.InspectionTotalQuestionCount, "Total Questions Count"))
            ' Question counts are split into yes, no, N/A and unanswered, alongside the total
            ' question count. Each is its own enum value.
            .Add(New ReportablePropertyClass(ReportablePropertyEnum.InspectionQuestionsAnsweredYesCount, "Questions Answered Yes Count"))
            .Add(New ReportablePropertyClass(ReportablePropertyEnum.InspectionQuestionsAnsweredNoCount, "Questions Answered No Count"))
            .Add(New ReportablePropertyClass(ReportablePropertyEnum.InspectionQuestionsAnsweredNotApplicableCount, "Questions Answered N/A Count"))
            .Add(New ReportablePropertyClass(ReportablePropertyEnum.InspectionUnansweredQuestionCount, "Unanswered Questions Count"))
            .Add(New ReportablePropertyClass(ReportablePropertyEnum.InspectionSignOffName, "Sign Off Name"))
            ' Sign Off Signature is the last Inspection entry and sits with Sign Off Name as a
            ' pair.
            .Add(New ReportablePropertyClass(ReportablePropertyEnum.InspectionSignOffSignature, "Sign Off Signature"))
        End With

        ' The Creation Date group offers the same eight formats as the person birthday entries, in
        ' the same order. It uses CreationDate enum values, and its display texts leave out the
        ' "Person's Birthday" prefix.
        With CreationDatePropertyGroup
            ' As with the birthday entries, each example is built from Date.Today when this line
            ' runs. A catalogue built just before midnight keeps the earlier day's examples.
            .Add(New ReportablePropertyClass(ReportablePropertyEnum.CreationSystemDateShort, "Short System Date (eg " & Date.Today.ToShortDateString & ")"))
            ' The "/" in these custom patterns is again the culture's date separator, so the
            ' example's separators follow the culture the process runs under.
            .Add(New ReportablePropertyClass(ReportablePropertyEnum.CreationDate1Short, "Short Date 1 (eg " & Date.Today.ToString("dd/MM/yyyy") & ")"))
            .Add(New ReportablePropertyClass(ReportablePropertyEnum.CreationDate2Short, "Short Date 2 (eg " & Date.Today.ToString("dd/MMM/yyyy") & ")"))
            .Add(New ReportablePropertyClass(ReportablePropertyEnum.CreationSystemDateLong, "Long System Date (eg " & Date.Today.ToLongDateString & ")"))
            .Add(New ReportablePropertyClass(ReportablePropertyEnum.CreationDate1Long, "Long Date 1 (eg " & Date.Today.ToString("dddd, dd MMMM yyyy") & ")"))
            ' The day text is quoted in the format pattern for the same reason as in the birthday
            ' entries: without the quotes, its letters would be parsed as format specifiers.
            .Add(New ReportablePropertyClass(ReportablePropertyEnum.CreationDate2Long, "Long Date 2 (eg " & Date.Today.ToString("dddd, '" & Day(Now).ToStringWithSuffix() & "' MMMM, yyyy") & ")"))
            .Add(New ReportablePropertyClass(ReportablePropertyEnum.CreationDate3Long, "Long Date 3 (eg " & Date.Today.ToString("dd MMMM yyyy") & ")"))
            ' This is the last entry of the last group filled. The order of the With blocks fixes
            ' only the order of filling; the group order stays the one set at registration.
            .Add(New ReportablePropertyClass(ReportablePropertyEnum.CreationDate4Long, "Long Date 4 (eg " & Date.Today.ToString("'" & Day(Now).ToStringWithSuffix() & "' MMMM, yyyy") & ")"))
        End With

    End Sub

End Class
