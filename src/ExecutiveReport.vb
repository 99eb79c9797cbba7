' Abstract base for saved and built-in executive reports: it holds the report's identity, name,
' description and category, tracks who last generated or edited it, and loads, saves, deletes and
' validates report rows through the base entity's SQL builders. Property setters raise change
' notifications, and the OnPropertyChanged override turns edits to Name, Description or
' ReportCategory into last-updated auditing, unless the entity is loading, the change is a save,
' or the report is a system report. A system report hides its auditing values behind fixed
' results. Load fetches shared lookup dictionaries once, feeds them to the subclass load builders,
' then appends fixed report instances that are not read from the database.
Imports FenvoRix.Foundation

<ClassPermissionToken(PermissionCodeEnum.ViewReport)>
<ClassPermissionToken(PermissionCodeEnum.ExecuteReport)>
Public MustInherit Class ExecutiveReport
    Inherits OnSiteBusinessEntityBaseWithSavePattern

    ''' <summary>
    ''' The member name is what ReportTypeDisplayString formats, and SystemReport is the value that
    ''' IsSystemReport tests to mask auditing data.
    ''' </summary>
    Public Enum ReportTypeEnum
        JobReport
        ContactReport
        VariationReport

        'Additional report to Job/Contact/Variation reports. These are reports that are much more "custom"
        SummaryReport
        SystemReport
    End Enum

    ''' <summary>
    ''' Only subclasses can construct a report; ReportID is not assigned here but resolved lazily on
    ''' first read.
    ''' </summary>
    Protected Sub New()
    End Sub

#Region " Properties "

    ''' <summary>
    ''' Reading ReportID here may create a new Guid for an unsaved report, so the data key and the
    ''' property hold the same value from then on.
    ''' </summary>
    Protected Overrides Function GetNewDataKey() As DataKey
        Dim primaryKey As New DataKey(Of Guid)

        primaryKey.Element1 = primaryKey.GetNewElement(ReportIDDescriptor, Me.ReportID)
        Return primaryKey
    End Function


#Region " ReportID "
    ''' <summary>
    ''' Nothing means the ID has not been resolved yet; the load builder writes this field directly
    ''' with the database value.
    ''' </summary>
    Private m_ReportID As Guid?
    <BusinessEntityPropertyDescriptor(SqlDbType.UniqueIdentifier)>
    Public ReadOnly Property ReportID() As Guid
        <DebuggerStepThrough()>
        Get
            If Me.m_ReportID Is Nothing Then
                ' An existing data key wins; otherwise a fresh Guid is created. Once set, the
                ' value is fixed for the life of this instance.
                Me.m_ReportID = If(Me.IsDataKeyInitialised(), Me.GetDataKey(Of Guid).Element1.Value, Guid.NewGuid)
            End If

            Return Me.m_ReportID.Value
        End Get
    End Property

    Public Shared ReadOnly ReportIDDescriptor As BusinessEntityPropertyDescriptor = BusinessEntityPropertyDescriptor.GetPropertyDescriptor(Of ExecutiveReport, System.Guid)(Function(x) x.ReportID)
#End Region

#Region " Name "
    Private m_Name As String

    <BusinessEntityPropertyDescriptor(SqlDbType.VarChar, DatabaseColumnName:="ReportName", MaxLength:=250)>
    Public Property Name As String
        <DebuggerStepThrough()>
        Get
            Return Me.m_Name
        End Get
        Set(value As String)
            ' Non-empty input is trimmed, so "  Sales " is stored as "Sales". The VB <> operator
            ' treats Nothing and "" as equal, so switching between them raises no change.
            If Not String.IsNullOrEmpty(value) Then value = value.Trim
            If value <> Me.m_Name Then
                ' Change events bracket the assignment, and because Name is in the audited set,
                ' the OnPropertyChanged call below also updates LastUpdatedBy and LastUpdatedOn.
                OnPropertyChanging()

                Me.m_Name = value
                ' Validation runs after assignment, so it checks the value that was just stored
                ' against the descriptor's 250-character limit.
                ValidateStringProperty(NameDescriptor, Me.Name)

                OnPropertyChanged(NameDescriptor)
            End If
        End Set
    End Property

    Public Shared ReadOnly NameDescriptor As BusinessEntityPropertyDescriptor = BusinessEntityPropertyDescriptor.GetPropertyDescriptor(Of ExecutiveReport, System.String)(Function(x) x.Name)
#End Region

#Region " Description "
    Private m_Description As String

    <BusinessEntityPropertyDescriptor(SqlDbType.VarChar, MaxLength:=250, IsNullable:=True)>
    Public Property Description As String
        <DebuggerStepThrough()>
        Get
            Return Me.m_Description
        End Get
        Set(value As String)
            ' Same trim and compare pattern as Name; the column is nullable, so Nothing is an
            ' accepted value.
            If Not String.IsNullOrEmpty(value) Then value = value.Trim
            If value <> Me.m_Description Then
                OnPropertyChanging()

                Me.m_Description = value
                ValidateStringProperty(DescriptionDescriptor, Me.Description)

                OnPropertyChanged(DescriptionDescriptor)
            End If
        End Set
    End Property

    Public Shared ReadOnly DescriptionDescriptor As BusinessEntityPropertyDescriptor = BusinessEntityPropertyDescriptor.GetPropertyDescriptor(Of ExecutiveReport, String)(Function(x) x.Description)
#End Region

#Region " ReportCategory "

    ''' <summary>
    ''' The full category object is held in memory, but only its PrimaryKey is written to the
    ''' ReportCategoryID column.
    ''' </summary>
    Private m_ReportCategory As ReportCategory

    <BusinessEntityPropertyDescriptor(SqlDbType.UniqueIdentifier, DatabaseColumnName:="ReportCategoryID", IsNullable:=True)>
    Public Property ReportCategory As ReportCategory
        Get
            Return m_ReportCategory
        End Get
        Set(value As ReportCategory)
            ' Categories are compared by key, with the ?. operator handling Nothing on either
            ' side. Assigning a different instance that has the same key keeps the old object and
            ' raises nothing.
            If Not Equals(value?.PrimaryKey, m_ReportCategory?.PrimaryKey) Then
                OnPropertyChanging()

                m_ReportCategory = value

                OnPropertyChanged(ReportCategoryDescriptor)
                ' ReportCategoryName is derived from the category, so listeners also get a change
                ' for it.
                OnPropertyChanged(ReportCategoryNameDescriptor)
            End If
        End Set
    End Property

    Public Shared ReadOnly ReportCategoryDescriptor As BusinessEntityPropertyDescriptor = BusinessEntityPropertyDescriptor.GetPropertyDescriptor(Of ExecutiveWorkflowReport, ReportCategory)(Function(x) x.ReportCategory)

#End Region

#Region " LastGeneratedOn "
    Private m_LastGeneratedOn As Date?

    <BusinessEntityPropertyDescriptor(SqlDbType.DateTime, DatabaseColumnName:="LastGeneratedOnUTC", IsNullable:=True, EditableOffline:=True)>
    Public Property LastGeneratedOn As Date?
        Get
            'Audit reports do not need auditing, since they are self mainained. So always return null for system reports
            If Me.IsSystemReport Then
                ' Any stored value is ignored for system reports. Because GetSaveBuilder reads
                ' through this getter, a system report saves Nothing here.
                Return Nothing
            Else
                Return Me.m_LastGeneratedOn
            End If
        End Get
        Private Set(value As Date?)
            ' Only UpdateLastGeneratedAuditing sets this. The descriptor is not in the audited
            ' set, so generating a report does not touch LastUpdatedOn.
            If Not Equals(value, Me.m_LastGeneratedOn) Then
                Me.m_LastGeneratedOn = value

                OnPropertyChanged(LastGeneratedOnDescriptor)
            End If
        End Set
    End Property
    Public Shared ReadOnly LastGeneratedOnDescriptor As BusinessEntityPropertyDescriptor = BusinessEntityPropertyDescriptor.GetPropertyDescriptor(Of ExecutiveReport, Date?)(Function(x) x.LastGeneratedOn)
#End Region

#Region " LastGeneratedBy "
    ''' <summary>
    ''' New instances show "Unknown" until a report is generated or a database value is loaded.
    ''' </summary>
    Private m_LastGeneratedBy As String = "Unknown"

    <BusinessEntityPropertyDescriptor(SqlDbType.NVarChar, MaxLength:=50, IsNullable:=True, EditableOffline:=True)>
    Public Property LastGeneratedBy As String
        Get
            'Audit reports do not need auditing, since they are self mainained. So always return null for system reports
            If Me.IsSystemReport Then
                Return Nothing
            Else
                Return Me.m_LastGeneratedBy
            End If
        End Get
        Private Set(value As String)
            If Not String.IsNullOrEmpty(value) Then
                value = value.Trim
                ' The value is trimmed, then cut to the descriptor's MaxLength of 50; for example,
                ' a 60-character name keeps its first 50 characters.
                value = Left(value, LastGeneratedByDescriptor.MaxLength)
            End If
            ' String.Equals tells Nothing and "" apart, unlike the <> comparison in the Name and
            ' Description setters.
            If Not String.Equals(Me.m_LastGeneratedBy, value) Then
                Me.m_LastGeneratedBy = value
                OnPropertyChanged(LastGeneratedByDescriptor)
                ValidateStringProperty(LastGeneratedByDescriptor, value)
            End If
        End Set
    End Property
    Public Shared ReadOnly LastGeneratedByDescriptor As BusinessEntityPropertyDescriptor = BusinessEntityPropertyDescriptor.GetPropertyDescriptor(Of ExecutiveReport, String)(Function(j) j.LastGeneratedBy)
#End Region

#Region " CreatedBy "
    ''' <summary>
    ''' Overloads hides the base member rather than overriding it, so code that holds the report as
    ''' the base type still sees the base value for both CreatedBy and CreatedOn.
    ''' </summary>
    Public Overloads ReadOnly Property CreatedBy As String
        Get
            'Audit reports do not need auditing, since they are self mainained. So always return null for system reports
            If Me.IsSystemReport Then
                Return "System"
            Else
                Return MyBase.CreatedBy
            End If
        End Get
    End Property

    Public Overloads ReadOnly Property CreatedOn As Date
        Get
            'Audit reports do not need auditing, since they are self mainained. So always return null for system reports
            If Me.IsSystemReport Then
                ' Date.MinValue stands in for "no creation date" because the type is not nullable.
                Return Date.MinValue
            Else
                Return MyBase.CreatedOn
            End If
        End Get
    End Property
#End Region

#Region " LastUpdatedBy "
    Public Overloads Property LastUpdatedBy As String
        Get
            'Audit reports do not need auditing, since they are self mainained. So always return null for system reports
            If Me.IsSystemReport Then
                Return Nothing
            Else
                Return MyBase.LastUpdatedBy
            End If
        End Get
        Set(value As String)
            ' Only the getter is masked for system reports; writes always reach the base property.
            MyBase.LastUpdatedBy = value
        End Set
    End Property

    Public Overloads Property LastUpdatedOn As Date
        Get
            'Audit reports do not need auditing, since they are self mainained
            If Me.IsSystemReport Then
                ' Like CreatedOn, a system report reports Date.MinValue here whatever the base
                ' holds.
                Return Date.MinValue
            Else
                Return MyBase.LastUpdatedOn
            End If
        End Get
        Set(value As Date)
            MyBase.LastUpdatedOn = value
        End Set
    End Property
#End Region

    ''' <summary>
    ''' Each subclass fixes its type; this value drives IsSystemReport and therefore every masked
    ''' auditing getter.
    ''' </summary>
    <BusinessEntityPropertyDescriptor()>
    Public MustOverride ReadOnly Property ReportType As ReportTypeEnum

    ''' <summary>
    ''' Callers need the GenerateReport permission; IsBusinessRuleCompliant also lets Execute
    ''' requests through for this method by name.
    ''' </summary>
    <MethodPermissionToken(PermissionCodeEnum.GenerateReport)>
    Public MustOverride Function GetReportData(reportDataSource As IEnumerable) As ExecutiveReportGeneratedData

    <MethodPermissionToken(PermissionCodeEnum.ViewReport)>
    Public MustOverride Function Copy() As ExecutiveReport

    <BusinessEntityPropertyDescriptor()>
    Public ReadOnly Property ReportTypeDisplayString As String
        Get
            ' This string is the first key of the sorter built by
            ' GetReportTypeNameSortingSupporter.
            Return ReportType.ToString.ToSpaceSeperatedPascalCaseString()
        End Get
    End Property

    Public Shared ReadOnly ReportTypeDisplayStringDescriptor As BusinessEntityPropertyDescriptor = BusinessEntityPropertyDescriptor.GetPropertyDescriptor(Of ExecutiveReport, String)(Function(x) x.ReportTypeDisplayString)

    Public ReadOnly Property IsSystemReport As Boolean
        Get
            Return Me.ReportType = ReportTypeEnum.SystemReport
        End Get
    End Property

    Public Overridable ReadOnly Property FilterLastUpdatedBy As String
        Get
            'apply by exception
            If TypeOf Me Is ExecutiveWorkflowReport Then
                ' For any type other than ExecutiveWorkflowReport, no filter value exists and the
                ' result is Nothing.
                Return DirectCast(Me, ExecutiveWorkflowReport).FilterLastUpdatedBy
            Else
                Return Nothing
            End If
        End Get
    End Property

    Public Overridable ReadOnly Property FilterLastUpdatedOn As Date?
        Get
            'apply by exception
            If TypeOf Me Is ExecutiveWorkflowReport Then
                Return DirectCast(Me, ExecutiveWorkflowReport).FilterLastUpdatedOn
            Else
                Return Nothing
            End If
        End Get
    End Property

    <BusinessEntityPropertyDescriptor()>
    Public ReadOnly Property ReportCategoryName As String
        Get
            ' A report without a category yields Nothing rather than throwing.
            Return ReportCategory?.Name
        End Get
    End Property


    Public Shared ReadOnly ReportCategoryNameDescriptor As BusinessEntityPropertyDescriptor = BusinessEntityPropertyDescriptor.GetPropertyDescriptor(Of ExecutiveWorkflowReport, String)(Function(x) x.ReportCategoryName)

    ''' <summary>
    ''' Stamps local time. A null userName falls back to the logged-in user's FullName, and the
    ''' private setter trims and truncates it. Unlike the last-updated methods, this runs even while
    ''' loading.
    ''' </summary>
    Public Sub UpdateLastGeneratedAuditing(Optional userName As String = Nothing)
        Me.LastGeneratedOn = Date.Now
        Me.LastGeneratedBy = If(userName, User.CurrentlyLoggedInUser.FullName)
    End Sub

    ''' <summary>
    ''' The overloads chain together: no argument uses the current user, a null User becomes
    ''' "System", and the string overload writes the fields. Each level skips work while the entity
    ''' is loading.
    ''' </summary>
    Public Sub UpdateLastUpdatedOnAuditing()
        If Not IsLoading Then
            Me.UpdateLastUpdatedOnAuditing(User.CurrentlyLoggedInUser)
        End If
    End Sub
    Public Sub UpdateLastUpdatedOnAuditing(updatingUser As User)
        If Not IsLoading Then
            UpdateLastUpdatedOnAuditing(If(updatingUser Is Nothing, "System", updatingUser.FullName))
        End If
    End Sub

    Public Sub UpdateLastUpdatedOnAuditing(updatingName As String, Optional updatedTime As Date? = Nothing)
        If Not IsLoading Then
            Me.LastUpdatedBy = updatingName
            ' With no time given, the current local time is used.
            Me.LastUpdatedOn = If(updatedTime IsNot Nothing, updatedTime.Value, Date.Now)
        End If
    End Sub

    ''' <summary>
    ''' The base runs first, then auditing. And does not short-circuit, so the tracked-set lookup
    ''' runs on every change. Example: editing Name on a loaded, non-system report sets
    ''' LastUpdatedBy to the current user's FullName and LastUpdatedOn to now. The last-updated
    ''' descriptors are not tracked, so writing them here cannot trigger another audit.
    ''' </summary>
    Protected Overrides Sub OnPropertyChanged(propertyDescriptor As BusinessEntityPropertyDescriptor, Optional behaviour As PropertyChangeBehaviourEnum = PropertyChangeBehaviourEnum.None)
        MyBase.OnPropertyChanged(propertyDescriptor, behaviour)

        'A save is not considered a change for audit purposes
        If Me.IsPropertyDescriptorTrackedForAuditing(propertyDescriptor) And behaviour <> PropertyChangeBehaviourEnum.SaveChange And Not Me.IsLoading And Not Me.IsSystemReport Then
            Me.UpdateLastUpdatedOnAuditing(User.CurrentlyLoggedInUser)
        End If
    End Sub

    Private Shared Function IsPropertyDescriptorTrackedForAuditing(propertyDescriptor As BusinessEntityPropertyDescriptor) As Boolean
        Static trackedProperties As HashSet(Of BusinessEntityPropertyDescriptor)
        ' The set is built on the first call and reused afterwards; only Description, Name and
        ' ReportCategory count as audited edits.
        If trackedProperties Is Nothing Then trackedProperties = New HashSet(Of BusinessEntityPropertyDescriptor)({DescriptionDescriptor, NameDescriptor, ReportCategoryDescriptor})
        Return trackedProperties.Contains(propertyDescriptor)
    End Function

#End Region

#Region " Methods "
    ''' <summary>
    ''' Builds one query template with {0} as the table name, then runs it against the workflow
    ''' table and then the summary report table, returning True on the first match. If neither
    ''' matches, the function ends without a Return and so yields False.
    ''' </summary>
    Public Shared Function IsNameAlreadyInUse(reportName As String, Optional existingReportFilterID As Guid? = Nothing) As Boolean
        Dim sqlQuery As New Text.StringBuilder(256)

        sqlQuery.Append("SELECT COUNT(*) ")
        sqlQuery.Append("WHERE EXISTS (SELECT NULL FROM {0} WHERE ")
        ' When an ID is given, that row is excluded, so a report being re-saved does not clash
        ' with its own name.
        If existingReportFilterID IsNot Nothing Then sqlQuery.AppendFormat("{0} <> @{0} AND ", ReportIDDescriptor.DatabaseColumnName)
        sqlQuery.AppendFormat("{0} = @{0})", NameDescriptor.DatabaseColumnName)

        Using sqlConn As SqlClient.SqlConnection = Connectivity.GetSqlConnection()
            sqlConn.Open()

            'Check workflows for duplicate names
            Using sqlComm As New SqlClient.SqlCommand With {.CommandTimeout = Connectivity.QueryTimeout, .Connection = sqlConn}
                sqlComm.CommandText = String.Format(sqlQuery.ToString, "ReportWorkflow")

                sqlComm.Parameters.AddDescriptor(NameDescriptor).Value = reportName
                If existingReportFilterID IsNot Nothing Then sqlComm.Parameters.AddDescriptor(ReportIDDescriptor).Value = existingReportFilterID.Value

                ' EXISTS makes the count 1 when any other row has the name and 0 otherwise.
                If CInt(sqlComm.ExecuteScalar) > 0 Then
                    Return True
                End If
            End Using

            'Check Audit reports for duplicate names
            Using sqlComm As New SqlClient.SqlCommand With {.CommandTimeout = Connectivity.QueryTimeout, .Connection = sqlConn}
                ' The second table name comes from a temporary ExecutiveSummaryReport instance, so
                ' it follows whatever table that type maps to.
                sqlComm.CommandText = String.Format(sqlQuery.ToString, New ExecutiveSummaryReport().DatabaseTableName)

                sqlComm.Parameters.AddDescriptor(NameDescriptor).Value = reportName
                ' Each command gets its own parameters because a parameter collection belongs to a
                ' single command.
                If existingReportFilterID IsNot Nothing Then sqlComm.Parameters.AddDescriptor(ReportIDDescriptor).Value = existingReportFilterID.Value

                If CInt(sqlComm.ExecuteScalar) > 0 Then
                    Return True
                End If
            End Using
        End Using
    End Function

#Region " GetLoadBuilder "
    ''' <summary>
    ''' Starts from the base entity's columns, then adds setters that write backing fields directly.
    ''' This skips property setters, so loading does not trim values, raise changes or stamp
    ''' auditing.
    ''' </summary>
    Public Shared Function GetLoadBuilder(Of TExecutiveReport As ExecutiveReport)(reportCategoryDictionary As IDictionary(Of Guid, ReportCategory)) As NewOnSiteSqlLoadBuilder(Of TExecutiveReport)
        ' Load ExecutiveReport fields
        Dim builder As NewOnSiteSqlLoadBuilder(Of TExecutiveReport) = OnSiteBusinessEntityBaseWithSavePattern.GetLoadBuilder(Of TExecutiveReport)()

        builder.AddColumn(Of TExecutiveReport, Guid)(ReportIDDescriptor, Sub(r, ValueFromDatabase) r.m_ReportID = ValueFromDatabase)
        builder.AddColumn(Of TExecutiveReport, String)(NameDescriptor, Sub(r, ValueFromDatabase) r.m_Name = ValueFromDatabase)
        builder.AddColumn(Of TExecutiveReport, String)(DescriptionDescriptor, Sub(r, ValueFromDatabase) r.m_Description = ValueFromDatabase)
        builder.AddColumn(Of TExecutiveReport, String)(LastGeneratedByDescriptor, Sub(r, ValueFromDatabase) r.m_LastGeneratedBy = ValueFromDatabase)
        builder.AddUtcDateColumn(Of TExecutiveReport)(LastGeneratedOnDescriptor, Sub(r, ValueFromDatabase) r.m_LastGeneratedOn = ValueFromDatabase)

        builder.AddColumn(Of TExecutiveReport, Guid?)(ReportCategoryDescriptor, Sub(jr, valueFromDatabase)
                                                                                     If valueFromDatabase IsNot Nothing Then
                                                                                         ' A null category ID leaves the category as Nothing.
                                                                                         ' A non-null ID must be present in the supplied
                                                                                         ' dictionary, or the indexer throws
                                                                                         ' KeyNotFoundException.
                                                                                         jr.m_ReportCategory = reportCategoryDictionary(valueFromDatabase.GetValueOrDefault)
                                                                                     End If
                                                                                 End Sub)

        Return builder.GetSelf
    End Function
#End Region  'Load property columnns

#Region " Load functions "
    ''' <summary>
    ''' Opens and disposes its own connection; use the other overload to share a connection or
    ''' transaction.
    ''' </summary>
    Public Shared Function Load() As List(Of ExecutiveReport)
        Using sqlConn As SqlClient.SqlConnection = Connectivity.GetSqlConnection()
            sqlConn.Open()

            Return Load(sqlConn)
        End Using
    End Function

    ''' <summary>
    ''' The lookups are loaded once and shared by both subclass builders. Filters are built after
    ''' services because their loader takes the service dictionary. Results come in a fixed order:
    ''' workflow reports, then summary reports, then the built-in reports.
    ''' </summary>
    Public Shared Function Load(sqlConn As SqlClient.SqlConnection, Optional sqlTran As SqlClient.SqlTransaction = Nothing) As List(Of ExecutiveReport)
        Dim executiveReports As New List(Of ExecutiveReport)

        'function
        Dim functionIDToFunctionDictionary As Dictionary(Of Object, [Function]) = [Function].Load(sqlConn, sqlTran, Nothing).ToDictionary(Function(f) f.FunctionID)

        'service
        Dim serviceIDToServiceDictionary As Dictionary(Of Guid, Service) = Service.Load(sqlConn, sqlTran).ToDictionary(Function(s) s.PrimaryKey)

        ' Report Filter of Executive Reports. Used by ListReports UI.
        Dim reportFilterIDToReportFilterDictionary As Dictionary(Of Guid, ExecutiveReportFilter) = ExecutiveReportFilter.Load(serviceIDToServiceDictionary, sqlConn, sqlTran).ToDictionary(Function(jf) jf.ReportFilterID)

        'report category
        Dim reportCategoryIDToReportCategoryMap As Dictionary(Of Guid, ReportCategory) = ReportCategory.AllReportCategories(sqlConn, sqlTran).ToDictionary(Function(rc) rc.PrimaryKey)

        '#1 Get all SavedWorkflow reports
        Dim executiveWorkflowReportLoadBuilder As NewOnSiteSqlLoadBuilder(Of ExecutiveWorkflowReport) = ExecutiveWorkflowReport.GetLoadBuilder(functionIDToFunctionDictionary, serviceIDToServiceDictionary, reportFilterIDToReportFilterDictionary, reportCategoryIDToReportCategoryMap)

        executiveReports.AddRange(executiveWorkflowReportLoadBuilder.Load(sqlConn, sqlTran))
        ' Releasing the builder reference lets it be collected before the next load starts.
        executiveWorkflowReportLoadBuilder = Nothing

        '#2 Get all Saved Summary reports
        Dim executiveSummaryLoadBuilder As NewOnSiteSqlLoadBuilder(Of ExecutiveSummaryReport) = ExecutiveSummaryReport.GetLoadBuilder(functionIDToFunctionDictionary, serviceIDToServiceDictionary, reportFilterIDToReportFilterDictionary, reportCategoryIDToReportCategoryMap)

        executiveReports.AddRange(executiveSummaryLoadBuilder.Load(sqlConn, sqlTran))
        executiveSummaryLoadBuilder = Nothing

        '#3 Get Audit reports.. they are dynamically created here.
        executiveReports.Add(ExecutiveServiceProviderComplianceReport.ComplianceReport)
        ' These built-in reports come from shared members on their classes, not from database
        ' rows; seven are appended on every call.
        executiveReports.Add(ExecutiveServiceProviderComplianceSummaryReport.ComplianceSummaryReport)
        executiveReports.Add(ExecutiveToDoReport.ToDoReport)
        executiveReports.Add(ExecutiveActivityCompletionReport.ActivityCompletionReport)
        executiveReports.Add(ExecutiveJobAheadBehindReport.JobAheadBehindReport)
        executiveReports.Add(ExecutiveJobContractReport.JobContractReport)
        executiveReports.Add(ExecutiveDefectReport.SystemDefectReport)

        Return executiveReports
    End Function
#End Region

    ''' <summary>
    ''' Values are read through the properties, so the masking for system reports also applies to
    ''' what is saved. The category is written as its key, or as null when there is none.
    ''' </summary>
    Protected Overrides Function GetSaveBuilder() As SqlBuilder
        Dim builder As SqlBuilder = MyBase.GetSaveBuilder()

        builder.AddColumn(ReportIDDescriptor, Me.ReportID).IsPrimaryKeyColumn = True
        builder.AddColumn(DescriptionDescriptor, Me.Description)
        builder.AddColumn(NameDescriptor, Me.Name)
        builder.AddColumn(LastGeneratedByDescriptor, Me.LastGeneratedBy)
        builder.AddUtcDateColumn(LastGeneratedOnDescriptor, Me.LastGeneratedOn)
        builder.AddColumn(ReportCategoryDescriptor, Me.ReportCategory?.PrimaryKey)

        Return builder.GetSelf
    End Function

    ''' <summary>
    ''' Deletes by ReportID from this entity's own table and returns the number of affected rows,
    ''' which is 0 when the row is already gone.
    ''' </summary>
    Protected Overrides Function SaveDeleted(sqlConn As SqlClient.SqlConnection, Optional sqlTrans As SqlClient.SqlTransaction = Nothing) As Integer
        Using sqlComm As New SqlClient.SqlCommand With {.Connection = sqlConn, .Transaction = sqlTrans}
            sqlComm.CommandText = String.Format("DELETE FROM {0} WHERE {1} = @{1}", Me.DatabaseTableName, ReportIDDescriptor.DatabaseColumnName)

            sqlComm.Parameters.AddDescriptor(ReportIDDescriptor).Value = Me.ReportID
            Return sqlComm.ExecuteNonQuery
        End Using
    End Function

    ''' <summary>
    ''' Base rules run first, then the name checks (which include a database query), then the
    ''' description length check.
    ''' </summary>
    Public Overrides Sub Validate()
        MyBase.Validate()

        ValidateNameProperty()
        ValidateStringProperty(DescriptionDescriptor, Me.Description)
    End Sub

    Private Sub ValidateNameProperty()
        ValidateStringProperty(NameDescriptor, Me.Name)
        ' The uniqueness query runs only when the name passed the basic checks, and it passes this
        ' report's own ID so its own row is excluded.
        If Not Me.HasError(NameDescriptor) AndAlso IsNameAlreadyInUse(Me.Name, Me.ReportID) Then
            SetError(NameDescriptor, NameDescriptor.FriendlyName & " is not unique. Another Report is already using this Name.")
        End If
    End Sub

    ''' <summary>
    ''' The four base auditing descriptors always count as used for reports; every other descriptor
    ''' is decided by the base class.
    ''' </summary>
    Protected Shared Shadows Function IsPropertyUsedInClass(propertyDescriptor As BusinessEntityPropertyDescriptor, intent As IsPropertyUsedIntentEnum) As Boolean
        Select Case True
            Case propertyDescriptor Is OnSiteBusinessEntityBaseWithSavePattern.CreatedByDescriptor, propertyDescriptor Is OnSiteBusinessEntityBaseWithSavePattern.CreatedOnDescriptor, propertyDescriptor Is OnSiteBusinessEntityBaseWithSavePattern.LastUpdatedByDescriptor, propertyDescriptor Is OnSiteBusinessEntityBaseWithSavePattern.LastUpdatedOnDescriptor
                Return True

            Case Else
                Return OnSiteBusinessEntityBaseWithSavePattern.IsPropertyUsedInClass(propertyDescriptor, intent)
        End Select
    End Function
#End Region

#Region " Permission "
    Protected Overrides Function IsBusinessRuleCompliant(permissionAssister As PermissionAssister) As Boolean
        ' The method descriptor is created on first use and kept for later calls; its Name is
        ' compared with the requested method name.
        Static getReportDataTokenSignatureDescriptor As New BusinessEntityMethodDescriptor(NameOf(GetReportData))

        ' A base refusal always wins. After that, Create and Edit requests are allowed, and
        ' Execute is allowed only for GetReportData. Example: an offline View request that the
        ' base accepts is refused, while an offline Execute of GetReportData is allowed.
        If Not MyBase.IsBusinessRuleCompliant(permissionAssister) Then
            Return False
        ElseIf permissionAssister.PermissionRequest.HasFlag(PermissionRequestEnum.Create) Then
            'GetReportData will create a service provider compliance report that is needed when creating a workflow report.
            'However, Service Provider compliance report is a subclass of service provider job report (GetReportData is overridden in ServiceProviderComplianceReport)
            'and when checking permissions the JobReport is checked WITHOUT state whether they are programmatically called or not
            'and therefore Create permissions are denied and a workflow can't be created!
            Return True

        ElseIf permissionAssister.PermissionRequest.HasFlag(PermissionRequestEnum.Edit) Then
            'Workflow Report generation and the CanCreateWorkflow feature check 'EDIT' permissions rather than 'CREATE' permissions.
            Return True
        ElseIf permissionAssister.PermissionRequest.HasFlag(PermissionRequestEnum.Execute) AndAlso permissionAssister.Name = getReportDataTokenSignatureDescriptor.Name Then
            Return True
        End If

        ' Every other request that reaches this point is allowed only while the connection is
        ' online.
        Return OnSiteBusinessEntityBase.Connectivity.IsOnline
    End Function
#End Region

#Region " SortingSupporters "

    ''' <summary>
    ''' The sorter is cached through a WeakReference so it can be garbage-collected when unused.
    ''' CompareExchange makes sure only one WeakReference is ever installed. If the target has been
    ''' collected, a new sorter is built that sorts ascending by report type display string, then by
    ''' name.
    ''' </summary>
    Public Shared Function GetReportTypeNameSortingSupporter() As SortingSupporter(Of ExecutiveReport)
        Static reportTypeNameSortingSupporter As WeakReference
        If reportTypeNameSortingSupporter Is Nothing Then Threading.Interlocked.CompareExchange(reportTypeNameSortingSupporter, New WeakReference(Nothing), Nothing)

        Dim result As SortingSupporter(Of ExecutiveReport) = CType(reportTypeNameSortingSupporter.Target, SortingSupporter(Of ExecutiveReport))

        If result Is Nothing Then
            Dim sortByDescriptorNames As String() = {ReportTypeDisplayStringDescriptor.Name, NameDescriptor.Name}

            result = SortingSupporter(Of ExecutiveReport).Create(sortByDescriptorNames.Select(Function(x) (x, System.ComponentModel.ListSortDirection.Ascending)).ToArray)

            'Update the weak reference to point to the newly created sorting supporter
            'If another thread beat us to it, we use theirs
            result = StoreUnlessCached(reportTypeNameSortingSupporter, result)
        End If

        Return result
    End Function

#End Region

End Class
