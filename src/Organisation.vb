#Region "Imports"

Imports System.Data.SqlClient
Imports FenvoRix.Foundation

#End Region

''' <summary>
''' This is the base for organisation contacts. A derived class has to supply
''' GetOrganisationTypeDomain before the organisation type can be loaded.
''' </summary>
Public MustInherit Class Organisation
    Inherits Contact

#Region "Public Members"

#Region "Member Variables"

    Private m_Abn As String
    Private m_OrganisationCode As String
    Private m_OrganisationName As String
    Private m_OrganisationTradingAsName As String
    Private m_OrganisationType As Code

#End Region

#Region "Property Descriptors"

    Public Shared ReadOnly ABNDescriptor As BusinessEntityPropertyDescriptor = GetPropertyDescriptor(Of Organisation, String)(
        Function(o) o.ABN)
    Public Shared ReadOnly OrganisationCodeDescriptor As BusinessEntityPropertyDescriptor = GetPropertyDescriptor(Of Organisation, String)(
        Function(o) o.OrganisationCode)
    Public Shared ReadOnly OrganisationNameDescriptor As BusinessEntityPropertyDescriptor = GetPropertyDescriptor(Of Organisation, String)(
        Function(o) o.OrganisationName)
    Public Shared ReadOnly OrganisationTradingAsNameDescriptor As BusinessEntityPropertyDescriptor = GetPropertyDescriptor(Of Organisation, String)(
         Function(o) o.OrganisationTradingAsName)
    Public Shared ReadOnly OrganisationTypeDomainNumberDescriptor As BusinessEntityPropertyDescriptor = GetPropertyDescriptor(Of Organisation, Integer)(
        Function(o) o.OrganisationTypeDomainNumber)
    Public Shared ReadOnly OrganisationTypeDescriptor As BusinessEntityPropertyDescriptor = GetPropertyDescriptor(Of Organisation, Code)(
        Function(o) o.OrganisationType)
    Public Shared ReadOnly OrganisationPreferredNameDescriptor As BusinessEntityPropertyDescriptor = GetPropertyDescriptor(Of Organisation, String)(
        Function(o) o.OrganisationPreferredName)


#End Region

    Public Overrides Function GetAlias() As String
        Return OrganisationPreferredName
    End Function

    ''' <summary>
    ''' The trading name is used when it is present, and otherwise the entity name.
    ''' </summary>
    Public Overrides ReadOnly Property IdentifyingString() As String
        Get
            'The "Preferred Name" IS the IdentifyingString for a Contact
            Return OrganisationPreferredName
        End Get
    End Property

    Public Overrides ReadOnly Property MessageContainerShortDescription As String
        Get
            'The "Preferred Name" IS the MessageContainerShortDescription
            Return OrganisationPreferredName
        End Get
    End Property

    ''' <summary>
    ''' The ABN number for the Organisation.
    ''' </summary>
    ''' <remarks>The ABN is a unique identifier for a company issued by the government that will 
    ''' never change. For reference: ABN means Australian Business Number. The ABN is a licence 
    ''' issued by the government to carry on a business and shall only be issued to one company. 
    ''' The ABN is one component in the process of registering for a Goods and Services Tax (GST) 
    ''' number. There are other requirements besides an ABN when registering for GST such as 
    ''' having second entity that somehow verifies the ABN number given is valid and correct.</remarks>
    <BusinessEntityPropertyDescriptor(SqlDbType.NVarChar, MaxLength:=50, IsNullable:=True, EditableOffline:=True)>
    <PropertyPermissionToken(PermissionCodeEnum.OrganisationMaintenance)>
    <PropertyPermissionToken(PermissionCodeEnum.OrganisationOffline)>
    <PropertyPermissionToken(PermissionCodeEnum.OrganisationSync)>
    Public Property ABN() As String
        <DebuggerStepThrough()>
         Get
            Return m_Abn
        End Get
        Set(ByVal value As String)
            ' Nothing and "" are kept as they are, while whitespace-only input becomes "".
            ' Trimming happens before the comparison, so " X " over "X" raises no change.
            If Not String.IsNullOrEmpty(value) Then
                value = value.Trim()
            End If

            ' String.Equals is ordinal and case-sensitive, and Nothing is not equal to "". Setting
            ' "" over Nothing counts as a change, and so does changing only the letter case.
            If Not String.Equals(value, m_Abn) Then
                OnPropertyChanging()
                m_Abn = value
                ' The field is assigned before validation, so the new value is kept even when it
                ' fails. Validation runs before the change notice, so listeners see the result.
                ' The check can be turned off through Options().ValidateAbn.
                ValidateAbnProperty(ABNDescriptor, m_Abn, Options().ValidateAbn, VocabularyCustomisation.Abn.Term)
                OnPropertyChanged(ABNDescriptor)
            End If
        End Set
    End Property

    ''' <summary>
    ''' The business code that identifies the organisation usually within a program. 
    ''' For example; not a public name such as "tradex" (no spaces) that is visible to the public.
    ''' </summary>
    <BusinessEntityPropertyDescriptor(SqlDbType.NVarChar, MaxLength:=8, IsNullable:=True, EditableOffline:=True)>
    <PropertyPermissionToken(PermissionCodeEnum.OrganisationMaintenance)>
    <PropertyPermissionToken(PermissionCodeEnum.OrganisationOffline)>
    <PropertyPermissionToken(PermissionCodeEnum.OrganisationSync)>
    Public Property OrganisationCode() As String
        <DebuggerStepThrough()>
         Get
            Return m_OrganisationCode
        End Get
        Set(ByVal value As String)
            If Not String.IsNullOrEmpty(value) Then
                value = value.Trim()
            End If

            ' As with ABN, the comparison is ordinal and case-sensitive, and it runs after
            ' trimming.
            If Not String.Equals(value, m_OrganisationCode) Then
                OnPropertyChanging()
                m_OrganisationCode = value
                ValidateStringProperty(OrganisationCodeDescriptor, m_OrganisationCode)
                OnPropertyChanged(OrganisationCodeDescriptor)
            End If
        End Set
    End Property

    ''' <summary>
    ''' The name of the organisation entity. This is generally used for the legal executable name 
    ''' of the company.
    ''' </summary>
    ''' <remarks>For an example; this would be how the company name would be found on legal letters.</remarks>
    <BusinessEntityPropertyDescriptor(SqlDbType.NVarChar, MaxLength:=250, EditableOffline:=True, FriendlyName:="Entity Name")>
    <PropertyPermissionToken(PermissionCodeEnum.OrganisationOffline)>
    <PropertyPermissionToken(PermissionCodeEnum.OrganisationSync)>
    Public Overridable Property OrganisationName() As String
        <DebuggerStepThrough()>
        Get
            Return m_OrganisationName
        End Get
        Set(ByVal value As String)
            If Not String.IsNullOrEmpty(value) Then
                value = value.Trim()
            End If

            If Not String.Equals(value, m_OrganisationName) Then
                OnPropertyChanging()
                m_OrganisationName = value
                ValidateStringProperty(OrganisationNameDescriptor, m_OrganisationName)
                OnPropertyChanged(OrganisationNameDescriptor)
                ' OrganisationPreferredName is derived from this value, so its listeners must be
                ' notified too.
                OnPropertyChanged(OrganisationPreferredNameDescriptor)
            End If
        End Set
    End Property

    ''' <summary>
    ''' The public name of the company. Usually this name is advertised on products being sold rather than 
    ''' the <see cref="OrganisationName" /> for consumer recognition
    ''' </summary>
    <BusinessEntityPropertyDescriptor(SqlDbType.NVarChar, MaxLength:=250, IsNullable:=True, EditableOffline:=True)>
    <PropertyPermissionToken(PermissionCodeEnum.OrganisationMaintenance)>
    <PropertyPermissionToken(PermissionCodeEnum.OrganisationOffline)>
    <PropertyPermissionToken(PermissionCodeEnum.OrganisationSync)>
    Public Property OrganisationTradingAsName() As String
        <DebuggerStepThrough()>
         Get
            Return m_OrganisationTradingAsName
        End Get
        Set(ByVal value As String)
            If Not String.IsNullOrEmpty(value) Then
                value = value.Trim()
            End If

            If Not String.Equals(value, m_OrganisationTradingAsName) Then
                OnPropertyChanging()
                m_OrganisationTradingAsName = value
                ValidateStringProperty(OrganisationTradingAsNameDescriptor, m_OrganisationTradingAsName)
                OnPropertyChanged(OrganisationTradingAsNameDescriptor)
                ' The preferred name falls back to this value first, so a change here can change
                ' what the preferred name returns.
                OnPropertyChanged(OrganisationPreferredNameDescriptor)
            End If
        End Set
    End Property

    ''' <summary>
    ''' Gets the DomainNumber of the current OrganisationType
    ''' </summary>
    ''' <remarks>This is used when mapping the OrganisationType property.</remarks>
    <BusinessEntityPropertyDescriptor(SqlDbType.Int)>
    Public ReadOnly Property OrganisationTypeDomainNumber() As Integer
        Get
            ' This needs OrganisationType to be set. Until it is, the field is Nothing and this
            ' getter throws.
            Return OrganisationType.Domain.DomainNumber
        End Get
    End Property


    ''' <summary>
    ''' The organisation type identifies what kind of organisation (person or company) 
    ''' provides the services included in the system.
    ''' </summary>
    ''' <remarks>The organisation type identifies what kind of organisation (person or company) 
    ''' provides the services included in the system. The organisation type also identifies 
    ''' the level of authority the organisation has for performing various functions.</remarks>
    <BusinessEntityPropertyDescriptor(SqlDbType.Int, DatabaseColumnName:="OrganisationTypeCodeNumber", EditableOffline:=True)>
    <PropertyPermissionToken(PermissionCodeEnum.OrganisationMaintenance)>
    <PropertyPermissionToken(PermissionCodeEnum.OrganisationOffline)>
    <PropertyPermissionToken(PermissionCodeEnum.OrganisationSync)>
    Public Overridable Property OrganisationType() As Code
        <DebuggerStepThrough()>
         Get
            Return m_OrganisationType
        End Get
        Set(ByVal value As Code)
            ' Nothing is rejected, so after the first successful set the type is never Nothing
            ' again.
            If value Is Nothing Then
                Throw New ArgumentNullException("Organisation Type Code cannot be nothing.")
            End If

            ' This compares references, not contents. A different Code instance that describes the
            ' same type still raises the change events.
            If value IsNot m_OrganisationType Then
                OnPropertyChanging()
                m_OrganisationType = value
                OnPropertyChanged(OrganisationTypeDescriptor)
                OnPropertyChanged(OrganisationTypeDomainNumberDescriptor)
            End If
        End Set
    End Property

    ''' <summary>
    ''' This value is calculated on every read and has no field of its own. Its change events come
    ''' from the OrganisationName and OrganisationTradingAsName setters.
    ''' </summary>
    <BusinessEntityPropertyDescriptor()>
    Public ReadOnly Property OrganisationPreferredName() As String
        Get
            ' An empty trading name counts as absent. For example, a trading name of "" with an
            ' entity name of "Acme Pty Ltd" gives "Acme Pty Ltd".
            If Not String.IsNullOrEmpty(OrganisationTradingAsName) Then
                Return OrganisationTradingAsName
            End If

            Return OrganisationName
        End Get
    End Property

    ''' <summary>
    ''' The display name is the same preferred name used for the alias and the identifying string.
    ''' </summary>
    Public Overrides ReadOnly Property DisplayName() As String
        Get
            Return OrganisationPreferredName
        End Get
    End Property

    ''' <summary>
    ''' Copies all the properties from one business entity object to another. 
    ''' Only properties that are accessible (<seealso cref="BusinessEntityBase.IsPropertyAccessible" />) will be copied.
    ''' </summary>
    ''' <param name="sourceOrganisation">Organisation from which the values will be copied</param>
    ''' <param name="destinationOrganisation">Organisation to which the values will be copied to</param>
    Public Overloads Shared Sub Copy(sourceOrganisation As Organisation, destinationOrganisation As Organisation)
        'Copy all the properties defined on the base type
        Contact.Copy(sourceOrganisation, destinationOrganisation)

        'Copy all the properties defined on this type
        With sourceOrganisation
            ' Each value is copied only when the destination reports the property as accessible.
            ' Values it cannot access keep their current contents.
            If destinationOrganisation.IsPropertyAccessible(Organisation.ABNDescriptor) Then
                destinationOrganisation.ABN = sourceOrganisation.ABN
            End If
            If destinationOrganisation.IsPropertyAccessible(Organisation.OrganisationCodeDescriptor) Then
                destinationOrganisation.OrganisationCode = sourceOrganisation.OrganisationCode
            End If
            If destinationOrganisation.IsPropertyAccessible(Organisation.OrganisationNameDescriptor) Then
                destinationOrganisation.OrganisationName = sourceOrganisation.OrganisationName
            End If
            If destinationOrganisation.IsPropertyAccessible(Organisation.OrganisationTradingAsNameDescriptor) Then
                destinationOrganisation.OrganisationTradingAsName = sourceOrganisation.OrganisationTradingAsName
            End If
            If destinationOrganisation.IsPropertyAccessible(Organisation.OrganisationTypeDescriptor) Then
                ' This throws when the source type is Nothing, because the setter rejects Nothing.
                destinationOrganisation.OrganisationType = sourceOrganisation.OrganisationType
            End If
        End With
    End Sub

    ''' <summary>
    ''' <b>Notes: </b>This should be used only for loading business entity objects from 
    ''' the database into the local working cache.
    ''' </summary>
    Public Shared Shadows Function GetLoadBuilder(Of TOrganisation As Organisation)(ByVal sqlConn As SqlConnection,
                                                                                    Optional ByVal sqlTrans As SqlTransaction = Nothing) _
                                                                                    As NewOnSiteSqlLoadBuilder(Of TOrganisation)

        ' The base Contact columns are registered first, and this type's columns are added after
        ' them. Each value is assigned through its setter, so loading also trims, validates and
        ' raises change events.
        Dim loadBuilder = Contact.GetLoadBuilder(Of TOrganisation)(sqlConn, sqlTrans)
        loadBuilder.AddColumn(Of TOrganisation, String)(Organisation.ABNDescriptor,
                    Sub(o, ValueFromDatabase) DirectCast(o, Organisation).ABN = ValueFromDatabase)
        loadBuilder.AddColumn(Of TOrganisation, String)(Organisation.OrganisationCodeDescriptor,
                    Sub(o, ValueFromDatabase) DirectCast(o, Organisation).OrganisationCode = ValueFromDatabase)
        loadBuilder.AddColumn(Of TOrganisation, String)(Organisation.OrganisationNameDescriptor,
    Sub(o, ValueFromDatabase) DirectCast(o, Organisation).OrganisationName = ValueFromDatabase)
        loadBuilder.AddColumn(Of TOrganisation, String)(Organisation.OrganisationTradingAsNameDescriptor,
                    Sub(o, ValueFromDatabase) DirectCast(o, Organisation).OrganisationTradingAsName = ValueFromDatabase)
        ' The stored column is an integer, and it is turned into a Code by indexing the domain
        ' from GetOrganisationTypeDomain. The base version returns Nothing, so loading this column
        ' fails unless a derived class overrides that method. The value goes through the
        ' OrganisationType setter, so a Nothing result is rejected there.
        loadBuilder.AddColumn(Of TOrganisation, Integer)(Organisation.OrganisationTypeDescriptor,
                    Sub(o, ValueFromDatabase) DirectCast(o, Organisation).OrganisationType = DirectCast(o, Organisation).GetOrganisationTypeDomain(sqlConn, sqlTrans)(ValueFromDatabase))

        Return loadBuilder.GetSelf
    End Function

    ''' <summary>
    ''' <b>Notes: </b>This should be used only for loading business entity objects from 
    ''' the database into the local working cache.
    ''' </summary>
    Public Shared Shadows Function GetLoadBuilder3G(Of TOrganisation As Organisation)(ByVal sqlConn As SqlConnection,
                                                                                    Optional ByVal sqlTrans As SqlTransaction = Nothing) _
                                                                                    As SqlLoadBuilderWithContext(Of TOrganisation)

        ' This registers the same columns as GetLoadBuilder, but on the builder type used by
        ' Contact.GetLoadBuilder3G.
        Dim loadBuilder = Contact.GetLoadBuilder3G(Of TOrganisation)(sqlConn, sqlTrans)

        loadBuilder.AddColumn(Of String, TOrganisation)(Organisation.ABNDescriptor,
            Sub(o, ValueFromDatabase) DirectCast(o, Organisation).ABN = ValueFromDatabase)

        loadBuilder.AddColumn(Of String, TOrganisation)(Organisation.OrganisationCodeDescriptor,
            Sub(o, ValueFromDatabase) DirectCast(o, Organisation).OrganisationCode = ValueFromDatabase)

        loadBuilder.AddColumn(Of String, TOrganisation)(Organisation.OrganisationNameDescriptor,
        Sub(o, ValueFromDatabase) DirectCast(o, Organisation).OrganisationName = ValueFromDatabase)

        loadBuilder.AddColumn(Of String, TOrganisation)(Organisation.OrganisationTradingAsNameDescriptor,
            Sub(o, ValueFromDatabase) DirectCast(o, Organisation).OrganisationTradingAsName = ValueFromDatabase)

        ' The same integer-to-Code lookup as in GetLoadBuilder, so it also depends on a derived
        ' override of GetOrganisationTypeDomain.
        loadBuilder.AddColumn(Of Integer, TOrganisation)(Organisation.OrganisationTypeDescriptor,
                    Sub(o, ValueFromDatabase) DirectCast(o, Organisation).OrganisationType = DirectCast(o, Organisation).GetOrganisationTypeDomain(sqlConn, sqlTrans)(ValueFromDatabase))


        Return loadBuilder.GetSelf
    End Function

    Protected Overrides Function GetSaveBuilder() As SqlBuilder
        ' The base columns go in first, and this type's columns are added after them.
        Dim saveBuilder = MyBase.GetSaveBuilder
        saveBuilder.AddColumn(Organisation.ABNDescriptor, ABN)
        saveBuilder.AddColumn(Organisation.OrganisationCodeDescriptor, OrganisationCode)
        saveBuilder.AddColumn(Organisation.OrganisationNameDescriptor, OrganisationName)
        saveBuilder.AddColumn(Organisation.OrganisationTradingAsNameDescriptor, OrganisationTradingAsName)

        ' The type is saved as its code number. The loaders read that number back and resolve it
        ' through GetOrganisationTypeDomain.
        saveBuilder.AddColumn(Of Integer)(OrganisationTypeDescriptor, Function() OrganisationType.CodeNumber)
        ' The domain number is written alongside the code number.
        saveBuilder.AddColumn(Of Integer)(OrganisationTypeDomainNumberDescriptor, Function() OrganisationTypeDomainNumber)

        Return saveBuilder.GetSelf
    End Function


    Protected Overridable Function GetOrganisationTypeDomain(sqlConn As SqlConnection, Optional sqlTrans As SqlTransaction = Nothing) As Domain
        'Can return nothing which it does in the base implementation.
        'This will force an error if the property is being used in a derived class.
        'Providing an implementation in the derived class will allow the property to be set.
        Return Nothing
    End Function

    ''' <summary>
    ''' Checks the ABN: the text rules of the column first; then, when validate is True and the
    ''' text is not empty, it must hold 11 digits (spaces are ignored) that pass the ABN check sum
    ''' (1 taken from the first digit, digits weighted 10, 1, 3, 5, ..., 19, sum divisible by 89).
    ''' The error text names the property by term (the customised vocabulary). True when valid.
    ''' </summary>
    Private Function ValidateAbnProperty(propertyDescriptor As BusinessEntityPropertyDescriptor, value As String, validate As Boolean, term As String) As Boolean
        If Not ValidateStringProperty(propertyDescriptor, value) Then Return False
        If Not validate OrElse String.IsNullOrWhiteSpace(value) Then Return True
        Dim digits As String = value.Replace(" ", String.Empty)
        If digits.Length <> 11 OrElse Not digits.All(Function(c) c >= "0"c AndAlso c <= "9"c) Then
            SetError(propertyDescriptor, $"{term} must be 11 digits.")
            Return False
        End If
        Dim weights As Integer() = {10, 1, 3, 5, 7, 9, 11, 13, 15, 17, 19}
        Dim sum As Integer = 0
        For index As Integer = 0 To 10
            Dim digit As Integer = AscW(digits(index)) - AscW("0"c)
            If index = 0 Then digit -= 1
            sum += digit * weights(index)
        Next
        If sum Mod 89 <> 0 Then
            SetError(propertyDescriptor, $"{term} is not valid.")
            Return False
        End If
        Return True
    End Function

    Public Overrides Sub Validate()
        MyBase.Validate()
        ' Setters validate only when a value changes, so this checks every field again, including
        ' values that were never set through a setter.
        ValidateAbnProperty(ABNDescriptor, ABN, Options.ValidateAbn, VocabularyCustomisation.Abn.Term)
        ValidateStringProperty(OrganisationCodeDescriptor, m_OrganisationCode)
        ValidateStringProperty(OrganisationNameDescriptor, m_OrganisationName)
        ValidateStringProperty(OrganisationTradingAsNameDescriptor, m_OrganisationTradingAsName)
    End Sub

    ''' <summary>
    ''' A class defining validation options within the OnSite Business Base framework.
    ''' </summary>
    ''' <remarks>
    ''' See also <seealso cref="Options" />.
    ''' </remarks>
    Public Class OrganisationOptions
        Inherits ContactOptions

#Region "Form of Address"

        'Make this constructor "protected", to prevent client from instantiating
        Protected Friend Sub New()
            MyBase.New()
        End Sub


        Public ReadOnly Property ValidateAbn As Boolean
            Get
                ' When the service option leaves Boolean1 without a value, the ABN is validated by
                ' default.
                Return AbnOptions.Boolean1.GetValueOrDefault(True)
            End Get
        End Property

#End Region

        Private ReadOnly Property AbnOptions As Code
            Get
                Return GetCode(DomainEnum.ServiceProviderOptions, 4)
            End Get
        End Property

    End Class

#Region "Shared Methods"

    Public Shared Function Options() As OrganisationOptions

        ' A Static local is created on the first call and then shared by every later caller.
        Static optionsInstance As New OrganisationOptions

        Return optionsInstance

    End Function

    Protected Shared Function IsPropertyUsedInClass(propertyDescriptor As BusinessEntityPropertyDescriptor, intent As BusinessEntityBase.IsPropertyUsedIntentEnum) As Boolean

        ' Code, type and domain number are reported as unused here, while work address, fax, phone
        ' and the gateway flag are reported as used. These answers take precedence over Contact's,
        ' so the checks must stay before the fallback.
        If propertyDescriptor Is OrganisationCodeDescriptor _
                OrElse propertyDescriptor Is OrganisationTypeDescriptor _
                OrElse propertyDescriptor Is OrganisationTypeDomainNumberDescriptor Then
            Return False
        ElseIf propertyDescriptor Is WorkAddressDescriptor _
            OrElse propertyDescriptor Is WorkFaxDescriptor _
            OrElse propertyDescriptor Is WorkPhoneDescriptor _
            OrElse propertyDescriptor Is SynchronisedByGatewayDescriptor Then
            Return True
        End If

        ' Any descriptor not named above gets Contact's answer.
        Return Contact.IsPropertyUsedInClass(propertyDescriptor, intent)

    End Function

#End Region

#End Region

End Class
