' Turns one template reference into the text that goes into a generated document, reading from
' whichever business object the reference's property group points at. GetData first picks a branch
' by comparing ReportableProperty.Group by reference against the shared group objects held on
' DocumentTemplateReference, then picks a field inside that branch by ReportablePropertyId. Almost
' every source object arrives in the DocumentTemplateGenerationOptions argument. The exceptions
' are the creating user, which comes from User.CurrentlyLoggedInUser, and the creation dates,
' which come from the system clock. Every path writes into one local string, and a path that finds
' no source object or no matching id leaves it unset; the last step turns that into an empty
' string.
Imports FenvoRix.Foundation
Imports FenvoRix.OnSiteBusinessEntities.Inspections

Partial Public MustInherit Class DocumentTemplateReference
    Inherits OnSiteBusinessEntityBaseWithSavePattern
    Implements IPrimaryKey(Of Guid)

#Region "Retrieve Document Report Ranges/Table rows"

    ''' <summary>
    ''' Returns the text for this reference's property. The caller supplies the source objects
    ''' through options, and each branch reads only the objects that belong to its own group. A
    ''' property id that matches no case in its group's Select, or a group that matches no branch,
    ''' yields an empty string rather than an error. The result can come straight from a stored
    ''' field, from a culture-dependent date or number format, or from a fixed literal such as "No
    ''' Contact" or "Statutory Requirement not assigned".
    ''' </summary>
    Public Function GetData(ByVal options As DocumentTemplateGenerationOptions) As String

        ' A String local with no initialiser holds Nothing. Branches that find no source object or
        ' no matching id leave it that way, and the check just before the return turns it into
        ' String.Empty.
        Dim value As String

        ' Groups are compared with Is, which tests reference equality. The property's Group must
        ' therefore be the same shared instance that DocumentTemplateReference holds, and a
        ' separately built group object with the same contents would match no branch. The ElseIf
        ' chain is tested from top to bottom, and only the first branch whose condition is True
        ' runs.
        If Me.ReportableProperty.Group Is DocumentTemplateReference.PersonReportablePropertyGroup Then

            ' currentPerson is the same reference as options.Person. The custom-control case
            ' further down reads options.Person directly and so reaches the same object.
            Dim currentPerson = options.Person
            ' The whole person lookup runs only when GetSelf returns an object. Otherwise value
            ' stays Nothing and the reference renders as an empty string, and no person field is
            ' read.
            If currentPerson.GetSelf IsNot Nothing Then
                ' Only ids from the person group are expected here. Any id that is not listed
                ' falls to the Case Else at the bottom, which handles only salesperson ids.
                Select Case Me.ReportableProperty.ReportablePropertyId
                    Case ReportablePropertyEnum.PersonFullName
                        ' Name fields are copied exactly as stored, with no trimming or casing. A
                        ' field that is Nothing on the person ends as an empty string.
                        value = currentPerson.FullName
                    Case ReportablePropertyEnum.PersonFirstName
                        value = currentPerson.FirstName
                    Case ReportablePropertyEnum.PersonMiddleNames
                        value = currentPerson.MiddleNames
                    Case ReportablePropertyEnum.PersonLastName
                        value = currentPerson.LastName
                    Case ReportablePropertyEnum.PersonHonourific
                        value = currentPerson.Honorific
                    Case ReportablePropertyEnum.PersonDateOfBirthSystemDateLong
                        ' The null-conditional ?. makes every date-of-birth case yield Nothing
                        ' when DateOfBirth has no value, so a person with no recorded birth date
                        ' renders as an empty string and no exception is raised. ToLongDateString
                        ' follows the current culture's long date pattern, so the text depends on
                        ' the machine or thread culture.
                        value = currentPerson.DateOfBirth?.ToLongDateString
                    Case ReportablePropertyEnum.PersonDateOfBirthDate1Long
                        ' With this custom pattern a birth date of 3 March 1990 gives "Saturday,
                        ' 03 March 1990". The day and month names come from the current culture.
                        value = currentPerson.DateOfBirth?.ToString("dddd, dd MMMM yyyy")
                    Case ReportablePropertyEnum.PersonDateOfBirthDate2Long
                        ' The day with its ordinal suffix is built first and wrapped in single
                        ' quotes, so the custom format reads it as literal text instead of as
                        ' format specifiers. If ToStringWithSuffix returns "3rd" for day 3, the
                        ' pattern becomes "dddd, '3rd' MMMM, yyyy", and 3 March 1990 renders as
                        ' "Saturday, 3rd March, 1990". Without the quotes, letters such as d, h or
                        ' s in the suffix would be replaced by date and time parts.
                        value = currentPerson.DateOfBirth?.ToString($"dddd, '{currentPerson.DateOfBirth?.Day.ToStringWithSuffix}' MMMM, yyyy")
                    Case ReportablePropertyEnum.PersonDateOfBirthDate3Long
                        ' This is the same date without the weekday, so 3 March 1990 becomes "03
                        ' March 1990".
                        value = currentPerson.DateOfBirth?.ToString("dd MMMM yyyy")
                    Case ReportablePropertyEnum.PersonDateOfBirthDate4Long
                        ' This uses the same quoted-suffix technique as the long form above but
                        ' leaves out the weekday. When the suffix helper returns "3rd", 3 March
                        ' 1990 renders as "3rd March, 1990".
                        value = currentPerson.DateOfBirth?.ToString($"'{currentPerson.DateOfBirth?.Day.ToStringWithSuffix}' MMMM, yyyy")
                    Case ReportablePropertyEnum.PersonDateOfBirthSystemDateShort
                        ' ToShortDateString follows the current culture, so the same birth date
                        ' may read 03/03/1990, 3/3/1990 or 3/03/1990, depending on the culture's
                        ' settings.
                        value = currentPerson.DateOfBirth?.ToShortDateString
                    Case ReportablePropertyEnum.PersonDateOfBirthDate1Short
                        ' In a custom format string, "/" stands for the culture's date separator,
                        ' not for a literal slash. So 3 March 1990 gives "03/03/1990" only where
                        ' that separator is a slash. A culture whose separator is a dot gives
                        ' "03.03.1990".
                        value = currentPerson.DateOfBirth?.ToString("dd/MM/yyyy")
                    Case ReportablePropertyEnum.PersonDateOfBirthDate2Short
                        ' MMM inserts the culture's abbreviated month name, so 3 March 1990 gives
                        ' "03/Mar/1990" under an English culture. The separator follows the same
                        ' rule as the case above.
                        value = currentPerson.DateOfBirth?.ToString("dd/MMM/yyyy")
                    Case ReportablePropertyEnum.PersonReferralSource
                        value = currentPerson.ReferralSource.Field1
                    Case ReportablePropertyEnum.PersonPersonalMobileNumber
                        ' The personal contact numbers and email are person properties copied as
                        ' stored. Their work counterparts further down are separate properties on
                        ' the same person.
                        value = currentPerson.PersonalMobile
                    Case ReportablePropertyEnum.PersonPersonalPhoneNumber
                        value = currentPerson.PersonalPhone
                    Case ReportablePropertyEnum.PersonPersonalFaxNumber
                        value = currentPerson.PersonalFax
                    Case ReportablePropertyEnum.PersonPersonalEmail
                        value = currentPerson.PersonalEmail
                    Case ReportablePropertyEnum.PersonPersonalPrimaryCommunication
                        ' This id returns PersonalPrimaryCommunicationMethodGui and the next
                        ' returns PersonalPrimaryCommunicationValue. A template chooses between
                        ' the two by id, and nothing here converts one into the other.
                        value = currentPerson.PersonalPrimaryCommunicationMethodGui
                    Case ReportablePropertyEnum.PersonPersonalPrimaryCommunicationValue
                        value = currentPerson.PersonalPrimaryCommunicationValue
                    Case ReportablePropertyEnum.PersonPersonalAddressLotNumber
                        ' The three person addresses (personal, work and postal) are read through
                        ' the same set of address members. A change to how one address field is
                        ' rendered should also be made in the other two blocks, and in the job,
                        ' client, contact, provider and workflow branches, which repeat the same
                        ' pattern.
                        value = currentPerson.PersonalAddress.LotNumber
                    Case ReportablePropertyEnum.PersonPersonalAddressLotNumberAndLabel
                        ' The AndLabel cases put a fixed English word in front of the raw field.
                        ' Interpolation turns Nothing into an empty string, so an address with no
                        ' lot number still renders as "Lot " with its label, while the plain
                        ' LotNumber case above renders as empty.
                        value = $"Lot {currentPerson.PersonalAddress.LotNumber}"
                    Case ReportablePropertyEnum.PersonPersonalAddressDpLotNumber
                        value = currentPerson.PersonalAddress.DpLotNumber
                    Case ReportablePropertyEnum.PersonPersonalAddressDpLotNumberAndLabel
                        ' This follows the same labelling rule with a two-word prefix, so a
                        ' DpLotNumber of "45" renders as "DP Lot 45".
                        value = $"DP Lot {currentPerson.PersonalAddress.DpLotNumber}"
                    Case ReportablePropertyEnum.PersonPersonalAddressBlockNumber
                        value = currentPerson.PersonalAddress.BlockNumber
                    Case ReportablePropertyEnum.PersonPersonalAddressBlockNumberAndLabel
                        ' The prefix here is "Block ", so a BlockNumber of "12" renders as "Block
                        ' 12". As with the other labels, an empty number leaves only the word and
                        ' its trailing space.
                        value = $"Block {currentPerson.PersonalAddress.BlockNumber}"
                    Case ReportablePropertyEnum.PersonPersonalAddressSectionNumber
                        value = currentPerson.PersonalAddress.SectionNumber
                    Case ReportablePropertyEnum.PersonPersonalAddressSectionNumberAndLabel
                        value = $"Section {currentPerson.PersonalAddress.SectionNumber}"
                    Case ReportablePropertyEnum.PersonPersonalAddressBlockAndSection
                        ' The two numbers are joined with " of ", so a BlockNumber of "12" and a
                        ' SectionNumber of "4" give "12 of 4". When both are empty the result is "
                        ' of " rather than an empty string, because the literal text is always
                        ' present.
                        value = $"{currentPerson.PersonalAddress.BlockNumber} of {currentPerson.PersonalAddress.SectionNumber}"
                    Case ReportablePropertyEnum.PersonPersonalAddressPoBoxNumber
                        value = currentPerson.PersonalAddress.PoBoxNumber
                    Case ReportablePropertyEnum.PersonPersonalAddressPostOfficeBoxNumberAndLabel
                        ' The label here is "PO Box ", so a PoBoxNumber of "77" renders as "PO Box
                        ' 77".
                        value = $"PO Box {currentPerson.PersonalAddress.PoBoxNumber}"
                    Case ReportablePropertyEnum.PersonPersonalAddressPropertyName
                        value = currentPerson.PersonalAddress.PropertyName
                    Case ReportablePropertyEnum.PersonPersonalAddressAddress1
                        ' The street lines, suburb, state, postcode and country are copied one
                        ' field at a time with no formatting, so an empty part of an address
                        ' yields an empty string for that id alone.
                        value = currentPerson.PersonalAddress.Address1
                    Case ReportablePropertyEnum.PersonPersonalAddressAddress2
                        value = currentPerson.PersonalAddress.Address2
                    Case ReportablePropertyEnum.PersonPersonalAddressSuburb
                        value = currentPerson.PersonalAddress.Suburb
                    Case ReportablePropertyEnum.PersonPersonalAddressState
                        value = currentPerson.PersonalAddress.State
                    Case ReportablePropertyEnum.PersonPersonalAddressPostalCode
                        value = currentPerson.PersonalAddress.PostCode
                    Case ReportablePropertyEnum.PersonPersonalAddressCountry
                        value = currentPerson.PersonalAddress.Country
                    Case ReportablePropertyEnum.PersonPersonalAddressGoogleMapsUrl
                        ' GetGoogleMapsUrl is a method on the address object, and the string it
                        ' returns is inserted without any change.
                        value = currentPerson.PersonalAddress.GetGoogleMapsUrl
                    Case ReportablePropertyEnum.PersonPersonalHyperlinkedSingleLineAddress
                        ' The hyperlinked id and the plain single-line id both return
                        ' SingleLineAddress, so GetData gives identical text for them.
                        value = currentPerson.PersonalAddress.SingleLineAddress
                    Case ReportablePropertyEnum.PersonPersonalAddressSingleLineAddress
                        value = currentPerson.PersonalAddress.SingleLineAddress
                    Case ReportablePropertyEnum.PersonPersonalAddressMultiLineAddress
                        ' MultiLineAddress is returned as a single string, and whatever line
                        ' breaks it contains are left as they are by this method.
                        value = currentPerson.PersonalAddress.MultiLineAddress
                    Case ReportablePropertyEnum.PersonWorkCompanyName
                        ' Company name and job description are person properties and do not depend
                        ' on the WorkAddress object read by the block below.
                        value = currentPerson.CompanyName
                    Case ReportablePropertyEnum.PersonWorkJobDescription
                        value = currentPerson.JobDescription
                    Case ReportablePropertyEnum.PersonWorkMobileNumber
                        value = currentPerson.WorkMobile
                    Case ReportablePropertyEnum.PersonWorkPhoneNumber
                        value = currentPerson.WorkPhone
                    Case ReportablePropertyEnum.PersonWorkDirectNumber
                        value = currentPerson.WorkDirect
                    Case ReportablePropertyEnum.PersonWorkFaxNumber
                        value = currentPerson.WorkFax
                    Case ReportablePropertyEnum.PersonWorkEmail
                        value = currentPerson.WorkEmail
                    Case ReportablePropertyEnum.PersonWorkUrl
                        value = currentPerson.WorkUrl
                    Case ReportablePropertyEnum.PersonWorkPrimaryCommunication
                        ' The work primary-communication pair mirrors the personal pair above,
                        ' with one id for the method and one for its value.
                        value = currentPerson.WorkPrimaryCommunicationMethodGui
                    Case ReportablePropertyEnum.PersonWorkPrimaryCommunicationValue
                        value = currentPerson.WorkPrimaryCommunicationValue
                    Case ReportablePropertyEnum.PersonWorkAddressLotNumber
                        ' The work address block matches the personal block case for case, reading
                        ' WorkAddress in place of PersonalAddress, and uses the same label
                        ' prefixes.
                        value = currentPerson.WorkAddress.LotNumber
                    Case ReportablePropertyEnum.PersonWorkAddressLotNumberAndLabel
                        value = $"Lot {currentPerson.WorkAddress.LotNumber}"
                    Case ReportablePropertyEnum.PersonWorkAddressDpLotNumber
                        value = currentPerson.WorkAddress.DpLotNumber
                    Case ReportablePropertyEnum.PersonWorkAddressDpLotNumberAndLabel
                        value = $"DP Lot {currentPerson.WorkAddress.DpLotNumber}"
                    Case ReportablePropertyEnum.PersonWorkAddressBlockNumber
                        value = currentPerson.WorkAddress.BlockNumber
                    Case ReportablePropertyEnum.PersonWorkAddressBlockNumberAndLabel
                        value = $"Block {currentPerson.WorkAddress.BlockNumber}"
                    Case ReportablePropertyEnum.PersonWorkAddressSectionNumber
                        value = currentPerson.WorkAddress.SectionNumber
                    Case ReportablePropertyEnum.PersonWorkAddressSectionNumberAndLabel
                        value = $"Section {currentPerson.WorkAddress.SectionNumber}"
                    Case ReportablePropertyEnum.PersonWorkAddressBlockAndSection
                        ' For the work address, "Block and section" also joins the two numbers
                        ' with " of ", giving "12 of 4" for block 12, section 4.
                        value = $"{currentPerson.WorkAddress.BlockNumber} of {currentPerson.WorkAddress.SectionNumber}"
                    Case ReportablePropertyEnum.PersonWorkAddressPoBoxNumber
                        value = currentPerson.WorkAddress.PoBoxNumber
                    Case ReportablePropertyEnum.PersonWorkAddressPostOfficeBoxNumberAndLabel
                        value = $"PO Box {currentPerson.WorkAddress.PoBoxNumber}"
                    Case ReportablePropertyEnum.PersonWorkAddressPropertyName
                        value = currentPerson.WorkAddress.PropertyName
                    Case ReportablePropertyEnum.PersonWorkAddressAddress1
                        value = currentPerson.WorkAddress.Address1
                    Case ReportablePropertyEnum.PersonWorkAddressAddress2
                        value = currentPerson.WorkAddress.Address2
                    Case ReportablePropertyEnum.PersonWorkAddressSuburb
                        value = currentPerson.WorkAddress.Suburb
                    Case ReportablePropertyEnum.PersonWorkAddressState
                        value = currentPerson.WorkAddress.State
                    Case ReportablePropertyEnum.PersonWorkAddressPostalCode
                        value = currentPerson.WorkAddress.PostCode
                    Case ReportablePropertyEnum.PersonWorkAddressCountry
                        value = currentPerson.WorkAddress.Country
                    Case ReportablePropertyEnum.PersonWorkAddressGoogleMapsUrl
                        value = currentPerson.WorkAddress.GetGoogleMapsUrl
                    Case ReportablePropertyEnum.PersonWorkAddressHyperlinkedSingleLineAddress
                        ' The hyperlinked and plain single-line ids return the same work-address
                        ' text.
                        value = currentPerson.WorkAddress.SingleLineAddress
                    Case ReportablePropertyEnum.PersonWorkAddressSingleLineAddress
                        value = currentPerson.WorkAddress.SingleLineAddress
                    Case ReportablePropertyEnum.PersonWorkAddressMultiLineAddress
                        value = currentPerson.WorkAddress.MultiLineAddress
                    Case ReportablePropertyEnum.PersonPostalAddressLotNumber
                        ' The postal address block is the third copy of the address cases and
                        ' reads PostalAddress. Its label and join rules match the personal and
                        ' work blocks.
                        value = currentPerson.PostalAddress.LotNumber
                    Case ReportablePropertyEnum.PersonPostalAddressLotNumberAndLabel
                        value = $"Lot {currentPerson.PostalAddress.LotNumber}"
                    Case ReportablePropertyEnum.PersonPostalAddressDpLotNumber
                        value = currentPerson.PostalAddress.DpLotNumber
                    Case ReportablePropertyEnum.PersonPostalAddressDpLotNumberAndLabel
                        value = $"DP Lot {currentPerson.PostalAddress.DpLotNumber}"
                    Case ReportablePropertyEnum.PersonPostalAddressBlockNumber
                        value = currentPerson.PostalAddress.BlockNumber
                    Case ReportablePropertyEnum.PersonPostalAddressBlockNumberAndLabel
                        value = $"Block {currentPerson.PostalAddress.BlockNumber}"
                    Case ReportablePropertyEnum.PersonPostalAddressSectionNumber
                        value = currentPerson.PostalAddress.SectionNumber
                    Case ReportablePropertyEnum.PersonPostalAddressSectionNumberAndLabel
                        value = $"Section {currentPerson.PostalAddress.SectionNumber}"
                    Case ReportablePropertyEnum.PersonPostalAddressBlockAndSection
                        ' For the postal address, block and section are joined with " of ", the
                        ' same as in the other two address blocks.
                        value = $"{currentPerson.PostalAddress.BlockNumber} of {currentPerson.PostalAddress.SectionNumber}"
                    Case ReportablePropertyEnum.PersonPostalAddressPoBoxNumber
                        value = currentPerson.PostalAddress.PoBoxNumber
                    Case ReportablePropertyEnum.PersonPostalAddressPostOfficeBoxNumberAndLabel
                        value = $"PO Box {currentPerson.PostalAddress.PoBoxNumber}"
                    Case ReportablePropertyEnum.PersonPostalAddressPropertyName
                        value = currentPerson.PostalAddress.PropertyName
                    Case ReportablePropertyEnum.PersonPostalAddressAddress1
                        value = currentPerson.PostalAddress.Address1
                    Case ReportablePropertyEnum.PersonPostalAddressAddress2
                        value = currentPerson.PostalAddress.Address2
                    Case ReportablePropertyEnum.PersonPostalAddressSuburb
                        value = currentPerson.PostalAddress.Suburb
                    Case ReportablePropertyEnum.PersonPostalAddressState
                        value = currentPerson.PostalAddress.State
                    Case ReportablePropertyEnum.PersonPostalAddressPostalCode
                        value = currentPerson.PostalAddress.PostCode
                    Case ReportablePropertyEnum.PersonPostalAddressCountry
                        value = currentPerson.PostalAddress.Country
                    Case ReportablePropertyEnum.PersonPostalAddressGoogleMapsUrl
                        value = currentPerson.PostalAddress.GetGoogleMapsUrl
                    Case ReportablePropertyEnum.PersonPostalAddressHyperlinkedSingleLineAddress
                        ' The hyperlinked and plain single-line ids give identical postal-address
                        ' text.
                        value = currentPerson.PostalAddress.SingleLineAddress
                    Case ReportablePropertyEnum.PersonPostalAddressSingleLineAddress
                        value = currentPerson.PostalAddress.SingleLineAddress
                    Case ReportablePropertyEnum.PersonPostalAddressMultiLineAddress
                        value = currentPerson.PostalAddress.MultiLineAddress
                    Case ReportablePropertyEnum.PersonCustomControl
                        ' Custom control values are formatted by GetCustomControlFormattedValue.
                        ' The person, job, client, client contact, workflow and provider groups
                        ' all call it with their own CustomControlValues, so custom controls
                        ' render the same way in every group.
                        value = GetCustomControlFormattedValue(options.Person.CustomControlValues)

                    ' Salesperson ids are not listed among the person cases above, so they arrive
                    ' here. The nested Select tests the same id again and reads from the person's
                    ' Salesperson. When the person has no salesperson, or the id is not a
                    ' salesperson id either, value stays Nothing and the result is empty.
                    Case Else
                        If currentPerson.Salesperson IsNot Nothing Then
                            Select Case Me.ReportableProperty.ReportablePropertyId
                                Case ReportablePropertyEnum.PersonSalespersonLogonName
                                    ' Salesperson fields are copied as stored. Surname maps to the
                                    ' LastName property, and the work contact ids map to the
                                    ' salesperson's Work properties.
                                    value = currentPerson.Salesperson.LogonName
                                Case ReportablePropertyEnum.PersonSalespersonFullName
                                    value = currentPerson.Salesperson.FullName
                                Case ReportablePropertyEnum.PersonSalespersonFirstName
                                    value = currentPerson.Salesperson.FirstName
                                Case ReportablePropertyEnum.PersonSalespersonSurname
                                    value = currentPerson.Salesperson.LastName
                                Case ReportablePropertyEnum.PersonSalespersonJobDescription
                                    value = currentPerson.Salesperson.JobDescription
                                Case ReportablePropertyEnum.PersonSalespersonWorkPrimaryCommunicationValue
                                    value = currentPerson.Salesperson.WorkPrimaryCommunicationValue
                                Case ReportablePropertyEnum.PersonSalespersonWorkDirectNumber
                                    value = currentPerson.Salesperson.WorkDirect
                                Case ReportablePropertyEnum.PersonSalespersonWorkMobile
                                    value = currentPerson.Salesperson.WorkMobile
                                Case ReportablePropertyEnum.PersonSalespersonWorkEmail
                                    value = currentPerson.Salesperson.WorkEmail
                                Case ReportablePropertyEnum.PersonSalespersonWorkPhone
                                    value = currentPerson.Salesperson.WorkPhone
                                Case ReportablePropertyEnum.PersonSalespersonManager
                                    ' Manager?.FullName yields Nothing when the salesperson has no
                                    ' manager, and that becomes an empty string at the end of
                                    ' GetData.
                                    value = currentPerson.Salesperson.Manager?.FullName
                            End Select
                        End If
                End Select
            End If

        ElseIf Me.ReportableProperty.Group Is DocumentTemplateReference.JobReportablePropertyGroup Then

            ' When options.Job is Nothing, every job id renders as empty. The cases below read the
            ' job's Address, Region and order collection directly from the job.
            If options.Job IsNot Nothing Then
                Select Case Me.ReportableProperty.ReportablePropertyId
                    Case ReportablePropertyEnum.JobLotNumberAndLabel
                        ' The labelled job address cases use the same prefixes as the person
                        ' addresses. The order of cases in this Select makes no difference because
                        ' each case names a single distinct id.
                        value = $"Lot {options.Job.Address.LotNumber}"
                    Case ReportablePropertyEnum.JobDpLotNumberAndLabel
                        value = $"DP Lot {options.Job.Address.DpLotNumber}"
                    Case ReportablePropertyEnum.JobBlockNumberAndLabel
                        value = $"Block {options.Job.Address.BlockNumber}"
                    Case ReportablePropertyEnum.JobSectionNumberAndLabel
                        value = $"Section {options.Job.Address.SectionNumber}"
                    Case ReportablePropertyEnum.JobPostOfficeBoxNumberAndLabel
                        value = $"PO Box {options.Job.Address.PoBoxNumber}"
                    Case ReportablePropertyEnum.JobBlockAndSection
                        value = $"{options.Job.Address.BlockNumber} of {options.Job.Address.SectionNumber}"
                    Case ReportablePropertyEnum.JobContractNo
                        ' The contract number is copied as stored on the job.
                        value = options.Job.ContractNo
                    Case ReportablePropertyEnum.JobCompleteAddress
                        ' JobCompleteAddress reads the SingleLineAddress member of the job itself,
                        ' not the one on options.Job.Address that the hyperlinked case further
                        ' down uses.
                        value = options.Job.SingleLineAddress
                    Case ReportablePropertyEnum.JobLot
                        value = options.Job.Address.LotNumber
                    Case ReportablePropertyEnum.JobAddress1
                        value = options.Job.Address.Address1
                    Case ReportablePropertyEnum.JobAddress2
                        value = options.Job.Address.Address2
                    Case ReportablePropertyEnum.JobSuburb
                        value = options.Job.Address.Suburb
                    Case ReportablePropertyEnum.JobState
                        value = options.Job.Address.State
                    Case ReportablePropertyEnum.JobMultiLineAddress
                        value = options.Job.Address.MultiLineAddress
                    Case ReportablePropertyEnum.JobDpLotNumber
                        value = options.Job.Address.DpLotNumber
                    Case ReportablePropertyEnum.JobBlockNumber
                        value = options.Job.Address.BlockNumber
                    Case ReportablePropertyEnum.JobSectionNumber
                        value = options.Job.Address.SectionNumber
                    Case ReportablePropertyEnum.JobPoBoxNumber
                        value = options.Job.Address.PoBoxNumber
                    Case ReportablePropertyEnum.JobCountry
                        value = options.Job.Address.Country
                    Case ReportablePropertyEnum.JobHyperlinkedSingleLineAddress
                        value = options.Job.Address.SingleLineAddress
                    Case ReportablePropertyEnum.JobGoogleUrl
                        value = options.Job.Address.GetGoogleMapsUrl
                    Case ReportablePropertyEnum.JobPropertyName
                        value = options.Job.Address.PropertyName
                    Case ReportablePropertyEnum.JobPostcode
                        value = options.Job.Address.PostCode
                    Case ReportablePropertyEnum.JobStartDate
                        ' The job start date uses the current culture's short date pattern.
                        value = options.Job.StartDate.ToShortDateString
                    Case ReportablePropertyEnum.JobContractValueExGst
                        ' "C" is the current culture's currency format with its default number of
                        ' decimals, so 1234.5 shows as "$1,234.50" under en-AU. The ex-GST and
                        ' inc-GST amounts are read from two separate properties, and no GST is
                        ' calculated here.
                        value = options.Job.ContractValueExGST.ToString("C")
                    Case ReportablePropertyEnum.JobContractValueIncGst
                        value = options.Job.ContractValueIncGST.ToString("C")
                    Case ReportablePropertyEnum.JobContractStartDate
                        ' The contract start date, end date and duration use the job's own Display
                        ' properties, so the job decides how those values are formatted, not
                        ' GetData.
                        value = options.Job.ContractStartDateDisplay
                    Case ReportablePropertyEnum.JobContractEndDate
                        value = options.Job.ContractEndDateDisplay
                    Case ReportablePropertyEnum.JobContractDuration
                        value = options.Job.ContractDurationDisplay
                    Case ReportablePropertyEnum.JobContractEotAllowanceDays
                        ' The EOT allowance and the duration adjustment use ToString with no
                        ' format string, which gives plain digits with no grouping and no unit
                        ' word.
                        value = options.Job.ContractEotAllowanceDays.ToString
                    Case ReportablePropertyEnum.JobContractDurationAdjustment
                        value = options.Job.ContractDurationAdjustment.ToString
                    Case ReportablePropertyEnum.JobPercentageComplete
                        ' PercentComplete is converted with ToString() and no format string, so no
                        ' percent sign is added. The two workflow branches further down each add a
                        ' percent sign, in two different ways.
                        value = options.Job.PercentComplete.ToString()
                    Case ReportablePropertyEnum.JobRegion
                        ' The region is shown by its Description and the status by
                        ' WorkflowStatusName, both read from the job.
                        value = options.Job.Region.Description
                    Case ReportablePropertyEnum.JobStatus
                        value = options.Job.WorkflowStatusName
                    Case ReportablePropertyEnum.JobStoppageCount
                        ' The plain stoppage count comes from a job property. The claimable and
                        ' non-reportable counts below are computed through TotalStoppageCount with
                        ' a stoppage-type argument.
                        value = options.Job.StoppageCount.ToString
                    Case ReportablePropertyEnum.JobClaimableStoppageCount
                        ' Claimable stoppages come in two types, those that include EOT and those
                        ' that do not. Both counts are added as numbers before formatting, so 2 of
                        ' one type and 3 of the other give "5".
                        value = (options.Job.TotalStoppageCount(JobActivity.StoppageTypeEnum.ClaimableStoppageIncEot) + options.Job.TotalStoppageCount(JobActivity.StoppageTypeEnum.ClaimableStoppageNotIncEot)).ToString
                    Case ReportablePropertyEnum.JobNonReportableStoppageCount
                        ' Only stoppages of the NonReportableStoppage type are counted for this
                        ' id.
                        value = options.Job.TotalStoppageCount(JobActivity.StoppageTypeEnum.NonReportableStoppage).ToString
                    Case ReportablePropertyEnum.JobTotalStoppageWorkDays
                        ' The work-day total uses the default of asWorkDays; the calendar-day
                        ' variants below pass False explicitly. Changing the default in
                        ' TotalStoppageDayCount would change this figure.
                        value = options.Job.TotalStoppageDayCount().ToString
                    Case ReportablePropertyEnum.JobTotalStoppageCalendarDays
                        ' Passing asWorkDays:=False counts every day in the stoppages,
                        ' weekends included.
                        value = options.Job.TotalStoppageDayCount(asWorkDays:=False).ToString
                    Case ReportablePropertyEnum.JobTotalClaimableStoppageWorkDays
                        ' This adds the work-day totals of the two claimable stoppage types, so 4
                        ' days of one type and 6 days of the other give "10".
                        value = (options.Job.TotalStoppageDayCount(JobActivity.StoppageTypeEnum.ClaimableStoppageIncEot) + options.Job.TotalStoppageDayCount(JobActivity.StoppageTypeEnum.ClaimableStoppageNotIncEot)).ToString
                    Case ReportablePropertyEnum.JobTotalNonReportableStoppageWorkDays
                        ' This gives the non-reportable stoppage days in work days. The
                        ' calendar-day counterpart follows a few cases below.
                        value = options.Job.TotalStoppageDayCount(JobActivity.StoppageTypeEnum.NonReportableStoppage).ToString
                    Case ReportablePropertyEnum.JobTotalClaimableStoppageCalendarDays
                        ' This is the same sum with weekends counted. Each call must pass
                        ' asWorkDays:=False; if either call omitted it, that call would
                        ' switch back to work days and the two figures would be mixed.
                        value = (options.Job.TotalStoppageDayCount(JobActivity.StoppageTypeEnum.ClaimableStoppageIncEot, asWorkDays:=False) + options.Job.TotalStoppageDayCount(JobActivity.StoppageTypeEnum.ClaimableStoppageNotIncEot, asWorkDays:=False)).ToString
                    Case ReportablePropertyEnum.JobTotalNonReportableStoppageCalendarDays
                        ' This counts calendar days for the non-reportable type on its own,
                        ' passing asWorkDays:=False in the same way as the claimable calendar-day
                        ' sum above.
                        value = options.Job.TotalStoppageDayCount(JobActivity.StoppageTypeEnum.NonReportableStoppage, asWorkDays:=False).ToString
                    Case ReportablePropertyEnum.JobRunningTotalActualDays
                        ' The running and baseline day totals are read from job properties and
                        ' printed with ToString, with no unit word.
                        value = options.Job.RunningTotalActualDays.ToString
                    Case ReportablePropertyEnum.JobTotalBaselineDays
                        value = options.Job.TotalBaselineDays.ToString
                    Case ReportablePropertyEnum.JobForecastRelativeToBaselineInWorkDays
                        ' The forecast relative to the baseline is printed with ToString, so
                        ' whatever sign the property carries appears as is, for example "-3" or
                        ' "5".
                        value = options.Job.ForecastRelativeToBaselineInWorkDays.ToString
                    Case ReportablePropertyEnum.JobEstimatedTotalWorkDays
                        value = options.Job.EstimatedTotalWorkDays.ToString
                    Case ReportablePropertyEnum.JobRunningTotalWorkDays
                        value = options.Job.RunningTotalWorkDays.ToString
                    Case ReportablePropertyEnum.JobAcceptedVariationCount
                        ' "N0" gives a whole number with group separators and no decimals, so 1234
                        ' becomes "1,234" under an English culture.
                        value = options.Job.AcceptedVariationsCount.ToString("N0")
                    Case ReportablePropertyEnum.JobAcceptedVariationTotalFinalCostSum
                        ' "C2" fixes two decimals whatever the culture's default currency
                        ' precision, so 1500 becomes "$1,500.00" under en-AU.
                        value = options.Job.TotalAcceptedVariationsCost.ToString("C2")
                    Case ReportablePropertyEnum.JobMaxActivityCompletionDate
                        ' The three maximum completion dates are read from job properties and use
                        ' the culture's short date pattern.
                        value = options.Job.MaximumActivityCompletionDate.ToShortDateString
                    Case ReportablePropertyEnum.JobMaxActivityForecastedCompletionDate
                        value = options.Job.MaximumActivityForecastedCompletionDate.ToShortDateString
                    Case ReportablePropertyEnum.JobMaxBaselineActivityForecastedCompletionDate
                        value = options.Job.MaximumBaselineActivityForecastedCompletionDate.ToShortDateString
                    Case ReportablePropertyEnum.JobDatabuildOrderNumberCommaDelimited
                        ' This joins the order number of each databuild order with ", " in
                        ' collection order. Orders "A1" and "B2" give "A1, B2", a single order
                        ' gives just its number, and an empty collection gives an empty string.
                        value = String.Join(", ", options.Job.DatabuildOrders.Select(Function(dbo As JobDatabuildOrder) dbo.OrderNumber))
                    Case ReportablePropertyEnum.JobDatabuildOrderTable
                        ' For the table id, GetData returns only this fixed marker string and
                        ' builds no table content.
                        value = "<<<!!DATABUILD ORDER TABLE BOOKMARK FAILED TO POPULATE!!>>>"
                    Case ReportablePropertyEnum.JobCustomControl
                        ' Job custom controls go through the same shared formatter as the other
                        ' groups.
                        value = GetCustomControlFormattedValue(options.Job.CustomControlValues)
                End Select
            End If

        ElseIf Me.ReportableProperty.Group Is DocumentTemplateReference.JobVariationReportablePropertyGroup Then

            ' When options.JobVariation is Nothing, every variation id renders as empty.
            If options.JobVariation IsNot Nothing Then
                Select Case Me.ReportableProperty.ReportablePropertyId
                    Case ReportablePropertyEnum.JobVariationVariationNumber
                        ' The variation number is converted with ToString and no format.
                        ' Reference, summary and description are copied as stored.
                        value = options.JobVariation.VariationNumber.ToString
                    Case ReportablePropertyEnum.JobVariationReference
                        value = options.JobVariation.Reference
                    Case ReportablePropertyEnum.JobVariationSummary
                        value = options.JobVariation.Summary
                    Case ReportablePropertyEnum.JobVariationDescription
                        value = options.JobVariation.Description
                    Case ReportablePropertyEnum.JobVariationApprovalState
                        ' ApprovalState and Reason are objects that may be absent. The Nothing
                        ' checks leave value unset when they are, so the result is an empty string
                        ' rather than an exception.
                        If options.JobVariation.ApprovalState IsNot Nothing Then
                            value = options.JobVariation.ApprovalState.Name
                        End If
                    Case ReportablePropertyEnum.JobVariationReason
                        If options.JobVariation.Reason IsNot Nothing Then
                            value = options.JobVariation.Reason.Name
                        End If
                    Case ReportablePropertyEnum.JobVariationCreationTime
                        ' The creation time is the short date and the short time joined by a
                        ' single space. Under en-US, a variation created on 3 March 1990 at 14:15
                        ' reads "3/3/1990 2:15 PM".
                        value = $"{options.JobVariation.CreatedOn.ToShortDateString} {options.JobVariation.CreatedOn.ToShortTimeString}"
                    Case ReportablePropertyEnum.JobVariationCreatedBy
                        value = options.JobVariation.CreatedBy
                    Case ReportablePropertyEnum.JobVariationLastUpdatedTime
                        ' The last update uses the same date, space and time shape, taken from
                        ' LastUpdatedOn.
                        value = $"{options.JobVariation.LastUpdatedOn.ToShortDateString} {options.JobVariation.LastUpdatedOn.ToShortTimeString}"
                    Case ReportablePropertyEnum.JobVariationLastUpdatedBy
                        value = options.JobVariation.LastUpdatedBy
                    Case ReportablePropertyEnum.JobVariationCostExGST
                        ' Every money figure on a variation uses the culture's "C" format. The
                        ' ex-GST, marked-up, GST and final figures are read from their own
                        ' properties and are not recalculated from each other here.
                        value = options.JobVariation.CostExGst.ToString("C")
                    Case ReportablePropertyEnum.JobVariationMarkUpPercentage
                        ' "P" multiplies by 100 and adds the culture's percent symbol. A
                        ' MarkUpPercentage of 0.15 renders as fifteen with two decimals, such as
                        ' "15.00%", and a value stored as 15 would render as 1,500 percent.
                        value = options.JobVariation.MarkUpPercentage.ToString("P")
                    Case ReportablePropertyEnum.JobVariationMarkedUpCostExGst
                        value = options.JobVariation.MarkedUpCostExGst.ToString("C")
                    Case ReportablePropertyEnum.JobVariationGST
                        value = options.JobVariation.Gst.ToString("C")
                    Case ReportablePropertyEnum.JobVariationFinalCostIncGst
                        value = options.JobVariation.FinalCostIncGst.ToString("C")
                End Select
            End If

        ElseIf Me.ReportableProperty.Group Is DocumentTemplateReference.ActivityReportablePropertyGroup Then

            ' The activity is chosen in one of two ways. When both a workflow and a
            ' ReferenceService are present, the workflow's activity for that service is used;
            ' otherwise options.Activity is used. If the workflow search finds no match,
            ' currentActivity stays Nothing and does not fall back to options.Activity, so every
            ' activity id renders as empty.
            Dim currentActivity As Activity = Nothing
            If options.Workflow IsNot Nothing AndAlso Me.ReferenceService IsNot Nothing Then
                ' Activities are matched by the PrimaryKey of their Service against the PrimaryKey
                ' of the reference's service. FirstOrDefault takes the first match, so when a
                ' workflow holds several activities for one service, only the first one in the
                ' collection is reported.
                currentActivity = options.Workflow.Activities.FirstOrDefault(Function(a As Activity) a.Service.PrimaryKey = Me.ReferenceService.PrimaryKey)
            Else
                currentActivity = options.Activity
            End If

            ' This first Select covers fields that any activity can supply. A second pass after it
            ' handles the ids that need a job activity or a provider's custom controls.
            If currentActivity IsNot Nothing Then
                Select Case Me.ReportableProperty.ReportablePropertyId
                    Case ReportablePropertyEnum.ActivityBookedStartDate
                        ' The booked and started dates are nullable. The IsBooked and HasStarted
                        ' flags gate the .Value reads, so an activity that is not booked or not
                        ' started renders as empty.
                        If currentActivity.IsBooked Then
                            value = currentActivity.BookedStartDate.Value.ToShortDateString
                        End If
                    Case ReportablePropertyEnum.ActivityStartDate
                        If currentActivity.HasStarted Then
                            value = currentActivity.StartDate.Value.ToShortDateString
                        End If
                    Case ReportablePropertyEnum.ActivityForecastedStartDate
                        ' The forecasted and preferred dates are read with no gate and are
                        ' formatted with the culture's short date pattern.
                        value = currentActivity.ForecastedStartDate.ToShortDateString
                    Case ReportablePropertyEnum.ActivityForecastedCompletionDate
                        value = currentActivity.ForecastedCompletionDate.ToShortDateString
                    Case ReportablePropertyEnum.ActivityBookedCompletionDate
                        ' The booked completion and completion dates are tested directly for
                        ' Nothing, not through a flag.
                        If currentActivity.BookedCompletionDate IsNot Nothing Then
                            value = currentActivity.BookedCompletionDate.Value.ToShortDateString
                        End If
                    Case ReportablePropertyEnum.ActivityCompletionDate
                        If currentActivity.CompletionDate IsNot Nothing Then
                            value = currentActivity.CompletionDate.Value.ToShortDateString
                        End If
                    Case ReportablePropertyEnum.ActivityNaCompletionDisplay
                        ' NaCompletionDisplay is a string supplied by the activity and is inserted
                        ' without change.
                        value = currentActivity.NaCompletionDisplay
                    Case ReportablePropertyEnum.ActivityPreferredCompletionDate
                        value = currentActivity.PreferredCompletionDate.ToShortDateString
                    Case ReportablePropertyEnum.ActivityPreferredStartDate
                        value = currentActivity.PreferredStartDate.ToShortDateString
                    Case ReportablePropertyEnum.ActivityServiceProviderOrganisationName
                        ' Each provider case tests currentActivity.ServiceProvider for Nothing, so
                        ' an activity with no provider renders every provider field as empty.
                        If currentActivity.ServiceProvider IsNot Nothing Then
                            value = currentActivity.ServiceProvider.OrganisationName
                        End If
                    Case ReportablePropertyEnum.ActivityServiceProviderOrganizationTradingAsName
                        If currentActivity.ServiceProvider IsNot Nothing Then
                            value = currentActivity.ServiceProvider.OrganisationTradingAsName
                        End If
                    Case ReportablePropertyEnum.ActivityServiceProviderOrganisationPreferredName
                        If currentActivity.ServiceProvider IsNot Nothing Then
                            value = currentActivity.ServiceProvider.OrganisationPreferredName
                        End If
                    Case ReportablePropertyEnum.ActivityServiceProviderContactFullName
                        If currentActivity.ServiceProvider IsNot Nothing Then
                            ' The contact name has three outcomes. With no provider the result is
                            ' empty; with a provider but no primary contact it is the literal "No
                            ' Contact"; otherwise it is the contact's FullName.
                            Dim primaryContact = currentActivity.ServiceProvider.GetPrimaryContact()
                            If primaryContact IsNot Nothing Then
                                value = primaryContact.FullName
                            Else
                                value = "No Contact"
                            End If
                        End If
                    Case ReportablePropertyEnum.ActivityServiceProviderLotNumberAndLabel
                        If currentActivity.ServiceProvider IsNot Nothing Then
                            ' The labelled provider fields read the provider's WorkAddress and use
                            ' the same "Lot ", "DP Lot ", "Block ", "Section " and "PO Box "
                            ' prefixes as the other groups.
                            value = $"Lot {currentActivity.ServiceProvider.WorkAddress.LotNumber}"
                        End If
                    Case ReportablePropertyEnum.ActivityServiceProviderDpLotNumberAndLabel
                        If currentActivity.ServiceProvider IsNot Nothing Then
                            value = $"DP Lot {currentActivity.ServiceProvider.WorkAddress.DpLotNumber}"
                        End If
                    Case ReportablePropertyEnum.ActivityServiceProviderBlockNumberAndLabel
                        If currentActivity.ServiceProvider IsNot Nothing Then
                            value = $"Block {currentActivity.ServiceProvider.WorkAddress.BlockNumber}"
                        End If
                    Case ReportablePropertyEnum.ActivityServiceProviderSectionNumberAndLabel
                        If currentActivity.ServiceProvider IsNot Nothing Then
                            value = $"Section {currentActivity.ServiceProvider.WorkAddress.SectionNumber}"
                        End If
                    Case ReportablePropertyEnum.ActivityServiceProviderPostOfficeBoxNumberAndLabel
                        If currentActivity.ServiceProvider IsNot Nothing Then
                            value = $"PO Box {currentActivity.ServiceProvider.WorkAddress.PoBoxNumber}"
                        End If
                    Case ReportablePropertyEnum.ActivityClientPortalFriendlyName
                        ' The client portal name and detailed description come straight from the
                        ' activity and need no provider.
                        value = currentActivity.ClientPortalFriendlyName
                    Case ReportablePropertyEnum.ActivityClientPortalDetailedDescription
                        value = currentActivity.ClientPortalDetailedDescription
                    Case ReportablePropertyEnum.ActivityServiceProviderBlockAndSection
                        If currentActivity.ServiceProvider IsNot Nothing Then
                            ' Block and section are joined with " of ", as in the other groups, so
                            ' "12" and "4" give "12 of 4".
                            value = $"{currentActivity.ServiceProvider.WorkAddress.BlockNumber} of {currentActivity.ServiceProvider.WorkAddress.SectionNumber}"
                        End If

                    Case ReportablePropertyEnum.ActivityServiceProviderAddress
                        If currentActivity.ServiceProvider IsNot Nothing Then
                            ' In this group, the provider's address always means its WorkAddress.
                            value = currentActivity.ServiceProvider.WorkAddress.SingleLineAddress
                        End If
                    Case ReportablePropertyEnum.ActivityServiceProviderMultiLineAddress
                        If currentActivity.ServiceProvider IsNot Nothing Then
                            ' The multi-line work address of the provider is returned as one
                            ' string with its line breaks left as they are.
                            value = currentActivity.ServiceProvider.WorkAddress.MultiLineAddress
                        End If
                    Case ReportablePropertyEnum.ActivityServiceProviderLotNumber
                        If currentActivity.ServiceProvider IsNot Nothing Then
                            ' The plain provider address fields below copy single WorkAddress
                            ' members without any label.
                            value = currentActivity.ServiceProvider.WorkAddress.LotNumber
                        End If
                    Case ReportablePropertyEnum.ActivityServiceProviderDpLotNumber
                        If currentActivity.ServiceProvider IsNot Nothing Then
                            value = currentActivity.ServiceProvider.WorkAddress.DpLotNumber
                        End If
                    Case ReportablePropertyEnum.ActivityServiceProviderSectionNumber
                        If currentActivity.ServiceProvider IsNot Nothing Then
                            value = currentActivity.ServiceProvider.WorkAddress.SectionNumber
                        End If
                    Case ReportablePropertyEnum.ActivityServiceProviderPostalBoxNumber
                        If currentActivity.ServiceProvider IsNot Nothing Then
                            value = currentActivity.ServiceProvider.WorkAddress.PoBoxNumber
                        End If
                    Case ReportablePropertyEnum.ActivityServiceProviderBlockNumber
                        If currentActivity.ServiceProvider IsNot Nothing Then
                            value = currentActivity.ServiceProvider.WorkAddress.BlockNumber
                        End If
                    Case ReportablePropertyEnum.ActivityServiceProviderPropertyName
                        If currentActivity.ServiceProvider IsNot Nothing Then
                            value = currentActivity.ServiceProvider.WorkAddress.PropertyName
                        End If
                    Case ReportablePropertyEnum.ActivityServiceProviderAddress1
                        If currentActivity.ServiceProvider IsNot Nothing Then
                            value = currentActivity.ServiceProvider.WorkAddress.Address1
                        End If
                    Case ReportablePropertyEnum.ActivityServiceProviderAddress2
                        If currentActivity.ServiceProvider IsNot Nothing Then
                            value = currentActivity.ServiceProvider.WorkAddress.Address2
                        End If
                    Case ReportablePropertyEnum.ActivityServiceProviderSuburb
                        If currentActivity.ServiceProvider IsNot Nothing Then
                            value = currentActivity.ServiceProvider.WorkAddress.Suburb
                        End If
                    Case ReportablePropertyEnum.ActivityServiceProviderState
                        If currentActivity.ServiceProvider IsNot Nothing Then
                            value = currentActivity.ServiceProvider.WorkAddress.State
                        End If
                    Case ReportablePropertyEnum.ActivityServiceProviderPostalCode
                        If currentActivity.ServiceProvider IsNot Nothing Then
                            value = currentActivity.ServiceProvider.WorkAddress.PostCode
                        End If
                    Case ReportablePropertyEnum.ActivityServiceProviderCountry
                        If currentActivity.ServiceProvider IsNot Nothing Then
                            value = currentActivity.ServiceProvider.WorkAddress.Country
                        End If
                    Case ReportablePropertyEnum.ActivityServiceProviderGoogleMapsUrl
                        If currentActivity.ServiceProvider IsNot Nothing Then
                            ' The Google Maps link is whatever GetGoogleMapsUrl returns for the
                            ' provider's work address.
                            value = currentActivity.ServiceProvider.WorkAddress.GetGoogleMapsUrl
                        End If
                    Case ReportablePropertyEnum.ActivityServiceProviderHyperlinkedSingleLineAddress
                        If currentActivity.ServiceProvider IsNot Nothing Then
                            ' The hyperlinked id returns the same single-line text as the provider
                            ' address case above.
                            value = currentActivity.ServiceProvider.WorkAddress.SingleLineAddress
                        End If
                    Case ReportablePropertyEnum.ActivityServiceProviderWorkPhone
                        If currentActivity.ServiceProvider IsNot Nothing Then
                            ' Work phone and fax are read from the provider itself. Mobile and
                            ' email below come from the provider's primary-contact properties.
                            value = currentActivity.ServiceProvider.WorkPhone
                        End If
                    Case ReportablePropertyEnum.ActivityServiceProviderWorkFaxNo
                        If currentActivity.ServiceProvider IsNot Nothing Then
                            value = currentActivity.ServiceProvider.WorkFax
                        End If
                    Case ReportablePropertyEnum.ActivityServiceProviderMobileNo
                        If currentActivity.ServiceProvider IsNot Nothing Then
                            ' PrimaryContactMobile is read from the provider, not through
                            ' GetPrimaryContact, so this case never produces the "No Contact"
                            ' text.
                            value = currentActivity.ServiceProvider.PrimaryContactMobile
                        End If
                    Case ReportablePropertyEnum.ActivityServiceProviderWorkEmail
                        If currentActivity.ServiceProvider IsNot Nothing Then
                            value = currentActivity.ServiceProvider.PrimaryContactWorkEmail
                        End If
                    ' This case covers a block of 999 consecutive ids. The requirement number is
                    ' recovered by subtracting 6000 from the id, so id 6005 looks up requirement
                    ' number 5. The rule depends on
                    ' the block running from StartRange_Expiry + 1 (6001) to EndRange_Expiry
                    ' (6999). Renumbering the enum silently changes
                    ' which requirement is read. When no requirement with that number is assigned,
                    ' the result is "No Date Supplied". When the requirement exists but has no
                    ' expiry date, the result is an empty string, so the two cases can be told
                    ' apart in the document.
                    Case CType(ReportablePropertyEnum.ActivityServiceProviderStatutoryRequirementStartRange_Expiry, Integer) + 1 To CType(ReportablePropertyEnum.ActivityServiceProviderStatutoryRequirementEndRange_Expiry, Integer)
                        ' The requirement lookup needs a provider. When there is none, the result
                        ' is empty, not "No Date Supplied".
                        If currentActivity.ServiceProvider IsNot Nothing Then
                            ' Only the first requirement whose code number matches is used.
                            ' Duplicates with the same number are ignored.
                            Dim expiryRequirement As ServiceProvider.StatutoryRequirement = currentActivity.ServiceProvider.StatutoryRequirements.FirstOrDefault(Function(sr As ServiceProvider.StatutoryRequirement) sr.StatutoryRequirementCode.CodeNumber = CInt(Me.ReportableProperty.ReportablePropertyId) - 6000)
                            If expiryRequirement IsNot Nothing Then
                                value = If(expiryRequirement.ExpiryDate.HasValue, expiryRequirement.ExpiryDate.Value.ToShortDateString, String.Empty)
                            Else
                                value = "No Date Supplied"
                            End If
                        End If
                    ' This uses the same range rule as the expiry block with an offset of 8000, so
                    ' id 8012 reads requirement 12. The block must start at StartRange_Comment + 1 = 8001. An
                    ' unassigned requirement yields the literal "Statutory Requirement not
                    ' assigned", not an empty string.
                    Case CType(ReportablePropertyEnum.ActivityServiceProviderStatutoryRequirementStartRange_Comment, Integer) + 1 To CType(ReportablePropertyEnum.ActivityServiceProviderStatutoryRequirementEndRange_Comment, Integer)
                        ' Without a provider the result is empty, as in the expiry block. Only a
                        ' requirement that is assigned reaches its Comment, and that comment may
                        ' itself be empty.
                        If currentActivity.ServiceProvider IsNot Nothing Then
                            ' Requirements are matched on StatutoryRequirementCode.CodeNumber, and
                            ' FirstOrDefault keeps the first requirement that carries the computed
                            ' number.
                            Dim requirement As ServiceProvider.StatutoryRequirement = currentActivity.ServiceProvider.StatutoryRequirements.FirstOrDefault(Function(sr As ServiceProvider.StatutoryRequirement) sr.StatutoryRequirementCode.CodeNumber = CInt(Me.ReportableProperty.ReportablePropertyId) - 8000)
                            If requirement IsNot Nothing Then
                                value = requirement.Comment
                            Else
                                ' The "not assigned" text tells a missing requirement apart from
                                ' one whose Comment is empty.
                                value = "Statutory Requirement not assigned"
                            End If
                        End If
                    ' This uses the same range rule with an offset of 10000, so id 10003 reads
                    ' requirement 3. The ids must stay contiguous from StartRange_Company + 1 = 10001.
                    Case CType(ReportablePropertyEnum.ActivityServiceProviderStatutoryRequirementStartRange_Company, Integer) + 1 To CType(ReportablePropertyEnum.ActivityServiceProviderStatutoryRequirementEndRange_Company, Integer)
                        If currentActivity.ServiceProvider IsNot Nothing Then
                            ' Company is read from the first requirement whose code number equals
                            ' the property id minus 10000. A provider with no such requirement
                            ' gets the "not assigned" text.
                            Dim requirement As ServiceProvider.StatutoryRequirement = currentActivity.ServiceProvider.StatutoryRequirements.FirstOrDefault(Function(sr As ServiceProvider.StatutoryRequirement) sr.StatutoryRequirementCode.CodeNumber = CInt(Me.ReportableProperty.ReportablePropertyId) - 10000)
                            If requirement IsNot Nothing Then
                                value = requirement.Company
                            Else
                                value = "Statutory Requirement not assigned"
                            End If
                        End If
                    ' This uses the same range rule with an offset of 12000, so id 12007 reads
                    ' requirement 7. The ids must stay contiguous from
                    ' StartRange_PolicyNumber + 1 = 12001.
                    Case CType(ReportablePropertyEnum.ActivityServiceProviderStatutoryRequirementStartRange_PolicyNumber, Integer) + 1 To CType(ReportablePropertyEnum.ActivityServiceProviderStatutoryRequirementEndRange_PolicyNumber, Integer)
                        If currentActivity.ServiceProvider IsNot Nothing Then
                            ' The policy number lookup works the same way, using its own offset,
                            ' and also falls back to "Statutory Requirement not assigned".
                            Dim requirement As ServiceProvider.StatutoryRequirement = currentActivity.ServiceProvider.StatutoryRequirements.FirstOrDefault(Function(sr As ServiceProvider.StatutoryRequirement) sr.StatutoryRequirementCode.CodeNumber = CInt(Me.ReportableProperty.ReportablePropertyId) - 12000)
                            If requirement IsNot Nothing Then
                                value = requirement.PolicyNumber
                            Else
                                value = "Statutory Requirement not assigned"
                            End If
                        End If
                    Case ReportablePropertyEnum.ActivityServiceProviderLicenseNo1
                        If currentActivity.ServiceProvider IsNot Nothing Then
                            ' The two licence numbers and the ABN are provider fields, and they
                            ' render as empty when the activity has no provider.
                            value = currentActivity.ServiceProvider.LicenseNumber
                        End If
                    Case ReportablePropertyEnum.ActivityServiceProviderLicenseNo2
                        If currentActivity.ServiceProvider IsNot Nothing Then
                            value = currentActivity.ServiceProvider.LicenseNumber2
                        End If
                    Case ReportablePropertyEnum.ActivityServiceProviderABN
                        If currentActivity.ServiceProvider IsNot Nothing Then
                            value = currentActivity.ServiceProvider.ABN
                        End If
                    Case ReportablePropertyEnum.ActivityCostCode
                        ' The cost code is read from the activity's Service, the same object whose
                        ' PrimaryKey is used to find the activity in a workflow.
                        value = currentActivity.Service.CostCode
                    Case ReportablePropertyEnum.ActivityLogonName
                        ' The user cases render as empty when the activity has no assigned User.
                        If currentActivity.User IsNot Nothing Then
                            value = currentActivity.User.LogonName
                        End If
                    Case ReportablePropertyEnum.ActivityUserFullName
                        If currentActivity.User IsNot Nothing Then
                            value = currentActivity.User.FullName
                        End If
                    Case ReportablePropertyEnum.ActivityUserFirstName
                        If currentActivity.User IsNot Nothing Then
                            value = currentActivity.User.FirstName
                        End If
                    Case ReportablePropertyEnum.ActivityUserSurname
                        If currentActivity.User IsNot Nothing Then
                            value = currentActivity.User.LastName
                        End If
                    Case ReportablePropertyEnum.ActivityUserJobDescription
                        If currentActivity.User IsNot Nothing Then
                            value = currentActivity.User.JobDescription
                        End If
                    Case ReportablePropertyEnum.ActivityUserWorkMobile
                        If currentActivity.User IsNot Nothing Then
                            value = currentActivity.User.WorkMobile
                        End If
                    Case ReportablePropertyEnum.ActivityUserWorkPhone
                        If currentActivity.User IsNot Nothing Then
                            value = currentActivity.User.WorkPhone
                        End If
                    Case ReportablePropertyEnum.ActivityUserWorkDirectNumber
                        If currentActivity.User IsNot Nothing Then
                            value = currentActivity.User.WorkDirect
                        End If
                    Case ReportablePropertyEnum.ActivityUserWorkEmail
                        If currentActivity.User IsNot Nothing Then
                            value = currentActivity.User.WorkEmail
                        End If
                    Case ReportablePropertyEnum.ActivityUserWorkPrimaryCommunicationValue
                        If currentActivity.User IsNot Nothing Then
                            value = currentActivity.User.WorkPrimaryCommunicationValue
                        End If
                    Case ReportablePropertyEnum.ActivityUserManager
                        ' Both the user and the user's manager must exist. AndAlso short-circuits,
                        ' so Manager is not read when User is Nothing.
                        If currentActivity.User IsNot Nothing AndAlso currentActivity.User.Manager IsNot Nothing Then
                            value = currentActivity.User.Manager.FullName
                        End If
                    Case ReportablePropertyEnum.ActivityDescription
                        value = currentActivity.Description
                    Case ReportablePropertyEnum.ActivityDuration
                        ' Duration, milestone, offset and sequence are converted with ToString and
                        ' no format string, so they appear without units or padding.
                        value = currentActivity.Duration.ToString
                    Case ReportablePropertyEnum.ActivityMilestone
                        value = currentActivity.Milestone.ToString
                    Case ReportablePropertyEnum.ActivityOffset
                        value = currentActivity.Offset.ToString
                    Case ReportablePropertyEnum.ActivitySequenceNo
                        value = currentActivity.Sequence.ToString
                    Case ReportablePropertyEnum.ActivityType
                        ' ActivityType shows the service type description, which is separate from
                        ' the activity's own Description returned two cases above.
                        value = currentActivity.ServiceTypeDescription
                    Case ReportablePropertyEnum.ActivityTotalCalendarDays
                        ' The calendar-day count includes both ends. DateDiff counts the day
                        ' boundaries between the preferred start and the preferred completion, and
                        ' the +1 adds the start day back. A start on 1 March and a completion on 5
                        ' March give 4 + 1 = "5"; a start and completion on the same day give "1".
                        value = (DateDiff(DateInterval.Day, currentActivity.PreferredStartDate, currentActivity.PreferredCompletionDate) + 1).ToString
                    Case ReportablePropertyEnum.ActivityTotalWorkDays
                        ' Work days come from the calendar of the activity's own workflow, not
                        ' from options.Workflow, with the same +1 so that the start day counts. If
                        ' DifferenceInWorkDays returns 4 for a span, the result is "5".
                        value = (currentActivity.Workflow.WorkflowCalendar.DifferenceInWorkDays(currentActivity.PreferredStartDate, currentActivity.PreferredCompletionDate) + 1).ToString
                    Case ReportablePropertyEnum.ActivityDatabuildOrderTable
                        ' As in the job branch, the table id gets only the fixed marker text from
                        ' GetData.
                        value = "<<<!!DATABUILD ORDER TABLE BOOKMARK FAILED TO POPULATE!!>>>"
                End Select
            End If
            ' This is a second pass over the same id, for fields that only some activities have.
            ' None of its ids appear in the first Select, so it sets value only for the ids named
            ' below and leaves any earlier result unchanged.
            If currentActivity IsNot Nothing Then
                ' Stoppage reason and databuild orders exist only on JobActivity. For any other
                ' kind of activity these ids render as empty.
                If TypeOf currentActivity Is JobActivity Then
                    Dim currentJobActivity As JobActivity = CType(currentActivity, JobActivity)
                    Select Case Me.ReportableProperty.ReportablePropertyId
                        Case ReportablePropertyEnum.ActivityStoppageReason
                            value = currentJobActivity.StoppageReason
                        Case ReportablePropertyEnum.ActivityDatabuildOrderNumberCommaDelimited
                            ' Order numbers are joined with ", " as for the whole job, but only
                            ' this activity's orders are included.
                            value = String.Join(", ", currentJobActivity.DatabuildOrders.Select(Function(dbo As JobDatabuildOrder) dbo.OrderNumber))
                    End Select
                End If
                ' Provider custom controls need a provider. Without one, this id renders as empty.
                If currentActivity.ServiceProvider IsNot Nothing Then
                    Select Case Me.ReportableProperty.ReportablePropertyId
                        Case ReportablePropertyEnum.ActivityServiceProviderCustomControl
                            value = GetCustomControlFormattedValue(currentActivity.ServiceProvider.CustomControlValues)
                    End Select
                End If
            End If

        ElseIf Me.ReportableProperty.Group Is DocumentTemplateReference.DefectActivityReportablePropertyGroup Then

            ' A defect comes only from options.Activity, and the workflow lookup that the activity
            ' group uses is not applied here. TryCast yields Nothing when that activity is missing
            ' or is not a DefectActivity, and the whole group then renders as empty.
            Dim defect As DefectActivity = TryCast(options.Activity, DefectActivity)
            If defect IsNot Nothing Then
                Select Case Me.ReportableProperty.ReportablePropertyId
                    Case ReportablePropertyEnum.DefectActivitySequenceNo
                        ' Sequence is converted with ToString, and the created date uses the
                        ' culture's short date pattern.
                        value = defect.Sequence.ToString
                    Case ReportablePropertyEnum.DefectActivityCreatedDate
                        value = defect.CreatedOn.ToShortDateString
                    Case ReportablePropertyEnum.DefectActivityCreatedBy
                        value = defect.CreatedBy
                    Case ReportablePropertyEnum.DefectActivityServiceType
                        If defect.DefectType IsNot Nothing Then
                            ' DefectType, User and DefectCategory are optional on a defect, and
                            ' each is checked for Nothing before its name is read.
                            value = defect.DefectType.Description
                        End If
                    Case ReportablePropertyEnum.DefectActivityUser
                        If defect.User IsNot Nothing Then
                            value = defect.User.FullName
                        End If
                    Case ReportablePropertyEnum.DefectActivityLocations
                        If defect.DefectLocations IsNot Nothing Then
                            ' Location names are joined with ", " in collection order, so two
                            ' locations named Kitchen and Laundry give "Kitchen, Laundry". An
                            ' empty collection gives an empty string.
                            value = String.Join(", ", defect.DefectLocations.Select(Function(r As Location) r.Name))
                        End If
                    Case ReportablePropertyEnum.DefectActivityCategory
                        If defect.DefectCategory IsNot Nothing Then
                            value = defect.DefectCategory.Name
                        End If
                    Case ReportablePropertyEnum.DefectActivityDuration
                        ' Duration gets a fixed " days" suffix, so 3 becomes "3 days".
                        value = $"{defect.Duration.ToString} days"
                    Case ReportablePropertyEnum.DefectActivityBookedStartDate
                        ' Defect dates follow the same gating as ordinary activities: the booked
                        ' and started dates need their flags, the completion dates need a Nothing
                        ' test, and the forecast dates need nothing.
                        If defect.IsBooked Then
                            value = defect.BookedStartDate.Value.ToShortDateString
                        End If
                    Case ReportablePropertyEnum.DefectActivityForecastedStartDate
                        value = defect.ForecastedStartDate.ToShortDateString
                    Case ReportablePropertyEnum.DefectActivityStartDate
                        If defect.HasStarted Then
                            value = defect.StartDate.Value.ToShortDateString
                        End If
                    Case ReportablePropertyEnum.DefectActivityBookedCompletionDate
                        If defect.BookedCompletionDate IsNot Nothing Then
                            value = defect.BookedCompletionDate.Value.ToShortDateString
                        End If
                    Case ReportablePropertyEnum.DefectActivityForecastedCompletionDate
                        value = defect.ForecastedCompletionDate.ToShortDateString
                    Case ReportablePropertyEnum.DefectActivityCompletionDate
                        If defect.CompletionDate IsNot Nothing Then
                            value = defect.CompletionDate.Value.ToShortDateString
                        End If
                    Case ReportablePropertyEnum.DefectActivityDescription
                        ' Description, detail and action are copied as stored, with no rich-text
                        ' processing.
                        value = defect.Description
                    Case ReportablePropertyEnum.DefectActivityDetail
                        value = defect.DefectDetail
                    Case ReportablePropertyEnum.DefectActivityAction
                        value = defect.DefectAction
                    Case ReportablePropertyEnum.DefectActivityBackChargeAmount
                        If defect.IsBackCharged Then
                            ' The back-charge amount and its recipient appear only when
                            ' IsBackCharged is True. Otherwise both render as empty, whatever
                            ' amount is stored.
                            value = defect.BackChargedAmount.ToString("C")
                        End If
                    Case ReportablePropertyEnum.DefectActivityBackChargeTo
                        If defect.IsBackCharged Then
                            ' The recipient is shown by the back-charged provider's preferred
                            ' name.
                            value = defect.BackChargedServiceProviderPreferredName
                        End If
                End Select
            End If

        ElseIf Me.ReportableProperty.Group Is DocumentTemplateReference.ClientReportablePropertyGroup Then

            ' When options.Client is Nothing, every client id renders as empty.
            If options.Client IsNot Nothing Then
                Select Case Me.ReportableProperty.ReportablePropertyId
                    Case ReportablePropertyEnum.ClientEntityCode
                        ' The entity code, organisation name, comment and referral source
                        ' description are copied as stored from the client.
                        value = options.Client.EntityCode
                    Case ReportablePropertyEnum.ClientName
                        value = options.Client.OrganisationName
                    Case ReportablePropertyEnum.ClientComment
                        value = options.Client.Comment
                    Case ReportablePropertyEnum.ClientReferralSource
                        value = options.Client.ReferralSourceDescription
                    Case ReportablePropertyEnum.ClientMobile
                        ' The client's contact numbers, email and URL are its Work properties.
                        ' There is no personal set on the client itself.
                        value = options.Client.WorkMobile
                    Case ReportablePropertyEnum.ClientPhone
                        value = options.Client.WorkPhone
                    Case ReportablePropertyEnum.ClientDirect
                        value = options.Client.WorkDirect
                    Case ReportablePropertyEnum.ClientFax
                        value = options.Client.WorkFax
                    Case ReportablePropertyEnum.ClientEmail
                        value = options.Client.WorkEmail
                    Case ReportablePropertyEnum.ClientUrl
                        value = options.Client.WorkUrl
                    Case ReportablePropertyEnum.ClientAbn
                        value = options.Client.ABN
                    Case ReportablePropertyEnum.ClientPrimaryCommunicationMethod
                        ' As with a person, the method and the value of the primary communication
                        ' are two separate ids.
                        value = options.Client.WorkPrimaryCommunicationMethodGui
                    Case ReportablePropertyEnum.ClientPrimaryCommunicationValue
                        value = options.Client.WorkPrimaryCommunicationValue
                    Case ReportablePropertyEnum.ClientCompleteAddress
                        ' The complete address uses the client's WorkAddressSingleLine member. The
                        ' hyperlinked case further down uses WorkAddress.SingleLineAddress
                        ' instead.
                        value = options.Client.WorkAddressSingleLine
                    Case ReportablePropertyEnum.ClientMultiLineCompleteAddress
                        ' Client address ids without "Postal" in their name read the WorkAddress.
                        value = options.Client.WorkAddress.MultiLineAddress
                    Case ReportablePropertyEnum.ClientAddress1
                        value = options.Client.WorkAddress.Address1
                    Case ReportablePropertyEnum.ClientAddress2
                        value = options.Client.WorkAddress.Address2
                    Case ReportablePropertyEnum.ClientSuburb
                        value = options.Client.WorkAddress.Suburb
                    Case ReportablePropertyEnum.ClientState
                        value = options.Client.WorkAddress.State
                    Case ReportablePropertyEnum.ClientPostcode
                        value = options.Client.WorkAddress.PostCode
                    Case ReportablePropertyEnum.ClientLotNumber
                        value = options.Client.WorkAddress.LotNumber
                    Case ReportablePropertyEnum.ClientDpLotNumber
                        value = options.Client.WorkAddress.DpLotNumber
                    Case ReportablePropertyEnum.ClientBlockNumber
                        value = options.Client.WorkAddress.BlockNumber
                    Case ReportablePropertyEnum.ClientSectionNumber
                        value = options.Client.WorkAddress.SectionNumber
                    Case ReportablePropertyEnum.ClientPostOfficeBoxNumber
                        value = options.Client.WorkAddress.PoBoxNumber
                    Case ReportablePropertyEnum.ClientPropertyName
                        value = options.Client.WorkAddress.PropertyName
                    Case ReportablePropertyEnum.ClientCountry
                        value = options.Client.WorkAddress.Country
                    Case ReportablePropertyEnum.ClientGoogleMapsUrl
                        value = options.Client.WorkAddress.GetGoogleMapsUrl
                    Case ReportablePropertyEnum.ClientHyperlinkedSingleLineAddress
                        value = options.Client.WorkAddress.SingleLineAddress
                    Case ReportablePropertyEnum.ClientLotNumberAndLabel
                        ' The labelled client work-address cases use the same prefixes and the
                        ' same empty-number behaviour as every other address group.
                        value = $"Lot {options.Client.WorkAddress.LotNumber}"
                    Case ReportablePropertyEnum.ClientDpLotNumberAndLabel
                        value = $"DP Lot {options.Client.WorkAddress.DpLotNumber}"
                    Case ReportablePropertyEnum.ClientBlockNumberAndLabel
                        value = $"Block {options.Client.WorkAddress.BlockNumber}"
                    Case ReportablePropertyEnum.ClientSectionNumberAndLabel
                        value = $"Section {options.Client.WorkAddress.SectionNumber}"
                    Case ReportablePropertyEnum.ClientPostOfficeBoxNumberAndLabel
                        value = $"PO Box {options.Client.WorkAddress.PoBoxNumber}"
                    Case ReportablePropertyEnum.ClientBlockAndSection
                        value = $"{options.Client.WorkAddress.BlockNumber} of {options.Client.WorkAddress.SectionNumber}"

                    Case ReportablePropertyEnum.ClientPrimaryContactFirstName
                        ' Each contact case calls GetPrimaryContact twice, once for the test and
                        ' once to read the field. The If operator returns Nothing when there is no
                        ' primary contact, and that ends as an empty string.
                        value = If(options.Client.GetPrimaryContact Is Nothing, Nothing, options.Client.GetPrimaryContact.FirstName)
                    Case ReportablePropertyEnum.ClientPrimaryContactLastName
                        value = If(options.Client.GetPrimaryContact Is Nothing, Nothing, options.Client.GetPrimaryContact.LastName)
                    Case ReportablePropertyEnum.ClientPrimaryContactFullName
                        value = If(options.Client.GetPrimaryContact Is Nothing, Nothing, options.Client.GetPrimaryContact.FullName)
                    Case ReportablePropertyEnum.ClientPrimaryContactPersonalPhone
                        value = If(options.Client.GetPrimaryContact Is Nothing, Nothing, options.Client.GetPrimaryContact.PersonalPhone)
                    Case ReportablePropertyEnum.ClientPrimaryContactPersonalMobile
                        value = If(options.Client.GetPrimaryContact Is Nothing, Nothing, options.Client.GetPrimaryContact.PersonalMobile)
                    Case ReportablePropertyEnum.ClientPrimaryContactPersonalFax
                        value = If(options.Client.GetPrimaryContact Is Nothing, Nothing, options.Client.GetPrimaryContact.PersonalFax)
                    Case ReportablePropertyEnum.ClientPrimaryContactPersonalEmail
                        value = If(options.Client.GetPrimaryContact Is Nothing, Nothing, options.Client.GetPrimaryContact.PersonalEmail)
                    Case ReportablePropertyEnum.ClientPrimaryContactWorkCompanyName
                        value = If(options.Client.GetPrimaryContact Is Nothing, Nothing, options.Client.GetPrimaryContact.CompanyName)
                    Case ReportablePropertyEnum.ClientPrimaryContactWorkJobDescription
                        value = If(options.Client.GetPrimaryContact Is Nothing, Nothing, options.Client.GetPrimaryContact.JobDescription)
                    Case ReportablePropertyEnum.ClientPrimaryContactWorkPhone
                        value = If(options.Client.GetPrimaryContact Is Nothing, Nothing, options.Client.GetPrimaryContact.WorkPhone)
                    Case ReportablePropertyEnum.ClientPrimaryContactWorkDirect
                        value = If(options.Client.GetPrimaryContact Is Nothing, Nothing, options.Client.GetPrimaryContact.WorkDirect)
                    Case ReportablePropertyEnum.ClientPrimaryContactWorkMobile
                        value = If(options.Client.GetPrimaryContact Is Nothing, Nothing, options.Client.GetPrimaryContact.WorkMobile)
                    Case ReportablePropertyEnum.ClientPrimaryContactWorkFax
                        value = If(options.Client.GetPrimaryContact Is Nothing, Nothing, options.Client.GetPrimaryContact.WorkFax)
                    Case ReportablePropertyEnum.ClientPrimaryContactWorkEmail
                        value = If(options.Client.GetPrimaryContact Is Nothing, Nothing, options.Client.GetPrimaryContact.WorkEmail)

                    Case ReportablePropertyEnum.ClientSecondaryContactFirstName
                        ' The secondary contact fields follow the same pattern through
                        ' GetSecondaryContact, with one call for the test and one for the read.
                        value = If(options.Client.GetSecondaryContact Is Nothing, Nothing, options.Client.GetSecondaryContact.FirstName)
                    Case ReportablePropertyEnum.ClientSecondaryContactLastName
                        value = If(options.Client.GetSecondaryContact Is Nothing, Nothing, options.Client.GetSecondaryContact.LastName)
                    Case ReportablePropertyEnum.ClientSecondaryContactFullName
                        value = If(options.Client.GetSecondaryContact Is Nothing, Nothing, options.Client.GetSecondaryContact.FullName)
                    Case ReportablePropertyEnum.ClientSecondaryContactPersonalPhone
                        value = If(options.Client.GetSecondaryContact Is Nothing, Nothing, options.Client.GetSecondaryContact.PersonalPhone)
                    Case ReportablePropertyEnum.ClientSecondaryContactPersonalMobile
                        value = If(options.Client.GetSecondaryContact Is Nothing, Nothing, options.Client.GetSecondaryContact.PersonalMobile)
                    Case ReportablePropertyEnum.ClientSecondaryContactPersonalFax
                        value = If(options.Client.GetSecondaryContact Is Nothing, Nothing, options.Client.GetSecondaryContact.PersonalFax)
                    Case ReportablePropertyEnum.ClientSecondaryContactPersonalEmail
                        value = If(options.Client.GetSecondaryContact Is Nothing, Nothing, options.Client.GetSecondaryContact.PersonalEmail)
                    Case ReportablePropertyEnum.ClientSecondaryContactWorkCompanyName
                        value = If(options.Client.GetSecondaryContact Is Nothing, Nothing, options.Client.GetSecondaryContact.CompanyName)
                    Case ReportablePropertyEnum.ClientSecondaryContactWorkJobDescription
                        value = If(options.Client.GetSecondaryContact Is Nothing, Nothing, options.Client.GetSecondaryContact.JobDescription)
                    Case ReportablePropertyEnum.ClientSecondaryContactWorkPhone
                        value = If(options.Client.GetSecondaryContact Is Nothing, Nothing, options.Client.GetSecondaryContact.WorkPhone)
                    Case ReportablePropertyEnum.ClientSecondaryContactWorkDirect
                        value = If(options.Client.GetSecondaryContact Is Nothing, Nothing, options.Client.GetSecondaryContact.WorkDirect)
                    Case ReportablePropertyEnum.ClientSecondaryContactWorkMobile
                        value = If(options.Client.GetSecondaryContact Is Nothing, Nothing, options.Client.GetSecondaryContact.WorkMobile)
                    Case ReportablePropertyEnum.ClientSecondaryContactWorkFax
                        value = If(options.Client.GetSecondaryContact Is Nothing, Nothing, options.Client.GetSecondaryContact.WorkFax)
                    Case ReportablePropertyEnum.ClientSecondaryContactWorkEmail
                        value = If(options.Client.GetSecondaryContact Is Nothing, Nothing, options.Client.GetSecondaryContact.WorkEmail)
                    Case ReportablePropertyEnum.ClientCustomControl
                        ' These are client-level custom controls. The custom controls of the
                        ' primary and secondary contacts are handled in the Case Else below.
                        value = GetCustomControlFormattedValue(options.Client.CustomControlValues)
                    Case ReportablePropertyEnum.ClientPrimaryAndSecondaryContactsFirstName
                        ' The Boolean argument picks first names (True) or full names (False), so
                        ' one helper serves both ids.
                        value = GetPrimaryAndSecondaryContactNames(options.Client, True)
                    Case ReportablePropertyEnum.ClientPrimaryAndSecondaryContactsFullName
                        value = GetPrimaryAndSecondaryContactNames(options.Client, False)
                    Case ReportablePropertyEnum.ClientAllContactsFirstName
                        ' GetNamesOfAllContacts takes the same first-name flag but covers every
                        ' contact of the client, not only the primary and secondary ones.
                        value = GetNamesOfAllContacts(options.Client, True)
                    Case ReportablePropertyEnum.ClientAllContactsFullName
                        value = GetNamesOfAllContacts(options.Client, False)
                    Case ReportablePropertyEnum.ClientPostalLotNumber
                        ' The postal address cases mirror the work address ones but read
                        ' PostalAddress.
                        value = options.Client.PostalAddress.LotNumber
                    Case ReportablePropertyEnum.ClientPostalDpLotNumber
                        value = options.Client.PostalAddress.DpLotNumber
                    Case ReportablePropertyEnum.ClientPostalBlockNumber
                        value = options.Client.PostalAddress.BlockNumber
                    Case ReportablePropertyEnum.ClientPostalSectionNumber
                        value = options.Client.PostalAddress.SectionNumber
                    Case ReportablePropertyEnum.ClientPostalPoBoxNumber
                        value = options.Client.PostalAddress.PoBoxNumber
                    Case ReportablePropertyEnum.ClientPostalPropertyName
                        value = options.Client.PostalAddress.PropertyName
                    Case ReportablePropertyEnum.ClientPostalAddress1
                        value = options.Client.PostalAddress.Address1
                    Case ReportablePropertyEnum.ClientPostalAddress2
                        value = options.Client.PostalAddress.Address2
                    Case ReportablePropertyEnum.ClientPostalSuburb
                        value = options.Client.PostalAddress.Suburb
                    Case ReportablePropertyEnum.ClientPostalState
                        value = options.Client.PostalAddress.State
                    Case ReportablePropertyEnum.ClientPostalPostCode
                        value = options.Client.PostalAddress.PostCode
                    Case ReportablePropertyEnum.ClientPostalCountry
                        value = options.Client.PostalAddress.Country
                    Case ReportablePropertyEnum.ClientPostalGoogleMapsUrl
                        value = options.Client.PostalAddress.GetGoogleMapsUrl
                    Case ReportablePropertyEnum.ClientPostalHyperlinkedSingleLineAddress
                        ' The hyperlinked and plain postal single-line ids give the same text.
                        value = options.Client.PostalAddress.SingleLineAddress
                    Case ReportablePropertyEnum.ClientPostalSingleLine
                        value = options.Client.PostalAddress.SingleLineAddress
                    Case ReportablePropertyEnum.ClientPostalMultiline
                        value = options.Client.PostalAddress.MultiLineAddress
                    Case ReportablePropertyEnum.ClientPostalLotNumberAndLabel
                        ' The labelled postal cases use the usual prefixes, so a PostalAddress
                        ' PoBoxNumber of "77" renders as "PO Box 77".
                        value = $"Lot {options.Client.PostalAddress.LotNumber}"
                    Case ReportablePropertyEnum.ClientPostalDpLotNumberAndLabel
                        value = $"DP Lot {options.Client.PostalAddress.DpLotNumber}"
                    Case ReportablePropertyEnum.ClientPostalBlockNumberAndLabel
                        value = $"Block {options.Client.PostalAddress.BlockNumber}"
                    Case ReportablePropertyEnum.ClientPostalSectionNumberAndLabel
                        value = $"Section {options.Client.PostalAddress.SectionNumber}"
                    Case ReportablePropertyEnum.ClientPostalPostOfficeBoxNumberAndLabel
                        value = $"PO Box {options.Client.PostalAddress.PoBoxNumber}"
                    Case ReportablePropertyEnum.ClientPostalBlockAndSection
                        value = $"{options.Client.PostalAddress.BlockNumber} of {options.Client.PostalAddress.SectionNumber}"
                    Case ReportablePropertyEnum.ClientDatbuildCode
                        ' The databuild code is copied as stored on the client.
                        value = options.Client.DatabuildCode
                    Case ReportablePropertyEnum.ClientCreatedBy
                        value = options.Client.CreatedBy
                    Case ReportablePropertyEnum.ClientCreationDate
                        ' CreatedOn uses plain ToString, which gives the culture's general date
                        ' and time, unlike the short dates used in most other cases.
                        value = options.Client.CreatedOn.ToString
                    ' Ids not matched above reach three independent checks: primary contact custom
                    ' controls, secondary contact custom controls and salesperson fields. Each
                    ' check has its own Nothing guard. Each inner Select names different ids, so
                    ' at most one of them sets value for a given id.
                    Case Else
                        ' GetPrimaryContact is called once here and kept in a local for the test
                        ' and the read.
                        Dim primaryContact As Person = options.Client.GetPrimaryContact()
                        If primaryContact IsNot Nothing Then
                            Select Case Me.ReportableProperty.ReportablePropertyId
                                Case ReportablePropertyEnum.ClientPrimaryContactCustomControl
                                    value = GetCustomControlFormattedValue(primaryContact.CustomControlValues)
                            End Select
                        End If
                        ' The secondary contact is fetched even when the primary check has already
                        ' set value. Its Select cannot match a primary id, so the earlier result
                        ' stands.
                        Dim secondaryContact As Person = options.Client.GetSecondaryContact
                        If secondaryContact IsNot Nothing Then
                            Select Case Me.ReportableProperty.ReportablePropertyId
                                Case ReportablePropertyEnum.ClientSecondaryContactCustomControl
                                    value = GetCustomControlFormattedValue(secondaryContact.CustomControlValues)
                            End Select
                        End If
                        ' The salesperson fields read options.Client.Salesperson, which is a
                        ' separate object from the salesperson on a Person in the person group.
                        If options.Client.Salesperson IsNot Nothing Then
                            Select Case Me.ReportableProperty.ReportablePropertyId
                                Case ReportablePropertyEnum.ClientSalespersonLogonName
                                    value = options.Client.Salesperson.LogonName
                                Case ReportablePropertyEnum.ClientSalespersonFullName
                                    value = options.Client.Salesperson.FullName
                                Case ReportablePropertyEnum.ClientSalespersonFirstName
                                    value = options.Client.Salesperson.FirstName
                                Case ReportablePropertyEnum.ClientSalespersonSurname
                                    value = options.Client.Salesperson.LastName
                                Case ReportablePropertyEnum.ClientSalespersonJobDescription
                                    value = options.Client.Salesperson.JobDescription
                                Case ReportablePropertyEnum.ClientSalespersonWorkPrimaryCommunicationValue
                                    value = options.Client.Salesperson.WorkPrimaryCommunicationValue
                                Case ReportablePropertyEnum.ClientSalespersonWorkDirectNumber
                                    value = options.Client.Salesperson.WorkDirect
                                Case ReportablePropertyEnum.ClientSalespersonWorkMobile
                                    value = options.Client.Salesperson.WorkMobile
                                Case ReportablePropertyEnum.ClientSalespersonWorkEmail
                                    value = options.Client.Salesperson.WorkEmail
                                Case ReportablePropertyEnum.ClientSalespersonWorkPhone
                                    value = options.Client.Salesperson.WorkPhone
                                Case ReportablePropertyEnum.ClientSalespersonManager
                                    ' A salesperson without a manager gives Nothing through ?.,
                                    ' and so an empty string.
                                    value = options.Client.Salesperson.Manager?.FullName
                            End Select
                        End If
                End Select
            End If

        ElseIf Me.ReportableProperty.Group Is DocumentTemplateReference.ClientPrimaryContactAddressReportablePropertyGroup Then

            ' The contact address groups are separate from the client group, so their ids never
            ' reach the client branch. A missing client and a client without a primary contact
            ' both leave primaryContact as Nothing.
            Dim currentClient = options.Client
            Dim primaryContact As Person
            If currentClient IsNot Nothing Then
                primaryContact = currentClient.GetPrimaryContact()
            Else
                primaryContact = Nothing
            End If
            ' When there is no primary contact, every id in this group renders as empty, including
            ' the labelled ones that would otherwise show only their prefix.
            If primaryContact IsNot Nothing Then
                Select Case Me.ReportableProperty.ReportablePropertyId
                    Case ReportablePropertyEnum.ClientPrimaryContactPersonalCompleteAddress
                        ' The complete and hyperlinked single-line ids both return
                        ' SingleLineAddress of the personal address.
                        value = primaryContact.PersonalAddress.SingleLineAddress
                    Case ReportablePropertyEnum.ClientPrimaryContactPersonalLot
                        value = primaryContact.PersonalAddress.LotNumber
                    Case ReportablePropertyEnum.ClientPrimaryContactPersonalAddress1
                        value = primaryContact.PersonalAddress.Address1
                    Case ReportablePropertyEnum.ClientPrimaryContactPersonalAddress2
                        value = primaryContact.PersonalAddress.Address2
                    Case ReportablePropertyEnum.ClientPrimaryContactPersonalSuburb
                        value = primaryContact.PersonalAddress.Suburb
                    Case ReportablePropertyEnum.ClientPrimaryContactPersonalState
                        value = primaryContact.PersonalAddress.State
                    Case ReportablePropertyEnum.ClientPrimaryContactPersonalPostcode
                        value = primaryContact.PersonalAddress.PostCode
                    Case ReportablePropertyEnum.ClientPrimaryContactPersonalMultiLineAddress
                        value = primaryContact.PersonalAddress.MultiLineAddress
                    Case ReportablePropertyEnum.ClientPrimaryContactPersonalDpLotNumber
                        value = primaryContact.PersonalAddress.DpLotNumber
                    Case ReportablePropertyEnum.ClientPrimaryContactPersonalBlockNumber
                        value = primaryContact.PersonalAddress.BlockNumber
                    Case ReportablePropertyEnum.ClientPrimaryContactPersonalSectionNumber
                        value = primaryContact.PersonalAddress.SectionNumber
                    Case ReportablePropertyEnum.ClientPrimaryContactPersonalPoBoxNumber
                        value = primaryContact.PersonalAddress.PoBoxNumber
                    Case ReportablePropertyEnum.ClientPrimaryContactPersonalPropertyName
                        value = primaryContact.PersonalAddress.PropertyName
                    Case ReportablePropertyEnum.ClientPrimaryContactPersonalCountry
                        value = primaryContact.PersonalAddress.Country
                    Case ReportablePropertyEnum.ClientPrimaryContactPersonalGoogleUrl
                        value = primaryContact.PersonalAddress.GetGoogleMapsUrl
                    Case ReportablePropertyEnum.ClientPrimaryContactPersonalHyperlinkedSingleLineAddress
                        value = primaryContact.PersonalAddress.SingleLineAddress
                    Case ReportablePropertyEnum.ClientPrimaryContactPersonalLotNumberAndLabel
                        ' The labelled personal-address cases of the primary contact use the
                        ' standard prefixes.
                        value = $"Lot {primaryContact.PersonalAddress.LotNumber}"
                    Case ReportablePropertyEnum.ClientPrimaryContactPersonalDpLotNumberAndLabel
                        value = $"DP Lot {primaryContact.PersonalAddress.DpLotNumber}"
                    Case ReportablePropertyEnum.ClientPrimaryContactPersonalBlockNumberAndLabel
                        value = $"Block {primaryContact.PersonalAddress.BlockNumber}"
                    Case ReportablePropertyEnum.ClientPrimaryContactPersonalSectionNumberAndLabel
                        value = $"Section {primaryContact.PersonalAddress.SectionNumber}"
                    Case ReportablePropertyEnum.ClientPrimaryContactPersonalPostOfficeBoxNumberAndLabel
                        value = $"PO Box {primaryContact.PersonalAddress.PoBoxNumber}"

                    Case ReportablePropertyEnum.ClientPrimaryContactWorkCompleteAddress
                        ' The work address cases of the primary contact read WorkAddress and
                        ' follow the personal block case for case.
                        value = primaryContact.WorkAddress.SingleLineAddress
                    Case ReportablePropertyEnum.ClientPrimaryContactWorkLot
                        value = primaryContact.WorkAddress.LotNumber
                    Case ReportablePropertyEnum.ClientPrimaryContactWorkAddress1
                        value = primaryContact.WorkAddress.Address1
                    Case ReportablePropertyEnum.ClientPrimaryContactWorkAddress2
                        value = primaryContact.WorkAddress.Address2
                    Case ReportablePropertyEnum.ClientPrimaryContactWorkSuburb
                        value = primaryContact.WorkAddress.Suburb
                    Case ReportablePropertyEnum.ClientPrimaryContactWorkState
                        value = primaryContact.WorkAddress.State
                    Case ReportablePropertyEnum.ClientPrimaryContactWorkPostcode
                        value = primaryContact.WorkAddress.PostCode
                    Case ReportablePropertyEnum.ClientPrimaryContactWorkMultiLineAddress
                        value = primaryContact.WorkAddress.MultiLineAddress
                    Case ReportablePropertyEnum.ClientPrimaryContactWorkDpLotNumber
                        value = primaryContact.WorkAddress.DpLotNumber
                    Case ReportablePropertyEnum.ClientPrimaryContactWorkBlockNumber
                        value = primaryContact.WorkAddress.BlockNumber
                    Case ReportablePropertyEnum.ClientPrimaryContactWorkSectionNumber
                        value = primaryContact.WorkAddress.SectionNumber
                    Case ReportablePropertyEnum.ClientPrimaryContactWorkPoBoxNumber
                        value = primaryContact.WorkAddress.PoBoxNumber
                    Case ReportablePropertyEnum.ClientPrimaryContactWorkPropertyName
                        value = primaryContact.WorkAddress.PropertyName
                    Case ReportablePropertyEnum.ClientPrimaryContactWorkCountry
                        value = primaryContact.WorkAddress.Country
                    Case ReportablePropertyEnum.ClientPrimaryContactWorkGoogleUrl
                        value = primaryContact.WorkAddress.GetGoogleMapsUrl
                    Case ReportablePropertyEnum.ClientPrimaryContactWorkHyperlinkedSingleLineAddress
                        value = primaryContact.WorkAddress.SingleLineAddress
                    Case ReportablePropertyEnum.ClientPrimaryContactWorkLotNumberAndLabel
                        value = $"Lot {primaryContact.WorkAddress.LotNumber}"
                    Case ReportablePropertyEnum.ClientPrimaryContactWorkDpLotNumberAndLabel
                        value = $"DP Lot {primaryContact.WorkAddress.DpLotNumber}"
                    Case ReportablePropertyEnum.ClientPrimaryContactWorkBlockNumberAndLabel
                        value = $"Block {primaryContact.WorkAddress.BlockNumber}"
                    Case ReportablePropertyEnum.ClientPrimaryContactWorkSectionNumberAndLabel
                        value = $"Section {primaryContact.WorkAddress.SectionNumber}"
                    Case ReportablePropertyEnum.ClientPrimaryContactWorkPostOfficeBoxNumberAndLabel
                        value = $"PO Box {primaryContact.WorkAddress.PoBoxNumber}"
                    Case ReportablePropertyEnum.ClientPrimaryContactWorkBlockAndSection
                        ' Block and section of the contact's work address are joined with " of ".
                        value = $"{primaryContact.WorkAddress.BlockNumber} of {primaryContact.WorkAddress.SectionNumber}"

                    Case ReportablePropertyEnum.ClientPrimaryContactPostalCompleteAddress
                        ' The postal address cases of the primary contact read PostalAddress.
                        value = primaryContact.PostalAddress.SingleLineAddress
                    Case ReportablePropertyEnum.ClientPrimaryContactPostalLot
                        value = primaryContact.PostalAddress.LotNumber
                    Case ReportablePropertyEnum.ClientPrimaryContactPostalAddress1
                        value = primaryContact.PostalAddress.Address1
                    Case ReportablePropertyEnum.ClientPrimaryContactPostalAddress2
                        value = primaryContact.PostalAddress.Address2
                    Case ReportablePropertyEnum.ClientPrimaryContactPostalSuburb
                        value = primaryContact.PostalAddress.Suburb
                    Case ReportablePropertyEnum.ClientPrimaryContactPostalState
                        value = primaryContact.PostalAddress.State
                    Case ReportablePropertyEnum.ClientPrimaryContactPostalPostcode
                        value = primaryContact.PostalAddress.PostCode
                    Case ReportablePropertyEnum.ClientPrimaryContactPostalMultiLineAddress
                        value = primaryContact.PostalAddress.MultiLineAddress
                    Case ReportablePropertyEnum.ClientPrimaryContactPostalDpLotNumber
                        value = primaryContact.PostalAddress.DpLotNumber
                    Case ReportablePropertyEnum.ClientPrimaryContactPostalBlockNumber
                        value = primaryContact.PostalAddress.BlockNumber
                    Case ReportablePropertyEnum.ClientPrimaryContactPostalSectionNumber
                        value = primaryContact.PostalAddress.SectionNumber
                    Case ReportablePropertyEnum.ClientPrimaryContactPostalPoBoxNumber
                        value = primaryContact.PostalAddress.PoBoxNumber
                    Case ReportablePropertyEnum.ClientPrimaryContactPostalPropertyName
                        value = primaryContact.PostalAddress.PropertyName
                    Case ReportablePropertyEnum.ClientPrimaryContactPostalCountry
                        value = primaryContact.PostalAddress.Country
                    Case ReportablePropertyEnum.ClientPrimaryContactPostalGoogleUrl
                        value = primaryContact.PostalAddress.GetGoogleMapsUrl
                    Case ReportablePropertyEnum.ClientPrimaryContactPostalHyperlinkedSingleLineAddress
                        value = primaryContact.PostalAddress.SingleLineAddress
                    Case ReportablePropertyEnum.ClientPrimaryContactPostalLotNumberAndLabel
                        value = $"Lot {primaryContact.PostalAddress.LotNumber}"
                    Case ReportablePropertyEnum.ClientPrimaryContactPostalDpLotNumberAndLabel
                        value = $"DP Lot {primaryContact.PostalAddress.DpLotNumber}"
                    Case ReportablePropertyEnum.ClientPrimaryContactPostalBlockNumberAndLabel
                        value = $"Block {primaryContact.PostalAddress.BlockNumber}"
                    Case ReportablePropertyEnum.ClientPrimaryContactPostalSectionNumberAndLabel
                        value = $"Section {primaryContact.PostalAddress.SectionNumber}"
                    Case ReportablePropertyEnum.ClientPrimaryContactPostalPostOfficeBoxNumberAndLabel
                        value = $"PO Box {primaryContact.PostalAddress.PoBoxNumber}"
                    Case ReportablePropertyEnum.ClientPrimaryContactPostalBlockAndSection
                        ' Block and section of the contact's postal address are joined with " of
                        ' ", so "12" and "4" give "12 of 4".
                        value = $"{primaryContact.PostalAddress.BlockNumber} of {primaryContact.PostalAddress.SectionNumber}"
                End Select
            End If

        ElseIf Me.ReportableProperty.Group Is DocumentTemplateReference.ClientSecondaryContactAddressReportablePropertyGroup Then

            ' The secondary contact address group finds its contact in the same way, through
            ' GetSecondaryContact, with the same handling of a missing client.
            Dim currentClient = options.Client
            Dim secondaryContact As Person
            If currentClient IsNot Nothing Then
                secondaryContact = currentClient.GetSecondaryContact()
            Else
                secondaryContact = Nothing
            End If
            ' When there is no secondary contact, every id in this group renders as empty.
            If secondaryContact IsNot Nothing Then
                Select Case Me.ReportableProperty.ReportablePropertyId
                    Case ReportablePropertyEnum.ClientSecondaryContactWorkCompleteAddress
                        ' The work address cases of the secondary contact come first here, then
                        ' personal, then postal. The order has no effect, because each case names
                        ' a single distinct id.
                        value = secondaryContact.WorkAddress.SingleLineAddress
                    Case ReportablePropertyEnum.ClientSecondaryContactWorkLot
                        value = secondaryContact.WorkAddress.LotNumber
                    Case ReportablePropertyEnum.ClientSecondaryContactWorkAddress1
                        value = secondaryContact.WorkAddress.Address1
                    Case ReportablePropertyEnum.ClientSecondaryContactWorkAddress2
                        value = secondaryContact.WorkAddress.Address2
                    Case ReportablePropertyEnum.ClientSecondaryContactWorkSuburb
                        value = secondaryContact.WorkAddress.Suburb
                    Case ReportablePropertyEnum.ClientSecondaryContactWorkState
                        value = secondaryContact.WorkAddress.State
                    Case ReportablePropertyEnum.ClientSecondaryContactWorkPostcode
                        value = secondaryContact.WorkAddress.PostCode
                    Case ReportablePropertyEnum.ClientSecondaryContactWorkMultiLineAddress
                        value = secondaryContact.WorkAddress.MultiLineAddress
                    Case ReportablePropertyEnum.ClientSecondaryContactWorkDpLotNumber
                        value = secondaryContact.WorkAddress.DpLotNumber
                    Case ReportablePropertyEnum.ClientSecondaryContactWorkBlockNumber
                        value = secondaryContact.WorkAddress.BlockNumber
                    Case ReportablePropertyEnum.ClientSecondaryContactWorkSectionNumber
                        value = secondaryContact.WorkAddress.SectionNumber
                    Case ReportablePropertyEnum.ClientSecondaryContactWorkPoBoxNumber
                        value = secondaryContact.WorkAddress.PoBoxNumber
                    Case ReportablePropertyEnum.ClientSecondaryContactWorkPropertyName
                        value = secondaryContact.WorkAddress.PropertyName
                    Case ReportablePropertyEnum.ClientSecondaryContactWorkCountry
                        value = secondaryContact.WorkAddress.Country
                    Case ReportablePropertyEnum.ClientSecondaryContactWorkGoogleUrl
                        value = secondaryContact.WorkAddress.GetGoogleMapsUrl
                    Case ReportablePropertyEnum.ClientSecondaryContactWorkHyperlinkedSingleLineAddress
                        value = secondaryContact.WorkAddress.SingleLineAddress
                    Case ReportablePropertyEnum.ClientSecondaryContactWorkLotNumberAndLabel
                        ' The labelled work-address cases of the secondary contact use the
                        ' standard prefixes.
                        value = $"Lot {secondaryContact.WorkAddress.LotNumber}"
                    Case ReportablePropertyEnum.ClientSecondaryContactWorkDpLotNumberAndLabel
                        value = $"DP Lot {secondaryContact.WorkAddress.DpLotNumber}"
                    Case ReportablePropertyEnum.ClientSecondaryContactWorkBlockNumberAndLabel
                        value = $"Block {secondaryContact.WorkAddress.BlockNumber}"
                    Case ReportablePropertyEnum.ClientSecondaryContactWorkSectionNumberAndLabel
                        value = $"Section {secondaryContact.WorkAddress.SectionNumber}"
                    Case ReportablePropertyEnum.ClientSecondaryContactWorkPostOfficeBoxNumberAndLabel
                        value = $"PO Box {secondaryContact.WorkAddress.PoBoxNumber}"

                    Case ReportablePropertyEnum.ClientSecondaryContactPersonalCompleteAddress
                        ' The personal address cases of the secondary contact read
                        ' PersonalAddress.
                        value = secondaryContact.PersonalAddress.SingleLineAddress
                    Case ReportablePropertyEnum.ClientSecondaryContactPersonalLot
                        value = secondaryContact.PersonalAddress.LotNumber
                    Case ReportablePropertyEnum.ClientSecondaryContactPersonalAddress1
                        value = secondaryContact.PersonalAddress.Address1
                    Case ReportablePropertyEnum.ClientSecondaryContactPersonalAddress2
                        value = secondaryContact.PersonalAddress.Address2
                    Case ReportablePropertyEnum.ClientSecondaryContactPersonalSuburb
                        value = secondaryContact.PersonalAddress.Suburb
                    Case ReportablePropertyEnum.ClientSecondaryContactPersonalState
                        value = secondaryContact.PersonalAddress.State
                    Case ReportablePropertyEnum.ClientSecondaryContactPersonalPostcode
                        value = secondaryContact.PersonalAddress.PostCode
                    Case ReportablePropertyEnum.ClientSecondaryContactPersonalMultiLineAddress
                        value = secondaryContact.PersonalAddress.MultiLineAddress
                    Case ReportablePropertyEnum.ClientSecondaryContactPersonalDpLotNumber
                        value = secondaryContact.PersonalAddress.DpLotNumber
                    Case ReportablePropertyEnum.ClientSecondaryContactPersonalBlockNumber
                        value = secondaryContact.PersonalAddress.BlockNumber
                    Case ReportablePropertyEnum.ClientSecondaryContactPersonalSectionNumber
                        value = secondaryContact.PersonalAddress.SectionNumber
                    Case ReportablePropertyEnum.ClientSecondaryContactPersonalPoBoxNumber
                        value = secondaryContact.PersonalAddress.PoBoxNumber
                    Case ReportablePropertyEnum.ClientSecondaryContactPersonalPropertyName
                        value = secondaryContact.PersonalAddress.PropertyName
                    Case ReportablePropertyEnum.ClientSecondaryContactPersonalCountry
                        value = secondaryContact.PersonalAddress.Country
                    Case ReportablePropertyEnum.ClientSecondaryContactPersonalGoogleUrl
                        value = secondaryContact.PersonalAddress.GetGoogleMapsUrl
                    Case ReportablePropertyEnum.ClientSecondaryContactPersonalHyperlinkedSingleLineAddress
                        value = secondaryContact.PersonalAddress.SingleLineAddress
                    Case ReportablePropertyEnum.ClientSecondaryContactPersonalLotNumberAndLabel
                        value = $"Lot {secondaryContact.PersonalAddress.LotNumber}"
                    Case ReportablePropertyEnum.ClientSecondaryContactPersonalDpLotNumberAndLabel
                        value = $"DP Lot {secondaryContact.PersonalAddress.DpLotNumber}"
                    Case ReportablePropertyEnum.ClientSecondaryContactPersonalBlockNumberAndLabel
                        value = $"Block {secondaryContact.PersonalAddress.BlockNumber}"
                    Case ReportablePropertyEnum.ClientSecondaryContactPersonalSectionNumberAndLabel
                        value = $"Section {secondaryContact.PersonalAddress.SectionNumber}"
                    Case ReportablePropertyEnum.ClientSecondaryContactPersonalPostOfficeBoxNumberAndLabel
                        value = $"PO Box {secondaryContact.PersonalAddress.PoBoxNumber}"

                    Case ReportablePropertyEnum.ClientSecondaryContactPostalCompleteAddress
                        ' The postal address cases of the secondary contact read PostalAddress.
                        value = secondaryContact.PostalAddress.SingleLineAddress
                    Case ReportablePropertyEnum.ClientSecondaryContactPostalLot
                        value = secondaryContact.PostalAddress.LotNumber
                    Case ReportablePropertyEnum.ClientSecondaryContactPostalAddress1
                        value = secondaryContact.PostalAddress.Address1
                    Case ReportablePropertyEnum.ClientSecondaryContactPostalAddress2
                        value = secondaryContact.PostalAddress.Address2
                    Case ReportablePropertyEnum.ClientSecondaryContactPostalSuburb
                        value = secondaryContact.PostalAddress.Suburb
                    Case ReportablePropertyEnum.ClientSecondaryContactPostalState
                        value = secondaryContact.PostalAddress.State
                    Case ReportablePropertyEnum.ClientSecondaryContactPostalPostcode
                        value = secondaryContact.PostalAddress.PostCode
                    Case ReportablePropertyEnum.ClientSecondaryContactPostalMultiLineAddress
                        value = secondaryContact.PostalAddress.MultiLineAddress
                    Case ReportablePropertyEnum.ClientSecondaryContactPostalDpLotNumber
                        value = secondaryContact.PostalAddress.DpLotNumber
                    Case ReportablePropertyEnum.ClientSecondaryContactPostalBlockNumber
                        value = secondaryContact.PostalAddress.BlockNumber
                    Case ReportablePropertyEnum.ClientSecondaryContactPostalSectionNumber
                        value = secondaryContact.PostalAddress.SectionNumber
                    Case ReportablePropertyEnum.ClientSecondaryContactPostalPoBoxNumber
                        value = secondaryContact.PostalAddress.PoBoxNumber
                    Case ReportablePropertyEnum.ClientSecondaryContactPostalPropertyName
                        value = secondaryContact.PostalAddress.PropertyName
                    Case ReportablePropertyEnum.ClientSecondaryContactPostalCountry
                        value = secondaryContact.PostalAddress.Country
                    Case ReportablePropertyEnum.ClientSecondaryContactPostalGoogleUrl
                        value = secondaryContact.PostalAddress.GetGoogleMapsUrl
                    Case ReportablePropertyEnum.ClientSecondaryContactPostalHyperlinkedSingleLineAddress
                        value = secondaryContact.PostalAddress.SingleLineAddress
                    Case ReportablePropertyEnum.ClientSecondaryContactPostalLotNumberAndLabel
                        value = $"Lot {secondaryContact.PostalAddress.LotNumber}"
                    Case ReportablePropertyEnum.ClientSecondaryContactPostalDpLotNumberAndLabel
                        value = $"DP Lot {secondaryContact.PostalAddress.DpLotNumber}"
                    Case ReportablePropertyEnum.ClientSecondaryContactPostalBlockNumberAndLabel
                        value = $"Block {secondaryContact.PostalAddress.BlockNumber}"
                    Case ReportablePropertyEnum.ClientSecondaryContactPostalSectionNumberAndLabel
                        value = $"Section {secondaryContact.PostalAddress.SectionNumber}"
                    Case ReportablePropertyEnum.ClientSecondaryContactPostalPostOfficeBoxNumberAndLabel
                        value = $"PO Box {secondaryContact.PostalAddress.PoBoxNumber}"
                End Select
            End If

        ElseIf Me.ReportableProperty.Group Is DocumentTemplateReference.PersonWorkflowReportablePropertyGroup And options.PersonWorkflow IsNot Nothing Then

            ' With binds the member accesses that start with a dot to options.PersonWorkflow,
            ' which is evaluated once when the block begins.
            With options.PersonWorkflow
                Select Case Me.ReportableProperty.ReportablePropertyId
                    Case ReportablePropertyEnum.PersonWorkflowWorkflowName
                        value = .Name
                    Case ReportablePropertyEnum.PersonWorkflowCompletionPercentage
                        ' This adds a literal "%" to the raw value, so a PercentComplete of 45
                        ' renders as "45%". The client workflow branch uses "P" instead, which
                        ' multiplies by 100.
                        value = .PercentComplete.ToString & "%"
                    Case ReportablePropertyEnum.PersonWorkflowEstimatedTotalWorkDays
                        value = .EstimatedTotalWorkDays.ToString
                    Case ReportablePropertyEnum.PersonWorkflowMaximumActivityCompletion
                        ' The maximum completion dates of the workflow use the culture's short
                        ' date pattern.
                        value = .MaximumActivityCompletionDate.ToShortDateString
                    Case ReportablePropertyEnum.PersonWorkflowMaximumActivityForecastedCompletion
                        value = .MaximumActivityForecastedCompletionDate.ToShortDateString
                    Case ReportablePropertyEnum.PersonWorkflowRunningTotalCalendarDays
                        ' RunningTotalActualDays feeds the calendar-days id, and the work-days id
                        ' uses RunningTotalWorkDays.
                        value = .RunningTotalActualDays.ToString
                    Case ReportablePropertyEnum.PersonWorkflowRunningTotalWorkDays
                        value = .RunningTotalWorkDays.ToString
                    Case ReportablePropertyEnum.PersonWorkflowLastUpdatedOn
                        ' The last-updated value uses plain ToString, so it includes the time as
                        ' well as the date.
                        value = .WorkflowStatusLastUpdatedOn.ToString
                    Case ReportablePropertyEnum.PersonWorkflowLastUpdatedBy
                        value = .WorkflowStatusLastUpdatedBy
                    Case ReportablePropertyEnum.PersonWorkflowWorkflowStatusName
                        value = .WorkflowStatusName
                    Case ReportablePropertyEnum.PersonWorkflowConvertedJobContractNo
                        value = .CreatedJobContractNo
                    Case ReportablePropertyEnum.PersonWorkflowDetailedDescription
                        ' DetailedDescription is passed through RemoveRichTextFormatting before it
                        ' is inserted. The other text fields in this branch are inserted as
                        ' stored.
                        value = .DetailedDescription.RemoveRichTextFormatting()
                    Case ReportablePropertyEnum.PersonWorkflowCompleteAddress
                        ' The complete address reads the workflow's own SingleLineAddress. The
                        ' hyperlinked case reads .Address.SingleLineAddress instead.
                        value = .SingleLineAddress
                    Case ReportablePropertyEnum.PersonWorkflowLot
                        value = .Address.LotNumber
                    Case ReportablePropertyEnum.PersonWorkflowAddress1
                        value = .Address.Address1
                    Case ReportablePropertyEnum.PersonWorkflowAddress2
                        value = .Address.Address2
                    Case ReportablePropertyEnum.PersonWorkflowSuburb
                        value = .Address.Suburb
                    Case ReportablePropertyEnum.PersonWorkflowState
                        value = .Address.State
                    Case ReportablePropertyEnum.PersonWorkflowMultiLineAddress
                        value = .Address.MultiLineAddress
                    Case ReportablePropertyEnum.PersonWorkflowDpLotNumber
                        value = .Address.DpLotNumber
                    Case ReportablePropertyEnum.PersonWorkflowBlockNumber
                        value = .Address.BlockNumber
                    Case ReportablePropertyEnum.PersonWorkflowSectionNumber
                        value = .Address.SectionNumber
                    Case ReportablePropertyEnum.PersonWorkflowPoBoxNumber
                        value = .Address.PoBoxNumber
                    Case ReportablePropertyEnum.PersonWorkflowCountry
                        value = .Address.Country
                    Case ReportablePropertyEnum.PersonWorkflowGoogleUrl
                        value = .Address.GetGoogleMapsUrl
                    Case ReportablePropertyEnum.PersonWorkflowHyperlinkedSingleLineAddress
                        value = .Address.SingleLineAddress
                    Case ReportablePropertyEnum.PersonWorkflowPropertyName
                        value = .Address.PropertyName
                    Case ReportablePropertyEnum.PersonWorkflowPostcode
                        value = .Address.PostCode
                    Case ReportablePropertyEnum.PersonWorkflowLotNumberAndLabel
                        ' The labelled workflow address cases use the standard prefixes on
                        ' .Address.
                        value = $"Lot {.Address.LotNumber}"
                    Case ReportablePropertyEnum.PersonWorkflowDpLotNumberAndLabel
                        value = $"DP Lot {.Address.DpLotNumber}"
                    Case ReportablePropertyEnum.PersonWorkflowBlockNumberAndLabel
                        value = $"Block {.Address.BlockNumber}"
                    Case ReportablePropertyEnum.PersonWorkflowSectionNumberAndLabel
                        value = $"Section {.Address.SectionNumber}"
                    Case ReportablePropertyEnum.PersonWorkflowPostOfficeBoxNumberAndLabel
                        value = $"PO Box {.Address.PoBoxNumber}"
                    Case ReportablePropertyEnum.PersonWorkflowBlockAndSection
                        value = $"{.Address.BlockNumber} of {.Address.SectionNumber}"
                    Case ReportablePropertyEnum.PersonWorkflowCustomControl
                        ' The workflow's custom controls go through the shared formatter.
                        value = GetCustomControlFormattedValue(.CustomControlValues)
                End Select
            End With

        ElseIf Me.ReportableProperty.Group Is DocumentTemplateReference.ClientWorkflowReportablePropertyGroup And options.ClientWorkflow IsNot Nothing Then

            ' The client workflow case list mirrors the person workflow one, and it falls through
            ' in the same way when options.ClientWorkflow is Nothing.
            With options.ClientWorkflow
                Select Case Me.ReportableProperty.ReportablePropertyId
                    Case ReportablePropertyEnum.ClientWorkflowWorkflowName
                        value = .Name
                    Case ReportablePropertyEnum.ClientWorkflowCompletionPercentage
                        ' "P" multiplies by 100. A PercentComplete of 0.45 renders as forty-five
                        ' with two decimals, such as "45.00%", while a value of 45 would render as
                        ' 4,500 percent. The person workflow branch formats its own
                        ' PercentComplete differently.
                        value = .PercentComplete.ToString("P")
                    Case ReportablePropertyEnum.ClientWorkflowEstimatedTotalWorkDays
                        value = .EstimatedTotalWorkDays.ToString
                    Case ReportablePropertyEnum.ClientWorkflowMaximumActivityCompletion
                        value = .MaximumActivityCompletionDate.ToShortDateString
                    Case ReportablePropertyEnum.ClientWorkflowMaximumActivityForecastedCompletion
                        value = .MaximumActivityForecastedCompletionDate.ToShortDateString
                    Case ReportablePropertyEnum.ClientWorkflowRunningTotalCalendarDays
                        value = .RunningTotalActualDays.ToString
                    Case ReportablePropertyEnum.ClientWorkflowRunningTotalWorkDays
                        value = .RunningTotalWorkDays.ToString
                    Case ReportablePropertyEnum.ClientWorkflowLastUpdatedOn
                        ' As in the person workflow, the last-updated value uses plain ToString
                        ' and includes the time.
                        value = .WorkflowStatusLastUpdatedOn.ToString
                    Case ReportablePropertyEnum.ClientWorkflowLastUpdatedBy
                        value = .WorkflowStatusLastUpdatedBy
                    Case ReportablePropertyEnum.ClientWorkflowWorkflowStatusName
                        value = .WorkflowStatusName
                    Case ReportablePropertyEnum.ClientWorkflowConvertedJobContractNo
                        value = .CreatedJobContractNo
                    Case ReportablePropertyEnum.ClientWorkflowDetailedDescription
                        ' The detailed description is passed through RemoveRichTextFormatting, as
                        ' in the person workflow branch.
                        value = .DetailedDescription.RemoveRichTextFormatting()
                    Case ReportablePropertyEnum.ClientWorkflowCompleteAddress
                        ' The complete address reads the client workflow's own SingleLineAddress,
                        ' and the hyperlinked id below reads .Address.SingleLineAddress.
                        value = .SingleLineAddress
                    Case ReportablePropertyEnum.ClientWorkflowLot
                        value = .Address.LotNumber
                    Case ReportablePropertyEnum.ClientWorkflowAddress1
                        value = .Address.Address1
                    Case ReportablePropertyEnum.ClientWorkflowAddress2
                        value = .Address.Address2
                    Case ReportablePropertyEnum.ClientWorkflowSuburb
                        value = .Address.Suburb
                    Case ReportablePropertyEnum.ClientWorkflowState
                        value = .Address.State
                    Case ReportablePropertyEnum.ClientWorkflowMultiLineAddress
                        value = .Address.MultiLineAddress
                    Case ReportablePropertyEnum.ClientWorkflowDpLotNumber
                        value = .Address.DpLotNumber
                    Case ReportablePropertyEnum.ClientWorkflowBlockNumber
                        value = .Address.BlockNumber
                    Case ReportablePropertyEnum.ClientWorkflowSectionNumber
                        value = .Address.SectionNumber
                    Case ReportablePropertyEnum.ClientWorkflowPoBoxNumber
                        value = .Address.PoBoxNumber
                    Case ReportablePropertyEnum.ClientWorkflowCountry
                        value = .Address.Country
                    Case ReportablePropertyEnum.ClientWorkflowGoogleUrl
                        value = .Address.GetGoogleMapsUrl
                    Case ReportablePropertyEnum.ClientWorkflowHyperlinkedSingleLineAddress
                        value = .Address.SingleLineAddress
                    Case ReportablePropertyEnum.ClientWorkflowPropertyName
                        value = .Address.PropertyName
                    Case ReportablePropertyEnum.ClientWorkflowPostcode
                        value = .Address.PostCode
                    Case ReportablePropertyEnum.ClientWorkflowLotNumberAndLabel
                        value = $"Lot {.Address.LotNumber}"
                    Case ReportablePropertyEnum.ClientWorkflowDpLotNumberAndLabel
                        value = $"DP Lot {.Address.DpLotNumber}"
                    Case ReportablePropertyEnum.ClientWorkflowBlockNumberAndLabel
                        value = $"Block {.Address.BlockNumber}"
                    Case ReportablePropertyEnum.ClientWorkflowSectionNumberAndLabel
                        value = $"Section {.Address.SectionNumber}"
                    Case ReportablePropertyEnum.ClientWorkflowPostOfficeBoxNumberAndLabel
                        value = $"PO Box {.Address.PoBoxNumber}"
                    Case ReportablePropertyEnum.ClientWorkflowBlockAndSection
                        value = $"{.Address.BlockNumber} of {.Address.SectionNumber}"
                    Case ReportablePropertyEnum.ClientWorkflowCustomControl
                        value = GetCustomControlFormattedValue(.CustomControlValues)
                End Select
            End With

        ElseIf Me.ReportableProperty.Group Is DocumentTemplateReference.CreateUserReportablePropertyGroup Then

            ' The creating user is whoever User.CurrentlyLoggedInUser returns when GetData runs,
            ' and nothing in options affects it. When no user is logged in, the group renders as
            ' empty.
            If User.CurrentlyLoggedInUser IsNot Nothing Then
                Select Case Me.ReportableProperty.ReportablePropertyId
                    Case ReportablePropertyEnum.CreateUserLogonName
                        value = User.CurrentlyLoggedInUser.LogonName
                    Case ReportablePropertyEnum.CreateUserFullName
                        value = User.CurrentlyLoggedInUser.FullName
                    Case ReportablePropertyEnum.CreateUserFirstName
                        value = User.CurrentlyLoggedInUser.FirstName
                    Case ReportablePropertyEnum.CreateUserSurname
                        value = User.CurrentlyLoggedInUser.LastName
                    Case ReportablePropertyEnum.CreateUserWorkEmail
                        value = User.CurrentlyLoggedInUser.WorkEmail
                    Case ReportablePropertyEnum.CreateUserJobDescription
                        value = User.CurrentlyLoggedInUser.JobDescription
                    Case ReportablePropertyEnum.CreateUserManager
                        ' The manager name needs a manager, and without one the result is empty.
                        If User.CurrentlyLoggedInUser.Manager IsNot Nothing Then
                            value = User.CurrentlyLoggedInUser.Manager.FullName
                        End If
                    Case ReportablePropertyEnum.CreateUserWorkDirectNumber
                        value = User.CurrentlyLoggedInUser.WorkDirect
                    Case ReportablePropertyEnum.CreateUserWorkMobile
                        value = User.CurrentlyLoggedInUser.WorkMobile
                    Case ReportablePropertyEnum.CreateUserWorkPhone
                        value = User.CurrentlyLoggedInUser.WorkPhone
                    Case ReportablePropertyEnum.CreateUserWorkPrimaryCommunicationValue
                        value = User.CurrentlyLoggedInUser.WorkPrimaryCommunicationValue
                End Select
            End If

        ElseIf Me.ReportableProperty.Group Is DocumentTemplateReference.ServiceProviderReportablePropertyGroup Then

            ' A provider is resolved in order. An explicit options.ServiceProvider wins; otherwise
            ' the job's activity for ReferenceService is tried, then options.Activity, and the
            ' provider is taken from whichever activity was found.
            Dim provider As ServiceProvider = options.ServiceProvider
            If provider Is Nothing Then
                Dim currentActivity As Activity = Nothing
                If options.Job IsNot Nothing AndAlso Me.ReferenceService IsNot Nothing Then
                    ' The job search matches on Service.PrimaryKey, as in the activity group, and
                    ' takes the first matching activity.
                    currentActivity = options.Job.Activities.Where(Function(a As JobActivity) a.Service.PrimaryKey = Me.ReferenceService.PrimaryKey).FirstOrDefault
                End If
                ' Unlike the activity group, a failed search here falls back to options.Activity.
                ' The same fall-back is used when there is no job or no ReferenceService.
                If currentActivity Is Nothing Then
                    currentActivity = options.Activity
                End If
                If currentActivity IsNot Nothing Then
                    ' An activity without a provider leaves provider as Nothing, and every id in
                    ' the group then renders as empty.
                    provider = currentActivity.ServiceProvider
                End If
            End If
            If provider IsNot Nothing Then
                Select Case Me.ReportableProperty.ReportablePropertyId
                    Case ReportablePropertyEnum.ServiceProviderOrganisationName
                        value = provider.OrganisationName
                    Case ReportablePropertyEnum.ServiceProviderOrganizationTradingAsName
                        value = provider.OrganisationTradingAsName
                    Case ReportablePropertyEnum.ServiceProviderOrganisationPreferredName
                        value = provider.OrganisationPreferredName
                    Case ReportablePropertyEnum.ServiceProviderAddressMultiline
                        ' The multi-line and single-line addresses come from the provider's
                        ' WorkAddress.
                        value = provider.WorkAddress.MultiLineAddress
                    Case ReportablePropertyEnum.ServiceProviderAddress
                        value = provider.WorkAddress.SingleLineAddress

                    ' This is the expiry block for the provider group, with an offset of 7000, so
                    ' id 7005 reads code number 5. The numbers line up only if
                    ' ServiceProviderStatutoryRequirementStartRange_Expiry is 7000. A missing
                    ' requirement gives "No Date Supplied" and a requirement without an expiry
                    ' date gives an empty string, as in the activity group. No provider test is
                    ' needed here, because provider was checked above.
                    Case CType(ReportablePropertyEnum.ServiceProviderStatutoryRequirementStartRange_Expiry, Integer) + 1 To CType(ReportablePropertyEnum.ServiceProviderStatutoryRequirementEndRange_Expiry, Integer)
                        Dim expiryRequirement As ServiceProvider.StatutoryRequirement = provider.StatutoryRequirements.FirstOrDefault(Function(sr As ServiceProvider.StatutoryRequirement) sr.StatutoryRequirementCode.CodeNumber = CInt(Me.ReportableProperty.ReportablePropertyId) - 7000)
                        If expiryRequirement IsNot Nothing Then
                            value = If(expiryRequirement.ExpiryDate.HasValue, expiryRequirement.ExpiryDate.Value.ToShortDateString, String.Empty)
                        Else
                            value = "No Date Supplied"
                        End If
                    Case CType(ReportablePropertyEnum.ServiceProviderStatutoryRequirementStartRange_Comment, Integer) + 1 To CType(ReportablePropertyEnum.ServiceProviderStatutoryRequirementEndRange_Comment, Integer)
                        ' The offset is 9000, so id 9004 reads requirement 4. The block must start
                        ' at ServiceProviderStatutoryRequirementStartRange_Comment + 1 = 9001.
                        Dim requirement As ServiceProvider.StatutoryRequirement = provider.StatutoryRequirements.FirstOrDefault(Function(sr As ServiceProvider.StatutoryRequirement) sr.StatutoryRequirementCode.CodeNumber = CInt(Me.ReportableProperty.ReportablePropertyId) - 9000)
                        If requirement IsNot Nothing Then
                            value = requirement.Comment
                        Else
                            ' The wording is the same "not assigned" text as in the activity
                            ' group.
                            value = "Statutory Requirement not assigned"
                        End If

                    Case CType(ReportablePropertyEnum.ServiceProviderStatutoryRequirementStartRange_Company, Integer) + 1 To CType(ReportablePropertyEnum.ServiceProviderStatutoryRequirementEndRange_Company, Integer)
                        ' The offset is 11000, so id 11002 reads requirement 2. The block must
                        ' start at ServiceProviderStatutoryRequirementStartRange_Company + 1 = 11001.
                        Dim requirement As ServiceProvider.StatutoryRequirement = provider.StatutoryRequirements.FirstOrDefault(Function(sr As ServiceProvider.StatutoryRequirement) sr.StatutoryRequirementCode.CodeNumber = CInt(Me.ReportableProperty.ReportablePropertyId) - 11000)
                        If requirement IsNot Nothing Then
                            value = requirement.Company
                        Else
                            value = "Statutory Requirement not assigned"
                        End If

                    Case CType(ReportablePropertyEnum.ServiceProviderStatutoryRequirementStartRange_PolicyNumber, Integer) + 1 To CType(ReportablePropertyEnum.ServiceProviderStatutoryRequirementEndRange_PolicyNumber, Integer)
                        ' The offset is 13000, so id 13010 reads requirement 10. The block must
                        ' start at ServiceProviderStatutoryRequirementStartRange_PolicyNumber + 1 = 13001.
                        Dim requirement As ServiceProvider.StatutoryRequirement = provider.StatutoryRequirements.FirstOrDefault(Function(sr As ServiceProvider.StatutoryRequirement) sr.StatutoryRequirementCode.CodeNumber = CInt(Me.ReportableProperty.ReportablePropertyId) - 13000)
                        If requirement IsNot Nothing Then
                            value = requirement.PolicyNumber
                        Else
                            value = "Statutory Requirement not assigned"
                        End If

                    Case ReportablePropertyEnum.ServiceProviderWorkPhoneNo
                        value = provider.WorkPhone
                    Case ReportablePropertyEnum.ServiceProviderWorkFaxNo
                        value = provider.WorkFax
                    Case ReportablePropertyEnum.ServiceProviderContactFullName
                        ' "No Contact" is chosen by whether PersonRelationships has any entries,
                        ' not by a primary-contact lookup. A provider that has relationships
                        ' returns PrimaryContactFullName.
                        If provider.PersonRelationships.Any Then
                            value = provider.PrimaryContactFullName
                        Else
                            value = "No Contact"
                        End If
                    Case ReportablePropertyEnum.ServiceProviderWorkMobile
                        ' Mobile and email are read from the provider's primary-contact
                        ' properties, with no "No Contact" fallback.
                        value = provider.PrimaryContactMobile
                    Case ReportablePropertyEnum.ServiceProviderWorkEmail
                        value = provider.PrimaryContactWorkEmail
                    Case ReportablePropertyEnum.ServiceProviderLicenseNo1
                        value = provider.LicenseNumber
                    Case ReportablePropertyEnum.ServiceProviderLicenseNo2
                        value = provider.LicenseNumber2
                    Case ReportablePropertyEnum.ServiceProviderABN
                        value = provider.ABN
                    Case ReportablePropertyEnum.ServiceProviderEntityCode
                        ' The licence numbers, ABN and entity code are copied as stored on the
                        ' provider.
                        value = provider.EntityCode
                    Case ReportablePropertyEnum.ServiceProviderLotNumber
                        value = provider.WorkAddress.LotNumber
                    Case ReportablePropertyEnum.ServiceProviderDpLotNumber
                        value = provider.WorkAddress.DpLotNumber
                    Case ReportablePropertyEnum.ServiceProviderSectionNumber
                        value = provider.WorkAddress.SectionNumber
                    Case ReportablePropertyEnum.ServiceProviderPostOfficeBoxNumber
                        value = provider.WorkAddress.PoBoxNumber
                    Case ReportablePropertyEnum.ServiceProviderBlockNumber
                        value = provider.WorkAddress.BlockNumber
                    Case ReportablePropertyEnum.ServiceProviderPropertyName
                        value = provider.WorkAddress.PropertyName
                    Case ReportablePropertyEnum.ServiceProviderAddress1
                        value = provider.WorkAddress.Address1
                    Case ReportablePropertyEnum.ServiceProviderAddress2
                        value = provider.WorkAddress.Address2
                    Case ReportablePropertyEnum.ServiceProviderSuburb
                        value = provider.WorkAddress.Suburb
                    Case ReportablePropertyEnum.ServiceProviderState
                        value = provider.WorkAddress.State
                    Case ReportablePropertyEnum.ServiceProviderPostcode
                        value = provider.WorkAddress.PostCode
                    Case ReportablePropertyEnum.ServiceProviderCountry
                        value = provider.WorkAddress.Country
                    Case ReportablePropertyEnum.ServiceProviderGoogleMapsUrl
                        value = provider.WorkAddress.GetGoogleMapsUrl
                    Case ReportablePropertyEnum.ServiceProviderHyperlinkedSingleLineAddress
                        value = provider.WorkAddress.SingleLineAddress
                    Case ReportablePropertyEnum.ServiceProviderCustomControl
                        ' The provider's custom controls go through the shared formatter.
                        value = GetCustomControlFormattedValue(provider.CustomControlValues)
                    Case ReportablePropertyEnum.ServiceProviderLotNumberAndLabel
                        ' The labelled provider address cases use the standard prefixes on
                        ' WorkAddress.
                        value = $"Lot {provider.WorkAddress.LotNumber}"
                    Case ReportablePropertyEnum.ServiceProviderDpLotNumberAndLabel
                        value = $"DP Lot {provider.WorkAddress.DpLotNumber}"
                    Case ReportablePropertyEnum.ServiceProviderBlockNumberAndLabel
                        value = $"Block {provider.WorkAddress.BlockNumber}"
                    Case ReportablePropertyEnum.ServiceProviderSectionNumberAndLabel
                        value = $"Section {provider.WorkAddress.SectionNumber}"
                    Case ReportablePropertyEnum.ServiceProviderPostOfficeBoxNumberAndLabel
                        value = $"PO Box {provider.WorkAddress.PoBoxNumber}"
                    Case ReportablePropertyEnum.ServiceProviderBlockAndSection
                        value = $"{provider.WorkAddress.BlockNumber} of {provider.WorkAddress.SectionNumber}"
                End Select
            End If

        ElseIf Me.ReportableProperty.Group Is DocumentTemplateReference.MessageReportablePropertyGroup Then
            ' The message fields need options.MessageToAttachDocumentTo. The subject and the text
            ' are inserted as stored.
            If options.MessageToAttachDocumentTo IsNot Nothing Then
                Select Case Me.ReportableProperty.ReportablePropertyId
                    Case ReportablePropertyEnum.MessageSubject
                        value = options.MessageToAttachDocumentTo.Subject
                    Case ReportablePropertyEnum.MessageText
                        value = options.MessageToAttachDocumentTo.MessageText
                End Select
            End If

        ElseIf Me.ReportableProperty.Group Is DocumentTemplateReference.InspectionReportablePropertyGroup Then

            ' When options.Inspection is Nothing, every inspection id renders as empty.
            If options.Inspection IsNot Nothing Then

                Select Me.ReportableProperty.ReportablePropertyId
                    Case ReportablePropertyEnum.InspectionName
                        value = options.Inspection.Name
                    Case ReportablePropertyEnum.InspectionCreatedBy
                        value = options.Inspection.CreatedBy
                    Case ReportablePropertyEnum.InspectionCreatedOn
                        ' The created date uses the culture's short date pattern.
                        value = options.Inspection.CreatedOn.ToShortDateString
                    Case ReportablePropertyEnum.InspectionCompletedBy
                        value = options.Inspection.CompletedByUserFullName
                    Case ReportablePropertyEnum.InspectionCompletedOn
                        Dim inspectionCompletedOn As DateTime? = options.Inspection.CompletedOn
                        ' CompletedOn is nullable. ?. gives Nothing for an inspection that is not
                        ' complete, and the If operator replaces that with "No Date Supplied". A
                        ' completed inspection gives its short date.
                        value = If(inspectionCompletedOn?.ToShortDateString, "No Date Supplied")
                    Case ReportablePropertyEnum.InspectionDefectCategory
                        value = options.Inspection.DefectCategoryName
                    Case ReportablePropertyEnum.InspectionLocationCount
                        ' This counts the locations whose NotApplicable flag is False, so 5
                        ' locations with 2 marked not applicable give "3".
                        value = options.Inspection.InspectionLocations.Where(Function(x) Not x.NotApplicable).Count().ToString()
                    Case ReportablePropertyEnum.InspectionTotalQuestionCount
                        ' Every question count starts from GetApplicableInspectionAnswers, which
                        ' is called again for each id. The total is its count, and the four cases
                        ' below filter it by Response.
                        value = options.Inspection.GetApplicableInspectionAnswers().Count.ToString()
                    Case ReportablePropertyEnum.InspectionQuestionsAnsweredYesCount
                        ' This counts only Yes responses, so 10 applicable answers of which 6 are
                        ' Yes give "6".
                        value = options.Inspection.GetApplicableInspectionAnswers().Where(Function(x) x.Response = InspectionQuestionResponseEnum.Yes).Count.ToString
                    Case ReportablePropertyEnum.InspectionQuestionsAnsweredNoCount
                        value = options.Inspection.GetApplicableInspectionAnswers().Where(Function(x) x.Response = InspectionQuestionResponseEnum.No).Count.ToString
                    Case ReportablePropertyEnum.InspectionQuestionsAnsweredNotApplicableCount
                        ' This counts only NotApplicable responses, so a question answered that
                        ' way still counts toward the total above.
                        value = options.Inspection.GetApplicableInspectionAnswers().Where(Function(x) x.Response = InspectionQuestionResponseEnum.NotApplicable).Count.ToString
                    Case ReportablePropertyEnum.InspectionUnansweredQuestionCount
                        ' This counts only the Unanswered responses among the applicable answers.
                        value = options.Inspection.GetApplicableInspectionAnswers().Where(Function(x) x.Response = InspectionQuestionResponseEnum.Unanswered).Count.ToString
                    Case ReportablePropertyEnum.InspectionSignOffName
                        value = options.Inspection.SignOffName
                    Case ReportablePropertyEnum.InspectionSignOffSignature
                        ' The signature is inserted as its SVG text string.
                        value = options.Inspection.SignOffSignatureSvg
                End Select
            End If

        ElseIf Me.ReportableProperty.Group Is DocumentTemplateReference.CreationDatePropertyGroup Then

            ' The creation dates read the clock when GetData runs, so generating a document again
            ' changes them. No field in options is involved.
            Select Case Me.ReportableProperty.ReportablePropertyId
                Case ReportablePropertyEnum.CreationSystemDateLong
                    value = Date.Now.ToLongDateString
                Case ReportablePropertyEnum.CreationDate1Long
                    ' On 3 March 1990 this pattern gives "Saturday, 03 March 1990".
                    value = Date.Now.ToString("dddd, dd MMMM yyyy")
                Case ReportablePropertyEnum.CreationDate2Long
                    ' Day(Now()) passes today's day number to the suffix helper, and the result is
                    ' quoted as a literal, as in the birth-date formats. If the helper returns
                    ' "3rd", 3 March 1990 renders as "Saturday, 3rd March, 1990".
                    value = Date.Now.ToString($"dddd, '{Day(Now()).ToStringWithSuffix()}' MMMM, yyyy")
                Case ReportablePropertyEnum.CreationDate3Long
                    value = Date.Now.ToString("dd MMMM yyyy")
                Case ReportablePropertyEnum.CreationDate4Long
                    ' This is the same quoted-suffix form without the weekday, for example "3rd
                    ' March, 1990".
                    value = Date.Now.ToString($"'{Day(Now()).ToStringWithSuffix()}' MMMM, yyyy")
                Case ReportablePropertyEnum.CreationSystemDateShort
                    value = Date.Now.ToShortDateString
                Case ReportablePropertyEnum.CreationDate1Short
                    ' Here too, "/" is the culture's date separator placeholder, so the output is
                    ' "03/03/1990" only where that separator is a slash.
                    value = Date.Now.ToString("dd/MM/yyyy")
                Case ReportablePropertyEnum.CreationDate2Short
                    value = Date.Now.ToString("dd/MMM/yyyy")
            End Select

        End If

        ' Every path that left value unset becomes String.Empty, so callers never receive Nothing.
        ' This covers a missing source object, an id with no matching case, a missing nested
        ' object, and a property that itself returned Nothing.
        If value Is Nothing Then value = String.Empty

        Return value

    End Function


#End Region


End Class
