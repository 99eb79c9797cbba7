' Represents one statutory requirement held by a service provider, with its requirement code, an
' expiry date with audit details on who last changed that date and when, and free-text comment,
' company and policy number. Rows are read through GetLoadBuilder and Load, which write the
' backing fields directly and so bypass the setter guards and change notifications. Later edits go
' through the setters, which raise notifications and, for the expiry date, stamp the current user
' and time. GetRequirementState sorts the expiry date into a compliance state, and the Is* helpers
' each test for one state. BeginReverting and EndReverting bracket any code that restores the
' audit fields.
Imports System.Data.SqlClient
Imports FenvoRix.Foundation
Imports FenvoRix.Foundation.ObjectExtensions
Imports System.Linq.Expressions

Partial Public Class ServiceProvider
    Inherits Organisation
    Implements IEmailRecipientContainer, IRootDocumentContainer

    Partial Public Class StatutoryRequirement
        Inherits OnSiteBusinessEntityBase

        ''' <summary>
        ''' Table read by GetLoadBuilder; Load narrows it to one service provider's rows.
        ''' </summary>
        Public Const SERVICE_PROVIDER_STATUTORY_REQUIREMENT_DATABASE_TABLE As String = "ServiceProviderStatutoryRequirement"

        ''' <summary>
        ''' Stamps creation time, creator and expiry-audit time so a new record is complete before
        ''' it is saved, using "System" when no user is logged in; a loaded record gets these
        ''' overwritten from its row.
        ''' </summary>
        Public Sub New()
            m_CreationTime = Now
            m_CreatedBy = If(User.CurrentlyLoggedInUser Is Nothing, "System", User.CurrentlyLoggedInUser.FullName)
            m_ExpiryDateLastUpdatedTime = Now
        End Sub

        ''' <summary>
        ''' Descriptors are built from property lambdas; the setters pass them to OnPropertyChanged,
        ''' and the load builder uses them to map columns.
        ''' </summary>
        Public Shared ReadOnly StatutoryRequirementDomainNumberDescriptor As BusinessEntityPropertyDescriptor = BusinessEntityPropertyDescriptor.GetPropertyDescriptor(Of StatutoryRequirement, Integer)(Function(x) x.StatutoryRequirementDomainNumber)
        Public Shared ReadOnly StatutoryRequirementCodeDescriptor As BusinessEntityPropertyDescriptor = BusinessEntityPropertyDescriptor.GetPropertyDescriptor(Of StatutoryRequirement, Code)(Function(x) x.StatutoryRequirementCode)
        Public Shared ReadOnly CreationTimeDescriptor As BusinessEntityPropertyDescriptor = BusinessEntityPropertyDescriptor.GetPropertyDescriptor(Of StatutoryRequirement, Date)(Function(x) x.CreationTime)
        Public Shared ReadOnly CreatedByDescriptor As BusinessEntityPropertyDescriptor = BusinessEntityPropertyDescriptor.GetPropertyDescriptor(Of StatutoryRequirement, String)(Function(x) x.CreatedBy)
        Public Shared ReadOnly NameDescriptor As BusinessEntityPropertyDescriptor = BusinessEntityPropertyDescriptor.GetPropertyDescriptor(Of StatutoryRequirement, String)(Function(x) x.Name)
        Public Shared ReadOnly ExpiryDateDescriptor As BusinessEntityPropertyDescriptor = BusinessEntityPropertyDescriptor.GetPropertyDescriptor(Of StatutoryRequirement, Date?)(Function(x) x.ExpiryDate)
        Public Shared ReadOnly ExpiryDateLastUpdatedByDescriptor As BusinessEntityPropertyDescriptor = BusinessEntityPropertyDescriptor.GetPropertyDescriptor(Of StatutoryRequirement, String)(Function(x) x.ExpiryDateLastUpdatedBy)
        Public Shared ReadOnly ExpiryDateLastUpdatedTimeDescriptor As BusinessEntityPropertyDescriptor = BusinessEntityPropertyDescriptor.GetPropertyDescriptor(Of StatutoryRequirement, Date)(Function(x) x.ExpiryDateLastUpdatedTime)
        Public Shared ReadOnly CommentDescriptor As BusinessEntityPropertyDescriptor = BusinessEntityPropertyDescriptor.GetPropertyDescriptor(Of StatutoryRequirement, String)(Function(x) x.Comment)
        Public Shared ReadOnly CompanyDescriptor As BusinessEntityPropertyDescriptor = BusinessEntityPropertyDescriptor.GetPropertyDescriptor(Of StatutoryRequirement, String)(Function(x) x.Company)
        Public Shared ReadOnly PolicyNumberDescriptor As BusinessEntityPropertyDescriptor = BusinessEntityPropertyDescriptor.GetPropertyDescriptor(Of StatutoryRequirement, String)(Function(x) x.PolicyNumber)
        Public Shared ReadOnly SequenceDescriptor As BusinessEntityPropertyDescriptor = BusinessEntityPropertyDescriptor.GetPropertyDescriptor(Of StatutoryRequirement, Integer)(Function(sr) sr.Sequence)
        ''' <summary>
        ''' There is no ServiceProviderID property on this class, so this descriptor is built by
        ''' hand with an explicit column name; here it is used only as the filter in Load.
        ''' </summary>
        Public Shared ReadOnly ServiceProviderIDDescriptor As New BusinessEntityPropertyDescriptor(SqlDbType.UniqueIdentifier) With {.DatabaseColumnName = "ServiceProviderID"}

        ''' <summary>
        ''' Derived from the code's domain, so reading it before a code is assigned fails on the
        ''' null code.
        ''' </summary>
        <BusinessEntityPropertyDescriptor(SqlDbType.Int)>
        Public ReadOnly Property StatutoryRequirementDomainNumber As Integer
            Get
                Return StatutoryRequirementCode.Domain.DomainNumber
            End Get
        End Property

        ''' <summary>
        ''' The column holds the code's number, not the object; GetLoadBuilder turns that number
        ''' back into a Code through the options lookup.
        ''' </summary>
        <BusinessEntityPropertyDescriptor(SqlDbType.Int, DatabaseColumnName:="StatutoryRequirementCodeNumber")>
        Public Property StatutoryRequirementCode As Code
            <DebuggerStepThrough()>
            Get
                Return m_StatutoryRequirementCode
            End Get
            Set
                ' Guards run in order: Nothing is always rejected, then any change outside the
                ' Created state throws even when it is the same instance, and only then is the
                ' same instance (by reference) treated as a no-op.
                If Value Is Nothing Then
                    Throw New ArgumentNullException("Statutory Requirement Code cannot be nothing.")
                ElseIf PersistenceState <> IPersistenceState.PersistenceStateEnum.Created Then
                    Throw New InvalidOperationException("Can only set a Statutory Requirement Code when the PersistanceState = Created.")
                ElseIf Value Is m_StatutoryRequirementCode Then
                    Exit Property
                End If

                OnPropertyChanging()

                m_StatutoryRequirementCode = Value

                OnPropertyChanged(StatutoryRequirementCodeDescriptor)
                ' Name is read from the code, so a new code also changes Name.
                OnPropertyChanged(NameDescriptor)
            End Set
        End Property
        Private m_StatutoryRequirementCode As Code

        <BusinessEntityPropertyDescriptor(SqlDbType.DateTime)>
        Public Property CreationTime As Date
            <DebuggerStepThrough()>
            Get
                Return m_CreationTime
            End Get
            Set
                ' The loading check comes before the equality check, so outside loading even
                ' assigning the current value throws.
                If Not IsLoading Then
                    Throw New Exception("Can only set Creation Time while Loading.")
                ElseIf Value = m_CreationTime Then
                    Exit Property
                End If

                OnPropertyChanging()

                m_CreationTime = Value

                OnPropertyChanged(CreationTimeDescriptor)
            End Set
        End Property
        Private m_CreationTime As Date

        <BusinessEntityPropertyDescriptor(SqlDbType.VarChar, MaxLength:=50, IsNullable:=True)>
        Public Property CreatedBy As String
            <DebuggerStepThrough()>
            Get
                Return m_CreatedBy
            End Get
            Set
                If Not IsLoading Then
                    Throw New Exception("Can only set Created By while Loading.")
                ElseIf String.Equals(Value, m_CreatedBy) Then
                    Exit Property
                End If

                OnPropertyChanging()

                m_CreatedBy = Value

                OnPropertyChanged(CreatedByDescriptor)
            End Set
        End Property
        Private m_CreatedBy As String

        <BusinessEntityPropertyDescriptor()>
        Public ReadOnly Property Name As String
            Get
                ' Field1 of the assigned code is used as the display name; with no code assigned
                ' this fails.
                Return m_StatutoryRequirementCode.Field1
            End Get
        End Property

        <BusinessEntityPropertyDescriptor(SqlDbType.DateTime, IsNullable:=True)>
        Public Property ExpiryDate As Date?
            <DebuggerStepThrough()>
            Get
                Return m_ExpiryDate
            End Get
            Set
                ' Nullable.Equals treats two empty values as equal and an empty value against a
                ' date as different, so clearing an already empty date does nothing.
                If Nullable.Equals(Value, m_ExpiryDate) Then
                    Exit Property
                End If

                OnPropertyChanging()

                m_ExpiryDate = Value

                ' While loading, the stored audit values must survive, so the current user and
                ' time are stamped only for edits made outside loading.
                If Not IsLoading Then
                    m_ExpiryDateLastUpdatedBy = If(User.CurrentlyLoggedInUser Is Nothing, "System", User.CurrentlyLoggedInUser.FullName)
                    m_ExpiryDateLastUpdatedTime = Now
                End If

                ' ExpiryDate is notified before the two audit properties; the audit notifications
                ' are skipped while loading because those values were not touched.
                OnPropertyChanged(ExpiryDateDescriptor)

                If Not IsLoading Then
                    OnPropertyChanged(ExpiryDateLastUpdatedByDescriptor)
                    OnPropertyChanged(ExpiryDateLastUpdatedTimeDescriptor)
                End If
            End Set
        End Property
        Private m_ExpiryDate As Date?

        <BusinessEntityPropertyDescriptor(SqlDbType.VarChar, MaxLength:=50, IsNullable:=True)>
        Public Property ExpiryDateLastUpdatedBy As String
            <DebuggerStepThrough()>
            Get
                Return m_ExpiryDateLastUpdatedBy
            End Get
            Set
                ' The audit fields are normally written only by the ExpiryDate setter; outside
                ' loading, direct assignment is allowed only between BeginReverting and
                ' EndReverting.
                If Not (IsLoading Or m_IsReverting) Then
                    Throw New Exception("Can only set Expiry Date Last Updated By while Loading or Reverting.")
                ElseIf String.Equals(Value, m_ExpiryDateLastUpdatedBy) Then
                    Exit Property
                End If

                OnPropertyChanging()

                m_ExpiryDateLastUpdatedBy = Value

                OnPropertyChanged(ExpiryDateLastUpdatedByDescriptor)
            End Set
        End Property
        Private m_ExpiryDateLastUpdatedBy As String

        <BusinessEntityPropertyDescriptor(SqlDbType.DateTime)>
        Public Property ExpiryDateLastUpdatedTime As Date
            <DebuggerStepThrough()>
            Get
                Return m_ExpiryDateLastUpdatedTime
            End Get
            Set
                ' Same rule as ExpiryDateLastUpdatedBy: direct assignment only while loading or
                ' reverting, and the state check runs before the equality check.
                If Not (IsLoading Or m_IsReverting) Then
                    Throw New Exception("Can only set Expiry Date Last Updated Time while Loading or Reverting.")
                ElseIf Value = m_ExpiryDateLastUpdatedTime Then
                    Exit Property
                End If

                OnPropertyChanging()

                m_ExpiryDateLastUpdatedTime = Value

                OnPropertyChanged(ExpiryDateLastUpdatedTimeDescriptor)
            End Set
        End Property
        Private m_ExpiryDateLastUpdatedTime As Date

        <BusinessEntityPropertyDescriptor(SqlDbType.NVarChar, IsNullable:=True, MaxLength:=120)>
        Public Property Comment As String
            Get
                Return m_Comment
            End Get
            Set
                ' Whitespace is trimmed before comparing, so "  x " and "x" count as equal; a
                ' value of spaces trims to "" and is stored as "", not Nothing. Unlike the guarded
                ' setters, this one does not call OnPropertyChanging, and validation runs only
                ' after the field has been assigned.
                If Not String.IsNullOrEmpty(Value) Then Value = Value.Trim()
                If String.Equals(Value, m_Comment) Then Exit Property

                m_Comment = Value

                ValidateStringProperty(CommentDescriptor, Comment)

                OnPropertyChanged(CommentDescriptor)
            End Set
        End Property
        Private m_Comment As String

        <BusinessEntityPropertyDescriptor(SqlDbType.NVarChar, IsNullable:=True, MaxLength:=32)>
        Public Property Company As String
            Get
                Return m_Company
            End Get
            Set
                ' Same trim, compare, store and validate steps as Comment, applied to the
                ' 32-character Company column.
                If Not String.IsNullOrEmpty(Value) Then Value = Value.Trim()
                If String.Equals(Value, m_Company) Then Exit Property

                m_Company = Value

                ValidateStringProperty(CompanyDescriptor, Company)

                OnPropertyChanged(CompanyDescriptor)
            End Set
        End Property
        Private m_Company As String

        <BusinessEntityPropertyDescriptor(SqlDbType.NVarChar, IsNullable:=True, MaxLength:=32)>
        Public Property PolicyNumber As String
            Get
                Return m_PolicyNumber
            End Get
            Set
                ' Same trim, compare, store and validate steps as Comment, applied to the
                ' 32-character PolicyNumber column.
                If Not String.IsNullOrEmpty(Value) Then Value = Value.Trim()
                If String.Equals(Value, m_PolicyNumber) Then Exit Property

                m_PolicyNumber = Value

                ValidateStringProperty(PolicyNumberDescriptor, PolicyNumber)

                OnPropertyChanged(PolicyNumberDescriptor)
            End Set
        End Property
        Private m_PolicyNumber As String

        <BusinessEntityPropertyDescriptor()>
        Public ReadOnly Property Sequence As Integer
            Get
                ' Taken from the code's optional sequence, giving 0 when the code has none.
                Return Me.StatutoryRequirementCode.Sequence.GetValueOrDefault
            End Get
        End Property

        ''' <summary>
        ''' Only date parts are compared and the first matching branch wins. With today 10 Jun, a
        ''' leeway start of 1 Jun and a lead-up start of 1 Jul: an expiry of 20 May is Expired, 5
        ''' Jun is ComplianceLeeway, 10 Jun or 15 Jun is LeadUp, and 1 Jul or later is Compliant. A
        ''' requirement with no expiry date is Uncollected whatever the options say.
        ''' </summary>
        Public Function GetRequirementState() As RequirementStateEnum
            If Not ExpiryDate.HasValue Then Return RequirementStateEnum.Uncollected

            If ExpiryDate.Value.Date < ServiceProvider.Options.GetComplianceLeewayStartDate.Date Then
                Return RequirementStateEnum.Expired
            ElseIf ExpiryDate.Value.Date < Today.Date Then
                Return RequirementStateEnum.ComplianceLeeway
            ElseIf ExpiryDate.Value.Date < ServiceProvider.Options.GetLeadUpStartDate.Date Then
                Return RequirementStateEnum.LeadUp
            End If

            Return RequirementStateEnum.Compliant
        End Function

        ''' <summary>
        ''' LeadUp still counts as compliant. ComplianceLeeway is neither compliant nor
        ''' non-compliant, so IsCompliant and IsNonCompliant are both False in that state.
        ''' </summary>
        Public Function IsCompliant() As Boolean
            Dim RequirementState As RequirementStateEnum = GetRequirementState()

            Return RequirementState = RequirementStateEnum.Compliant Or RequirementState = RequirementStateEnum.LeadUp
        End Function

        Public Function IsInLeadUp() As Boolean
            Return GetRequirementState() = RequirementStateEnum.LeadUp
        End Function

        Public Function IsInLeeway() As Boolean
            Return GetRequirementState() = RequirementStateEnum.ComplianceLeeway
        End Function

        Public Function IsExpired() As Boolean
            Return GetRequirementState() = RequirementStateEnum.Expired
        End Function

        Public Function IsUncollected() As Boolean
            Return GetRequirementState() = RequirementStateEnum.Uncollected
        End Function

        Public Function IsNonCompliant() As Boolean
            ' Each helper works out the state again, so the state is computed twice here.
            Return IsUncollected() Or IsExpired()
        End Function

        ''' <summary>
        ''' Opens the audit setters outside loading; it is set and cleared only by BeginReverting
        ''' and EndReverting.
        ''' </summary>
        Private m_IsReverting As Boolean

        ''' <summary>
        ''' Each call must be matched by EndReverting, including on error; otherwise the audit
        ''' setters stay open to direct assignment.
        ''' </summary>
        Public Sub BeginReverting()
            m_IsReverting = True
        End Sub

        Public Sub EndReverting()
            m_IsReverting = False
        End Sub

        ''' <summary>
        ''' Runs the base checks, then re-checks the three text properties, including values loaded
        ''' into the fields without passing through their setters.
        ''' </summary>
        Public Overrides Sub Validate()
            MyBase.Validate()

            ' Comment
            ValidateStringProperty(CommentDescriptor, Comment)
            ' Company
            ValidateStringProperty(CompanyDescriptor, Company)
            ' Policy Number
            ValidateStringProperty(PolicyNumberDescriptor, PolicyNumber)
        End Sub

        Public Overloads Shared Function GetLoadBuilder(Of TStatutoryRequirement As {StatutoryRequirement, New})() As NewSqlLoadBuilder(Of TStatutoryRequirement)
            ' Built on every call from the options' ordered requirements, keyed by code number.
            ' Duplicate code numbers make ToDictionary throw, and a stored number missing from the
            ' options makes the row lookup throw.
            Dim CodeLookup As Dictionary(Of Integer, Code) = Options.OrderedStatutoryRequirements.ToDictionary(Function(d) d.CodeNumber)
            ' Each row starts from a new instance, so the constructor's stamps run first and are
            ' then overwritten by the mapped columns.
            With New NewOnSiteSqlLoadBuilder(Of TStatutoryRequirement) With {.BusinessEntityConstructorFunction = Function() New TStatutoryRequirement()}
                .SqlTable = SERVICE_PROVIDER_STATUTORY_REQUIREMENT_DATABASE_TABLE
                ' The backing fields are written directly, which skips the Created-state and
                ' loading guards and raises no change notifications while rows are read.
                .AddColumn(StatutoryRequirementCodeDescriptor, Sub(sr As TStatutoryRequirement, ValueFromDatabase As Integer) sr.m_StatutoryRequirementCode = CodeLookup(ValueFromDatabase))
                .AddColumn(CreatedByDescriptor, Sub(sr As TStatutoryRequirement, ValueFromDatabase As String) sr.m_CreatedBy = ValueFromDatabase)
                .AddColumn(CreationTimeDescriptor, Sub(sr As TStatutoryRequirement, ValueFromDatabase As Date) sr.m_CreationTime = ValueFromDatabase)
                .AddColumn(ExpiryDateDescriptor, Sub(sr As TStatutoryRequirement, ValueFromDatabase As Date?) sr.m_ExpiryDate = ValueFromDatabase)
                .AddColumn(ExpiryDateLastUpdatedByDescriptor, Sub(sr As TStatutoryRequirement, ValueFromDatabase As String) sr.m_ExpiryDateLastUpdatedBy = ValueFromDatabase)
                .AddColumn(ExpiryDateLastUpdatedTimeDescriptor, Sub(sr As TStatutoryRequirement, ValueFromDatabase As Date) sr.m_ExpiryDateLastUpdatedTime = ValueFromDatabase)
                .AddColumn(CommentDescriptor, Sub(sr As TStatutoryRequirement, ValueFromDatabase As String) sr.m_Comment = ValueFromDatabase)
                .AddColumn(CompanyDescriptor, Sub(sr As TStatutoryRequirement, ValueFromDatabase As String) sr.m_Company = ValueFromDatabase)
                .AddColumn(PolicyNumberDescriptor, Sub(sr As TStatutoryRequirement, ValueFromDatabase As String) sr.m_PolicyNumber = ValueFromDatabase)
                Return .GetSelf()
            End With
        End Function

        ''' <summary>
        ''' Returns only the rows whose ServiceProviderID matches the given provider, typed as the
        ''' base class; the transaction is optional and is passed on to the builder.
        ''' </summary>
        Public Overloads Shared Function Load(Of TStatutoryRequirement As {StatutoryRequirement, New})(forServiceProvider As ServiceProvider, sqlConn As SqlConnection, Optional sqlTrans As SqlTransaction = Nothing) As IEnumerable(Of StatutoryRequirement)
            Dim Builder As NewSqlLoadBuilder(Of TStatutoryRequirement) = GetLoadBuilder(Of TStatutoryRequirement)()
            Builder.WhereBuilder.Where(ServiceProviderIDDescriptor, Op.Equals, forServiceProvider.ServiceProviderID)

            Return Builder.Load(sqlConn, sqlTrans)
        End Function

    End Class

End Class
