' Models one row of the Code table: a numbered code within a Domain, with a name, a description, a
' set of generic string, date, integer, boolean, decimal, colour and guid slots, an active flag
' and a sort sequence. Each settable property follows the same steps of change check,
' OnPropertyChanging, assignment and OnPropertyChanged, keyed by a shared descriptor, so the base
' entity can track changes. Save opens its own connection and transaction when none is given, then
' writes either a full insert or a keyed update depending on the persistence state. Validate runs
' the generic range checks and a few domain-specific uniqueness and range rules. The permission
' overrides choose which permission governs each domain and which requests a given code refuses.
#Region "Imports"

Imports FenvoRix.Foundation

#End Region

''' <summary>
''' DebuggerDisplay calls GetDebuggerDisplay with nq, so the debugger shows its text without
''' surrounding quotes. The class-level tokens name the seven permission codes that
''' IsPermissionRelevant maps domains to.
''' </summary>
<DebuggerDisplay("{GetDebuggerDisplay,nq}"),
 ClassPermissionToken(PermissionCodeEnum.AboutUsWebDesignCreate),
 ClassPermissionToken(PermissionCodeEnum.AboutUsWebNavigationCreate),
 ClassPermissionToken(PermissionCodeEnum.AboutUsBackgroundCreate),
 ClassPermissionToken(PermissionCodeEnum.AboutUsUnderpinningCreate),
 ClassPermissionToken(PermissionCodeEnum.DefaultTabConfiguration), ClassPermissionToken(PermissionCodeEnum.ServiceProviderSchedulingAdmin), ClassPermissionToken(PermissionCodeEnum.AboutUsTimeframeCreate)>
Public Class [Code]
    Inherits OnSiteBusinessEntityBase

    Public Const EXECUTIVE_REPORTER_LICENSE As String = "T19711215N"
    Public Const VARIATIONS_LICENSE As String = "T20090310N"

#Region "Fields"

    ''' <summary>
    ''' Owning domain, set only by the Friend constructors. Together with m_CodeNumber it forms the
    ''' key used by SaveModified and by the equality comparer.
    ''' </summary>
    Private m_Domain As Domain
    Private m_CodeNumber As Integer
    Private m_Name As String
    Private m_Description As String
    Private m_Field1 As String
    Private m_Field2 As String
    Private m_Field3 As String
    ''' <summary>
    ''' Date slots are not nullable, so every code carries both dates; the constructor gives them a
    ''' fixed default rather than Date.MinValue.
    ''' </summary>
    Private m_Date1 As Date
    Private m_Date2 As Date
    Private m_Active As Boolean
    ''' <summary>
    ''' The nullable slots start with no value. Their setters compare with Equals, so a change from
    ''' no value to a value, or back again, counts as a change.
    ''' </summary>
    Private m_Integer1 As Nullable(Of Integer)
    Private m_Integer2 As Nullable(Of Integer)
    Private m_Integer3 As Nullable(Of Integer)
    Private m_Sequence As Nullable(Of Integer)
    Private m_Boolean1 As Nullable(Of Boolean)
    Private m_Boolean2 As Nullable(Of Boolean)
    Private m_Decimal1 As Nullable(Of Decimal)
    Private m_Decimal2 As Nullable(Of Decimal)
    Private m_Decimal3 As Nullable(Of Decimal)
    ''' <summary>
    ''' Colours start as Color.Empty and are passed through DBNullColourAsInt32 before being written
    ''' to their Int columns.
    ''' </summary>
    Private m_Colour1 As Drawing.Color
    Private m_Colour2 As Drawing.Color
    Private m_Guid1 As Nullable(Of Guid)
    Private m_Guid2 As Nullable(Of Guid)

#End Region

#Region "Properties"

    ''' <summary>
    ''' Table name passed to UpdateDatabase by both SaveCreated and SaveModified.
    ''' </summary>
    Public Const CODE_DATABASE_TABLE As String = "Code"
    ''' <summary>
    ''' Each descriptor is obtained from the property its lambda selects. It is the key handed to
    ''' ValidateStringProperty, HasError, SetError, OnPropertyChanged and the SQL builders, so a
    ''' property and its descriptor must stay paired. The BusinessEntityPropertyDescriptor attribute
    ''' on each property carries its SQL type and limits.
    ''' </summary>
    Public Shared ReadOnly DomainDescriptor As BusinessEntityPropertyDescriptor = BusinessEntityPropertyDescriptor.GetPropertyDescriptor(Of Code, Domain)(Function(c) c.Domain)
    Public Shared ReadOnly CodeNumberDescriptor As BusinessEntityPropertyDescriptor = BusinessEntityPropertyDescriptor.GetPropertyDescriptor(Of Code, Integer)(Function(c) c.CodeNumber)
    Public Shared ReadOnly NameDescriptor As BusinessEntityPropertyDescriptor = BusinessEntityPropertyDescriptor.GetPropertyDescriptor(Of Code, String)(Function(c) c.Name)
    Public Shared ReadOnly DescriptionDescriptor As BusinessEntityPropertyDescriptor = BusinessEntityPropertyDescriptor.GetPropertyDescriptor(Of Code, String)(Function(c) c.Description)
    Public Shared Field1Descriptor As BusinessEntityPropertyDescriptor = BusinessEntityPropertyDescriptor.GetPropertyDescriptor(Of Code, String)(Function(c) c.Field1)
    Public Shared ReadOnly Field2Descriptor As BusinessEntityPropertyDescriptor = BusinessEntityPropertyDescriptor.GetPropertyDescriptor(Of Code, String)(Function(c) c.Field2)
    Public Shared ReadOnly Field3Descriptor As BusinessEntityPropertyDescriptor = BusinessEntityPropertyDescriptor.GetPropertyDescriptor(Of Code, String)(Function(c) c.Field3)
    Public Shared ReadOnly Date1Descriptor As BusinessEntityPropertyDescriptor = BusinessEntityPropertyDescriptor.GetPropertyDescriptor(Of Code, Date)(Function(c) c.Date1)
    Public Shared ReadOnly Date2Descriptor As BusinessEntityPropertyDescriptor = BusinessEntityPropertyDescriptor.GetPropertyDescriptor(Of Code, Date)(Function(c) c.Date2)
    Public Shared ReadOnly Integer1Descriptor As BusinessEntityPropertyDescriptor = BusinessEntityPropertyDescriptor.GetPropertyDescriptor(Of Code, Integer?)(Function(c) c.Integer1)
    Public Shared ReadOnly Integer2Descriptor As BusinessEntityPropertyDescriptor = BusinessEntityPropertyDescriptor.GetPropertyDescriptor(Of Code, Integer?)(Function(c) c.Integer2)
    Public Shared ReadOnly Integer3Descriptor As BusinessEntityPropertyDescriptor = BusinessEntityPropertyDescriptor.GetPropertyDescriptor(Of Code, Integer?)(Function(c) c.Integer3)
    Public Shared ReadOnly Boolean1Descriptor As BusinessEntityPropertyDescriptor = BusinessEntityPropertyDescriptor.GetPropertyDescriptor(Of Code, [Boolean]?)(Function(c) c.[Boolean1])
    Public Shared ReadOnly Boolean2Descriptor As BusinessEntityPropertyDescriptor = BusinessEntityPropertyDescriptor.GetPropertyDescriptor(Of Code, [Boolean]?)(Function(c) c.[Boolean2])
    Public Shared ReadOnly Decimal1Descriptor As BusinessEntityPropertyDescriptor = BusinessEntityPropertyDescriptor.GetPropertyDescriptor(Of Code, Decimal?)(Function(c) c.Decimal1)
    Public Shared ReadOnly Decimal2Descriptor As BusinessEntityPropertyDescriptor = BusinessEntityPropertyDescriptor.GetPropertyDescriptor(Of Code, Decimal?)(Function(c) c.Decimal2)
    Public Shared ReadOnly Decimal3Descriptor As BusinessEntityPropertyDescriptor = BusinessEntityPropertyDescriptor.GetPropertyDescriptor(Of Code, Decimal?)(Function(c) c.Decimal3)
    Public Shared ReadOnly Colour1Descriptor As BusinessEntityPropertyDescriptor = BusinessEntityPropertyDescriptor.GetPropertyDescriptor(Of Code, Drawing.Color)(Function(c) c.Colour1)
    Public Shared ReadOnly Colour2Descriptor As BusinessEntityPropertyDescriptor = BusinessEntityPropertyDescriptor.GetPropertyDescriptor(Of Code, Drawing.Color)(Function(c) c.Colour2)
    Public Shared ReadOnly Guid1Descriptor As BusinessEntityPropertyDescriptor = BusinessEntityPropertyDescriptor.GetPropertyDescriptor(Of Code, System.Guid?)(Function(c) c.Guid1)
    Public Shared ReadOnly Guid2Descriptor As BusinessEntityPropertyDescriptor = BusinessEntityPropertyDescriptor.GetPropertyDescriptor(Of Code, System.Guid?)(Function(c) c.Guid2)
    Public Shared ReadOnly ActiveDescriptor As BusinessEntityPropertyDescriptor = BusinessEntityPropertyDescriptor.GetPropertyDescriptor(Of Code, [Boolean])(Function(c) c.Active)
    Public Shared ReadOnly SequenceDescriptor As BusinessEntityPropertyDescriptor = BusinessEntityPropertyDescriptor.GetPropertyDescriptor(Of Code, Integer?)(Function(c) c.Sequence)

    ''' <summary>
    ''' The domain collection and the four domains used by the CanCreate functions are fetched on
    ''' first use and then reused. Each domain Lazy reads s_Domains.Value, so the collection loads
    ''' before any of them. A Lazy(Of T) built with only a factory is thread-safe by default, so
    ''' concurrent first calls run each factory once.
    ''' </summary>
    Private Shared s_Domains As New Lazy(Of DomainCollection)(Function() DomainCollection.Instance())
    Private Shared s_ServiceProviderEntityTypeDomain As New Lazy(Of Domain)(Function() s_Domains.Value(DomainEnum.ServiceProviderEntityTypes))
    Private Shared s_ServiceProviderStatutoryRequirementDomain As New Lazy(Of Domain)(Function() s_Domains.Value(DomainEnum.ServiceProviderStatutoryRequirements))
    Private Shared s_ServiceProviderProblemStateDomain As New Lazy(Of Domain)(Function() s_Domains.Value(DomainEnum.ServiceProviderProblemStates))
    Private Shared s_PersonRelationshipDescriptionsDomain As New Lazy(Of Domain)(Function() s_Domains.Value(DomainEnum.PersonRelationshipDescriptions))

#End Region

#Region "Constructors"

    ''' <summary>
    ''' Sets the defaults each instance starts from: empty strings rather than Nothing, a fixed
    ''' default date in both date slots, empty colours and Active = True. The integer, boolean,
    ''' decimal, guid and sequence slots keep no value. The constructor is private, so callers
    ''' outside the class must use a constructor that supplies a domain.
    ''' </summary>
    Private Sub New()
        MyBase.New()

        m_Name = String.Empty
        m_Description = String.Empty
        m_Field1 = String.Empty
        m_Field2 = String.Empty
        m_Field3 = String.Empty
        m_Date1 = New Date(2000, 1, 1)
        m_Date2 = New Date(2000, 1, 1)
        m_Colour1 = Drawing.Color.Empty
        m_Colour2 = Drawing.Color.Empty
        m_Active = True

    End Sub

    ''' <summary>
    ''' Takes the code number from domain.GetNextCodeNumber. The CanCreate functions below use this
    ''' form to build an instance purely for a permission check.
    ''' </summary>
    Friend Sub New(domain As Domain)
        Me.New()
        Me.m_Domain = domain
        Me.m_CodeNumber = domain.GetNextCodeNumber
    End Sub

    ''' <summary>
    ''' Uses the caller's code number exactly as given, with no check against numbers already in the
    ''' domain.
    ''' </summary>
    Friend Sub New(domain As Domain, codeNumber As Integer)
        Me.New()
        Me.m_Domain = domain
        Me.m_CodeNumber = codeNumber
    End Sub

#End Region

#Region "Methods"

    ''' <summary>
    ''' Read-only because it is half of the key. SaveCreated writes Domain.DomainNumber into the
    ''' DomainNumber column, while SaveModified passes it only as a primary-key value and never as
    ''' an updated column.
    ''' </summary>
    <BusinessEntityPropertyDescriptor(SqlDbType.Int, DatabaseColumnName:="DomainNumber")>
    Public ReadOnly Property Domain As Domain
        <DebuggerStepThrough()>
        Get
            Return Me.m_Domain
        End Get
    End Property

    ''' <summary>
    ''' Other half of the key. It is fixed by the constructor and, like Domain, is never among the
    ''' columns an update writes.
    ''' </summary>
    <BusinessEntityPropertyDescriptor(SqlDbType.Int)>
    Public ReadOnly Property CodeNumber As Integer
        <DebuggerStepThrough()>
        Get
            Return Me.m_CodeNumber
        End Get
    End Property

    ''' <summary>
    ''' Name is the only string slot whose descriptor is not marked nullable, and it has a
    ''' 30-character limit. Like the other string setters, it validates after assignment so any
    ''' error reflects the new value. It calls OnPropertyChanging before the field changes and
    ''' OnPropertyChanged afterwards.
    ''' </summary>
    <BusinessEntityPropertyDescriptor(SqlDbType.VarChar, MaxLength:=30),
        PropertyPermissionToken(PermissionCodeEnum.AboutUsBackgroundCreate)>
    Public Property Name As String
        <DebuggerStepThrough()>
        Get
            Return Me.m_Name
        End Get
        <DebuggerStepThrough()>
        Set(value As String)
            ' Trim incoming Value if not Null/Empty or Whitespace()
            If Not String.IsNullOrEmpty(value) Then
                ' Trimming means "  Main  " is stored as "Main", and a whitespace-only value
                ' becomes an empty string.
                value = value.Trim
            End If

            ' VB string comparison treats Nothing and an empty string as equal, so setting Nothing
            ' over an empty name raises no change and leaves the field as it was.
            If value <> Me.m_Name Then
                MyBase.OnPropertyChanging()
                Me.m_Name = value
                MyBase.ValidateStringProperty(NameDescriptor, Name)
                OnPropertyChanged(NameDescriptor)
            End If
        End Set
    End Property

    ''' <summary>
    ''' Same trim, compare, validate and notify sequence as Name, against a 1000-character nullable
    ''' column.
    ''' </summary>
    <BusinessEntityPropertyDescriptor(SqlDbType.VarChar, MaxLength:=1000, IsNullable:=True)>
    Public Property Description As String
        <DebuggerStepThrough()>
        Get
            Return Me.m_Description
        End Get
        <DebuggerStepThrough()>
        Set(value As String)
            ' Trim incoming Value if not Null/Empty or Whitespace()
            If Not String.IsNullOrEmpty(value) Then
                value = value.Trim
            End If

            If value <> Me.m_Description Then
                MyBase.OnPropertyChanging()
                Me.m_Description = value
                MyBase.ValidateStringProperty(DescriptionDescriptor, Description)
                OnPropertyChanged(DescriptionDescriptor)
            End If
        End Set
    End Property

    ''' <summary>
    ''' Field1 is the slot that the three service-provider uniqueness rules in Validate check. Its
    ''' tokens tie it to the tab-configuration and scheduling-admin permissions.
    ''' </summary>
    <BusinessEntityPropertyDescriptor(SqlDbType.VarChar, MaxLength:=1000, IsNullable:=True),
     PropertyPermissionToken(PermissionCodeEnum.DefaultTabConfiguration),
     PropertyPermissionToken(PermissionCodeEnum.ServiceProviderSchedulingAdmin)>
    Public Property Field1 As String
        <DebuggerStepThrough()>
        Get
            Return Me.m_Field1
        End Get
        <DebuggerStepThrough()>
        Set(value As String)
            ' Trim incoming Value if not Null/Empty or Whitespace()
            If Not String.IsNullOrEmpty(value) Then
                value = value.Trim
            End If

            If value <> Me.m_Field1 Then
                MyBase.OnPropertyChanging()
                Me.m_Field1 = value
                MyBase.ValidateStringProperty(Field1Descriptor, Field1)
                OnPropertyChanged(Field1Descriptor)
            End If
        End Set
    End Property

    ''' <summary>
    ''' Same string handling as Field1, with only the tab-configuration token.
    ''' </summary>
    <BusinessEntityPropertyDescriptor(SqlDbType.VarChar, MaxLength:=1000, IsNullable:=True),
     PropertyPermissionToken(PermissionCodeEnum.DefaultTabConfiguration)>
    Public Property Field2 As String
        <DebuggerStepThrough()>
        Get
            Return Me.m_Field2
        End Get
        <DebuggerStepThrough()>
        Set(value As String)
            ' Trim incoming Value if not Null/Empty or Whitespace()
            If Not String.IsNullOrEmpty(value) Then
                value = value.Trim
            End If

            If value <> Me.m_Field2 Then
                MyBase.OnPropertyChanging()
                Me.m_Field2 = value
                MyBase.ValidateStringProperty(Field2Descriptor, Field2)
                OnPropertyChanged(Field2Descriptor)
            End If
        End Set
    End Property

    ''' <summary>
    ''' Same string handling with no property permission token; no domain rule reads it.
    ''' </summary>
    <BusinessEntityPropertyDescriptor(SqlDbType.VarChar, MaxLength:=1000, IsNullable:=True)>
    Public Property Field3 As String
        <DebuggerStepThrough()>
        Get
            Return Me.m_Field3
        End Get
        <DebuggerStepThrough()>
        Set(value As String)
            ' Trim incoming Value if not Null/Empty or Whitespace()
            If Not String.IsNullOrEmpty(value) Then
                value = value.Trim
            End If

            If value <> Me.m_Field3 Then
                MyBase.OnPropertyChanging()
                Me.m_Field3 = value
                MyBase.ValidateStringProperty(Field3Descriptor, Field3)
                OnPropertyChanged(Field3Descriptor)
            End If
        End Set
    End Property

    ''' <summary>
    ''' Dates are neither trimmed nor validated in the setter; ValidateDateProperty runs only when
    ''' Validate is called.
    ''' </summary>
    <BusinessEntityPropertyDescriptor(SqlDbType.DateTime)>
    Public Property Date1 As Date
        <DebuggerStepThrough()>
        Get
            Return Me.m_Date1
        End Get
        <DebuggerStepThrough()>
        Set(value As Date)
            ' The comparison is on the full Date value, so changing only the time of day still
            ' raises a change.
            If value <> Me.m_Date1 Then
                MyBase.OnPropertyChanging()
                Me.m_Date1 = value
                OnPropertyChanged(Date1Descriptor)
            End If
        End Set
    End Property

    <BusinessEntityPropertyDescriptor(SqlDbType.DateTime)>
    Public Property Date2 As Date
        <DebuggerStepThrough()>
        Get
            Return Me.m_Date2
        End Get
        <DebuggerStepThrough()>
        Set(value As Date)
            If value <> Me.m_Date2 Then
                MyBase.OnPropertyChanging()
                Me.m_Date2 = value
                OnPropertyChanged(Date2Descriptor)
            End If
        End Set
    End Property

    ''' <summary>
    ''' Integer1 also serves as the authorisation percentage checked by
    ''' ValidateDatabuildAuthPercentages, which limits it to 0 through 100 in that domain.
    ''' </summary>
    <BusinessEntityPropertyDescriptor(SqlDbType.Int, IsNullable:=True),
        PropertyPermissionToken(PermissionCodeEnum.AboutUsWebDesignCreate),
        PropertyPermissionToken(PermissionCodeEnum.AboutUsBackgroundCreate),
        PropertyPermissionToken(PermissionCodeEnum.DefaultTabConfiguration),
        PropertyPermissionToken(PermissionCodeEnum.ServiceProviderSchedulingAdmin)>
    Public Property Integer1 As Integer?
        <DebuggerStepThrough()>
        Get
            Return Me.m_Integer1
        End Get
        <DebuggerStepThrough()>
        Set(value As Integer?)
            ' Nullable Equals treats two missing values as equal, so setting no value over no
            ' value is ignored, while going from 5 to no value is a change.
            If Not Me.m_Integer1.Equals(value) Then
                MyBase.OnPropertyChanging()
                Me.m_Integer1 = value
                OnPropertyChanged(Integer1Descriptor)
            End If
        End Set
    End Property

    <BusinessEntityPropertyDescriptor(SqlDbType.Int, IsNullable:=True),
        PropertyPermissionToken(PermissionCodeEnum.DefaultTabConfiguration),
        PropertyPermissionToken(PermissionCodeEnum.ServiceProviderSchedulingAdmin)>
    Public Property Integer2 As Integer?
        <DebuggerStepThrough()>
        Get
            Return Me.m_Integer2
        End Get
        <DebuggerStepThrough()>
        Set(value As Integer?)
            If Not Me.m_Integer2.Equals(value) Then
                MyBase.OnPropertyChanging()
                Me.m_Integer2 = value
                OnPropertyChanged(Integer2Descriptor)
            End If
        End Set
    End Property

    <BusinessEntityPropertyDescriptor(SqlDbType.Int, IsNullable:=True),
        PropertyPermissionToken(PermissionCodeEnum.DefaultTabConfiguration)>
    Public Property Integer3 As Integer?
        <DebuggerStepThrough()>
        Get
            Return Me.m_Integer3
        End Get
        <DebuggerStepThrough()>
        Set(value As Integer?)
            If Not Me.m_Integer3.Equals(value) Then
                MyBase.OnPropertyChanging()
                Me.m_Integer3 = value
                OnPropertyChanged(Integer3Descriptor)
            End If
        End Set
    End Property

    ''' <summary>
    ''' Boolean1 has no rule in Validate. Its four tokens are the AboutUs permissions.
    ''' </summary>
    <BusinessEntityPropertyDescriptor(SqlDbType.Bit, IsNullable:=True),
        PropertyPermissionToken(PermissionCodeEnum.AboutUsWebDesignCreate),
        PropertyPermissionToken(PermissionCodeEnum.AboutUsWebNavigationCreate),
        PropertyPermissionToken(PermissionCodeEnum.AboutUsBackgroundCreate),
        PropertyPermissionToken(PermissionCodeEnum.AboutUsUnderpinningCreate)>
    Public Property Boolean1 As Boolean?
        <DebuggerStepThrough()>
        Get
            Return Me.m_Boolean1
        End Get
        <DebuggerStepThrough()>
        Set(value As Boolean?)
            ' Equals distinguishes no value from False, so changing from no value to False raises
            ' a change.
            If Not Me.m_Boolean1.Equals(value) Then
                MyBase.OnPropertyChanging()
                Me.m_Boolean1 = value
                OnPropertyChanged(Boolean1Descriptor)
            End If
        End Set
    End Property

    <BusinessEntityPropertyDescriptor(SqlDbType.Bit, IsNullable:=True),
        PropertyPermissionToken(PermissionCodeEnum.AboutUsBackgroundCreate)>
    Public Property Boolean2 As Boolean?
        <DebuggerStepThrough()>
        Get
            Return Me.m_Boolean2
        End Get
        <DebuggerStepThrough()>
        Set(value As Boolean?)
            If Not Me.m_Boolean2.Equals(value) Then
                MyBase.OnPropertyChanging()
                Me.m_Boolean2 = value
                OnPropertyChanged(Boolean2Descriptor)
            End If
        End Set
    End Property

    ''' <summary>
    ''' Decimal slots map to decimal(18,6) columns and are range-checked only by
    ''' ValidateNullDecimalProperty during Validate, not in the setter.
    ''' </summary>
    <BusinessEntityPropertyDescriptor(SqlDbType.[Decimal], Precision:=18, Scale:=6, IsNullable:=True)>
    Public Property Decimal1 As Decimal?
        <DebuggerStepThrough()>
        Get
            Return Me.m_Decimal1
        End Get
        <DebuggerStepThrough()>
        Set(value As Decimal?)
            ' Same Equals-based change test as the other nullable slots; 1.50 and 1.5 compare
            ' equal as decimals, so setting one over the other raises no change.
            If Not Me.m_Decimal1.Equals(value) Then
                MyBase.OnPropertyChanging()
                Me.m_Decimal1 = value
                OnPropertyChanged(Decimal1Descriptor)
            End If
        End Set
    End Property

    <BusinessEntityPropertyDescriptor(SqlDbType.[Decimal], Precision:=18, Scale:=6, IsNullable:=True)>
    Public Property Decimal2 As Decimal?
        <DebuggerStepThrough()>
        Get
            Return Me.m_Decimal2
        End Get
        <DebuggerStepThrough()>
        Set(value As Decimal?)
            If Not Me.m_Decimal2.Equals(value) Then
                MyBase.OnPropertyChanging()
                Me.m_Decimal2 = value
                OnPropertyChanged(Decimal2Descriptor)
            End If
        End Set
    End Property

    <BusinessEntityPropertyDescriptor(SqlDbType.[Decimal], Precision:=18, Scale:=6, IsNullable:=True)>
    Public Property Decimal3 As Decimal?
        <DebuggerStepThrough()>
        Get
            Return Me.m_Decimal3
        End Get
        <DebuggerStepThrough()>
        Set(value As Decimal?)
            If Not Me.m_Decimal3.Equals(value) Then
                MyBase.OnPropertyChanging()
                Me.m_Decimal3 = value
                OnPropertyChanged(Decimal3Descriptor)
            End If
        End Set
    End Property

    ''' <summary>
    ''' Colours are kept as Drawing.Color in memory but stored in a nullable Int column.
    ''' </summary>
    <BusinessEntityPropertyDescriptor(SqlDbType.Int, IsNullable:=True),
        PropertyPermissionToken(PermissionCodeEnum.AboutUsWebNavigationCreate),
        PropertyPermissionToken(PermissionCodeEnum.AboutUsBackgroundCreate)>
    Public Property Colour1 As Drawing.Color
        <DebuggerStepThrough()>
        Get
            Return Me.m_Colour1
        End Get
        <DebuggerStepThrough()>
        Set(value As Drawing.Color)
            ' Color's inequality compares name and state as well as ARGB. A named colour and the
            ' same colour built from ARGB values therefore count as different and raise a change.
            If Me.m_Colour1 <> value Then
                MyBase.OnPropertyChanging()
                Me.m_Colour1 = value
                OnPropertyChanged(Colour1Descriptor)
            End If
        End Set
    End Property

    <BusinessEntityPropertyDescriptor(SqlDbType.Int, IsNullable:=True),
        PropertyPermissionToken(PermissionCodeEnum.AboutUsWebNavigationCreate),
        PropertyPermissionToken(PermissionCodeEnum.AboutUsBackgroundCreate)>
    Public Property Colour2 As Drawing.Color
        <DebuggerStepThrough()>
        Get
            Return Me.m_Colour2
        End Get
        <DebuggerStepThrough()>
        Set(value As Drawing.Color)
            If Me.m_Colour2 <> value Then
                MyBase.OnPropertyChanging()
                Me.m_Colour2 = value
                OnPropertyChanged(Colour2Descriptor)
            End If
        End Set
    End Property

    ''' <summary>
    ''' Guid slots have no rule in Validate, and their setters detect changes with Equals.
    ''' </summary>
    <BusinessEntityPropertyDescriptor(SqlDbType.UniqueIdentifier, IsNullable:=True)>
    Public Property Guid1 As System.Guid?
        <DebuggerStepThrough()>
        Get
            Return Me.m_Guid1
        End Get
        <DebuggerStepThrough()>
        Set(value As System.Guid?)
            If Not Me.m_Guid1.Equals(value) Then
                MyBase.OnPropertyChanging()
                Me.m_Guid1 = value
                OnPropertyChanged(Guid1Descriptor)
            End If
        End Set
    End Property

    <BusinessEntityPropertyDescriptor(SqlDbType.UniqueIdentifier, IsNullable:=True)>
    Public Property Guid2 As System.Guid?
        <DebuggerStepThrough()>
        Get
            Return Me.m_Guid2
        End Get
        <DebuggerStepThrough()>
        Set(value As System.Guid?)
            If Not Me.m_Guid2.Equals(value) Then
                MyBase.OnPropertyChanging()
                Me.m_Guid2 = value
                OnPropertyChanged(Guid2Descriptor)
            End If
        End Set
    End Property

    ''' <summary>
    ''' Active is not nullable, and new codes start active. For referral source code 0, a modify
    ''' request on Active is refused by IsBusinessRuleCompliant_ReferralSource.
    ''' </summary>
    <BusinessEntityPropertyDescriptor(SqlDbType.Bit),
        PropertyPermissionToken(PermissionCodeEnum.AboutUsBackgroundCreate),
        PropertyPermissionToken(PermissionCodeEnum.ServiceProviderSchedulingAdmin)>
    Public Property Active As [Boolean]
        <DebuggerStepThrough()>
        Get
            Return Me.m_Active
        End Get
        <DebuggerStepThrough()>
        Set(value As [Boolean])
            If value <> Me.m_Active Then
                MyBase.OnPropertyChanging()
                Me.m_Active = value
                OnPropertyChanged(ActiveDescriptor)
            End If
        End Set
    End Property

    ''' <summary>
    ''' Sequence is the sort position that IsBusinessRuleCompliant guards: a modify request may not
    ''' move the domain's first code lower or its last code higher.
    ''' </summary>
    <BusinessEntityPropertyDescriptor(SqlDbType.Int, IsNullable:=True)>
    Public Property Sequence As Integer?
        <DebuggerStepThrough()>
        Get
            Return Me.m_Sequence
        End Get
        <DebuggerStepThrough()>
        Set(value As Integer?)
            If Not Me.m_Sequence.Equals(value) Then
                MyBase.OnPropertyChanging()
                Me.m_Sequence = value
                OnPropertyChanged(SequenceDescriptor)
            End If
        End Set
    End Property

    Public ReadOnly Property [Self] As Code
        <DebuggerStepThrough()>
        Get
            Return Me
        End Get
    End Property

#End Region

#Region "Save Methods"

    ''' <summary>
    ''' N0 formats the numbers with group separators, so in a culture that uses commas, code 1234
    ''' shows as 1,234. It reads Domain.DomainNumber directly, so Domain needs to be set when the
    ''' debugger evaluates it.
    ''' </summary>
    Private Function GetDebuggerDisplay() As String
        Return String.Format("Domain={0:N0}, Code={1:N0}, Name={2}, Description={3}",
                             Domain.DomainNumber,
                             CodeNumber,
                             Name,
                             Description)
    End Function

    ''' <summary>
    ''' Returns the rows affected. Without a connection, it opens one, starts a transaction, calls
    ''' itself with both and then commits. If the inner call throws, Commit is skipped, and
    ''' disposing the uncommitted SqlTransaction rolls it back. When a connection is supplied, the
    ''' caller owns it and the transaction and is responsible for committing.
    ''' </summary>
    Public Overloads Function Save(Optional sqlConn As SqlClient.SqlConnection = Nothing, Optional sqlTrans As SqlClient.SqlTransaction = Nothing) As Integer

        Dim initialSaves As Integer = 0

        If sqlConn Is Nothing Then
            ' Get a Connected Database
            Using connection As SqlClient.SqlConnection = Connectivity.GetSqlConnection()
                connection.Open()

                ' Start a transaction to protect the updates
                Using transaction As SqlClient.SqlTransaction = connection.BeginTransaction()
                    ' The recursive call takes the connection branch below, so the state checks,
                    ' logging and rethrow all happen inside the transaction.
                    initialSaves += Save(connection, transaction)

                    ' Attempt to commit the transaction.
                    transaction.Commit()
                End Using
            End Using
            Return initialSaves
        End If

        Try
            ' Only the Created and Modified states write anything; for any other state no SQL runs
            ' and the result is 0. BeginSaveEntity precedes each write, and EndSaveEntity follows
            ' once the write has returned.
            If Me.PersistenceState = Foundation.IPersistenceState.PersistenceStateEnum.Created Then
                BeginSaveEntity()
                initialSaves += SaveCreated(sqlConn, sqlTrans)

            ElseIf Me.PersistenceState = Foundation.IPersistenceState.PersistenceStateEnum.Modified Then
                BeginSaveEntity()
                initialSaves += SaveModified(sqlConn, sqlTrans)

            End If
            EndSaveEntity()

        Catch ex As Exception
            ' On any failure the save is cancelled and the failure is logged with the key and
            ' description. The domain is shown as -1 when Domain is Nothing, so logging itself
            ' does not throw.
            CancelSaveEntity()

            LogFile.EnterException(NameOf(Code) & "." & NameOf(Save),
                                   ex,
                                   String.Format("Attempted to save Code. Domain = '{0:N0}', Code = '{1:N0}', Description = '{2}'.",
                                                 If(Domain Is Nothing, -1, Domain.DomainNumber),
                                                 CodeNumber,
                                                 Description)
                                  )
            ' Throw rethrows the same exception with its stack trace intact. In the self-opened
            ' case, this is what skips Commit and triggers the rollback.
            Throw
        End Try
        Return initialSaves


    End Function

    ''' <summary>
    ''' Builds a statement of every column, key included, through OnSiteSaveCreatedSqlBuilder and
    ''' runs it against the Code table. The state is checked again here, so a code in any other
    ''' state returns 0 without touching the database.
    ''' </summary>
    Private Function SaveCreated(sqlConn As System.Data.SqlClient.SqlConnection, sqlTrans As SqlClient.SqlTransaction) As Integer

        Dim rowsAffected As Integer = 0

        If Me.PersistenceState = Foundation.IPersistenceState.PersistenceStateEnum.Created Then

            Dim sqlStatement As SqlBuilder = New OnSiteSaveCreatedSqlBuilder(Me)
            sqlStatement.AddColumn(DomainDescriptor, Me.Domain.DomainNumber)
            sqlStatement.AddColumn(CodeNumberDescriptor, Me.CodeNumber)
            sqlStatement.AddColumn(NameDescriptor, Me.Name)
            sqlStatement.AddColumn(DescriptionDescriptor, Me.Description)
            sqlStatement.AddColumn(Field1Descriptor, Me.Field1)
            sqlStatement.AddColumn(Field2Descriptor, Me.Field2)
            sqlStatement.AddColumn(Field3Descriptor, Me.Field3)
            sqlStatement.AddColumn(Date1Descriptor, Me.Date1)
            sqlStatement.AddColumn(Date2Descriptor, Me.Date2)
            sqlStatement.AddColumn(Integer1Descriptor, Me.Integer1)
            sqlStatement.AddColumn(Integer2Descriptor, Me.Integer2)
            sqlStatement.AddColumn(Integer3Descriptor, Me.Integer3)
            sqlStatement.AddColumn(Boolean1Descriptor, Me.Boolean1)
            sqlStatement.AddColumn(Boolean2Descriptor, Me.Boolean2)
            sqlStatement.AddColumn(Decimal1Descriptor, Me.Decimal1)
            sqlStatement.AddColumn(Decimal2Descriptor, Me.Decimal2)
            sqlStatement.AddColumn(Decimal3Descriptor, Me.Decimal3)
            ' Colours are converted by DBNullColourAsInt32 before being added, since their columns
            ' are Int.
            sqlStatement.AddColumn(Colour1Descriptor, DBNullColourAsInt32(Me.Colour1))
            sqlStatement.AddColumn(Colour2Descriptor, DBNullColourAsInt32(Me.Colour2))
            sqlStatement.AddColumn(Guid1Descriptor, Me.Guid1)
            sqlStatement.AddColumn(Guid2Descriptor, Me.Guid2)
            sqlStatement.AddColumn(ActiveDescriptor, Me.Active)
            ' Sequence is written from its field, which holds the same value the Sequence property
            ' returns.
            sqlStatement.AddColumn(SequenceDescriptor, Me.m_Sequence)
            rowsAffected = sqlStatement.UpdateDatabase(CODE_DATABASE_TABLE, sqlConn, sqlTrans)

        End If

        Return rowsAffected

    End Function

    ''' <summary>
    ''' Writes every non-key column through OnSiteSaveModifiedSqlBuilder and identifies the row by
    ''' the two AddPrimaryKey values. As a result, DomainNumber and CodeNumber are never altered by
    ''' an update. The state is rechecked, so any other state returns 0.
    ''' </summary>
    Private Function SaveModified(sqlConn As System.Data.SqlClient.SqlConnection, sqlTrans As SqlClient.SqlTransaction) As Integer

        Dim rowsAffected As Integer = 0

        If Me.PersistenceState = Foundation.IPersistenceState.PersistenceStateEnum.Modified Then

            Dim sqlSatement As SqlBuilder
            sqlSatement = New OnSiteSaveModifiedSqlBuilder(Me)
            sqlSatement.AddColumn(NameDescriptor, Me.Name)
            sqlSatement.AddColumn(DescriptionDescriptor, Me.Description)
            sqlSatement.AddColumn(Field1Descriptor, Me.Field1)
            sqlSatement.AddColumn(Field2Descriptor, Me.Field2)
            sqlSatement.AddColumn(Field3Descriptor, Me.Field3)
            sqlSatement.AddColumn(Date1Descriptor, Me.Date1)
            sqlSatement.AddColumn(Date2Descriptor, Me.Date2)
            sqlSatement.AddColumn(Integer1Descriptor, Me.Integer1)
            sqlSatement.AddColumn(Integer2Descriptor, Me.Integer2)
            sqlSatement.AddColumn(Integer3Descriptor, Me.Integer3)
            sqlSatement.AddColumn(Boolean1Descriptor, Me.Boolean1)
            sqlSatement.AddColumn(Boolean2Descriptor, Me.Boolean2)
            sqlSatement.AddColumn(Decimal1Descriptor, Me.Decimal1)
            sqlSatement.AddColumn(Decimal2Descriptor, Me.Decimal2)
            sqlSatement.AddColumn(Decimal3Descriptor, Me.Decimal3)
            sqlSatement.AddColumn(Colour1Descriptor, DBNullColourAsInt32(Me.Colour1))
            sqlSatement.AddColumn(Colour2Descriptor, DBNullColourAsInt32(Me.Colour2))
            sqlSatement.AddColumn(Guid1Descriptor, Me.Guid1)
            sqlSatement.AddColumn(Guid2Descriptor, Me.Guid2)
            sqlSatement.AddColumn(ActiveDescriptor, Me.Active)
            sqlSatement.AddColumn(SequenceDescriptor, Me.m_Sequence)
            ' Key values are added last; they select the row rather than being written to it.
            sqlSatement.AddPrimaryKey(DomainDescriptor, Me.Domain.DomainNumber)
            sqlSatement.AddPrimaryKey(CodeNumberDescriptor, Me.CodeNumber)
            rowsAffected += sqlSatement.UpdateDatabase(CODE_DATABASE_TABLE, sqlConn, sqlTrans)
            sqlSatement = Nothing

        End If

        Return rowsAffected

    End Function

#End Region

#Region "Validation"

    ''' <summary>
    ''' Runs the rules in a fixed order. The generic string, date, integer and decimal checks come
    ''' first. The domain-specific rules follow, and each skips Field1 or Integer1 when an earlier
    ''' check has already set an error there. Each domain rule acts only in its own domain, so codes
    ''' in other domains get just the generic checks.
    ''' </summary>
    Public Overrides Sub Validate()

        MyBase.ValidateStringProperty(NameDescriptor, Name)

        MyBase.ValidateStringProperty(DescriptionDescriptor, Description)

        MyBase.ValidateStringProperty(Field1Descriptor, Field1)

        MyBase.ValidateStringProperty(Field2Descriptor, Field2)

        MyBase.ValidateStringProperty(Field3Descriptor, Field3)

        MyBase.ValidateDateProperty(Date1Descriptor, Date1)
        MyBase.ValidateDateProperty(Date2Descriptor, Date2)

        ValidateNullIntegerProperty(Integer1Descriptor, Integer1)
        ValidateNullIntegerProperty(Integer2Descriptor, Integer2)
        ValidateNullIntegerProperty(Integer3Descriptor, Integer3)

        ' Exception: no domain rule for Boolean1, Boolean2.

        ValidateNullDecimalProperty(Decimal1Descriptor, Decimal1)
        ValidateNullDecimalProperty(Decimal2Descriptor, Decimal2)
        ValidateNullDecimalProperty(Decimal3Descriptor, Decimal3)

        ValidateServiceProviderEntityTypeCode()
        ValidateServiceProviderStatutoryRequirementCode()
        ValidateServiceProviderProblemCode()

        ValidateDatabuildAuthPercentages()

        ' OnEntityChanged is raised after all the rules, so listeners see the final error state.
        MyBase.OnEntityChanged()

    End Sub

    'Special DB-NULL Validations

    Protected Overridable Sub ValidateNullIntegerProperty(propertyDescriptor As BusinessEntityPropertyDescriptor,
                                           integerToValidate As Nullable(Of Integer))

        ' The descriptor must be nullable, or an ArgumentException is thrown before any check
        ' runs.
        If propertyDescriptor.IsNullable = False Then
            Throw New ArgumentException("Cannot validate Null Integer when Property Descriptor is not Nullable.")
        End If

        ' A missing value is checked as the descriptor's MinInteger rather than skipped, so it
        ' passes whenever that minimum is itself in range. For example, Integer1 with no value is
        ' checked as MinInteger, while 7 is checked as 7.
        Dim integerUnderTest = propertyDescriptor.MinInteger

        If integerToValidate.HasValue Then
            integerUnderTest = integerToValidate
        End If

        MyBase.ValidateIntegerProperty(propertyDescriptor, integerUnderTest)

    End Sub

    ''' <summary>
    ''' Decimal counterpart of ValidateNullIntegerProperty: it throws for a non-nullable descriptor
    ''' and checks a missing value as the descriptor's MinDecimal.
    ''' </summary>
    Protected Overridable Sub ValidateNullDecimalProperty(propertyDescriptor As BusinessEntityPropertyDescriptor,
                                           decimalToValidate As Nullable(Of Decimal))

        If propertyDescriptor.IsNullable = False Then
            Throw New ArgumentException("Cannot validate Null Decimal when Property Descriptor is not Nullable.")
        End If

        Dim decimalUnderTest = propertyDescriptor.MinDecimal

        If decimalToValidate.HasValue Then
            decimalUnderTest = decimalToValidate
        End If

        MyBase.ValidateDecimalProperty(propertyDescriptor, decimalUnderTest)

    End Sub

    ''' <summary>
    ''' For ServiceProviderEntityTypes codes only, requires Field1 to be unique among the domain's
    ''' codes; the domain is passed as the collection to search. Setting an empty message clears a
    ''' uniqueness error left by an earlier run.
    ''' </summary>
    Private Sub ValidateServiceProviderEntityTypeCode()

        If Me.Domain IsNot Nothing Then
            If Me.Domain.DomainNumber.Equals(DomainEnum.ServiceProviderEntityTypes) Then

                ' If Field1 already has an error from an earlier check, it is left in place and
                ' not replaced by the uniqueness result.
                If Not HasError(Field1Descriptor) Then
                    If Not IsPropertyValueUnique(Function(c) c.Field1, Me.Domain) Then
                        SetError(Field1Descriptor, "This Entity Type is not Unique.")
                    Else
                        SetError(Field1Descriptor, String.Empty)
                    End If
                End If
            End If
        End If

    End Sub

    ''' <summary>
    ''' Same Field1 uniqueness rule, applied to ServiceProviderStatutoryRequirements codes with its
    ''' own message.
    ''' </summary>
    Private Sub ValidateServiceProviderStatutoryRequirementCode()

        If Me.Domain IsNot Nothing Then
            If Me.Domain.DomainNumber.Equals(DomainEnum.ServiceProviderStatutoryRequirements) Then

                If Not HasError(Field1Descriptor) Then
                    If Not IsPropertyValueUnique(Function(c) c.Field1, Me.Domain) Then
                        SetError(Field1Descriptor, "This Statutory Requirement is not Unique.")
                    Else
                        SetError(Field1Descriptor, String.Empty)
                    End If
                End If
            End If
        End If

    End Sub

    ''' <summary>
    ''' Same Field1 uniqueness rule, applied to ServiceProviderProblemStates codes with its own
    ''' message.
    ''' </summary>
    Private Sub ValidateServiceProviderProblemCode()

        If Me.Domain IsNot Nothing Then
            If Me.Domain.DomainNumber.Equals(DomainEnum.ServiceProviderProblemStates) Then

                If Not HasError(Field1Descriptor) Then
                    If Not IsPropertyValueUnique(Function(c) c.Field1, Me.Domain) Then
                        SetError(Field1Descriptor, "This Problem State is not Unique.")
                    Else
                        SetError(Field1Descriptor, String.Empty)
                    End If
                End If
            End If
        End If

    End Sub

    ''' <summary>
    ''' For DatabuildAuthPercentages codes, Integer1 must lie from 0 to 100 inclusive and be unique
    ''' in the domain. For example, 150 gets the "less than or equal" error, -5 gets the "greater
    ''' than or equal" error, and 50 goes on to the uniqueness check.
    ''' </summary>
    Private Sub ValidateDatabuildAuthPercentages()

        If Me.Domain IsNot Nothing Then
            If Me.Domain.DomainNumber.Equals(DomainEnum.DatabuildAuthPercentages) Then

                If Not HasError(Integer1Descriptor) Then

                    ' With no value, both comparisons yield Nothing, which If treats as False. A
                    ' missing percentage therefore goes straight to the uniqueness check, where
                    ' two missing values count as equal.
                    If Me.Integer1 > 100 Then
                        SetError(Integer1Descriptor, "Authorisation Percentage must be less than or equal to 100.")
                    ElseIf Me.Integer1 < 0 Then
                        SetError(Integer1Descriptor, "Authorisation Percentage must be greater than or equal to 0.")
                    Else
                        If Not IsPropertyValueUnique(Function(c) c.Integer1, Me.Domain) Then
                            SetError(Integer1Descriptor, "This Authorisation Percentage must be Unique.")
                        Else
                            SetError(Integer1Descriptor, String.Empty)
                        End If
                    End If
                End If
            End If
        End If

    End Sub

    ''' <summary>
    ''' Counts the codes in the collection whose selected value matches this code's value. The value
    ''' counts as unique when exactly one code matches, which is this code itself when it is in the
    ''' collection. For example, if two codes in the domain both have Integer1 = 50, the count is 2
    ''' and each is reported as not unique.
    ''' </summary>
    Private Function IsPropertyValueUnique(Of TProperty)(selector As Func(Of Code, TProperty), collection As IEnumerable(Of Code)) As Boolean
        Return collection.Count(Function(t)
                                    Dim thisValue As Object = selector(Me)
                                    Dim otherValue As Object = selector(t)
                                    ' A nullable slot with no value boxes to Nothing. Nothing
                                    ' matches another Nothing and any empty or whitespace string,
                                    ' so Nothing, "" and "  " all match a Nothing value. Two
                                    ' non-Nothing values go to Object.Equals, so "" and "  " do
                                    ' not match each other.
                                    If thisValue Is Nothing And otherValue Is Nothing Then
                                        Return True
                                    ElseIf thisValue Is Nothing And TypeOf otherValue Is String Then
                                        Return String.IsNullOrWhiteSpace(DirectCast(otherValue, String))
                                    ElseIf otherValue Is Nothing And TypeOf thisValue Is String Then
                                        Return String.IsNullOrWhiteSpace(DirectCast(thisValue, String))
                                    Else
                                        Return Object.Equals(thisValue, otherValue)
                                    End If
                                End Function) = 1

    End Function

#End Region

#Region "Permissions"

    ''' <summary>
    ''' Equality comparer keyed on domain number and code number. The Static local is created once,
    ''' and the same instance is returned on every call. The hash XORs the two parts, so pairs such
    ''' as (2,5) and (5,2) share a hash but are still told apart by the equality function. Both
    ''' codes compared must have a Domain.
    ''' </summary>
    Public Shared Function GetComparerByDomainNumberAndCodeNumber() As CustomisableEqualityComparer(Of Code)
        Static comparer As New CustomisableEqualityComparer(Of Code) With {
            .ValueEqualsFunction = Function(x, y) x.Domain.DomainNumber = y.Domain.DomainNumber And x.CodeNumber = y.CodeNumber,
            .GetHashCodeFunction = Function(obj) obj.Domain.DomainNumber.GetHashCode Xor obj.CodeNumber.GetHashCode
        }
        Return comparer
    End Function

    ' Service Provider permissions don't need full Code() support right now

#Region "Service Provider Scheduling Admin"

    ''' <summary>
    ''' Asks the base class whether a code may be created in that domain, using an instance built in
    ''' the lazily loaded domain. Building it calls GetNextCodeNumber on the domain.
    ''' </summary>
    Public Shared Function CanCreateServiceProviderEntityTypeCode() As Boolean
        Return OnSiteBusinessEntityBase.CanCreateInstance(Of Code)(New Code(s_ServiceProviderEntityTypeDomain.Value))
    End Function

    ''' <summary>
    ''' Same creation check for the statutory requirements domain.
    ''' </summary>
    Public Shared Function CanCreateServiceProviderStatutoryRequirementCode() As Boolean
        Return OnSiteBusinessEntityBase.CanCreateInstance(Of Code)(New Code(s_ServiceProviderStatutoryRequirementDomain.Value))
    End Function

    ''' <summary>
    ''' Same creation check for the problem states domain.
    ''' </summary>
    Public Shared Function CanCreateServiceProviderProblemStateCode() As Boolean
        Return OnSiteBusinessEntityBase.CanCreateInstance(Of Code)(New Code(s_ServiceProviderProblemStateDomain.Value))
    End Function

#End Region

#Region "Person Relationships"

    ''' <summary>
    ''' Same creation check for the person relationship descriptions domain, which
    ''' IsPermissionRelevant ties to the scheduling-admin permission.
    ''' </summary>
    Public Shared Function CanCreatePersonRelationshipDescriptionCode() As Boolean
        Return OnSiteBusinessEntityBase.CanCreateInstance(Of Code)(New Code(s_PersonRelationshipDescriptionsDomain.Value))
    End Function

#End Region

#End Region

#Region "EntityEligibility"

    ''' <summary>
    ''' Returns false if the base class does. Otherwise it picks the single permission that governs
    ''' the code's domain and reports whether the request is for that permission. Workbenches
    ''' qualify only for code 3, so any other workbench code, like any domain not listed, returns
    ''' false. Several domains share a permission; for example, WebsitePositions and WebsiteStylings
    ''' both need AboutUsWebDesignCreate.
    ''' </summary>
    Protected Overrides Function IsPermissionRelevant(permissionAssister As PermissionAssister) As Boolean

        If Not MyBase.IsPermissionRelevant(permissionAssister) Then
            Return False

        ElseIf Me.Domain.DomainNumber = DomainEnum.Workbenches And Me.CodeNumber = 3 Then
            Return permissionAssister.PermissionIs(PermissionCodeEnum.DefaultTabConfiguration)

        ElseIf Me.Domain.DomainNumber = DomainEnum.WebsitePositions Then
            Return permissionAssister.PermissionIs(PermissionCodeEnum.AboutUsWebDesignCreate)

        ElseIf Me.Domain.DomainNumber = DomainEnum.WebsiteStylings Then
            Return permissionAssister.PermissionIs(PermissionCodeEnum.AboutUsWebDesignCreate)

        ElseIf Me.Domain.DomainNumber = DomainEnum.WebsiteNavigation Then
            Return permissionAssister.PermissionIs(PermissionCodeEnum.AboutUsWebNavigationCreate)

        ElseIf Me.Domain.DomainNumber = DomainEnum.Background Then
            Return permissionAssister.PermissionIs(PermissionCodeEnum.AboutUsBackgroundCreate)

        ElseIf Me.Domain.DomainNumber = DomainEnum.Significance Then
            Return permissionAssister.PermissionIs(PermissionCodeEnum.AboutUsBackgroundCreate)

        ElseIf Me.Domain.DomainNumber = DomainEnum.Dimension Then
            Return permissionAssister.PermissionIs(PermissionCodeEnum.AboutUsBackgroundCreate)

        ElseIf Me.Domain.DomainNumber = DomainEnum.Value Then
            Return permissionAssister.PermissionIs(PermissionCodeEnum.AboutUsBackgroundCreate)

        ElseIf Me.Domain.DomainNumber = DomainEnum.Uncertainty Then
            Return permissionAssister.PermissionIs(PermissionCodeEnum.AboutUsBackgroundCreate)

        ElseIf Me.Domain.DomainNumber = DomainEnum.Timeframe Then
            Return permissionAssister.PermissionIs(PermissionCodeEnum.AboutUsTimeframeCreate)

        ElseIf Me.Domain.DomainNumber = DomainEnum.Underpinning Then
            Return permissionAssister.PermissionIs(PermissionCodeEnum.AboutUsUnderpinningCreate)

        ElseIf Me.Domain.DomainNumber = DomainEnum.ServiceProviderEntityTypes Then
            Return permissionAssister.PermissionIs(PermissionCodeEnum.ServiceProviderSchedulingAdmin)

        ElseIf Me.Domain.DomainNumber = DomainEnum.ServiceProviderStatutoryRequirements Then
            Return permissionAssister.PermissionIs(PermissionCodeEnum.ServiceProviderSchedulingAdmin)

        ElseIf Me.Domain.DomainNumber = DomainEnum.ServiceProviderProblemStates Then
            Return permissionAssister.PermissionIs(PermissionCodeEnum.ServiceProviderSchedulingAdmin)

        ElseIf Me.Domain.DomainNumber = DomainEnum.Concern Then
            Return permissionAssister.PermissionIs(PermissionCodeEnum.ServiceProviderSchedulingAdmin)

        ElseIf Me.Domain.DomainNumber = DomainEnum.PersonRelationshipDescriptions Then
            Return permissionAssister.PermissionIs(PermissionCodeEnum.ServiceProviderSchedulingAdmin)

        Else
            Return False
        End If
    End Function

    ''' <summary>
    ''' Applies the base rules first, then refusals in order. The first refusal wins, and any
    ''' request that none of them refuses is compliant.
    ''' </summary>
    Protected Overrides Function IsBusinessRuleCompliant(permissionAssister As PermissionAssister) As Boolean

        If Not MyBase.IsBusinessRuleCompliant(permissionAssister) Then
            Return False
        End If

        'cdv-619
        If OnSiteBusinessEntityBase.Connectivity.IsOffline Then
            ' While offline, archive, create and modify requests are refused; other requests fall
            ' through to the later rules.
            If permissionAssister.PermissionRequest.HasFlag(PermissionRequestEnum.Archive) Then
                Return False
            ElseIf permissionAssister.PermissionRequest.HasFlag(PermissionRequestEnum.Create) Then
                Return False
            ElseIf permissionAssister.PermissionRequest.HasFlag(PermissionRequestEnum.Modify) Then
                Return False
            End If
        End If

        'cdv-208 test is simplistic, but is covering all sortable lists
        If permissionAssister.PermissionRequest.HasFlag(PermissionRequestEnum.Modify) Then
            ' For a modify of Sequence, the assister is treated as a PropertyPermissionAssister so
            ' the requested Value can be compared with the current one. For example, if the
            ' domain's first code has Sequence 1, a request for 0 is refused, while a request for
            ' 2 goes on. When Sequence has no value, the comparisons yield Nothing and nothing is
            ' refused.
            Dim propAsst As PropertyPermissionAssister = permissionAssister
            If permissionAssister.Name = SequenceDescriptor.Name Then
                Dim val As Integer = CType(propAsst.Value, Integer)
                If val < Sequence And Domain.First Is Me Then
                    Return False
                ElseIf val > Sequence And Domain.Last Is Me Then
                    Return False
                End If
            End If
        End If

        ' WebsitePositions codes 2, 3 and 4 have every request that reaches this point refused,
        ' because IsBusinessRuleCompliant_IsBackgroundCode returns True for them. ReferralSources
        ' codes then go through their own rule, and delete requests are refused for all codes.
        If IsBusinessRuleCompliant_IsBackgroundCode() Then Return False
        If Me.Domain.DomainNumber = DomainEnum.ReferralSources AndAlso Not IsBusinessRuleCompliant_ReferralSource(permissionAssister) Then Return False
        If permissionAssister.PermissionRequest.HasFlag(PermissionRequestEnum.Delete) Then Return False
        ' For problem-state and store-scan-result-stage codes, the contact problem-state rule
        ' gives the final answer. That rule passes store scan stages straight through.
        If Me.Domain.DomainNumber = DomainEnum.ServiceProviderProblemStates Or
                Me.Domain.DomainNumber = DomainEnum.StoreScanResultStage Then Return IsBusinessRuleCompliant_ContactProblemState(permissionAssister)
        Return True

    End Function

    ''' <summary>
    ''' Returns True only for codes 2 to 4 of WebsitePositions, and the caller treats that as
    ''' non-compliant; every other code and domain returns False.
    ''' </summary>
    Private Function IsBusinessRuleCompliant_IsBackgroundCode() As Boolean
        If Me.Domain.DomainNumber = DomainEnum.WebsitePositions Then
            If Me.CodeNumber = 2 Then Return True
            If Me.CodeNumber = 3 Then Return True
            If Me.CodeNumber = 4 Then Return True
        End If
        Return False
    End Function

    ''' <summary>
    ''' Returns True at once for any domain other than ServiceProviderProblemStates, so store scan
    ''' stages are allowed here. For problem-state code 0, create and modify are refused, while
    ''' other requests pass.
    ''' </summary>
    Private Function IsBusinessRuleCompliant_ContactProblemState(permissionAssister As PermissionAssister) As Boolean
        If Not Me.Domain.DomainNumber = DomainEnum.ServiceProviderProblemStates Then Return True
        If Me.CodeNumber = 0 Then
            If permissionAssister.PermissionRequest.HasFlag(PermissionRequestEnum.Create) Then Return False
            If permissionAssister.PermissionRequest.HasFlag(PermissionRequestEnum.Modify) Then Return False
        End If
        Return True
    End Function

    ''' <summary>
    ''' For referral source code 0, a modify request on Field1 or Active is refused. Modify requests
    ''' on other properties, and every request on other codes, are allowed.
    ''' </summary>
    Private Function IsBusinessRuleCompliant_ReferralSource(permissionAssister As PermissionAssister) As Boolean
        ' No Modify, except on Referral Source Name
        If permissionAssister.PermissionRequest.HasFlag(PermissionRequestEnum.Modify) And Me.CodeNumber = 0 Then
            If permissionAssister.Name = Field1Descriptor.Name Then Return False
            If permissionAssister.Name = ActiveDescriptor.Name Then Return False
        End If
        Return True
    End Function

#End Region

End Class
