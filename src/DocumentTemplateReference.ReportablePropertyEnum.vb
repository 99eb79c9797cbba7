' Declares integer codes that identify reportable properties, grouped by subject: creation dates
' and the creating user, then jobs, activities, clients, service providers, job variations,
' persons, workflows, defects and inspections. The enum is nested in DocumentTemplateReference, so
' callers reach it as DocumentTemplateReference.ReportablePropertyEnum. Members sit in numeric
' bands per subject, with gaps left so a related member can be slotted in beside its partner.
' Several groups reuse one list of suffixes at a fixed spacing. The statutory requirement entries
' declare only the bounds of wide ranges, and the values inside those ranges have no member.
Imports FenvoRix.Foundation

Partial Public MustInherit Class DocumentTemplateReference
    Inherits OnSiteBusinessEntityBaseWithSavePattern
    Implements IPrimaryKey(Of Guid)

    ''' <summary>
    ''' No underlying type is given, so members are Integer, and any Integer can be cast to this
    ''' type, including one that lies between two members. For such a value Enum.IsDefined returns
    ''' False and ToString returns its digits. A new member needs a value no other member uses,
    ''' because two names on one value make ToString ambiguous for that value. If these codes are
    ''' stored or compared as integers, renumbering a member changes what those numbers mean, so new
    ''' entries should take unused values instead of shifting existing ones.
    ''' </summary>
    Public Enum ReportablePropertyEnum
        ''' <summary>
        ''' These eight creation-date members are format variants of one date: system long and
        ''' short, Date1 and Date2 short, and Date1 to Date4 long, spaced by 10 from 110 to 180.
        ''' PersonDateOfBirth repeats the same eight variants at 5280 to 5287 but numbers the long
        ''' forms first. No single offset maps one set onto the other: CreationDate1Short is 130
        ''' while PersonDateOfBirthDate1Short is 5286.
        ''' </summary>
        CreationSystemDateLong = 110
        CreationSystemDateShort = 120
        CreationDate1Short = 130
        CreationDate2Short = 140
        CreationDate1Long = 150
        CreationDate2Long = 160
        CreationDate3Long = 170
        CreationDate4Long = 180
        ''' <summary>
        ''' Creating-user fields run in steps of 10 from 210 to 290. FirstName and Surname take 223
        ''' and 226 in the gap after FullName at 220, so they sit beside it without moving the later
        ''' fields. ActivityUser, ClientSalesperson and PersonSalesperson carry similar field lists
        ''' under their own numbering, so match those fields by name and not by offset.
        ''' </summary>
        CreateUserLogonName = 210
        CreateUserFullName = 220
        CreateUserFirstName = 223
        CreateUserSurname = 226
        CreateUserWorkEmail = 230
        CreateUserJobDescription = 240
        CreateUserManager = 250
        CreateUserWorkDirectNumber = 260
        CreateUserWorkMobile = 270
        CreateUserWorkPhone = 280
        CreateUserWorkPrimaryCommunicationValue = 290
        ''' <summary>
        ''' Job members occupy 1010 to 1380, mostly in steps of 10. Values such as 1141, 1171 and
        ''' 1172 fill the unit gaps after a base member to keep a variant next to its partner; for
        ''' example, JobContractValueExGst is 1141, directly after JobContractValueIncGst at 1140.
        ''' </summary>
        JobContractNo = 1010
        JobCompleteAddress = 1020
        JobLot = 1030
        JobAddress1 = 1040
        JobAddress2 = 1050
        JobSuburb = 1060
        JobState = 1070
        JobPostcode = 1080
        JobStartDate = 1100
        JobContractValueIncGst = 1140
        JobContractValueExGst = 1141
        JobContractStartDate = 1150
        JobContractEndDate = 1160
        JobContractDuration = 1170
        JobContractEotAllowanceDays = 1171
        JobContractDurationAdjustment = 1172
        ''' <summary>
        ''' The address parts from JobMultiLineAddress at 1175 to JobGoogleUrl at 1199 fill the
        ''' space between JobContractDurationAdjustment at 1172 and JobPercentageComplete at 1200.
        ''' Since 1198, 1199 and 1200 are all taken, another address part cannot go after
        ''' JobGoogleUrl without reaching past 1200.
        ''' </summary>
        JobMultiLineAddress = 1175
        JobDpLotNumber = 1187
        JobBlockNumber = 1189
        JobSectionNumber = 1191
        JobPoBoxNumber = 1193
        JobPropertyName = 1195
        JobCountry = 1197
        JobHyperlinkedSingleLineAddress = 1198
        JobGoogleUrl = 1199
        JobPercentageComplete = 1200
        JobRegion = 1210
        JobStatus = 1220
        ''' <summary>
        ''' Stoppage counts use 1230, 1232 and 1234, and day totals use 1240 to 1247. The plain
        ''' calendar-day total is at 1240 while the plain work-day total is last at 1247, so those
        ''' two partners are not adjacent even though they describe the same stoppages.
        ''' </summary>
        JobStoppageCount = 1230
        JobClaimableStoppageCount = 1232
        JobNonReportableStoppageCount = 1234
        JobTotalStoppageCalendarDays = 1240
        JobTotalClaimableStoppageWorkDays = 1241
        JobTotalClaimableStoppageCalendarDays = 1242
        JobTotalNonReportableStoppageWorkDays = 1245
        JobTotalNonReportableStoppageCalendarDays = 1246
        JobTotalStoppageWorkDays = 1247
        JobRunningTotalActualDays = 1250
        JobTotalBaselineDays = 1270
        JobForecastRelativeToBaselineInWorkDays = 1280
        JobEstimatedTotalWorkDays = 1290
        JobRunningTotalWorkDays = 1300
        JobMaxActivityCompletionDate = 1310
        JobMaxActivityForecastedCompletionDate = 1320
        JobMaxBaselineActivityForecastedCompletionDate = 1330
        JobDatabuildOrderNumberCommaDelimited = 1340
        JobDatabuildOrderTable = 1350
        JobCustomControl = 1360
        JobAcceptedVariationCount = 1370
        JobAcceptedVariationTotalFinalCostSum = 1380

        'Composite Address properties
        JobLotNumberAndLabel = 1500
        ''' <summary>
        ''' Every composite block of this kind uses the same six suffixes at offsets 0, 10, 20, 30,
        ''' 40 and 50 from its base. Here the base is 1500, so JobSectionNumberAndLabel is 1500 + 30
        ''' = 1530. The same layout recurs at 2700, at 16000 through 23000, and at offset 170 inside
        ''' each client contact address block.
        ''' </summary>
        JobDpLotNumberAndLabel = 1510
        JobBlockNumberAndLabel = 1520
        JobSectionNumberAndLabel = 1530
        JobPostOfficeBoxNumberAndLabel = 1540
        JobBlockAndSection = 1550

        ''' <summary>
        ''' Activity dates interleave booked, forecasted, actual and preferred values instead of
        ''' grouping them by kind. For example, ActivityBookedCompletionDate at 2045 sits between
        ''' the forecasted (2040) and actual (2050) completion dates, and 2051 to 2053 follow the
        ''' actual completion.
        ''' </summary>
        ActivityBookedStartDate = 2010
        ActivityForecastedStartDate = 2020
        ActivityStartDate = 2030
        ActivityForecastedCompletionDate = 2040
        ActivityBookedCompletionDate = 2045
        ActivityCompletionDate = 2050
        ActivityNaCompletionDisplay = 2051
        ActivityPreferredStartDate = 2052
        ActivityPreferredCompletionDate = 2053
        ''' <summary>
        ''' The activity service provider fields from OrganisationName (2060) through WorkEmail
        ''' (2120) are 1950 below the matching ServiceProvider members (4010 through 4070).
        ''' LicenseNo2 at 2141 against 4095, and ABN at 2145 against 4100, break that spacing, so
        ''' convert between the two groups by name and not by adding 1950.
        ''' </summary>
        ActivityServiceProviderOrganisationName = 2060
        ActivityServiceProviderOrganizationTradingAsName = 2063
        ActivityServiceProviderOrganisationPreferredName = 2066
        ActivityServiceProviderContactFullName = 2070
        ActivityServiceProviderAddress = 2080
        ActivityServiceProviderWorkPhone = 2090
        ActivityServiceProviderWorkFaxNo = 2100
        ActivityServiceProviderMobileNo = 2110
        ActivityServiceProviderWorkEmail = 2120
        ActivityServiceProviderLicenseNo1 = 2140
        ActivityServiceProviderLicenseNo2 = 2141
        ActivityServiceProviderABN = 2145
        ActivityStoppageReason = 2150
        ActivityCostCode = 2160
        ActivityLogonName = 2170
        ActivityUserFullName = 2180
        ActivityUserFirstName = 2183
        ActivityUserSurname = 2186
        ActivityUserJobDescription = 2190
        ActivityUserWorkPrimaryCommunicationValue = 2200
        ActivityUserWorkDirectNumber = 2203
        ActivityUserWorkMobile = 2206
        ActivityUserWorkEmail = 2208
        ActivityUserWorkPhone = 2209
        ActivityUserManager = 2210
        ActivityDescription = 2220
        ActivityDuration = 2230
        ActivityMilestone = 2240
        ActivityOffset = 2250
        ActivitySequenceNo = 2260
        ActivityType = 2270
        ActivityTotalCalendarDays = 2280
        ActivityTotalWorkDays = 2290
        ''' <summary>
        ''' The activity service provider address parts run in steps of 10 from the multi-line
        ''' address at 2300 to the Google Maps URL at 2430. The hyperlinked address and custom
        ''' control take 2432 and 2435, before the order numbers at 2440.
        ''' </summary>
        ActivityServiceProviderMultiLineAddress = 2300
        ActivityServiceProviderLotNumber = 2310
        ActivityServiceProviderDpLotNumber = 2320
        ActivityServiceProviderBlockNumber = 2330
        ActivityServiceProviderSectionNumber = 2340
        ActivityServiceProviderPostalBoxNumber = 2350
        ActivityServiceProviderPropertyName = 2360
        ActivityServiceProviderAddress1 = 2370
        ActivityServiceProviderAddress2 = 2380
        ActivityServiceProviderSuburb = 2390
        ActivityServiceProviderState = 2400
        ActivityServiceProviderPostalCode = 2410
        ActivityServiceProviderCountry = 2420
        ActivityServiceProviderGoogleMapsUrl = 2430
        ActivityServiceProviderHyperlinkedSingleLineAddress = 2432
        ActivityServiceProviderCustomControl = 2435
        ActivityDatabuildOrderNumberCommaDelimited = 2440
        ActivityDatabuildOrderTable = 2450
        'Composite Address properties
        ActivityServiceProviderLotNumberAndLabel = 2700
        ''' <summary>
        ''' The activity service provider composites use base 2700 with the six-suffix offsets, so
        ''' ActivityServiceProviderPostOfficeBoxNumberAndLabel is 2700 + 40 = 2740. The values 2760
        ''' and 2770 come after the block's last offset of 50.
        ''' </summary>
        ActivityServiceProviderDpLotNumberAndLabel = 2710
        ActivityServiceProviderBlockNumberAndLabel = 2720
        ActivityServiceProviderSectionNumberAndLabel = 2730
        ActivityServiceProviderPostOfficeBoxNumberAndLabel = 2740
        ActivityServiceProviderBlockAndSection = 2750
        'New Activity Fields
        ActivityClientPortalFriendlyName = 2760
        ActivityClientPortalDetailedDescription = 2770

        ''' <summary>
        ''' Client members start at 3010. The half-step values 3025 and 3095 place the multi-line
        ''' address and the full name next to their single-part partners.
        ''' </summary>
        ClientName = 3010
        ClientCompleteAddress = 3020
        ClientMultiLineCompleteAddress = 3025
        ClientAddress1 = 3030
        ClientAddress2 = 3040
        ClientSuburb = 3050
        ClientState = 3060
        ClientPostcode = 3070
        ''' <summary>
        ''' Each secondary contact field is exactly 70 above its primary counterpart. For example,
        ''' ClientPrimaryContactFirstName 3080 maps to ClientSecondaryContactFirstName 3150, and
        ''' ClientPrimaryContactWorkEmail 3144 maps to ClientSecondaryContactWorkEmail 3214. The
        ''' pairs keep that spacing down to the custom controls at 3145 and 3215.
        ''' </summary>
        ClientPrimaryContactFirstName = 3080
        ClientPrimaryContactLastName = 3090
        ClientPrimaryContactFullName = 3095
        ClientPrimaryContactPersonalPhone = 3100
        ClientPrimaryContactPersonalMobile = 3110
        ClientPrimaryContactPersonalFax = 3120
        ClientPrimaryContactPersonalEmail = 3130
        ClientPrimaryContactWorkCompanyName = 3132
        ClientPrimaryContactWorkJobDescription = 3134
        ClientPrimaryContactWorkMobile = 3136
        ClientPrimaryContactWorkDirect = 3138
        ClientPrimaryContactWorkPhone = 3140
        ClientPrimaryContactWorkFax = 3142
        ClientPrimaryContactWorkEmail = 3144
        ClientPrimaryContactCustomControl = 3145
        ClientSecondaryContactFirstName = 3150
        ClientSecondaryContactLastName = 3160
        ClientSecondaryContactFullName = 3165
        ClientSecondaryContactPersonalPhone = 3170
        ClientSecondaryContactPersonalMobile = 3180
        ClientSecondaryContactPersonalFax = 3190
        ClientSecondaryContactPersonalEmail = 3200
        ClientSecondaryContactWorkCompanyName = 3202
        ClientSecondaryContactWorkJobDescription = 3204
        ClientSecondaryContactWorkMobile = 3206
        ClientSecondaryContactWorkDirect = 3208
        ClientSecondaryContactWorkPhone = 3210
        ClientSecondaryContactWorkFax = 3212
        ClientSecondaryContactWorkEmail = 3214
        ClientSecondaryContactCustomControl = 3215
        ClientEntityCode = 3220
        ClientComment = 3230
        ClientReferralSource = 3235
        ''' <summary>
        ''' The client address parts from 3240 to 3280 step by 5, which leaves no whole tens free
        ''' for extra parts among them.
        ''' </summary>
        ClientLotNumber = 3240
        ClientDpLotNumber = 3245
        ClientBlockNumber = 3250
        ClientSectionNumber = 3255
        ClientPostOfficeBoxNumber = 3260
        ClientPropertyName = 3265
        ClientCountry = 3270
        ClientGoogleMapsUrl = 3275
        ClientHyperlinkedSingleLineAddress = 3280
        ClientCustomControl = 3300
        ''' <summary>
        ''' The members from 3300 to 3341 are consecutive integers with no gaps. A new member that
        ''' belongs among them therefore has to go after 3341, and the next values already taken are
        ''' 3350 and 3360.
        ''' </summary>
        ClientPrimaryAndSecondaryContactsFirstName = 3301
        ClientPrimaryAndSecondaryContactsFullName = 3302
        ClientAllContactsFirstName = 3303
        ClientAllContactsFullName = 3304
        ClientMobile = 3305
        ClientPhone = 3306
        ClientDirect = 3307
        ClientFax = 3308
        ClientUrl = 3309
        ClientAbn = 3310
        ClientPrimaryCommunicationMethod = 3311
        ClientDatbuildCode = 3312
        ClientPostalSingleLine = 3313
        ClientPostalMultiline = 3314
        ClientPostalLotNumber = 3315
        ClientPostalDpLotNumber = 3316
        ClientPostalBlockNumber = 3317
        ClientPostalSectionNumber = 3318
        ClientPostalPoBoxNumber = 3319
        ClientPostalAddress1 = 3320
        ClientPostalAddress2 = 3321
        ClientPostalSuburb = 3322
        ClientPostalPostCode = 3323
        ClientPostalCountry = 3324
        ClientPostalGoogleMapsUrl = 3325
        ClientPostalPropertyName = 3326
        ClientPostalState = 3327
        ClientSalespersonLogonName = 3328
        ClientSalespersonFullName = 3329
        ClientSalespersonFirstName = 3330
        ClientSalespersonSurname = 3331
        ClientSalespersonJobDescription = 3332
        ClientPrimaryCommunicationValue = 3333
        ClientSalespersonWorkPrimaryCommunicationValue = 3334
        ClientSalespersonWorkDirectNumber = 3335
        ClientSalespersonWorkMobile = 3336
        ClientSalespersonWorkEmail = 3337
        ClientSalespersonWorkPhone = 3338
        ClientSalespersonManager = 3339
        ClientCreationDate = 3340
        ClientCreatedBy = 3341
        ClientPostalHyperlinkedSingleLineAddress = 3350
        ClientEmail = 3360
        ''' <summary>
        ''' The first client workflow fields (3500 to 3512) line up with the person workflow fields
        ''' (5500 to 5512) at an offset of exactly 2000. In both groups 3507 and 5507 have no
        ''' member.
        ''' </summary>
        ClientWorkflowWorkflowName = 3500
        ClientWorkflowCompletionPercentage = 3501
        ClientWorkflowEstimatedTotalWorkDays = 3502
        ClientWorkflowMaximumActivityCompletion = 3503
        ClientWorkflowMaximumActivityForecastedCompletion = 3504
        ClientWorkflowRunningTotalCalendarDays = 3505
        ClientWorkflowRunningTotalWorkDays = 3506
        ClientWorkflowLastUpdatedOn = 3508
        ClientWorkflowLastUpdatedBy = 3509
        ClientWorkflowWorkflowStatusName = 3510
        ClientWorkflowConvertedJobContractNo = 3511
        ClientWorkflowDetailedDescription = 3512
        ''' <summary>
        ''' Client workflow address parts are consecutive from 3530 to 3546. Person workflow parts
        ''' match them at +2020 only up to MultiLineAddress (3538 against 5558). From DpLotNumber
        ''' onward the offset is +2030 (3539 against 5569), so no single offset spans the whole
        ''' group.
        ''' </summary>
        ClientWorkflowCompleteAddress = 3530
        ClientWorkflowLot = 3531
        ClientWorkflowAddress1 = 3532
        ClientWorkflowAddress2 = 3533
        ClientWorkflowSuburb = 3534
        ClientWorkflowState = 3535
        ClientWorkflowPostcode = 3536
        ClientWorkflowStartDate = 3537
        ClientWorkflowMultiLineAddress = 3538
        ClientWorkflowDpLotNumber = 3539
        ClientWorkflowBlockNumber = 3540
        ClientWorkflowSectionNumber = 3541
        ClientWorkflowPoBoxNumber = 3542
        ClientWorkflowPropertyName = 3543
        ClientWorkflowCountry = 3544
        ClientWorkflowGoogleUrl = 3545
        ClientWorkflowHyperlinkedSingleLineAddress = 3546
        ClientWorkflowCustomControl = 3550
        ''' <summary>
        ''' Service provider fields start at 4010, with trading-as and preferred names at 4013 and
        ''' 4016 beside the organisation name. A member's numeric value does not by itself tell
        ''' which group it belongs to, so classify members by name.
        ''' </summary>
        ServiceProviderOrganisationName = 4010
        ServiceProviderOrganizationTradingAsName = 4013
        ServiceProviderOrganisationPreferredName = 4016
        ServiceProviderContactFullName = 4020
        ServiceProviderAddress = 4030
        ServiceProviderAddressMultiline = 4031
        ServiceProviderLotNumber = 3032
        ServiceProviderDpLotNumber = 3033
        ServiceProviderSectionNumber = 3034
        ServiceProviderPostOfficeBoxNumber = 3035
        ServiceProviderBlockNumber = 3036
        ServiceProviderPropertyName = 3037
        ServiceProviderAddress1 = 3038
        ServiceProviderAddress2 = 3039
        ServiceProviderSuburb = 4041
        ServiceProviderState = 4042
        ServiceProviderPostcode = 4043
        ServiceProviderCountry = 4044
        ServiceProviderGoogleMapsUrl = 4045
        ServiceProviderHyperlinkedSingleLineAddress = 4046
        ''' <summary>
        ''' ServiceProviderWorkPhoneNo is declared after 4046 but has the value 4040. Reflection
        ''' such as Enum.GetValues lists members sorted by value, so it appears before
        ''' ServiceProviderSuburb (4041) there, not where it is written.
        ''' </summary>
        ServiceProviderWorkPhoneNo = 4040
        ServiceProviderWorkFaxNo = 4050
        ServiceProviderWorkMobile = 4060
        ServiceProviderWorkEmail = 4070
        ServiceProviderLicenseNo1 = 4090
        ServiceProviderLicenseNo2 = 4095
        ServiceProviderABN = 4100
        ServiceProviderEntityCode = 4110
        ServiceProviderCustomControl = 4210
        ''' <summary>
        ''' Job variation fields run in steps of 10 from 5010 to 5150, sharing the 5000 band with
        ''' the person fields that begin at 5200.
        ''' </summary>
        JobVariationVariationNumber = 5010
        JobVariationReference = 5020
        JobVariationSummary = 5030
        JobVariationDescription = 5040
        JobVariationApprovalState = 5050
        JobVariationReason = 5060
        JobVariationCostExGST = 5070
        JobVariationFinalCostIncGst = 5080
        JobVariationGST = 5090
        JobVariationCreationTime = 5100
        JobVariationCreatedBy = 5110
        JobVariationLastUpdatedTime = 5120
        JobVariationLastUpdatedBy = 5130
        JobVariationMarkUpPercentage = 5140
        JobVariationMarkedUpCostExGst = 5150
        ''' <summary>
        ''' Person fields start at 5200 and are mostly consecutive; 5205 has no member.
        ''' </summary>
        PersonHonourific = 5200
        PersonFirstName = 5201
        PersonMiddleNames = 5202
        PersonLastName = 5203
        PersonFullName = 5204
        PersonReferralSource = 5206
        PersonPersonalMobileNumber = 5207
        PersonPersonalPhoneNumber = 5208
        PersonPersonalFaxNumber = 5209
        PersonPersonalEmail = 5210
        PersonPersonalPrimaryCommunication = 5211
        PersonPersonalPrimaryCommunicationValue = 5212
        ''' <summary>
        ''' Personal, work and postal address parts are three runs of 15 consecutive values in the
        ''' same part order. Work is 25 above personal and postal is 15 above work. For example,
        ''' PersonPersonalAddressSuburb 5221 + 25 = PersonWorkAddressSuburb 5246, and 5246 + 15 =
        ''' PersonPostalAddressSuburb 5261.
        ''' </summary>
        PersonPersonalAddressLotNumber = 5213
        PersonPersonalAddressDpLotNumber = 5214
        PersonPersonalAddressBlockNumber = 5215
        PersonPersonalAddressSectionNumber = 5216
        PersonPersonalAddressPoBoxNumber = 5217
        PersonPersonalAddressPropertyName = 5218
        PersonPersonalAddressAddress1 = 5219
        PersonPersonalAddressAddress2 = 5220
        PersonPersonalAddressSuburb = 5221
        PersonPersonalAddressState = 5222
        PersonPersonalAddressPostalCode = 5223
        PersonPersonalAddressCountry = 5224
        PersonPersonalAddressGoogleMapsUrl = 5225
        PersonPersonalAddressSingleLineAddress = 5226
        PersonPersonalAddressMultiLineAddress = 5227
        PersonWorkCompanyName = 5228
        PersonWorkJobDescription = 5229
        PersonWorkMobileNumber = 5230
        PersonWorkPhoneNumber = 5231
        PersonWorkDirectNumber = 5232
        PersonWorkFaxNumber = 5233
        PersonWorkEmail = 5234
        PersonWorkUrl = 5235
        PersonWorkPrimaryCommunication = 5236
        PersonWorkPrimaryCommunicationValue = 5237
        PersonWorkAddressLotNumber = 5238
        PersonWorkAddressDpLotNumber = 5239
        PersonWorkAddressBlockNumber = 5240
        PersonWorkAddressSectionNumber = 5241
        PersonWorkAddressPoBoxNumber = 5242
        PersonWorkAddressPropertyName = 5243
        PersonWorkAddressAddress1 = 5244
        PersonWorkAddressAddress2 = 5245
        PersonWorkAddressSuburb = 5246
        PersonWorkAddressState = 5247
        PersonWorkAddressPostalCode = 5248
        PersonWorkAddressCountry = 5249
        PersonWorkAddressGoogleMapsUrl = 5250
        PersonWorkAddressSingleLineAddress = 5251
        PersonWorkAddressMultiLineAddress = 5252
        PersonPostalAddressLotNumber = 5253
        PersonPostalAddressDpLotNumber = 5254
        PersonPostalAddressBlockNumber = 5255
        PersonPostalAddressSectionNumber = 5256
        PersonPostalAddressPoBoxNumber = 5257
        PersonPostalAddressPropertyName = 5258
        PersonPostalAddressAddress1 = 5259
        PersonPostalAddressAddress2 = 5260
        PersonPostalAddressSuburb = 5261
        PersonPostalAddressState = 5262
        PersonPostalAddressPostalCode = 5263
        PersonPostalAddressCountry = 5264
        PersonPostalAddressGoogleMapsUrl = 5265
        PersonPostalAddressSingleLineAddress = 5266
        PersonPostalAddressMultiLineAddress = 5267
        ''' <summary>
        ''' Salesperson fields take the consecutive values 5268 to 5278, and PersonCustomControl
        ''' follows at 5279 with no gap before the date-of-birth variants at 5280.
        ''' </summary>
        PersonSalespersonLogonName = 5268
        PersonSalespersonFullName = 5269
        PersonSalespersonFirstName = 5270
        PersonSalespersonSurname = 5271
        PersonSalespersonJobDescription = 5272
        PersonSalespersonWorkPrimaryCommunicationValue = 5273
        PersonSalespersonWorkDirectNumber = 5274
        PersonSalespersonWorkMobile = 5275
        PersonSalespersonWorkEmail = 5276
        PersonSalespersonWorkPhone = 5277
        PersonSalespersonManager = 5278
        PersonCustomControl = 5279
        PersonDateOfBirthSystemDateLong = 5280
        PersonDateOfBirthDate1Long = 5281
        PersonDateOfBirthDate2Long = 5282
        PersonDateOfBirthDate3Long = 5283
        PersonDateOfBirthDate4Long = 5284
        PersonDateOfBirthSystemDateShort = 5285
        PersonDateOfBirthDate1Short = 5286
        PersonDateOfBirthDate2Short = 5287
        ''' <summary>
        ''' The hyperlinked single-line addresses for the personal, work and postal addresses sit
        ''' together at 5290 to 5292, apart from the runs of 15 they belong to. Code that treats an
        ''' address block as a contiguous range will not include them.
        ''' </summary>
        PersonPersonalHyperlinkedSingleLineAddress = 5290
        PersonWorkAddressHyperlinkedSingleLineAddress = 5291
        PersonPostalAddressHyperlinkedSingleLineAddress = 5292

        PersonWorkflowWorkflowName = 5500
        PersonWorkflowCompletionPercentage = 5501
        PersonWorkflowEstimatedTotalWorkDays = 5502
        PersonWorkflowMaximumActivityCompletion = 5503
        PersonWorkflowMaximumActivityForecastedCompletion = 5504
        PersonWorkflowRunningTotalCalendarDays = 5505
        PersonWorkflowRunningTotalWorkDays = 5506
        PersonWorkflowLastUpdatedOn = 5508
        PersonWorkflowLastUpdatedBy = 5509
        PersonWorkflowWorkflowStatusName = 5510
        PersonWorkflowConvertedJobContractNo = 5511
        PersonWorkflowDetailedDescription = 5512
        PersonWorkflowCompleteAddress = 5550
        PersonWorkflowLot = 5551
        PersonWorkflowAddress1 = 5552
        PersonWorkflowAddress2 = 5553
        PersonWorkflowSuburb = 5554
        PersonWorkflowState = 5555
        PersonWorkflowPostcode = 5556
        PersonWorkflowStartDate = 5557
        PersonWorkflowMultiLineAddress = 5558
        ''' <summary>
        ''' The person workflow address parts jump from 5558 to 5569, leaving 5559 to 5568 unused
        ''' before DpLotNumber.
        ''' </summary>
        PersonWorkflowDpLotNumber = 5569
        PersonWorkflowBlockNumber = 5570
        PersonWorkflowSectionNumber = 5571
        PersonWorkflowPoBoxNumber = 5572
        PersonWorkflowPropertyName = 5573
        PersonWorkflowCountry = 5574
        PersonWorkflowGoogleUrl = 5575
        PersonWorkflowHyperlinkedSingleLineAddress = 5576
        PersonWorkflowCustomControl = 5580

        ''' <summary>
        ''' Each statutory requirement category declares only a start and an end bound, 999 apart,
        ''' such as 6000 and 6999 for activity service provider expiry. That gives 1000 inclusive
        ''' slots whose inner values have no named member. A value like 6005 is therefore a valid
        ''' cast of this type, Enum.IsDefined reports it as undefined, and ToString gives "6005".
        ''' </summary>
        ActivityServiceProviderStatutoryRequirementStartRange_Expiry = 6000
        ActivityServiceProviderStatutoryRequirementEndRange_Expiry = 6999
        ServiceProviderStatutoryRequirementStartRange_Expiry = 7000
        ServiceProviderStatutoryRequirementEndRange_Expiry = 7999
        'Statutory Requirement End Date and an End Range for dynamic Statutory Requirement property properties
        ActivityServiceProviderStatutoryRequirementStartRange_Comment = 8000
        ActivityServiceProviderStatutoryRequirementEndRange_Comment = 8999
        ''' <summary>
        ''' Activity service provider ranges start at even thousands (6000, 8000, 10000, 12000) and
        ''' plain service provider ranges at the next odd thousand (7000, 9000, 11000, 13000). The
        ''' expiry, comment, company and policy number categories are therefore 2000 apart: the
        ''' comment range begins at 6000 + 2000 = 8000.
        ''' </summary>
        ServiceProviderStatutoryRequirementStartRange_Comment = 9000
        ServiceProviderStatutoryRequirementEndRange_Comment = 9999
        'Statutory Requirement Commentand an End Range for dynamic Statutory Requirement property properties
        ActivityServiceProviderStatutoryRequirementStartRange_Company = 10000
        ActivityServiceProviderStatutoryRequirementEndRange_Company = 10999
        ServiceProviderStatutoryRequirementStartRange_Company = 11000
        ServiceProviderStatutoryRequirementEndRange_Company = 11999
        'Statutory Requirement Insurance Company and an End Range for dynamic Statutory Requirement property properties
        ActivityServiceProviderStatutoryRequirementStartRange_PolicyNumber = 12000
        ActivityServiceProviderStatutoryRequirementEndRange_PolicyNumber = 12999
        ServiceProviderStatutoryRequirementStartRange_PolicyNumber = 13000
        ServiceProviderStatutoryRequirementEndRange_PolicyNumber = 13999
        'Statutory Requirement Policy Numberand an End Range for dynamic Statutory Requirement property properties

        'Message part1
        MessageSubject = 15000
        ''' <summary>
        ''' The message subject and text take adjacent values just above 15000, clear of the
        ''' statutory ranges that end at 13999.
        ''' </summary>
        MessageText = 15001
        'Message part1 end

        'Composite client Address properties
        ClientLotNumberAndLabel = 16000
        ''' <summary>
        ''' Client composites use base 16000 with the six-suffix offsets. The client postal, client
        ''' workflow and service provider composites repeat that pattern at 17000, 18000 and 19000,
        ''' so ClientWorkflowBlockAndSection is 18000 + 50 = 18050.
        ''' </summary>
        ClientDpLotNumberAndLabel = 16010
        ClientBlockNumberAndLabel = 16020
        ClientSectionNumberAndLabel = 16030
        ClientPostOfficeBoxNumberAndLabel = 16040
        ClientBlockAndSection = 16050

        ClientPostalLotNumberAndLabel = 17000
        ClientPostalDpLotNumberAndLabel = 17010
        ClientPostalBlockNumberAndLabel = 17020
        ClientPostalSectionNumberAndLabel = 17030
        ClientPostalPostOfficeBoxNumberAndLabel = 17040
        ClientPostalBlockAndSection = 17050

        ClientWorkflowLotNumberAndLabel = 18000
        ClientWorkflowDpLotNumberAndLabel = 18010
        ClientWorkflowBlockNumberAndLabel = 18020
        ClientWorkflowSectionNumberAndLabel = 18030
        ClientWorkflowPostOfficeBoxNumberAndLabel = 18040
        ClientWorkflowBlockAndSection = 18050

        ServiceProviderLotNumberAndLabel = 19000
        ServiceProviderDpLotNumberAndLabel = 19010
        ServiceProviderBlockNumberAndLabel = 19020
        ServiceProviderSectionNumberAndLabel = 19030
        ServiceProviderPostOfficeBoxNumberAndLabel = 19040
        ServiceProviderBlockAndSection = 19050

        'Composite Person Address properties
        PersonPersonalAddressLotNumberAndLabel = 20000
        ''' <summary>
        ''' Person composites continue the thousand-step bases: personal 20000, work 21000, postal
        ''' 22000 and workflow 23000. PersonWorkAddressSectionNumberAndLabel is therefore 21000 + 30
        ''' = 21030.
        ''' </summary>
        PersonPersonalAddressDpLotNumberAndLabel = 20010
        PersonPersonalAddressBlockNumberAndLabel = 20020
        PersonPersonalAddressSectionNumberAndLabel = 20030
        PersonPersonalAddressPostOfficeBoxNumberAndLabel = 20040
        PersonPersonalAddressBlockAndSection = 20050

        PersonWorkAddressLotNumberAndLabel = 21000
        PersonWorkAddressDpLotNumberAndLabel = 21010
        PersonWorkAddressBlockNumberAndLabel = 21020
        PersonWorkAddressSectionNumberAndLabel = 21030
        PersonWorkAddressPostOfficeBoxNumberAndLabel = 21040
        PersonWorkAddressBlockAndSection = 21050

        PersonPostalAddressLotNumberAndLabel = 22000
        PersonPostalAddressDpLotNumberAndLabel = 22010
        PersonPostalAddressBlockNumberAndLabel = 22020
        PersonPostalAddressSectionNumberAndLabel = 22030
        PersonPostalAddressPostOfficeBoxNumberAndLabel = 22040
        PersonPostalAddressBlockAndSection = 22050

        PersonWorkflowLotNumberAndLabel = 23000
        PersonWorkflowDpLotNumberAndLabel = 23010
        PersonWorkflowBlockNumberAndLabel = 23020
        PersonWorkflowSectionNumberAndLabel = 23030
        PersonWorkflowPostOfficeBoxNumberAndLabel = 23040
        PersonWorkflowBlockAndSection = 23050

        ''' <summary>
        ''' Defect activity fields run in steps of 10 from 30000 to 30180, so the unit values in
        ''' between remain free for related entries.
        ''' </summary>
        DefectActivitySequenceNo = 30000
        DefectActivityCreatedDate = 30010
        DefectActivityCreatedBy = 30020
        DefectActivityServiceType = 30030
        DefectActivityUser = 30040
        DefectActivityLocations = 30050
        DefectActivityCategory = 30060
        DefectActivityDuration = 30070
        DefectActivityBookedStartDate = 30080
        DefectActivityForecastedStartDate = 30090
        DefectActivityStartDate = 30100
        DefectActivityBookedCompletionDate = 30110
        DefectActivityForecastedCompletionDate = 30120
        DefectActivityCompletionDate = 30130
        DefectActivityDescription = 30140
        DefectActivityDetail = 30150
        DefectActivityAction = 30160
        DefectActivityBackChargeAmount = 30170
        DefectActivityBackChargeTo = 30180

        'Client primary contact postal address properties
        ClientPrimaryContactPostalCompleteAddress = 31010
        ''' <summary>
        ''' Each client contact address block lists 16 parts at offsets 10 to 160 in one fixed
        ''' order, followed by composites at offsets 170 to 220. The thousands digit selects the
        ''' address kind: postal 31000, work 32000, personal 33000. For example,
        ''' ClientPrimaryContactPersonalSuburb is 33000 + 50 = 33050.
        ''' </summary>
        ClientPrimaryContactPostalLot = 31020
        ClientPrimaryContactPostalAddress1 = 31030
        ClientPrimaryContactPostalAddress2 = 31040
        ClientPrimaryContactPostalSuburb = 31050
        ClientPrimaryContactPostalState = 31060
        ClientPrimaryContactPostalPostcode = 31070
        ClientPrimaryContactPostalMultiLineAddress = 31080
        ClientPrimaryContactPostalDpLotNumber = 31090
        ClientPrimaryContactPostalBlockNumber = 31100
        ClientPrimaryContactPostalSectionNumber = 31110
        ClientPrimaryContactPostalPoBoxNumber = 31120
        ClientPrimaryContactPostalPropertyName = 31130
        ClientPrimaryContactPostalCountry = 31140
        ClientPrimaryContactPostalGoogleUrl = 31150
        ClientPrimaryContactPostalHyperlinkedSingleLineAddress = 31160

        ClientPrimaryContactPostalLotNumberAndLabel = 31170
        ClientPrimaryContactPostalDpLotNumberAndLabel = 31180
        ClientPrimaryContactPostalBlockNumberAndLabel = 31190
        ClientPrimaryContactPostalSectionNumberAndLabel = 31200
        ClientPrimaryContactPostalPostOfficeBoxNumberAndLabel = 31210
        ClientPrimaryContactPostalBlockAndSection = 31220


        'Client secondary contact postal address properties
        ClientSecondaryContactPostalCompleteAddress = 31510
        ''' <summary>
        ''' Secondary contact address blocks mirror the primary ones 500 higher, so
        ''' ClientSecondaryContactPostalSuburb is 31050 + 500 = 31550, and the same +500 holds for
        ''' the work and personal blocks.
        ''' </summary>
        ClientSecondaryContactPostalLot = 31520
        ClientSecondaryContactPostalAddress1 = 31530
        ClientSecondaryContactPostalAddress2 = 31540
        ClientSecondaryContactPostalSuburb = 31550
        ClientSecondaryContactPostalState = 31560
        ClientSecondaryContactPostalPostcode = 31570
        ClientSecondaryContactPostalMultiLineAddress = 31580
        ClientSecondaryContactPostalDpLotNumber = 31590
        ClientSecondaryContactPostalBlockNumber = 31600
        ClientSecondaryContactPostalSectionNumber = 31610
        ClientSecondaryContactPostalPoBoxNumber = 31620
        ClientSecondaryContactPostalPropertyName = 31630
        ClientSecondaryContactPostalCountry = 31640
        ClientSecondaryContactPostalGoogleUrl = 31650
        ClientSecondaryContactPostalHyperlinkedSingleLineAddress = 31660

        ClientSecondaryContactPostalLotNumberAndLabel = 31670
        ClientSecondaryContactPostalDpLotNumberAndLabel = 31680
        ClientSecondaryContactPostalBlockNumberAndLabel = 31690
        ClientSecondaryContactPostalSectionNumberAndLabel = 31700
        ClientSecondaryContactPostalPostOfficeBoxNumberAndLabel = 31710
        ClientSecondaryContactPostalBlockAndSection = 31720

        'Client primary contact work address properties
        ClientPrimaryContactWorkCompleteAddress = 32010
        ''' <summary>
        ''' The work address block repeats the postal block's part order at base 32000, so
        ''' ClientPrimaryContactWorkPostcode is 32000 + 70 = 32070, and 32500 holds the secondary
        ''' contact's work address.
        ''' </summary>
        ClientPrimaryContactWorkLot = 32020
        ClientPrimaryContactWorkAddress1 = 32030
        ClientPrimaryContactWorkAddress2 = 32040
        ClientPrimaryContactWorkSuburb = 32050
        ClientPrimaryContactWorkState = 32060
        ClientPrimaryContactWorkPostcode = 32070
        ClientPrimaryContactWorkMultiLineAddress = 32080
        ClientPrimaryContactWorkDpLotNumber = 32090
        ClientPrimaryContactWorkBlockNumber = 32100
        ClientPrimaryContactWorkSectionNumber = 32110
        ClientPrimaryContactWorkPoBoxNumber = 32120
        ClientPrimaryContactWorkPropertyName = 32130
        ClientPrimaryContactWorkCountry = 32140
        ClientPrimaryContactWorkGoogleUrl = 32150
        ClientPrimaryContactWorkHyperlinkedSingleLineAddress = 32160

        'Composite Address properties
        ClientPrimaryContactWorkLotNumberAndLabel = 32170
        ClientPrimaryContactWorkDpLotNumberAndLabel = 32180
        ClientPrimaryContactWorkBlockNumberAndLabel = 32190
        ClientPrimaryContactWorkSectionNumberAndLabel = 32200
        ClientPrimaryContactWorkPostOfficeBoxNumberAndLabel = 32210
        ClientPrimaryContactWorkBlockAndSection = 32220

        'Client secondary contact work address properties
        ClientSecondaryContactWorkCompleteAddress = 32510
        ClientSecondaryContactWorkLot = 32520
        ClientSecondaryContactWorkAddress1 = 32530
        ClientSecondaryContactWorkAddress2 = 32540
        ClientSecondaryContactWorkSuburb = 32550
        ClientSecondaryContactWorkState = 32560
        ClientSecondaryContactWorkPostcode = 32570
        ClientSecondaryContactWorkMultiLineAddress = 32580
        ClientSecondaryContactWorkDpLotNumber = 32590
        ClientSecondaryContactWorkBlockNumber = 32600
        ClientSecondaryContactWorkSectionNumber = 32610
        ClientSecondaryContactWorkPoBoxNumber = 32620
        ClientSecondaryContactWorkPropertyName = 32630
        ClientSecondaryContactWorkCountry = 32640
        ClientSecondaryContactWorkGoogleUrl = 32650
        ClientSecondaryContactWorkHyperlinkedSingleLineAddress = 32660

        'Composite Address properties
        ClientSecondaryContactWorkLotNumberAndLabel = 32670
        ClientSecondaryContactWorkDpLotNumberAndLabel = 32680
        ClientSecondaryContactWorkBlockNumberAndLabel = 32690
        ClientSecondaryContactWorkSectionNumberAndLabel = 32700
        ClientSecondaryContactWorkPostOfficeBoxNumberAndLabel = 32710
        ClientSecondaryContactWorkBlockAndSection = 32720

        'Client primary contact personal address properties
        ClientPrimaryContactPersonalCompleteAddress = 33010
        ''' <summary>
        ''' The personal address block uses base 33000 with the same 16 parts and composite offsets
        ''' as the postal and work blocks above.
        ''' </summary>
        ClientPrimaryContactPersonalLot = 33020
        ClientPrimaryContactPersonalAddress1 = 33030
        ClientPrimaryContactPersonalAddress2 = 33040
        ClientPrimaryContactPersonalSuburb = 33050
        ClientPrimaryContactPersonalState = 33060
        ClientPrimaryContactPersonalPostcode = 33070
        ClientPrimaryContactPersonalMultiLineAddress = 33080
        ClientPrimaryContactPersonalDpLotNumber = 33090
        ClientPrimaryContactPersonalBlockNumber = 33100
        ClientPrimaryContactPersonalSectionNumber = 33110
        ClientPrimaryContactPersonalPoBoxNumber = 33120
        ClientPrimaryContactPersonalPropertyName = 33130
        ClientPrimaryContactPersonalCountry = 33140
        ClientPrimaryContactPersonalGoogleUrl = 33150
        ClientPrimaryContactPersonalHyperlinkedSingleLineAddress = 33160

        'Composite Address properties
        ClientPrimaryContactPersonalLotNumberAndLabel = 33170
        ClientPrimaryContactPersonalDpLotNumberAndLabel = 33180
        ClientPrimaryContactPersonalBlockNumberAndLabel = 33190
        ClientPrimaryContactPersonalSectionNumberAndLabel = 33200
        ClientPrimaryContactPersonalPostOfficeBoxNumberAndLabel = 33210
        ClientPrimaryContactPersonalBlockAndSection = 33220

        'Client secondary contact personal address properties
        ClientSecondaryContactPersonalCompleteAddress = 33510
        ClientSecondaryContactPersonalLot = 33520
        ClientSecondaryContactPersonalAddress1 = 33530
        ClientSecondaryContactPersonalAddress2 = 33540
        ClientSecondaryContactPersonalSuburb = 33550
        ClientSecondaryContactPersonalState = 33560
        ClientSecondaryContactPersonalPostcode = 33570
        ClientSecondaryContactPersonalMultiLineAddress = 33580
        ClientSecondaryContactPersonalDpLotNumber = 33590
        ClientSecondaryContactPersonalBlockNumber = 33600
        ClientSecondaryContactPersonalSectionNumber = 33610
        ClientSecondaryContactPersonalPoBoxNumber = 33620
        ClientSecondaryContactPersonalPropertyName = 33630
        ClientSecondaryContactPersonalCountry = 33640
        ClientSecondaryContactPersonalGoogleUrl = 33650
        ClientSecondaryContactPersonalHyperlinkedSingleLineAddress = 33660

        'Composite Address properties
        ClientSecondaryContactPersonalLotNumberAndLabel = 33670
        ClientSecondaryContactPersonalDpLotNumberAndLabel = 33680
        ClientSecondaryContactPersonalBlockNumberAndLabel = 33690
        ClientSecondaryContactPersonalSectionNumberAndLabel = 33700
        ClientSecondaryContactPersonalPostOfficeBoxNumberAndLabel = 33710
        ClientSecondaryContactPersonalBlockAndSection = 33720

        ''' <summary>
        ''' Inspection fields step by 10 from 40000, apart from the answer counts noted below.
        ''' </summary>
        InspectionName = 40000
        InspectionCreatedBy = 40010
        InspectionCreatedOn = 40020
        InspectionCompletedBy = 40030
        InspectionCompletedOn = 40040
        InspectionSignOffName = 40050
        InspectionSignOffSignature = 40060
        InspectionDefectCategory = 40070
        InspectionLocationCount = 40080
        InspectionTotalQuestionCount = 40090
        ''' <summary>
        ''' The yes, no and not-applicable answer counts take 40091 to 40093 inside the gap after
        ''' the total question count (40090), keeping the breakdown next to its total; the
        ''' unanswered count stays at 40100.
        ''' </summary>
        InspectionQuestionsAnsweredYesCount = 40091
        InspectionQuestionsAnsweredNoCount = 40092
        InspectionQuestionsAnsweredNotApplicableCount = 40093
        InspectionUnansweredQuestionCount = 40100
    End Enum

End Class
