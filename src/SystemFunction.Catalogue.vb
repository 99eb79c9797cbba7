Imports FenvoRix.Foundation

Partial Public Class SystemFunction
    Inherits [Function]
#Region "System Functions"
    ''' <summary>
    ''' Builds the whole catalogue of system functions in a new list on every call. sqlConn and
    ''' sqlTrans are used only to read the custom control regions, which add one function per
    ''' custom field. categories only supplies the FunctionCategory for each group. It may be
    ''' left out, in which case every function gets a Nothing category.
    ''' </summary>
    Public Shared Function Load(ByVal sqlConn As SqlClient.SqlConnection, Optional ByVal sqlTrans As SqlClient.SqlTransaction = Nothing, Optional ByVal categories As List(Of FunctionCategory) = Nothing) As List(Of SystemFunction)
        ' The list is created fresh on each call and is what the method returns at the end. If a
        ' category lookup or a region read throws partway through, this local list goes away with
        ' the call, so a caller never receives a partly built catalogue.
        Dim systemFunctions As New List(Of SystemFunction)

        ' Builds the function, appends it to systemFunctions and returns that same instance.
        ' Callers can still set fields on it, such as suggestions or flags, after it is in the
        ' list. Entries appear in the returned list in call order. Nothing here rejects a
        ' second call with an existing code or name.
        Dim AddFunc = Function(ByVal pDesc As String, ByVal InstructionsText As String, ByVal FunctionCode As String, ByVal cat As FunctionCategory) As SystemFunction
                          ' The four arguments are passed through in the order display name,
                          ' instructions text, code and category. cat may be Nothing when Load was
                          ' called without categories, and the lambda does not check it or any
                          ' other argument.
                          Dim newFunction As New SystemFunction(pDesc, InstructionsText, FunctionCode, cat)
                          ' The new entry's index is the list's count just before this Add. The
                          ' first call below therefore puts the currently-logged-in-user entry at
                          ' index 0, the current date and time entry at index 1, and so on.
                          systemFunctions.Add(newFunction)
                          ' Returning the instance is what lets later calls chain
                          ' .m_StringSuggestions onto the result, or keep it in a local so flags
                          ' can be set after it is already in the list.
                          Return newFunction
                      End Function

        ' Same as AddFunc, but creates a BooleanFunction. This is the only place
        ' preCannedValue is taken. The instance is still held in the list as a SystemFunction.
        Dim AddFuncBool = Function(ByVal pDesc As String, ByVal InstructionsText As String, ByVal FunctionCode As String, ByVal preCannedValue As Object, ByVal cat As FunctionCategory) As SystemFunction
                              ' preCannedValue is typed Object, so the False the callers pass
                              ' arrives boxed and is handed on unchanged. Nothing here checks its
                              ' type or value.
                              Dim newFunction As SystemFunction = New BooleanFunction(pDesc, InstructionsText, FunctionCode, preCannedValue, cat)
                              ' Boolean entries go into the same list as every other entry, so
                              ' their position is set by call order just like AddFunc entries.
                              systemFunctions.Add(newFunction)
                              ' The result is returned so the two lambdas have the same shape. The
                              ' two Boolean calls near the end ignore it.
                              Return newFunction
                          End Function

        ' Keys are typed Object, so a lookup below finds a category only when its CategoryID
        ' equals the string literal under Object.Equals. A CategoryID of another type with the
        ' same text is not found. Two categories with the same CategoryID make ToDictionary
        ' throw ArgumentException before any function is built. A Nothing entry in the list,
        ' or a Nothing CategoryID, also throws here.
        Dim dictCategories As Dictionary(Of Object, FunctionCategory) = categories?.ToDictionary(Function(c) c.CategoryID, Function(c) c)
        ' With no categories passed, dictCategories is Nothing and the ?( ) lookup gives
        ' Nothing, so every function is built with a Nothing category. With a list passed, the
        ' indexer throws KeyNotFoundException for any ID the list lacks. A caller supplying
        ' categories must therefore include every System_ ID this method looks up.
        Dim systemMiscCat As FunctionCategory = dictCategories?("System_Miscellaneous")

        ' The category comes only from the last argument, not from the code's prefix. This
        ' User_ code sits in the miscellaneous group, just as Contact_Name sits in the contact
        ' workflow group.
        AddFunc.Invoke("Currently Logged In User", "Gets the User that is currently logged into the system.", "User_CurrentlyLoggedInUser", systemMiscCat)
        ' All three miscellaneous entries share systemMiscCat, so they end up with the same
        ' category object, or all with Nothing when no categories were passed.
        AddFunc.Invoke("Current Date and Time", "Gets the current Date and Time.", "System_CurrentDateAndTime", systemMiscCat)
        ' The display name keeps its leading space and dash padding exactly as written. Nothing in
        ' Load trims or reformats names, so the padding is passed through as is.
        AddFunc.Invoke(" - - - Invalid Function - - - ", "Used for data conversion when existing data is invalid.", "System_InvalidFunction", systemMiscCat)

        ' Each lookup runs just before its own group. With a categories list that lacks
        ' System_User, the exception is raised after the three miscellaneous entries exist, and
        ' the whole call still fails with no result.
        Dim systemUserCat As FunctionCategory = dictCategories?("System_User")

        ' The user group adds twelve entries, all with User_ codes. Together with the three
        ' miscellaneous entries, the list holds fifteen entries once the fax entry below has been
        ' added.
        AddFunc.Invoke("User's Logon Name", "Gets the Logon Name of a User.", "User_LogonName", systemUserCat)
        AddFunc.Invoke("User's Full Name", "Gets the Full Name of a User.", "User_FullName", systemUserCat)
        AddFunc.Invoke("User's First Name", "Gets the First Name of a User.", "User_FirstName", systemUserCat)
        AddFunc.Invoke("User's Surname", "Gets the Surname of a User.", "User_Surname", systemUserCat)
        ' The label says Email Address while the code ends in WorkEmail. Label and code are
        ' separate arguments, so renaming the label here leaves the code passed as FunctionCode
        ' untouched.
        AddFunc.Invoke("User's Email Address", "Gets the Email Address of a User.", "User_WorkEmail", systemUserCat)
        AddFunc.Invoke("User's Job Description", "Gets the Job Description of a User.", "User_JobDescription", systemUserCat)
        AddFunc.Invoke("User's Manager", "Gets the Manager of a User.", "User_Manager", systemUserCat)
        ' After Hours Number is paired with the code User_WorkDirect. Because the code string is
        ' what differs between entries, changing it is not the same as changing the label above
        ' it.
        AddFunc.Invoke("User's After Hours Number", "Gets the After Hours Number of a User.", "User_WorkDirect", systemUserCat)
        AddFunc.Invoke("User's Mobile Number", "Gets the Mobile Number of a User.", "User_WorkMobile", systemUserCat)
        AddFunc.Invoke("User's Phone Number", "Gets the Phone Number of a User.", "User_WorkPhone", systemUserCat)
        ' Preferred Contact maps to a code ending in WorkPrimaryCommunicationValue. The
        ' salesperson group later uses the same suffix for its own version of this value.
        AddFunc.Invoke("User's Preferred Contact", "Gets the Preferred Contact of a User.", "User_WorkPrimaryCommunicationValue", systemUserCat)
        AddFunc.Invoke("User's Fax Number", "Gets the Fax Number of a User.", "User_WorkFax", systemUserCat)

        ' System_Job is looked up once and shared by every job entry, including the job custom
        ' field set, so all of them carry the same category object.
        Dim systemJobCat As FunctionCategory = dictCategories?("System_Job")

        ' From the contract number down to the second subject entry, the job group adds 48 fixed
        ' entries. With the fifteen before them, the list holds 63 entries by the time the job
        ' custom field set is added.
        AddFunc.Invoke("Job's Contract No", "Gets the Contract No of a Job.", "Job_ContractNo", systemJobCat)
        ' Fifteen site-address entries follow, from single line down to the map URL. The contact
        ' workflow group repeats them in the same order and with the same labels, using
        ' ContactWorkflow_ codes instead.
        AddFunc.Invoke("Job's Site Address - Single Line Complete", "Gets the Single Line Address of a Job.", "Job_SingleLineAddress", systemJobCat)
        AddFunc.Invoke("Job's Site Address - Multi-Line Complete", "Gets the Multi-Line Address of a Job.", "Job_MultiLineAddress", systemJobCat)
        AddFunc.Invoke("Job's Site Address - DP Lot Number", "Gets the DP Lot Number of a Job.", "Job_DpLot", systemJobCat)
        AddFunc.Invoke("Job's Site Address - Block Number", "Gets the Block Number of a Job.", "Job_Block", systemJobCat)
        AddFunc.Invoke("Job's Site Address - Section Number", "Gets the Section Number of a Job.", "Job_Section", systemJobCat)
        AddFunc.Invoke("Job's Site Address - PO Box Number", "Gets the PO Box Number of a Job.", "Job_PoBox", systemJobCat)
        AddFunc.Invoke("Job's Site Address - Property Name", "Gets the Property Name of a Job.", "Job_PropertyName", systemJobCat)
        AddFunc.Invoke("Job's Site Address - Lot No", "Gets the Lot No of a Job.", "Job_SiteLot", systemJobCat)
        AddFunc.Invoke("Job's Site Address - Line 1", "Gets the Address Line 1 of a Job.", "Job_SiteAddress1", systemJobCat)
        AddFunc.Invoke("Job's Site Address - Line 2", "Gets the Address Line 2 of a Job.", "Job_SiteAddress2", systemJobCat)
        AddFunc.Invoke("Job's Site Address - Suburb", "Gets the Suburb of a Job.", "Job_SiteSuburb", systemJobCat)
        AddFunc.Invoke("Job's Site Address - State", "Gets the State or Territory of a Job.", "Job_SiteState", systemJobCat)
        ' Postcode is one of the address parts listed one by one. Each part is its own entry, and
        ' nothing in Load composes the single-line or multi-line entries from them.
        AddFunc.Invoke("Job's Site Address - Postcode", "Gets the Postcode of a Job.", "Job_SitePostcode", systemJobCat)
        AddFunc.Invoke("Job's Site Address - Country", "Gets the Country of a Job.", "Job_Country", systemJobCat)
        AddFunc.Invoke("Job's Site Address - Google Maps URL", "Gets the Google Map URL of a Job.", "Job_GoogleMap", systemJobCat)

        ' The instructions text here describes what the value means rather than following the
        ' "Gets the ... of a Job." pattern of its neighbours. The code keeps the Job_ prefix.
        AddFunc.Invoke("Job's Contract EOT Allowance", "This allowance is for any built-in extension of time days in the contract.", "Job_ContractEotAllowanceDays", systemJobCat)

        ' Excluding and including GST are two separate entries with their own codes. Nothing in
        ' this method derives one value from the other.
        AddFunc.Invoke("Job's Contract Value Ex GST", "Gets the Contract Value of a Job Excluding GST.", "Job_ContractValueExGST", systemJobCat)
        AddFunc.Invoke("Job's Contract Value Inc GST", "Gets the Contract Value of a Job Including GST.", "Job_ContractValueIncGST", systemJobCat)
        AddFunc.Invoke("Job's Contract On Time (C-O-T) value", "Gets the Text value of the Contract On Time light.", "Job_ContractOnTimeValue", systemJobCat)
        ' Contract start and end dates are separate entries from the duration and comparison
        ' entries just below, each with its own code.
        AddFunc.Invoke("Job's Contract Start Date", "Gets the Contract Start Date of a Job.", "Job_ContractStartDate", systemJobCat)
        AddFunc.Invoke("Job's Contract End Date", "Gets the Contract End Date of a Job.", "Job_ContractEndDate", systemJobCat)
        ' Work-day and calendar-day versions of the remaining contract period are separate codes.
        ' The same split appears for the stoppage totals and for the calculation functions near
        ' the end.
        AddFunc.Invoke("Jobs Remaining Contract Work Days", "Gets the remaining Contract Period in Work Days.", "Job_RemainingContractWorkDays", systemJobCat)
        AddFunc.Invoke("Jobs Remaining Contract Calendar Days", "Gets the remaining Contract Period in Calendar Days.", "Job_RemainingContractCalendarDays", systemJobCat)
        AddFunc.Invoke("Job's Contract Duration", "Gets the Duration of a Job's Contract.", "Job_ContractDuration", systemJobCat)
        ' The comparison date entry is paired with the Preferred vs Contract entry below, whose
        ' description compares the contract end date against this date.
        AddFunc.Invoke("Job's Contract Comparison Date", "Gets the Job's contract comparison date", "Job_ContractComparison", systemJobCat)
        ' The name has no "Job's" prefix but the code keeps Job_. The workflow group has a
        ' matching Preferred vs Baseline entry that uses a Workflow_ code.
        AddFunc.Invoke("Preferred vs Contract", "Compares the Contract End Date to the Contract Comparison Date.", "Job_PreferredvsContract", systemJobCat)
        AddFunc.Invoke("Job's Region's Description", "Gets the Description of a Region assigned to a Job.", "Job_Region", systemJobCat)


        ' Three stoppage counts follow: all, claimable and non-reportable. The matching day totals
        ' come in two places, the all-stoppage totals just below and the claimable and
        ' non-reportable totals after the master-job pair.
        AddFunc.Invoke("Job's Stoppage Count", "Gets the total Count of all Stoppage Activities in a Job.", "Job_StoppageCount", systemJobCat)
        AddFunc.Invoke("Job's Claimable Stoppage Count", "Gets the total Count of all Claimable Stoppage Activities in a Job.", "Job_ClaimableStoppageCount", systemJobCat)
        AddFunc.Invoke("Job's Non-Reportable Stoppage Count", "Gets the total Count of all Non-Reportable Stoppage Activities in a Job.", "Job_NonReportableStoppageCount", systemJobCat)
        ' Calendar days come before work days here. In the claimable and non-reportable totals
        ' further down the order is reversed, work days first. Order only affects list position.
        AddFunc.Invoke("Job's Total Stoppage Calendar Days", "Gets the total count of all Stoppage Calendar Days in a Job.", "Job_TotalStoppageCalendarDays", systemJobCat)
        AddFunc.Invoke("Job's Total Stoppage Work Days", "Gets the total count of all Stoppage Work Days in a Job.", "Job_TotalStoppageWorkDays", systemJobCat)
        ' The accepted variation count comes first, then the sum of final costs, as separate
        ' entries.
        AddFunc.Invoke("Job's Accepted Variation Count", "Gets the number of Accepted Variations in the Job.", "Job_AcceptedVariationCount", systemJobCat)
        ' The doubled quotes put literal quote marks around Final Cost in the description.
        AddFunc.Invoke("Job's Accepted Variation Final Cost Sum", "Gets the sum of all Accepted Variation's ""Final Cost"".", "Job_AcceptedVariationFinalCostSum", systemJobCat)

        ' The order-information entry and the code and company entries after it describe their
        ' values only through their text. Load does not format or join any values itself.
        AddFunc.Invoke("Job's Databuild Order Information", "Associated Job Databuild Order Numbers, comma separated.", "Job_DatabuildOrderInformation", systemJobCat)
        AddFunc.Invoke("Job's Databuild Code", "The Job's Databuild Code.", "Job_DatabuildCode", systemJobCat)
        AddFunc.Invoke("Job's Databuild Company", "The Job's Databuild Company.", "Job_DatabuildCompany", systemJobCat)

        ' The relationship to the master job and the is-master test are two separate entries.
        AddFunc.Invoke("Job's relationship to it's Master Job", "Gets the Job's Relationship to it's Master Job.", "Job_MasterJobRelationship", systemJobCat)
        ' The description speaks of returning TRUE or false, yet this entry goes through AddFunc,
        ' so it is a plain SystemFunction and not a BooleanFunction with a pre-canned value.
        AddFunc.Invoke("Is Job a Master Job", "Returns TRUE if the Job is a Master Job; otherwise false.", "Job_IsMasterJob", systemJobCat)


        ' These four totals complete the stoppage set begun above: claimable work and calendar
        ' days, then non-reportable work and calendar days.
        AddFunc.Invoke("Job's Total Claimable Stoppage Work Days", "Gets the total count of all claimable Stoppage Work Days in a Job.", "Job_TotalClaimableStoppageWorkDays", systemJobCat)
        AddFunc.Invoke("Job's Total Claimable Stoppage Calendar Days", "Gets the total count of all claimable Stoppage Calendar Days in a Job.", "Job_TotalClaimableStoppageCalendarDays", systemJobCat)
        AddFunc.Invoke("Job's Total Non-Reportable Stoppage Work Days", "Gets the total count of all Non-Reportable Stoppage Work Days in a Job.", "Job_TotalNonReportableStoppageWorkDays", systemJobCat)
        AddFunc.Invoke("Job's Total Non-Reportable Stoppage Calendar Days", "Gets the total count of all Non-Reportable Stoppage Calendar Days in a Job.", "Job_TotalNonReportableStoppageCalendarDays", systemJobCat)

        ' The two latest-message entries without a subject carry no suggestions. The subject
        ' variants after them differ in name and code and in having their suggestion lists filled.
        AddFunc.Invoke("Job's latest Message body by creation Date/Time", "Gets the body of the last created Message on the Job.", "Job_LatestCreatedMessage", systemJobCat)
        ' The text here says "latest entered" where the body entry says "last created". Each is
        ' only display text, and the code names both as creation-based.
        AddFunc.Invoke("Job's latest Message creation Date/Time", "Gets the Date/Time of the latest entered Message.", "Job_LatestCreatedMessageDateTime", systemJobCat)

        ' AddFunc returns the new instance, so the subjects are appended to this function's
        ' own m_StringSuggestions. The subjects are read when Load runs. Subjects added later
        ' appear only in a catalogue loaded after that.
        AddFunc.
            Invoke("Job's latest Message body by creation Date/Time with a given Subject",
                   "Gets the body of the last created Message on the Job with a given Subject.",
                   "Job_LatestCreatedMessageWithSubject", systemJobCat).
            m_StringSuggestions.AddRange(Message.Options.GetJobSubjects())

        ' Same subject suggestions as the body variant. GetJobSubjects is called again, so
        ' each function's suggestion list is filled by its own call.
        AddFunc.
            Invoke("Job's latest Message creation Date/Time with a given Subject",
                   "Gets the Creation Date of the last created Message on the Job with a given Subject.",
                   "Job_LatestCreatedMessageWithSubjectDateTime", systemJobCat).
            m_StringSuggestions.AddRange(Message.Options.GetJobSubjects())

        ' Adds one function per custom control in the job region, built from the name,
        ' description and code templates. The type argument is the entity the lambda receives.
        ' The lambda returns the object the custom field is read from, which for a job is the
        ' job itself.
        AddCustomFieldFunctionsToList(Of Job) _
            (CustomControl.GetJobCustomControlRegion(sqlConn, sqlTrans), "Job's <Label>", "Gets the <Label> of a Job.",
             JOB_CUSTOM_FIELD_CODE_TEMPLATE,
             Function(j As Job) As Object
                 ' The job comes back exactly as passed in, and a Nothing job comes back as
                 ' Nothing. The client and service provider lambdas further down return text in
                 ' that case instead.
                 Return j
             End Function, systemJobCat, systemFunctions)

        ' The contact workflow lookup sits after the job custom fields, so a categories list
        ' missing System_ContactWorkflow fails only after every job entry has been built.
        Dim systemContactWorkflowCat As FunctionCategory = dictCategories?("System_ContactWorkflow")

        ' This code's prefix is Contact_, not ContactWorkflow_ like the fifteen address entries
        ' after it, so matching on the ContactWorkflow_ prefix alone would miss it.
        AddFunc.Invoke("Contact Workflow's Name", "Gets the Name of a Contact Workflow.", "Contact_Name", systemContactWorkflowCat)
        ' These fifteen address entries follow the order and labels of the job site-address block.
        ' Only the subject in the text, the code prefix and the category differ.
        AddFunc.Invoke("Contact Workflow's Site Address - Single Line Complete", "Gets the Single Line Address of a Contact Workflow.", "ContactWorkflow_SingleLineAddress", systemContactWorkflowCat)
        AddFunc.Invoke("Contact Workflow's Site Address - Multi-Line Complete", "Gets the Multi-Line Address of a Contact Workflow.", "ContactWorkflow_MultiLineAddress", systemContactWorkflowCat)
        AddFunc.Invoke("Contact Workflow's Site Address - DP Lot Number", "Gets the DP Lot Number of a Contact Workflow.", "ContactWorkflow_DpLot", systemContactWorkflowCat)
        AddFunc.Invoke("Contact Workflow's Site Address - Block Number", "Gets the Block Number of a Contact Workflow.", "ContactWorkflow_Block", systemContactWorkflowCat)
        AddFunc.Invoke("Contact Workflow's Site Address - Section Number", "Gets the Section Number of a Contact Workflow.", "ContactWorkflow_Section", systemContactWorkflowCat)
        AddFunc.Invoke("Contact Workflow's Site Address - PO Box Number", "Gets the PO Box Number of a Contact Workflow.", "ContactWorkflow_PoBox", systemContactWorkflowCat)
        AddFunc.Invoke("Contact Workflow's Site Address - Property Name", "Gets the Property Name of a Contact Workflow.", "ContactWorkflow_PropertyName", systemContactWorkflowCat)
        AddFunc.Invoke("Contact Workflow's Site Address - Lot No", "Gets the Lot No of a Contact Workflow.", "ContactWorkflow_SiteLot", systemContactWorkflowCat)
        AddFunc.Invoke("Contact Workflow's Site Address - Line 1", "Gets the Address Line 1 of a Contact Workflow.", "ContactWorkflow_SiteAddress1", systemContactWorkflowCat)
        AddFunc.Invoke("Contact Workflow's Site Address - Line 2", "Gets the Address Line 2 of a Contact Workflow.", "ContactWorkflow_SiteAddress2", systemContactWorkflowCat)
        AddFunc.Invoke("Contact Workflow's Site Address - Suburb", "Gets the Suburb of a Contact Workflow.", "ContactWorkflow_SiteSuburb", systemContactWorkflowCat)
        AddFunc.Invoke("Contact Workflow's Site Address - State", "Gets the State or Territory of a Contact Workflow.", "ContactWorkflow_SiteState", systemContactWorkflowCat)
        AddFunc.Invoke("Contact Workflow's Site Address - Postcode", "Gets the Postcode of a Contact Workflow.", "ContactWorkflow_SitePostcode", systemContactWorkflowCat)
        AddFunc.Invoke("Contact Workflow's Site Address - Country", "Gets the Country of a Contact Workflow.", "ContactWorkflow_Country", systemContactWorkflowCat)
        ' The map URL entry closes the contact workflow fixed entries. With the name entry, the
        ' group holds sixteen before its custom field set.
        AddFunc.Invoke("Contact Workflow's Site Address - Google Maps URL", "Gets the Google Map URL of a Contact Workflow.", "ContactWorkflow_GoogleMap", systemContactWorkflowCat)

        ' The contact workflow region is read through the same connection and transaction.
        ' Every region read in this method uses sqlConn, so Load cannot finish without it.
        AddCustomFieldFunctionsToList(Of ContactWorkflow) _
            (CustomControl.GetContactWorkflowCustomControlRegion(sqlConn, sqlTrans),
             "Contact Workflow's <Label>",
             "Gets the <Label> of a Contact Workflow.",
             CONTACT_WORKFLOW_CUSTOM_FIELD_CODE_TEMPLATE,
             Function(j As ContactWorkflow) As Object
                 ' The parameter is named j as in the job lambda, but it is a ContactWorkflow,
                 ' returned unchanged with Nothing passed through as Nothing.
                 Return j
             End Function, systemContactWorkflowCat, systemFunctions)

        ' The person lookup comes after both the job and the contact workflow region reads, so a
        ' missing System_Person key fails only after those reads have run.
        Dim systemPersonCat As FunctionCategory = dictCategories?("System_Person")

        ' The person group adds 68 fixed entries: eleven personal details, fifteen
        ' personal-address entries, eight work details, fifteen work-address entries, fifteen
        ' postal-address entries, and date of birth last.
        AddFunc.Invoke("Person's Full Name", "Gets the Full Name", "Person_FullName", systemPersonCat)
        AddFunc.Invoke("Person's Honourific", "Gets the Honourific", "Person_Honourific", systemPersonCat)
        AddFunc.Invoke("Person's First Name", "Gets the First Name", "Person_FirstName", systemPersonCat)
        AddFunc.Invoke("Person's Middle Names", "Gets the Middle Names", "Person_MiddleNames", systemPersonCat)
        AddFunc.Invoke("Person's Last Name", "Gets the Last Name", "Person_LastName", systemPersonCat)
        AddFunc.Invoke("Person's Referral Source", "Gets the Referral Source", "Person_ReferralSource", systemPersonCat)
        AddFunc.Invoke("Person's Personal Mobile Number", "Gets the Personal Mobile Number", "Person_PersonalMobileNumber", systemPersonCat)
        AddFunc.Invoke("Person's Personal Phone Number", "Gets the Personal Phone Number", "Person_PersonalPhoneNumber", systemPersonCat)
        AddFunc.Invoke("Person's Personal Fax Number", "Gets the Personal Fax Number", "Person_PersonalFaxNumber", systemPersonCat)
        AddFunc.Invoke("Person's Personal Email", "Gets the Personal Email", "Person_PersonalEmail", systemPersonCat)
        ' Primary communication and its value are separate entries. The first names the chosen
        ' kind of contact, the second the value itself, judging by the paired codes.
        AddFunc.Invoke("Person's Personal Primary Communication", "Gets the Personal Primary Communication", "Person_PersonalPrimaryCommunication", systemPersonCat)
        AddFunc.Invoke("Person's Personal Primary Communication Value", "Gets the Personal Primary Communication Value", "Person_PersonalPrimaryCommunicationValue", systemPersonCat)
        ' The personal address block has fifteen entries in the order single line, multi-line,
        ' lot, DP lot, block, section, PO box, property name, address 1, address 2, suburb, state,
        ' postal code, country, map URL.
        AddFunc.Invoke("Person's Personal Address - Single-Line Complete", "Gets the Personal Address' Single Line Address", "Person_PersonalAddressSingleLineAddress", systemPersonCat)
        AddFunc.Invoke("Person's Personal Address - Multi-Line Complete", "Gets the Personal Address' Multi-Line Address", "Person_PersonalAddressMultiLineAddress", systemPersonCat)
        AddFunc.Invoke("Person's Personal Address - Lot Number", "Gets the Personal Address' Lot Number", "Person_PersonalAddressLotNumber", systemPersonCat)
        AddFunc.Invoke("Person's Personal Address - DP Lot Number", "Gets the Personal Address' DP Lot Number", "Person_PersonalAddressDpLotNumber", systemPersonCat)
        AddFunc.Invoke("Person's Personal Address - Block Number", "Gets the Personal Address' Block Number", "Person_PersonalAddressBlockNumber", systemPersonCat)
        AddFunc.Invoke("Person's Personal Address - Section Number", "Gets the Personal Address' Section Number", "Person_PersonalAddressSectionNumber", systemPersonCat)
        AddFunc.Invoke("Person's Personal Address - PO Box Number", "Gets the Personal Address' PO Box Number", "Person_PersonalAddressPoBoxNumber", systemPersonCat)
        AddFunc.Invoke("Person's Personal Address - Property Name", "Gets the Personal Address' Property Name", "Person_PersonalAddressPropertyName", systemPersonCat)
        AddFunc.Invoke("Person's Personal Address - Address 1", "Gets the Personal Address' Address 1", "Person_PersonalAddressAddress1", systemPersonCat)
        AddFunc.Invoke("Person's Personal Address - Address 2", "Gets the Personal Address' Address 2", "Person_PersonalAddressAddress2", systemPersonCat)
        AddFunc.Invoke("Person's Personal Address - Suburb", "Gets the Personal Address' Suburb", "Person_PersonalAddressSuburb", systemPersonCat)
        AddFunc.Invoke("Person's Personal Address - State", "Gets the Personal Address' State", "Person_PersonalAddressState", systemPersonCat)
        AddFunc.Invoke("Person's Personal Address - Postal Code", "Gets the Personal Address' Postal Code", "Person_PersonalAddressPostalCode", systemPersonCat)
        AddFunc.Invoke("Person's Personal Address - Country", "Gets the Personal Address' Country", "Person_PersonalAddressCountry", systemPersonCat)
        AddFunc.Invoke("Person's Personal Address - Google Maps URL", "Gets the Personal Address' Google Maps URL", "Person_PersonalAddressGoogleMapsUrl", systemPersonCat)
        ' The work details begin here with company name and job description, before the work
        ' phone, email and communication entries.
        AddFunc.Invoke("Person's Company Name", "Gets the Company Name", "Person_WorkCompanyName", systemPersonCat)
        AddFunc.Invoke("Person's Job Description", "Gets the Job Description", "Person_WorkJobDescription", systemPersonCat)
        AddFunc.Invoke("Person's Work Mobile Number", "Gets the Work Mobile Number", "Person_WorkMobileNumber", systemPersonCat)
        AddFunc.Invoke("Person's Work Phone Number", "Gets the Work Phone Number", "Person_WorkPhoneNumber", systemPersonCat)
        AddFunc.Invoke("Person's Work Direct Number", "Gets the Work Direct Number", "Person_WorkDirectNumber", systemPersonCat)
        AddFunc.Invoke("Person's Work Fax Number", "Gets the Work Fax Number", "Person_WorkFaxNumber", systemPersonCat)
        AddFunc.Invoke("Person's Work Email", "Gets the Work Email", "Person_WorkEmail", systemPersonCat)
        AddFunc.Invoke("Person's Work Url", "Gets the Work URL", "Person_WorkUrl", systemPersonCat)
        AddFunc.Invoke("Person's Work Primary Communication", "Gets the Work Primary Communication", "Person_WorkPrimaryCommunication", systemPersonCat)
        AddFunc.Invoke("Person's Work Primary Communication Value", "Gets the Work Primary Communication Value", "Person_WorkPrimaryCommunicationValue", systemPersonCat)
        ' The work address block repeats the personal block's fifteen fields in the same order,
        ' using Person_WorkAddress codes.
        AddFunc.Invoke("Person's Work Address - Single Line Complete", "Gets the Work Address' Single Line Address", "Person_WorkAddressSingleLineAddress", systemPersonCat)
        AddFunc.Invoke("Person's Work Address - Multi-line Complete", "Gets the Work Address' Multi-line Address", "Person_WorkAddressMultiLineAddress", systemPersonCat)
        AddFunc.Invoke("Person's Work Address - Lot Number", "Gets the Work Address' Lot Number", "Person_WorkAddressLotNumber", systemPersonCat)
        AddFunc.Invoke("Person's Work Address - DP Lot Number", "Gets the Work Address' DP Lot Number", "Person_WorkAddressDpLotNumber", systemPersonCat)
        AddFunc.Invoke("Person's Work Address - Block Number", "Gets the Work Address' Block Number", "Person_WorkAddressBlockNumber", systemPersonCat)
        AddFunc.Invoke("Person's Work Address - Section Number", "Gets the Work Address' Section Number", "Person_WorkAddressSectionNumber", systemPersonCat)
        AddFunc.Invoke("Person's Work Address - Po Box Number", "Gets the Work Address' PO Box Number", "Person_WorkAddressPoBoxNumber", systemPersonCat)
        AddFunc.Invoke("Person's Work Address - Property Name", "Gets the Work Address' Property Name", "Person_WorkAddressPropertyName", systemPersonCat)
        AddFunc.Invoke("Person's Work Address - Address 1", "Gets the Work Address' Address 1", "Person_WorkAddressAddress1", systemPersonCat)
        AddFunc.Invoke("Person's Work Address - Address 2", "Gets the Work Address' Address 2", "Person_WorkAddressAddress2", systemPersonCat)
        AddFunc.Invoke("Person's Work Address - Suburb", "Gets the Work Address' Suburb", "Person_WorkAddressSuburb", systemPersonCat)
        AddFunc.Invoke("Person's Work Address - State", "Gets the Work Address' State", "Person_WorkAddressState", systemPersonCat)
        AddFunc.Invoke("Person's Work Address - Postal Code", "Gets the Work Address' Postal Code", "Person_WorkAddressPostalCode", systemPersonCat)
        AddFunc.Invoke("Person's Work Address - Country", "Gets the Work Address' Country", "Person_WorkAddressCountry", systemPersonCat)
        AddFunc.Invoke("Person's Work Address - Google Maps URL", "Gets the Work Address' Google Maps URL", "Person_WorkAddressGoogleMapsUrl", systemPersonCat)
        ' The postal address block is the third copy of the same fifteen fields, using
        ' Person_PostalAddress codes.
        AddFunc.Invoke("Person's Postal Address - Single-line Complete", "Gets the Postal Address' Single Line Address", "Person_PostalAddressSingleLineAddress", systemPersonCat)
        AddFunc.Invoke("Person's Postal Address - Multi-line Complete", "Gets the Postal Address' Multi-Line Address", "Person_PostalAddressMultiLineAddress", systemPersonCat)
        AddFunc.Invoke("Person's Postal Address - Lot Number", "Gets the Postal Address' Lot Number", "Person_PostalAddressLotNumber", systemPersonCat)
        AddFunc.Invoke("Person's Postal Address - DP Lot Number", "Gets the Postal Address' DP Lot Number", "Person_PostalAddressDpLotNumber", systemPersonCat)
        AddFunc.Invoke("Person's Postal Address - Block Number", "Gets the Postal Address' Block Number", "Person_PostalAddressBlockNumber", systemPersonCat)
        AddFunc.Invoke("Person's Postal Address - Section Number", "Gets the Postal Address' Section Number", "Person_PostalAddressSectionNumber", systemPersonCat)
        AddFunc.Invoke("Person's Postal Address - Po Box Number", "Gets the Postal Address' PO Box Number", "Person_PostalAddressPoBoxNumber", systemPersonCat)
        AddFunc.Invoke("Person's Postal Address - Property Name", "Gets the Postal Address' Property Name", "Person_PostalAddressPropertyName", systemPersonCat)
        AddFunc.Invoke("Person's Postal Address - Address 1", "Gets the Postal Address' Address 1", "Person_PostalAddressAddress1", systemPersonCat)
        AddFunc.Invoke("Person's Postal Address - Address 2", "Gets the Postal Address' Address 2", "Person_PostalAddressAddress2", systemPersonCat)
        AddFunc.Invoke("Person's Postal Address - Suburb", "Gets the Postal Address' Suburb", "Person_PostalAddressSuburb", systemPersonCat)
        AddFunc.Invoke("Person's Postal Address - State", "Gets the Postal Address' State", "Person_PostalAddressState", systemPersonCat)
        AddFunc.Invoke("Person's Postal Address - Postal Code", "Gets the Postal Address' Postal Code", "Person_PostalAddressPostalCode", systemPersonCat)
        AddFunc.Invoke("Person's Postal Address - Country", "Gets the Postal Address' Country", "Person_PostalAddressCountry", systemPersonCat)
        AddFunc.Invoke("Person's Postal Address - Google Maps URL", "Gets the Postal Address' Google Maps URL", "Person_PostalAddressGoogleMapsUrl", systemPersonCat)
        ' Date of birth is the last fixed person entry. The person custom field set is added
        ' straight after it, under the same category.
        AddFunc.Invoke("Person's Date of Birth", "Gets the Date of Birth", "Person_DateOfBirth", systemPersonCat)

        ' Person custom fields are read from the person itself.
        AddCustomFieldFunctionsToList(Of Person) _
            (CustomControl.GetPersonCustomControlRegion(sqlConn, sqlTrans),
             "Person's <Label>",
             "Gets the <Label> of a Person.",
             PERSON_CUSTOM_FIELD_CODE_TEMPLATE,
             Function(p As Person) As Object
                 ' The person is returned as given, Nothing included. The client and service
                 ' provider contact sets below read the same Person region but return text when
                 ' the contact is missing.
                 Return p
             End Function, systemPersonCat, systemFunctions)

        ' The workflow group holds 34 fixed entries. Unlike the job, contact workflow, person,
        ' client and service provider groups, it gets no custom field set in this method.
        Dim systemWorkflowCat As FunctionCategory = dictCategories?("System_Workflow")

        AddFunc.Invoke("Workflow's Start Date", "Gets the Start Date of a Workflow.", "Workflow_StartDate", systemWorkflowCat)
        AddFunc.Invoke("Workflow's Workflow Status' Name", "Gets the Workflow's Workflow Status' name.", "Workflow_Status", systemWorkflowCat)
        ' Efficiency and the two duration-based completion percentages all describe their result
        ' as based on the critical path between two activities. The activity-count percentage
        ' follows them separately.
        AddFunc.Invoke("Workflow's Efficiency (%)", "Gets the Completion Efficiency Percentage of a Workflow based off the Critical Path between two Activities.", "Workflow_EfficiencyPercentage", systemWorkflowCat)
        AddFunc.Invoke("Workflow's Completion Percentage (Duration)", "Gets the Completion Percentage of the Workflow based off the Critical Path between two Activities.", "Workflow_PercentageCompleteDuration", systemWorkflowCat)
        AddFunc.Invoke("Workflow's Baseline Completion Percentage (Duration)", "Gets the Baseline Completion Percentage of the Workflow based off the Critical Path between two Activities.", "Workflow_BaselinePercentageCompleteDuration", systemWorkflowCat)
        ' This percentage is labelled by number of activities, which sets it apart from the two
        ' duration-based percentages above. Each has its own code.
        AddFunc.Invoke("Workflow's Completion Percentage (No. of Activities)", "Gets the % Completion of a Workflow.", "Workflow_PercentageComplete", systemWorkflowCat)
        ' Running totals count from the start date to today. The calendar-day one uses a code
        ' ending in ActualDays, while the work-day one ends in WorkDays.
        AddFunc.Invoke("Workflow's Running Total Calendar Days", "Gets the number of calendar days between the Workflow's Start Date and today.", "Workflow_RunningTotalActualDays", systemWorkflowCat)
        ' The estimated total sits between the two running totals. Its description measures to the
        ' latest forecasted completion date rather than to today.
        AddFunc.Invoke("Workflow's Estimated Total Work Days", "Gets the number of work days between the Workflow's Start Date and the latest Activity's Forecasted Completion Date.", "Workflow_EstimatedTotalWorkDays", systemWorkflowCat)
        AddFunc.Invoke("Workflow's Running Total Work Days", "Gets the number of work days between the Workflow's Start Date and today.", "Workflow_RunningTotalWorkDays", systemWorkflowCat)
        AddFunc.Invoke("Workflow's Maximum Activity Completion Date", "Gets the maximum actual Completion Date from the Workflow's Activities.", "Workflow_MaxActivityCompletionDate", systemWorkflowCat)
        AddFunc.Invoke("Workflow's Maximum Activity Forecasted Completion Date", "Gets the maximum Forecasted Completion Date from the Workflow's Activities.", "Workflow_MaxActivityForecastedCompletionDate", systemWorkflowCat)
        AddFunc.Invoke("Workflow Service Count", "Counts the number of times a Service occurs in a Workflow", "Workflow_ServiceCount", systemWorkflowCat)
        ' Actual, baseline and forecast totals form a trio. The remaining-days trio below it uses
        ' the same three words, so each of the six has its own code.
        AddFunc.Invoke("Workflow's Total Actual Work Days", "Gets the number of Work Days between the Maximum Activity Completion Date and the Minimum Preferred Start Date.", "Workflow_ActualTotalWorkDays", systemWorkflowCat)
        AddFunc.Invoke("Workflow's Total Baseline Work Days", "Gets the number of Work Days between the Maximum Activity Baseline Completion Date and the Minimum Activity's Preferred Baseline Start Date.", "Workflow_BaselineTotalWorkDays", systemWorkflowCat)
        AddFunc.Invoke("Workflow's Total Forecast Work Days", "Gets the number of Work Days between the Maximum Activity Forecast Completion Date and the Minimum Preferred Start Date.", "Workflow_ForecastTotalWorkDays", systemWorkflowCat)
        ' The remaining actual, baseline and forecast entries describe different start and end
        ' points in their text. Load passes those texts through unchanged.
        AddFunc.Invoke("Workflow's Remaining Actual Work Days", "Gets the number of Work Days between the Minimum Preferred Start Date of incomplete Activities and the Maximum Activity Preferred Completion Date.", "Workflow_ActualRemainingWorkDays", systemWorkflowCat)
        AddFunc.Invoke("Workflow's Remaining Baseline Work Days", "Gets the number of Work Days between Today and the Maximum Activity Baseline Completion Date.", "Workflow_BaselineRemainingWorkDays", systemWorkflowCat)
        AddFunc.Invoke("Workflow's Remaining Forecast Work Days", "Gets the number of Work Days between Today and the Maximum Activity Forecasted Completion Date.", "Workflow_ForecastRemainingWorkDays", systemWorkflowCat)
        ' The status last-updated user and date entries belong with the Workflow_Status entry
        ' above, as separate codes.
        AddFunc.Invoke("Workflow's Status Last Updated By", "Gets the User who Last Updated the Status.", "Workflow_StatusLastUpdatedBy", systemWorkflowCat)
        AddFunc.Invoke("Workflow's Status Last Updated On", "Gets the Date the Status was Last Updated.", "Workflow_StatusLastUpdatedOn", systemWorkflowCat)
        AddFunc.Invoke("Workflow's Non-Work Day Calendar", "Gets the Non-Work Day Calendar of a Workflow.", "Workflow_NonWorkDayCalendar", systemWorkflowCat)

        AddFunc.Invoke("Workflow's Service occurance count", "Gets the number of times a Service occurs in a Workflow.", "Workflow_OccuranceCount", systemWorkflowCat)

        ' The activity count and the current-activities list are separate entries. The
        ' current-activities description says the list is comma separated.
        AddFunc.Invoke("Workflow's Activity Count", "Gets the Number of Activities in Workflow.", "Workflow_ActivityCount", systemWorkflowCat)
        AddFunc.Invoke("Workflow's Current Activities", "Gets a comma seperated list of the Current Activities in the Workflow.", "Workflow_CurrentActivities", systemWorkflowCat)

        ' The latest completed critical path activity and its description are separate entries,
        ' one returning the activity and one its text, judging by their descriptions.
        AddFunc.Invoke("Workflow's Latest Completed Critical Path Activity", "Gets the Latest Completed Critical Path Activity in the Workflow.", "Workflow_LatestCriticalPathActivity", systemWorkflowCat)
        AddFunc.Invoke("Workflow's Latest Completed Critical Path Activity's Description", "Gets the Description of the Latest Completed Critical Path Activity in the Workflow.", "Workflow_LatestCriticalPathActivityDescription", systemWorkflowCat)

        ' Four milestone entries follow: last and next descriptions first, then last and next
        ' activities.
        AddFunc.Invoke("Workflow's Last Milestone Activity's Description", "Gets the last Completed Milestone Activity's Description", "Workflow_LastMilestoneDescription", systemWorkflowCat)
        AddFunc.Invoke("Workflow's Next Milestone Activity's Description", "Gets the next Completed Milestone Activity's Description", "Workflow_NextMilestoneDescription", systemWorkflowCat)
        AddFunc.Invoke("Workflow's Last Milestone Activity", "Gets the last Completed Milestone Activity in a Workflow.", "Workflow_LastMilestone", systemWorkflowCat)
        AddFunc.Invoke("Workflow's Next Milestone Activity", "Gets the next Milestone Activity in a Workflow.", "Workflow_NextMilestone", systemWorkflowCat)
        AddFunc.Invoke("Workflow's Forecast Relative To Baseline In Work Days", "Gets the number of work days between the Activities and Baseline Activities latest Forecasted Completion Date.", "Workflow_ForecastRelativeToBaselineInWorkDays", systemWorkflowCat)
        AddFunc.Invoke("Workflow's Maximum Baseline Activity Forecasted Completion Date", "Gets the maximum Forecasted Completion Date from the Workflow's Baseline Activities.", "Workflow_MaxBaselineActivityForecastedCompletionDate", systemWorkflowCat)
        ' The description speaks of True or False, but this entry is added through AddFunc, so it
        ' is a plain SystemFunction, like the true/false job entry above.
        AddFunc.Invoke("Workflow's Baseline On Time Value", "Gets True/False to indicate if a Workflow's Baseline is on time.", "Workflow_BaselineOnTime", systemWorkflowCat)
        ' Preferred vs Baseline completes the workflow group. Its name has no "Workflow's" prefix
        ' while the code keeps Workflow_.
        AddFunc.Invoke("Preferred vs Baseline", "Compares the latest Baseline Activity Preferred Completion date to the latest Activity Completion Date.", "Workflow_PreferredvsBaseline", systemWorkflowCat)

        ' The activity lookup runs after the workflow entries exist. Every activity entry,
        ' including the four cross-activity ones at the end, shares this one category object.
        Dim systemActivityCat As FunctionCategory = dictCategories?("System_Activity")

        ' [Activity1] stays in the name as literal text. Nothing in Load replaces it.
        AddFunc.Invoke("[Activity1]'s Workflow", "Gets the owning Workflow of an Activity", "Activity_Workflow", systemActivityCat)

        ' From here on, each activity entry's name starts with the literal [Activity1] text. The
        ' activity group adds 51 fixed entries in total.
        AddFunc.Invoke("[Activity1]'s N/A Flag", "Gets the N/A State of an Activity", "Activity_NotApplicable", systemActivityCat)

        ' Four start dates come first (booked, forecasted, actual, preferred), then four
        ' completion dates in a slightly different order.
        AddFunc.Invoke("[Activity1]'s Date - Booked Start", "Gets the Booked Start Date of an Activity.", "Activity_BookedStartDate", systemActivityCat)
        AddFunc.Invoke("[Activity1]'s Date - Forecasted Start", "Gets the Forecasted Start Date of an Activity.", "Activity_ForecastedStartDate", systemActivityCat)
        AddFunc.Invoke("[Activity1]'s Date - Start", "Gets the Start Date of an Activity.", "Activity_StartDate", systemActivityCat)
        AddFunc.Invoke("[Activity1]'s Date - Preferred Start", "Gets the Preferred Start Date of an Activity.", "Activity_PreferredStartDate", systemActivityCat)

        AddFunc.Invoke("[Activity1]'s Date - Forecasted Completion", "Gets the Forecasted Completion Date of an Activity.", "Activity_ForecastedCompletionDate", systemActivityCat)
        AddFunc.Invoke("[Activity1]'s Date - Booked Completion", "Gets the Booked Completion Date of an Activity.", "Activity_BookedCompletionDate", systemActivityCat)
        AddFunc.Invoke("[Activity1]'s Date - Completion", "Gets the Completion Date of an Activity.", "Activity_CompletionDate", systemActivityCat)
        AddFunc.Invoke("[Activity1]'s Date - Preferred Completion", "Gets the Preferred Completion Date of an Activity.", "Activity_PreferredCompletionDate", systemActivityCat)

        ' The N/A completion display entry's description combines the N/A state and the completion
        ' date. It is still one entry with one code.
        AddFunc.Invoke("[Activity1]'s Date - N/A Completion Display", "Gets the N/A'ed State OR the Completion Date of an Activity.", "Activity_NaCompletionDisplay", systemActivityCat)

        ' Baseline start and completion use codes with an extra Baseline_ segment, which sets them
        ' apart from the plain start and completion codes above.
        AddFunc.Invoke("[Activity1]'s Date - Baseline Start", "Gets the Start Date of an Activity's Baseline.", "Activity_Baseline_StartDate", systemActivityCat)
        AddFunc.Invoke("[Activity1]'s Date - Baseline Completion", "Gets the Completion Date of an Activity's Baseline.", "Activity_Baseline_CompletionDate", systemActivityCat)

        ' The service entry and its cost code come before the service provider block. Codes add
        ' one segment per step, such as Activity_Service_CostCode.
        AddFunc.Invoke("[Activity1]'s Service", "Gets the Service of an Activity.", "Activity_Service", systemActivityCat)
        AddFunc.Invoke("[Activity1]'s Service's Cost Code", "Gets the Cost Code of an Activity's Service.", "Activity_Service_CostCode", systemActivityCat)

        ' The service provider block has nine entries: the provider, three name forms, the
        ' single-line address, the phone number, and three primary-contact details.
        AddFunc.Invoke("[Activity1]'s Service Provider", "Gets the Service Provider of an Activity.", "Activity_ServiceProvider", systemActivityCat)
        AddFunc.Invoke("[Activity1]'s Service Provider's Name - Organisation", "Gets the Organisation Name of an Activity's Service Provider.", "Activity_ServiceProvider_OrganisationName", systemActivityCat)
        AddFunc.Invoke("[Activity1]'s Service Provider's Name - Trading As", "Gets the Trading As Name of an Activity's Service Provider.", "Activity_ServiceProvider_OrganisationTradingAsName", systemActivityCat)
        AddFunc.Invoke("[Activity1]'s Service Provider's Name - Preferred", "Gets the Preferred Name of an Activity's Service Provider.", "Activity_ServiceProvider_OrganisationPreferredName", systemActivityCat)
        AddFunc.Invoke("[Activity1]'s Service Provider's Single-Line Address", "Gets the Single Line Address of an Activity's Service Provider.", "Activity_ServiceProvider_SingleLineAddress", systemActivityCat)
        AddFunc.Invoke("[Activity1]'s Service Provider's Phone No", "Gets the Phone No of an Activity's Service Provider.", "Activity_ServiceProvider_WorkPhoneNo", systemActivityCat)
        AddFunc.Invoke("[Activity1]'s Service Provider's Primary Contact's Full Name", "Gets the Full Name of an Activity's Service Provider's Primary Contact.", "Activity_ServiceProvider_PrimaryContact_FullName", systemActivityCat)
        AddFunc.Invoke("[Activity1]'s Service Provider's Primary Contact's Email", "Gets the Email address of an Activity's Service Provider's Primary Contact.", "Activity_ServiceProvider_PrimaryContact_WorkEmail", systemActivityCat)
        AddFunc.Invoke("[Activity1]'s Service Provider's Primary Contact's Mobile No", "Gets the Mobile Phone number of an Activity's Service Provider's Primary Contact.", "Activity_ServiceProvider_PrimaryContact_MobileNo", systemActivityCat)

        AddFunc.Invoke("[Activity1]'s Stoppage Reason", "Gets the Stoppage Reason of a Stoppage Activity.", "Activity_StoppageReason", systemActivityCat)

        ' The user block has five entries: the assigned user, then full, first and last names and
        ' the work email.
        AddFunc.Invoke("[Activity1]'s User", "Gets the User assigned to an Activity.", "Activity_User", systemActivityCat)
        AddFunc.Invoke("[Activity1]'s User's Full Name", "Gets the Full Name of the User assigned to an Activity.", "Activity_User_FullName", systemActivityCat)
        AddFunc.Invoke("[Activity1]'s User's First Name", "Gets the First Name of the User assigned to an Activity.", "Activity_User_FirstName", systemActivityCat)
        AddFunc.Invoke("[Activity1]'s User's Surname", "Gets the Surname of the User assigned to an Activity.", "Activity_User_Surname", systemActivityCat)
        AddFunc.Invoke("[Activity1]'s User's Email", "Gets the Email of the User assigned to an Activity.", "Activity_User_WorkEmail", systemActivityCat)

        ' Ten general activity entries run from the days until preferred completion down to the
        ' owning job.
        AddFunc.Invoke("[Activity1]'s Days Until Preferred Completion", "Gets the No. of Work Days until this Activity is expected to be Completed.", "Activity_DaysUntilPreferredCompletion", systemActivityCat)
        AddFunc.Invoke("[Activity1]'s Description", "Gets the Description of an Activity.", "Activity_Description", systemActivityCat)
        AddFunc.Invoke("[Activity1]'s Work Day Duration", "Gets the Work Day Duration of an Activity.", "Activity_Duration", systemActivityCat)
        AddFunc.Invoke("[Activity1]'s Milestone Flag", "Gets the Milestone flag on an Activity.", "Activity_Milestone", systemActivityCat)
        AddFunc.Invoke("[Activity1]'s Offset", "Gets the Offset of an Activity.", "Activity_Offset", systemActivityCat)
        AddFunc.Invoke("[Activity1]'s Sequence No", "Gets the Sequence No of an Activity.", "Activity_SequenceNo", systemActivityCat)
        AddFunc.Invoke("[Activity1]'s Service Type", "Gets the Service Type of an Activity.", "Activity_ServiceType_Description", systemActivityCat)
        AddFunc.Invoke("[Activity1]'s Total Calendar Days", "Gets the Total Calendar Days of an Activity.", "Activity_TotalCalendarDays", systemActivityCat)
        AddFunc.Invoke("[Activity1]'s Total Work Days", "Gets the Total Work Days of an Activity.", "Activity_TotalWorkDays", systemActivityCat)
        AddFunc.Invoke("[Activity1]'s Job", "Gets the Job to which the Activity belongs.", "Activity_Job", systemActivityCat)

        ' The arguments are just spread over several lines. This is an ordinary AddFunc call in
        ' the same order as the one-line calls.
        AddFunc.Invoke("[Activity1]'s Databuild Order Information",
                       "Associated Activity Databuild Order Numbers, comma separated.",
                       "Activity_DatabuildOrderInformation",
                       systemActivityCat)

        ' Is Complete and Not N/A'd, and the plain Is Complete below, both go through AddFunc, so
        ' neither is a BooleanFunction.
        AddFunc.Invoke("[Activity1] Is Complete and Not N/A'd",
                       "Associated Activity is Complete and Not N/A'd.",
                       "Activity_IsCompleteNotNAd",
                       systemActivityCat)

        AddFunc.Invoke("[Activity1] Is Complete", "Gets the Completion status of an Activity.", "Activity_IsComplete", systemActivityCat)

        ' These two latest-message entries carry no subject suggestions, matching the job pair.
        AddFunc.Invoke("[Activity1]'s latest Message body by creation Date/Time", "Gets the body of the last created Message on the Activity.", "Activity_LatestCreatedMessage", systemActivityCat)
        AddFunc.Invoke("[Activity1]'s latest Message creation Date/Time", "Gets the creation Date/Time of the last created Message on the Activity.", "Activity_LatestCreatedMessageDateTime", systemActivityCat)

        ' Activity functions take their suggestions from GetActivitySubjects, not the job
        ' subjects, so the two lists can differ.
        AddFunc.
            Invoke("[Activity1]'s latest Message body by creation Date/Time with a given Subject",
                   "Gets the body of the last created Message on the Activity with a given Subject.",
                   "Activity_LatestCreatedMessageWithSubject", systemActivityCat).
            m_StringSuggestions.AddRange(Message.Options.GetActivitySubjects())

        ' The date-time variant calls GetActivitySubjects a second time, just as the job pair
        ' calls GetJobSubjects twice.
        AddFunc.
            Invoke("[Activity1]'s latest Message Creation Date/Time with a given Subject",
                   "Gets the Creation Date of the last created Message on the Activity with a given Subject.",
                   "Activity_LatestCreatedMessageWithSubjectDateTime", systemActivityCat).
            m_StringSuggestions.AddRange(Message.Options.GetActivitySubjects())

        ' These four functions, unlike the ones above, have no [Activity1] in their names.
        ' Each one gets m_CanBeReferencedByCustomFunctions and
        ' m_IsActivitySearchMethodRelevent set to False. SystemFunction is a class, so setting
        ' fields on the instance AddFunc returned changes the entry already in
        ' systemFunctions.
        Dim latestCompletedActivityDateFunction As SystemFunction = AddFunc.Invoke("Latest Completed Activity Date", "Gets the Completion Date from the latest Completed Activity.", "Activity_LatestCompletedActivityDate", systemActivityCat)
        ' Setting the flag after AddFunc returns is enough, because the list holds this same
        ' object. The [Activity1] entries above keep whatever values the constructor left in these
        ' fields.
        latestCompletedActivityDateFunction.m_CanBeReferencedByCustomFunctions = False
        latestCompletedActivityDateFunction.m_IsActivitySearchMethodRelevent = False
        ' The name function follows the date function and gets the same two flag assignments
        ' straight after it is created.
        Dim latestCompletedActivityNameFunction As SystemFunction = AddFunc.Invoke("Latest Completed Activity Name", "Gets the Name from the latest Completed Activity.", "Activity_LatestCompletedActivityName", systemActivityCat)
        latestCompletedActivityNameFunction.m_CanBeReferencedByCustomFunctions = False
        latestCompletedActivityNameFunction.m_IsActivitySearchMethodRelevent = False

        ' Same two flags as the latest-completed pair. All four cross-activity entries are set
        ' the same way, and a new one of that kind would need both assignments too.
        Dim earliestCompletedActivityDateFunction As SystemFunction = AddFunc.Invoke("Earliest Completed Activity Date", "Gets the Completion Date from the earliest Completed Activity.", "Activity_EarliestCompletedActivityDate", systemActivityCat)
        ' The earliest pair is set up exactly like the latest pair. Leaving out either assignment
        ' would leave that field as the constructor left it.
        earliestCompletedActivityDateFunction.m_CanBeReferencedByCustomFunctions = False
        earliestCompletedActivityDateFunction.m_IsActivitySearchMethodRelevent = False
        Dim earliestCompletedActivityNameFunction As SystemFunction = AddFunc.Invoke("Earliest Completed Activity Name", "Gets the Name from the earliest Completed Activity.", "Activity_EarliestCompletedActivityName", systemActivityCat)
        earliestCompletedActivityNameFunction.m_CanBeReferencedByCustomFunctions = False
        earliestCompletedActivityNameFunction.m_IsActivitySearchMethodRelevent = False

        ' The contact lookup follows the activity group. Any failure here still discards every
        ' entry built so far.
        Dim systemContactCat As FunctionCategory = dictCategories?("System_Contact")

        ' Assigned categories is the only contact entry outside the salesperson block.
        AddFunc.Invoke("Contact's Assigned Categories", "Gets the Contact's Assigned Categories", "Contact_AssignedCategories", systemContactCat)

        ' The salesperson block has twelve entries: the salesperson, then eleven details. These
        ' match the User_ group's twelve except for fax, in a different order and with
        ' Contact_Salesperson codes.
        AddFunc.Invoke("Contact's Salesperson", "Gets the Salesperson", "Contact_Salesperson", systemContactCat)
        AddFunc.Invoke("Contact's Salesperson's Work Logon Name", "Gets the Salesperson's Logon Name", "Contact_SalespersonLogonName", systemContactCat)
        AddFunc.Invoke("Contact's Salesperson's Work Full Name", "Gets the Salesperson's Full Name", "Contact_SalespersonFullName", systemContactCat)
        AddFunc.Invoke("Contact's Salesperson's Work First Name", "Gets the Salesperson's First Name", "Contact_SalespersonFirstName", systemContactCat)
        AddFunc.Invoke("Contact's Salesperson's Work Surname", "Gets the Salesperson's Surname", "Contact_SalespersonSurname", systemContactCat)
        AddFunc.Invoke("Contact's Salesperson's Work Job Description", "Gets the Salesperson's Job Description", "Contact_SalespersonJobDescription", systemContactCat)
        ' The label repeats "Work" where the code ends in
        ' SalespersonWorkPrimaryCommunicationValue. Only display text is affected, and the code
        ' follows the same suffix as the user group.
        AddFunc.Invoke("Contact's Salesperson's Work Work Primary Communication Value", "Gets the Salesperson's Work Primary Communication", "Contact_SalespersonWorkPrimaryCommunicationValue", systemContactCat)
        AddFunc.Invoke("Contact's Salesperson's Work Direct Number", "Gets the Salesperson's Work Direct Number", "Contact_SalespersonWorkDirectNumber", systemContactCat)
        AddFunc.Invoke("Contact's Salesperson's Work Mobile", "Gets the Salesperson's Work Mobile", "Contact_SalespersonWorkMobile", systemContactCat)
        AddFunc.Invoke("Contact's Salesperson's Work Email", "Gets the Salesperson's Work Email", "Contact_SalespersonWorkEmail", systemContactCat)
        AddFunc.Invoke("Contact's Salesperson's Work Phone", "Gets the Salesperson's Work Phone", "Contact_SalespersonWorkPhone", systemContactCat)
        AddFunc.Invoke("Contact's Salesperson's Manager", "Gets the Salesperon's Manager", "Contact_SalespersonManager", systemContactCat)

        ' The client lookup is followed at once by the first client entry, which uses the code
        ' Client_OrganisationName even though the label says Name.
        Dim systemClientCat As FunctionCategory = dictCategories?("System_Client")
        AddFunc.Invoke("Client's Name", "Gets the Name of a Client.", "Client_OrganisationName", systemClientCat)
        AddFunc.Invoke("Client's Mobile Number", "Gets the Mobile Number", "Client_MobileNumber", systemClientCat)
        ' Label, instructions and code are passed exactly as typed. Load makes no spacing or
        ' wording changes to any text it receives.
        AddFunc.Invoke("Client's Phone Number", "Gets thePhone Number", "Client_PhoneNumber", systemClientCat)
        AddFunc.Invoke("Client's Direct Number", "Gets the Direct Number", "Client_DirectNumber", systemClientCat)
        AddFunc.Invoke("Client's Fax Number", "Gets the Fax Number", "Client_FaxNumber", systemClientCat)
        AddFunc.Invoke("Client's Email", "Gets the Email", "Client_Email", systemClientCat)
        ' The name and description take VocabularyCustomisation.Abn.Term at the moment Load
        ' runs. A changed term therefore appears only in catalogues loaded afterwards. The
        ' code Client_ABN stays the same whatever the term is.
        AddFunc.Invoke($"Client's {VocabularyCustomisation.Abn.Term}", $"Gets the {VocabularyCustomisation.Abn.Term} of a Client.", "Client_ABN", systemClientCat)
        ' URL and primary communication entries sit between the ABN entry and the address block.
        AddFunc.Invoke("Client's Url", "Gets the URL", "Client_Url", systemClientCat)
        AddFunc.Invoke("Client's Primary Communication", "Gets the Primary Communication", "Client_PrimaryCommunication", systemClientCat)
        AddFunc.Invoke("Client's Primary Communication Value", "Gets the Primary Communication Value", "Client_PrimaryCommunicationValue", systemClientCat)
        ' The client address block lists multi-line before single-line, the reverse of the job and
        ' person blocks, and ends with the map URL. It holds fifteen entries.
        AddFunc.Invoke("Client's Address - Multi line Complete", "Gets the Complete Address of a Client.", "Client_MultilineAddress", systemClientCat)
        AddFunc.Invoke("Client's Address - Single line Complete", "Gets the Complete Address of a Client.", "Client_SingleLineAddress", systemClientCat)
        AddFunc.Invoke("Client's Address - Lot Number", "Gets the Lot Number of a Client.", "Client_LotNumber", systemClientCat)
        AddFunc.Invoke("Client's Address - DP Lot Number", "Gets the DP Lot Number of a Client.", "Client_DpLotNumber", systemClientCat)
        AddFunc.Invoke("Client's Address - Block Number", "Gets the Block Number of a Client.", "Client_BlockNumber", systemClientCat)
        AddFunc.Invoke("Client's Address - Section Number", "Gets the Section Number of a Client.", "Client_SectionNumber", systemClientCat)
        AddFunc.Invoke("Client's Address - PO Box Number", "Gets the PO Box Number of a Client.", "Client_PoBoxNumber", systemClientCat)
        AddFunc.Invoke("Client's Address - Property Name", "Gets the Property Name of a Client.", "Client_PropertyName", systemClientCat)
        AddFunc.Invoke("Client's Address - Line 1", "Gets the Address Line 1 of a Client.", "Client_Address1", systemClientCat)
        AddFunc.Invoke("Client's Address - Line 2", "Gets the Address Line 2 of a Client.", "Client_Address2", systemClientCat)
        AddFunc.Invoke("Client's Address - Suburb", "Gets the Suburb of a Client.", "Client_Suburb", systemClientCat)
        AddFunc.Invoke("Client's Address - State", "Gets the State of a Client.", "Client_State", systemClientCat)
        AddFunc.Invoke("Client's Address - Postcode", "Gets the Postcode of a Client.", "Client_Postcode", systemClientCat)
        AddFunc.Invoke("Client's Address - Country", "Gets the Country of a Client.", "Client_Country", systemClientCat)
        AddFunc.Invoke("Client's Address - Google Maps URL", "Gets the Google Maps URL of a Client.", "Client_GoogleMapsUrl", systemClientCat)
        ' The postal address block repeats the fifteen address fields with Client_Postal codes,
        ' multi-line first again.
        AddFunc.Invoke("Client's Postal Address - Multi line Complete", "Gets the Complete Address of a Client.", "Client_PostalMultilineAddress", systemClientCat)
        AddFunc.Invoke("Client's Postal Address - Single line Complete", "Gets the Complete Address of a Client.", "Client_PostalSingleLineAddress", systemClientCat)
        AddFunc.Invoke("Client's Postal Address - Lot Number", "Gets the Lot Number of a Client.", "Client_PostalLotNumber", systemClientCat)
        AddFunc.Invoke("Client's Postal Address - DP Lot Number", "Gets the DP Lot Number of a Client.", "Client_PostalDpLotNumber", systemClientCat)
        AddFunc.Invoke("Client's Postal Address - Block Number", "Gets the Block Number of a Client.", "Client_PostalBlockNumber", systemClientCat)
        AddFunc.Invoke("Client's Postal Address - Section Number", "Gets the Section Number of a Client.", "Client_PostalSectionNumber", systemClientCat)
        AddFunc.Invoke("Client's Postal Address - PO Box Number", "Gets the PO Box Number of a Client.", "Client_PostalPoBoxNumber", systemClientCat)
        AddFunc.Invoke("Client's Postal Address - Property Name", "Gets the Property Name of a Client.", "Client_PostalPropertyName", systemClientCat)
        AddFunc.Invoke("Client's Postal Address - Line 1", "Gets the Address Line 1 of a Client.", "Client_PostalAddress1", systemClientCat)
        AddFunc.Invoke("Client's Postal Address - Line 2", "Gets the Address Line 2 of a Client.", "Client_PostalAddress2", systemClientCat)
        AddFunc.Invoke("Client's Postal Address - Suburb", "Gets the Suburb of a Client.", "Client_PostalSuburb", systemClientCat)
        AddFunc.Invoke("Client's Postal Address - State", "Gets the State of a Client.", "Client_PostalState", systemClientCat)
        AddFunc.Invoke("Client's Postal Address - Postcode", "Gets the Postcode of a Client.", "Client_PostalPostcode", systemClientCat)
        AddFunc.Invoke("Client's Postal Address - Country", "Gets the Country of a Client.", "Client_PostalCountry", systemClientCat)
        AddFunc.Invoke("Client's Postal Address - Google Maps URL", "Gets the Google Maps URL of a Client.", "Client_PostalGoogleMapsUrl", systemClientCat)
        ' The primary contact block has fifteen entries: the contact itself, then fourteen
        ' personal and work details, with Client_PrimaryContact_ codes.
        AddFunc.Invoke("Client's Primary Contact", "Gets the Primary Contact in a Client", "Client_PrimaryContact", systemClientCat)
        AddFunc.Invoke("Client's Primary Contact's First Name", "Gets the First Name of the Primary Contact in a Client.", "Client_PrimaryContact_FirstName", systemClientCat)
        AddFunc.Invoke("Client's Primary Contact's Last Name", "Gets the Last Name of the Primary Contact in a Client.", "Client_PrimaryContact_LastName", systemClientCat)
        AddFunc.Invoke("Client's Primary Contact's Full Name", "Gets the Full Name of the Primary Contact in a Client.", "Client_PrimaryContact_FullName", systemClientCat)
        AddFunc.Invoke("Client's Primary Contact's Personal Phone Number", "Gets the Personal Phone Number of the Primary Contact in a Client.", "Client_PrimaryContact_PersonalPhone", systemClientCat)
        AddFunc.Invoke("Client's Primary Contact's Personal Mobile Number", "Gets the Personal Mobile Number of the Primary Contact in a Client.", "Client_PrimaryContact_PersonalMobile", systemClientCat)
        AddFunc.Invoke("Client's Primary Contact's Personal Fax Number", "Gets the Personal Fax Number of the Primary Contact in a Client.", "Client_PrimaryContact_PersonalFax", systemClientCat)
        AddFunc.Invoke("Client's Primary Contact's Personal Email Address", "Gets the Personal Email Address of the Primary Contact in a Client.", "Client_PrimaryContact_PersonalEmail", systemClientCat)
        AddFunc.Invoke("Client's Primary Contact's Work Company Name", "Gets the Company Name of the Primary Contact in a Client.", "Client_PrimaryContact_WorkCompanyName", systemClientCat)
        AddFunc.Invoke("Client's Primary Contact's Work Job Description", "Gets the Job Description of the Primary Contact in a Client.", "Client_PrimaryContact_WorkJobDescription", systemClientCat)
        AddFunc.Invoke("Client's Primary Contact's Work Phone Number", "Gets the Work Phone Number of the Primary Contact in a Client.", "Client_PrimaryContact_WorkPhone", systemClientCat)
        AddFunc.Invoke("Client's Primary Contact's Work Direct Number", "Gets the Work Direct Number of the Primary Contact in a Client.", "Client_PrimaryContact_WorkDirect", systemClientCat)
        AddFunc.Invoke("Client's Primary Contact's Work Mobile Number", "Gets the Work Mobile Number of the Primary Contact in a Client.", "Client_PrimaryContact_WorkMobile", systemClientCat)
        AddFunc.Invoke("Client's Primary Contact's Work Fax Number", "Gets the Work Fax Number of the Primary Contact in a Client.", "Client_PrimaryContact_WorkFax", systemClientCat)
        AddFunc.Invoke("Client's Primary Contact's Work Email Address", "Gets the Work Email Address of the Primary Contact in a Client.", "Client_PrimaryContact_WorkEmail", systemClientCat)

        ' A Nothing client makes the lambda return the text "No Client" rather than Nothing or
        ' a Client.
        AddCustomFieldFunctionsToList(Of Client) _
            (CustomControl.GetClientCustomControlRegion(sqlConn, sqlTrans),
             "Client's <Label>",
             "Gets the <Label> of a Client.",
             CLIENT_CUSTOM_FIELD_CODE_TEMPLATE,
             Function(c As Client) As Object
                 ' The lambda is declared As Object so either the Client or a String can come
                 ' back. The client and service provider lambdas below use the same pattern.
                 If c Is Nothing Then Return "No Client"
                 ' For a real client, the client itself is returned, so the Client region's fields
                 ' are read from the client and not from a contact.
                 Return c
             End Function, systemClientCat, systemFunctions)

        ' A client's contacts are Person records, so their custom fields come from the Person
        ' region, read again here for this set. The lambda steps from the client to its
        ' primary contact.
        AddCustomFieldFunctionsToList(Of Client) _
            (CustomControl.GetPersonCustomControlRegion(sqlConn, sqlTrans),
             "Client's Primary Contact's <Label>",
             "Gets the <Label> of a Client's Primary Contact.",
             CLIENT_PRIMARY_CONTACT_CUSTOM_FIELD_CODE_TEMPLATE,
             Function(c As Client) As Object
                 ' The two texts tell a missing client apart from a client that has no primary
                 ' contact.
                 If c Is Nothing Then Return "No Client"
                 ' GetPrimaryContact can return Nothing, which is checked on the next line.
                 Dim primaryContact As Person = c.GetPrimaryContact()
                 ' A client whose GetPrimaryContact gives Nothing yields "No Primary Contact". A
                 ' Nothing client never reaches GetPrimaryContact, because the check above has
                 ' already returned, so c is never dereferenced when it is Nothing.
                 If primaryContact Is Nothing Then Return "No Primary Contact"

                 ' The result is a Person rather than the Client, which matches the Person region
                 ' passed as the first argument of this call.
                 Return primaryContact
             End Function, systemClientCat, systemFunctions)

        ' --- [START] Secondary Contact ---------------------------------------
        AddFunc.Invoke("Client's Secondary Contact", "Gets the secondary Contact in a Client.", "Client_SecondaryContact", systemClientCat)
        ' The thirteen details after the secondary contact entry match the primary contact block's
        ' order, except that there is no Work Job Description gap. Each code uses the
        ' Client_SecondaryContact_ prefix.
        AddFunc.Invoke("Client's Secondary Contact's First Name", "Gets the First Name of the Secondary Contact in a Client.", "Client_SecondaryContact_FirstName", systemClientCat)
        AddFunc.Invoke("Client's Secondary Contact's Last Name", "Gets the Last Name of the Secondary Contact in a Client.", "Client_SecondaryContact_LastName", systemClientCat)
        AddFunc.Invoke("Client's Secondary Contact's Full Name", "Gets the Full Name of the Secondary Contact in a Client.", "Client_SecondaryContact_FullName", systemClientCat)
        AddFunc.Invoke("Client's Secondary Contact's Personal Phone Number", "Gets the Personal Phone Number of the Secondary Contact in a Client.", "Client_SecondaryContact_PersonalPhone", systemClientCat)
        AddFunc.Invoke("Client's Secondary Contact's Personal Mobile Number", "Gets the Personal Mobile Number of the Secondary Contact in a Client.", "Client_SecondaryContact_PersonalMobile", systemClientCat)
        AddFunc.Invoke("Client's Secondary Contact's Personal Fax Number", "Gets the Personal Fax Number of the Secondary Contact in a Client.", "Client_SecondaryContact_PersonalFax", systemClientCat)
        AddFunc.Invoke("Client's Secondary Contact's Personal Email Address", "Gets the Personal Email Address of the Secondary Contact in a Client.", "Client_SecondaryContact_PersonalEmail", systemClientCat)
        AddFunc.Invoke("Client's Secondary Contact's Work Company Name", "Gets the Company Name of the Secondary Contact in a Client.", "Client_SecondaryContact_WorkCompanyName", systemClientCat)
        AddFunc.Invoke("Client's Secondary Contact's Work Job Description", "Gets the Job Description of the Secondary Contact in a Client.", "Client_SecondaryContact_WorkJobDescription", systemClientCat)
        AddFunc.Invoke("Client's Secondary Contact's Work Phone Number", "Gets the Work Phone Number of the Secondary Contact in a Client.", "Client_SecondaryContact_WorkPhone", systemClientCat)
        AddFunc.Invoke("Client's Secondary Contact's Work Direct Number", "Gets the Work Direct Number of the Secondary Contact in a Client.", "Client_SecondaryContact_WorkDirect", systemClientCat)
        AddFunc.Invoke("Client's Secondary Contact's Work Mobile Number", "Gets the Work Mobile Number of the Secondary Contact in a Client.", "Client_SecondaryContact_WorkMobile", systemClientCat)
        AddFunc.Invoke("Client's Secondary Contact's Work Fax Number", "Gets the Work Fax Number of the Secondary Contact in a Client.", "Client_SecondaryContact_WorkFax", systemClientCat)
        AddFunc.Invoke("Client's Secondary Contact's Work Email Address", "Gets the Work Email Address of the Secondary Contact in a Client.", "Client_SecondaryContact_WorkEmail", systemClientCat)

        ' Same shape as the primary contact set, reading the Person region once more and
        ' stepping to the secondary contact instead.
        AddCustomFieldFunctionsToList(Of Client) _
            (CustomControl.GetPersonCustomControlRegion(sqlConn, sqlTrans),
             "Client's Secondary Contact's <Label>",
             "Gets the <Label> of a Client's Secondary Contact.",
             CLIENT_SECONDARY_CONTACT_FIELD_CODE_TEMPLATE,
             Function(c As Client) As Object
                 ' As with the primary contact set, the Nothing check on the client comes before
                 ' any call on it.
                 If c Is Nothing Then Return "No Client"
                 ' GetSecondaryContact can return Nothing, which is checked on the next line.
                 Dim secondaryContact As Person = c.GetSecondaryContact()
                 ' A client with no secondary contact yields "No Secondary Contact", which differs
                 ' from the primary contact's text, so the two results can be told apart by value.
                 If secondaryContact Is Nothing Then Return "No Secondary Contact"

                 ' The secondary contact is a Person, matching the Person region read for this
                 ' set.
                 Return secondaryContact
             End Function, systemClientCat, systemFunctions)
        ' --- [END] Secondary Contact ---------------------------------------

        AddFunc.Invoke("Client's Creation Date", "Gets the Client's Creation Date.", "Client_CreationDate", systemClientCat)
        ' Creation date and created-by are separate entries. The created-by description names the
        ' creating user.
        AddFunc.Invoke("Client's Created By", "Gets the name of the User who created this Client.", "Client_CreatedBy", systemClientCat)
        AddFunc.Invoke("Client's Referral Source", "Gets the Referral Source of a Client.", "Client_ReferralSource", systemClientCat)
        ' The client code and the external code below are separate entries with different codes.
        AddFunc.Invoke("Client's Client Code", "Gets the Client Code of a Client.", "Client_ClientCode", systemClientCat)

        AddFunc.Invoke("Client's Databuild Code", "Gets the Databuild Code of a Client.", "Client_DatabuildCode", systemClientCat)

        ' The label says Special Note but the code is Client_Comment. Label and code stay
        ' independent, as everywhere in this method.
        AddFunc.Invoke("Client's Special Note", "Gets the Special Note of a Client.", "Client_Comment", systemClientCat)

        ' The service provider lookup also gives the category later passed to every statutory
        ' requirement function, so all of them land in this group.
        Dim systemServiceProviderCat As FunctionCategory = dictCategories?("System_ServiceProvider")

        ' [ClassAlias] stays in the name and description as literal text. Nothing in Load
        ' replaces it.
        AddFunc.Invoke("Service Provider's [ClassAlias] Name", "Gets the [ClassAlias] Name of a Service Provider.", "ServiceProvider_OrganisationName", systemServiceProviderCat)
        ' Trading As and Preferred names have no [ClassAlias] text, unlike the name and code
        ' entries around them.
        AddFunc.Invoke("Service Provider's Trading As Name", "Gets the Trading As Name of a Service Provider.", "ServiceProvider_OrganisationTradingAsName", systemServiceProviderCat)
        AddFunc.Invoke("Service Provider's Preferred Name", "Gets the Preferred Name of a Service Provider.", "ServiceProvider_OrganisationPreferredName", systemServiceProviderCat)

        AddFunc.Invoke("Service Provider's Multi Line Address", "Gets the Single Line Address of a Service Provider.", "ServiceProvider_MultiAddress", systemServiceProviderCat)
        AddFunc.Invoke("Service Provider's Single Line Address", "Gets the Single Line Address of a Service Provider.", "ServiceProvider_SingleLineAddress", systemServiceProviderCat)
        ' Each address part is its own entry, running from lot number down to the map URL, with
        ' ServiceProvider_ codes.
        AddFunc.Invoke("Service Provider's Lot Number", "Gets the Lot Number of a Service Provider.", "ServiceProvider_LotNumber", systemServiceProviderCat)
        AddFunc.Invoke("Service Provider's DP Lot Number", "Gets the DP Lot Number of a Service Provider.", "ServiceProvider_DpLotNumber", systemServiceProviderCat)
        AddFunc.Invoke("Service Provider's Block Number", "Gets the Block Number of a Service Provider.", "ServiceProvider_BlockNumber", systemServiceProviderCat)
        AddFunc.Invoke("Service Provider's Section Number", "Gets the Section Number of a Service Provider.", "ServiceProvider_SectionNumber", systemServiceProviderCat)
        AddFunc.Invoke("Service Provider's PO Box Number", "Gets the PO Box Number of a Service Provider.", "ServiceProvider_PoBoxNumber", systemServiceProviderCat)
        AddFunc.Invoke("Service Provider's Property Name", "Gets the Property Name of a Service Provider.", "ServiceProvider_PropertyName", systemServiceProviderCat)

        ' Address lines, suburb, state, postcode, country and map URL continue the address block.
        AddFunc.Invoke("Service Provider's Address 1", "Gets the Address 1 of a Service Provider.", "ServiceProvider_Address1", systemServiceProviderCat)
        AddFunc.Invoke("Service Provider's Address 2", "Gets the Address 2 of a Service Provider.", "ServiceProvider_Address2", systemServiceProviderCat)
        AddFunc.Invoke("Service Provider's Suburb", "Gets the Suburb of a Service Provider.", "ServiceProvider_Suburb", systemServiceProviderCat)
        AddFunc.Invoke("Service Provider's State", "Gets the State of a Service Provider.", "ServiceProvider_State", systemServiceProviderCat)
        AddFunc.Invoke("Service Provider's Postcode", "Gets the Postcode of a Service Provider.", "ServiceProvider_Postcode", systemServiceProviderCat)
        AddFunc.Invoke("Service Provider's Country", "Gets the Service Provider's Country of a Service Provider.", "ServiceProvider_Country", systemServiceProviderCat)
        AddFunc.Invoke("Service Provider's Google Maps URL", "Gets the Google Maps URL of a Service Provider.", "ServiceProvider_GoogleMapsUrl", systemServiceProviderCat)

        ' Phone, fax, licence numbers and ABN are the provider's fixed contact and registration
        ' entries before the code entry.
        AddFunc.Invoke("Service Provider's Phone Number", "Gets the Phone Number of a Service Provider.", "ServiceProvider_WorkPhoneNo", systemServiceProviderCat)
        AddFunc.Invoke("Service Provider's Fax Number", "Gets the Fax Number of a Service Provider.", "ServiceProvider_WorkFaxNo", systemServiceProviderCat)
        AddFunc.Invoke("Service Provider's License Number", "Gets the License Number 1 of a Service Provider.", "ServiceProvider_LicenseNo", systemServiceProviderCat)
        AddFunc.Invoke("Service Provider's License Number", "Gets the License Number 2 of a Service Provider.", "ServiceProvider_LicenseNo2", systemServiceProviderCat)
        AddFunc.Invoke("Service Provider's ABN", $"Gets the {VocabularyCustomisation.Abn.Term} of a Service Provider.", "ServiceProvider_ABN", systemServiceProviderCat)

        ' The code entry is the last fixed provider entry before the provider's own custom field
        ' set.
        AddFunc.Invoke("Service Provider's [ClassAlias] Code", "Gets the [ClassAlias] Code of a Service Provider.", "ServiceProvider_EntityCode", systemServiceProviderCat)

        ' Service provider custom fields are read from the provider itself.
        AddCustomFieldFunctionsToList(Of ServiceProvider) _
            (CustomControl.GetServiceProviderCustomControlRegion(sqlConn, sqlTrans),
             "Service Provider's <Label>",
             "Gets the <Label> of a Service Provider.",
             SERVICE_PROVIDER_FIELD_CODE_TEMPLATE,
             Function(sp As ServiceProvider) As Object
                 ' The provider is returned unchanged, and a Nothing provider passes through as
                 ' Nothing, as in the job lambda. Only the contact lambda below substitutes text.
                 Return sp
             End Function, systemServiceProviderCat, systemFunctions)
        ' --- Service Provider's Primary Contact ---------------------------------------
        AddFunc.Invoke("Service Provider's Primary Contact", "Gets the Primary Contact of a Service Provider.", "ServiceProvider_PrimaryContact", systemServiceProviderCat)

        ' Primary contact fields for a service provider also come from the Person region. The
        ' lambda steps from the provider to its primary contact.
        AddCustomFieldFunctionsToList(Of ServiceProvider) _
            (CustomControl.GetPersonCustomControlRegion(sqlConn, sqlTrans),
             "Service Provider's Primary Contact's <Label>",
             "Gets the <Label> of a Service Provider's Primary Contact.",
             SERVICE_PROVIDER_PRIMARY_CONTACT_CUSTOM_FIELD_CODE_TEMPLATE,
             Function(sp As ServiceProvider) As Object
                 ' The two texts tell a missing service provider apart from a provider that
                 ' has no primary contact.
                 If sp Is Nothing Then Return "No Service Provider"
                 ' sp is known not to be Nothing here, because the check above has already
                 ' returned in that case.
                 Dim primaryContact As Person = sp.GetPrimaryContact()
                 ' A provider with no primary contact yields "No Primary Contact", the same text
                 ' the client primary contact lambda uses.
                 If primaryContact Is Nothing Then Return "No Primary Contact"

                 ' A Person is returned, matching the Person region passed for this set.
                 Return primaryContact
             End Function, systemServiceProviderCat, systemFunctions)

        ' The lambda adds each entry straight to systemFunctions, bypassing AddFunc. Its category
        ' is always the service provider category captured when the lambda was made, whatever
        ' requirement is passed.
        Dim s_StatutoryRequirementsFunctionDelegate = Sub(requirement As Code, descriptor As BusinessEntityPropertyDescriptor) systemFunctions.Add(New StatutoryRequirementFunction(requirement, descriptor, systemServiceProviderCat))
        ' Each statutory requirement in the shared domain is passed to the delegate above
        ' once per descriptor, in this order: expiry date, comment, company, policy number. An
        ' empty domain makes no calls.
        For Each statutoryRequirement In s_StatutoryRequirementsDomain
            ' With three requirements in the domain this loop adds twelve entries: expiry,
            ' comment, company and policy number for the first requirement, then the same four for
            ' the second, then for the third.
            s_StatutoryRequirementsFunctionDelegate(statutoryRequirement, ServiceProvider.StatutoryRequirement.ExpiryDateDescriptor)
            ' Each call creates a new StatutoryRequirementFunction, so the same requirement
            ' appears in four separate entries, one per descriptor.
            s_StatutoryRequirementsFunctionDelegate(statutoryRequirement, ServiceProvider.StatutoryRequirement.CommentDescriptor)
            ' The company descriptor comes third for every requirement, so the entries are grouped
            ' by requirement, not by descriptor.
            s_StatutoryRequirementsFunctionDelegate(statutoryRequirement, ServiceProvider.StatutoryRequirement.CompanyDescriptor)
            ' Policy number closes the set of four. Adding another descriptor here would add one
            ' more entry for every requirement in the domain.
            s_StatutoryRequirementsFunctionDelegate(statutoryRequirement, ServiceProvider.StatutoryRequirement.PolicyNumberDescriptor)
        Next

        ' The job variation lookup runs after the statutory loop, so its key is checked only once
        ' every service provider entry exists.
        Dim systemJobVariationCat As FunctionCategory = dictCategories?("System_JobVariation")

        ' The job variation group adds 21 entries, from the variation number down to the workflow
        ' status of the variation's job.
        AddFunc.Invoke("Job Variation's Variation Number", "Gets the Variation Number of a Job Variation.", "JobVariation_VariationNumber", systemJobVariationCat)
        AddFunc.Invoke("Job Variation's Reference", "Gets the Reference of a Job Variation.", "JobVariation_Reference", systemJobVariationCat)
        AddFunc.Invoke("Job Variation's Summary", "Gets the Summary of a Job Variation.", "JobVariation_Summary", systemJobVariationCat)
        AddFunc.Invoke("Job Variation's Approval State", "Gets the Approval State of a Job Variation.", "JobVariation_ApprovalState", systemJobVariationCat)
        AddFunc.Invoke("Job Variation's Reason", "Gets the Reason of a Job Variation.", "JobVariation_Reason", systemJobVariationCat)
        ' The five pricing entries run cost, mark-up percentage, mark-up cost, GST value and final
        ' cost. Each is a separate code, and none is computed here.
        AddFunc.Invoke("Job Variation's Pricing - Cost Excluding GST", "Gets the Cost (excluding GST) of a Job Variation.", "JobVariation_CostExGST", systemJobVariationCat)
        AddFunc.Invoke("Job Variation's Pricing - Mark-Up Percentage", "Gets the Mark-Up Percentage of a Job Variation.", "JobVariation_MarkUpPercentage", systemJobVariationCat)
        AddFunc.Invoke("Job Variation's Pricing - Mark Up Cost Ex GST", "Gets the Mark-Up Cost (excluding GST) of a Job Variation.", "JobVariation_MarkUpCostExGst", systemJobVariationCat)
        AddFunc.Invoke("Job Variation's Pricing - GST Dollar Value", "Gets the GST Dollar Value of a Job Variation.", "JobVariation_GST", systemJobVariationCat)
        AddFunc.Invoke("Job Variation's Pricing - Final Cost Including GST", "Gets the Final Cost (including GST) of a Job Variation.", "JobVariation_FinalCostIncGst", systemJobVariationCat)
        ' Created on and by, then last updated time and by, follow the pricing entries. The
        ' approval updates come later as their own pair.
        AddFunc.Invoke("Job Variation's Created On", "Gets the Creation Time of a Job Variation.", "JobVariation_CreationTime", systemJobVariationCat)
        AddFunc.Invoke("Job Variation's Created By", "Gets the Full Name of the User who created the Job Variation.", "JobVariation_CreatedBy", systemJobVariationCat)
        AddFunc.Invoke("Job Variation's Last Updated Time", "Gets the Last Updated Time of a Job Variation.", "JobVariation_LastUpdatedTime", systemJobVariationCat)
        AddFunc.Invoke("Job Variation's Last Updated By User", "Gets the Full Name of the User who last updated the Job Variation.", "JobVariation_LastUpdatedBy", systemJobVariationCat)
        AddFunc.Invoke("Job Variation's Start Date", "Gets the Start Date of the Job Variation.", "JobVariation_StartDate", systemJobVariationCat)
        AddFunc.Invoke("Job Variation's Has Been Invoiced", "Gets a value to indicate if the Job Variation ahs been invoiced.", "JobVariation_HasBeenInvoiced", systemJobVariationCat)
        ' The invoiced flag before it is added through AddFunc, as is this invoice number entry.
        AddFunc.Invoke("Job Variation's Invoice Number", "Gets the Invoice Number of the Job Variation.", "JobVariation_InvoiceNumber", systemJobVariationCat)
        AddFunc.Invoke("Job Variation's Approval Last Updated On", "Gets the Last Updated Time of the Variation Approval of a Job Variation.", "JobVariation_VariationApprovalLastUpdatedOn", systemJobVariationCat)
        AddFunc.Invoke("Job Variation's Approval Last Updated By", "Gets the Full Name of the User who last updated the Job Variation's Approval.", "JobVariation_VariationApprovalLastUpdatedBy", systemJobVariationCat)
        ' The variation's job and that job's workflow status are the last two variation entries.
        AddFunc.Invoke("Job Variation's Job", "Gets the Variation's Job", "JobVariation_Job", systemJobVariationCat)
        AddFunc.Invoke("Job Variation's Job's Workflow Status", "Gets the Workflow Status from the Job Variation's Job", "JobVariation_JobWorkflowStatus", systemJobVariationCat)

        ' The calculation lookup comes after all the entity groups. The entries below describe
        ' operations on inputs rather than fields of an entity.
        Dim systemCalculationCat As FunctionCategory = dictCategories?("System_Calculation")

        ' Difference Between is the only general calculation entry before the day counts.
        AddFunc.Invoke("Difference Between", "Gets the difference between two values.", "System_DifferenceBetween", systemCalculationCat)

        ' The five calendar entries run between, since, until, after and before. The work-day set
        ' below runs until, between, since, after and before, so the two sets are not in the same
        ' order.
        AddFunc.Invoke("Calendar Days Between Dates", "Gets the difference between two dates in calendar days.", "System_DaysBetweenDatesCalendar", systemCalculationCat)
        AddFunc.Invoke("Calendar Days Since Date", "Gets the amount of calendar days that have passed since the specified date.", "System_DaysSinceDateCalendar", systemCalculationCat)
        AddFunc.Invoke("Calendar Days Until Date", "Gets the number of Calendar days until a Date.", "System_DaysUntilDateCalendar", systemCalculationCat)
        AddFunc.Invoke("Calendar Days after Date", "Gets a Date that has been pushed out by a number of calendar days.", "System_DaysAfterDateCalendar", systemCalculationCat)
        AddFunc.Invoke("Calendar Days before Date", "Gets a Date that has been pulled back by a number of calendar days.", "System_DaysBeforeDateCalendar", systemCalculationCat)

        ' The work-day entries use codes ending in Work, where the calendar ones end in Calendar.
        ' That suffix is the only difference between each matching pair of codes.
        AddFunc.Invoke("Work Days Until Date", "Gets the number of Work days until a Date.", "System_DaysUntilDateWork", systemCalculationCat)
        AddFunc.Invoke("Work Days Between Dates", "Gets the difference between two dates in work days.", "System_DaysBetweenDatesWork", systemCalculationCat)
        AddFunc.Invoke("Work Days Since Date", "Gets the amount of work days that have passed since the specified date.", "System_DaysSinceDateWork", systemCalculationCat)
        AddFunc.Invoke("Work Days after Date", "Gets a Date that has been pushed out by a number of work days.", "System_DaysAfterDateWork", systemCalculationCat)
        AddFunc.Invoke("Work Days before Date", "Gets a Date that has been pulled back by a number of work days.", "System_DaysBeforeDateWork", systemCalculationCat)

        ' The Boolean lookup is the last one. A categories list missing System_Boolean fails only
        ' after every other entry has been built.
        Dim systemBooleanCat As FunctionCategory = dictCategories?("System_Boolean")

        ' Exists and Has Value go through AddFuncBool, so they are BooleanFunction instances
        ' that carry False as their pre-canned value.
        AddFuncBool.Invoke("Exists", "Returns True if the parameter exists, otherwise false.", "Boolean_Exists", False, systemBooleanCat)
        ' Has Value also carries False. Exists and Has Value differ only in name, instructions and
        ' code.
        AddFuncBool.Invoke("Has Value", "Returns True if the input has a value, otherwise false", "Boolean_HasValue", False, systemBooleanCat)

        ' True and False use AddFunc, not AddFuncBool, so they are plain SystemFunction
        ' instances and a type test for BooleanFunction does not match them.
        AddFunc.Invoke("True", "Returns True", "System_True", systemBooleanCat)
        ' False is the last entry added, so it sits at the end of the returned list.
        AddFunc.Invoke("False", "Returns False", "System_False", systemBooleanCat)

        ' Every function in this list is a new instance created by this call, so changes to
        ' one loaded catalogue's functions do not reach another. The category objects are the
        ' ones passed in and are shared.
        Return systemFunctions
    End Function
#End Region
End Class
