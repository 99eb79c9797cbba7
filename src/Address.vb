' Holds one postal or land address as an editable business entity and moves it between the
' database, the data context and the UI. Twelve display fields feed SingleLineAddress and
' MultiLineAddress, and a separate MapFriendlyAddress feeds map links and searching. Each setter
' trims, validates and raises change notices for its own field and for both composite properties.
' The two load builders write the backing fields directly, so loaded values skip trimming,
' validation and notifications. GetSaveBuilder writes every field back and logs new records for
' offline sync. IsBusinessRuleCompliant decides editability from connectivity, the offline flag
' and the gateways that synchronise the record.
Imports FenvoRix.Foundation

Partial Public Class Address
    Inherits OnSiteBusinessEntityBaseWithSavePattern
    Implements OfflineSyncLog.IOfflineSynchronisable

    ''' <summary>
    '''  Initialise a new instance
    ''' </summary>
    ''' <param name="isEditableOffline">isEditableOffline indicates whether this record can be edited offline.</param>
    Public Sub New(isEditableOffline As Boolean)
        ' Stored for IsBusinessRuleCompliant, which refuses every edit while offline unless this
        ' is True. FindOrCreate passes False.
        Me.IsEditableOffline = isEditableOffline
    End Sub

    ''' <summary>
    ''' Builds the data key from PrimaryKey, so the key generated or read there becomes the entity's
    ''' key identity.
    ''' </summary>
    Protected Overrides Function GetNewDataKey() As DataKey
        Dim oDataKey As New DataKey(Of Guid)

        ' Reading PrimaryKey here can generate and cache a new Guid when no data key exists yet.
        ' Later reads of PrimaryKey then return that same value.
        oDataKey.Element1 = oDataKey.GetNewElement(AddressIDDescriptor, PrimaryKey)

        Return oDataKey
    End Function

#Region "Database Table"

    ''' <summary>
    ''' The bracketed name serves as the SQL table name for both load builders and as the table name
    ''' reported to the offline sync log.
    ''' </summary>
    Public Const ADDRESS_DATABASE_TABLE As String = "[Address]"

    Protected Overrides ReadOnly Property DatabaseTableName As String Implements OfflineSyncLog.IOfflineSynchronisable.OfflineSyncTableName
        Get
            Return ADDRESS_DATABASE_TABLE
        End Get
    End Property

#End Region

#Region "Properties"

    ' AddressID
    Public Shared ReadOnly AddressIDDescriptor As BusinessEntityPropertyDescriptor = BusinessEntityPropertyDescriptor.Create(Of Guid)("AddressID", False)
    ''' <summary>
    ''' Nothing until first read of PrimaryKey, or until a load builder or FindOrCreate assigns it.
    ''' </summary>
    Private m_AddressID As Guid? = Nothing
    <BusinessEntityPropertyDescriptor(SqlDbType.UniqueIdentifier)>
    Public ReadOnly Property PrimaryKey As Guid Implements IPrimaryKey(Of Guid).PrimaryKey
        Get
            ' The key comes from the initialised data key when there is one, otherwise from a
            ' fresh Guid. The result is cached, so one instance never changes its key between
            ' reads.
            If Not m_AddressID.HasValue Then m_AddressID = If(IsDataKeyInitialised(), GetDataKey(Of Guid)().Element1.Value, Guid.NewGuid())
            Return m_AddressID.Value
        End Get
    End Property

    ' Address1
    Public Shared ReadOnly Address1Descriptor As BusinessEntityPropertyDescriptor = BusinessEntityPropertyDescriptor.Create(Of String)("Address1", True)
    Private m_Address1 As String
    ''' <summary>
    ''' The maximum lengths in these attributes (100, 50, 20, 10, 400) are what
    ''' ValidateStringProperty is given through each descriptor.
    ''' </summary>
    <BusinessEntityPropertyDescriptor(SqlDbType.NVarChar, MaxLength:=100, IsNullable:=True, EditableOffline:=True),
     PropertyPermissionToken(PermissionCodeEnum.fcSswOrderCorrections),
     PropertyPermissionToken(PermissionCodeEnum.fcCanUnableContainerMaintanence),
     PropertyPermissionToken(PermissionCodeEnum.fcRegisterAssetEntry)>
    Public Overridable Property Address1 As String
        Get
            Return Me.m_Address1
        End Get
        Set(value As String)
            ' Trim the string value.
            If Not String.IsNullOrEmpty(value) Then value = value.Trim()

            ' The value is trimmed first, and a whitespace-only value becomes an empty string. The
            ' comparison is ordinal and case-sensitive, so "main st" replacing "Main St" counts as
            ' a change. Nothing replacing an empty string also counts as a change, because
            ' String.Equals(Nothing, "") is False.
            If Not String.Equals(value, Me.m_Address1) Then
                Me.m_Address1 = value
                ' Validation runs on the stored value after assignment, so an over-long value is
                ' kept and flagged rather than rejected.
                Me.ValidateStringProperty(Address1Descriptor, Me.m_Address1)
                ' Both composite properties are recalculated from the fields on every read, so
                ' every field that appears in them must notify them as well. Otherwise bound UI
                ' would show stale text.
                Me.OnPropertyChanged(Address1Descriptor, PropertyChangeBehaviourEnum.Normal)

                ' Single and multi line address properties for GUI
                Me.OnPropertyChanged(SingleLineAdddressDescriptor, PropertyChangeBehaviourEnum.Normal)
                Me.OnPropertyChanged(MultiLineAddressDescriptor, PropertyChangeBehaviourEnum.Normal)
            End If
        End Set
    End Property

    ' Address2
    Public Shared ReadOnly Address2Descriptor As BusinessEntityPropertyDescriptor = BusinessEntityPropertyDescriptor.Create(Of String)("Address2", True)
    Private m_Address2 As String
    <BusinessEntityPropertyDescriptor(SqlDbType.NVarChar, MaxLength:=100, IsNullable:=True, EditableOffline:=True),
     PropertyPermissionToken(PermissionCodeEnum.fcSswOrderCorrections),
     PropertyPermissionToken(PermissionCodeEnum.fcCanUnableContainerMaintanence),
     PropertyPermissionToken(PermissionCodeEnum.fcRegisterAssetEntry)>
    Public Overridable Property Address2 As String
        Get
            Return Me.m_Address2
        End Get
        Set(value As String)
            ' Trim the string value.
            If Not String.IsNullOrEmpty(value) Then value = value.Trim()

            If Not String.Equals(value, Me.m_Address2) Then
                Me.m_Address2 = value
                Me.ValidateStringProperty(Address2Descriptor, Me.m_Address2)
                Me.OnPropertyChanged(Address2Descriptor, PropertyChangeBehaviourEnum.Normal)

                ' Single and multi line address properties for GUI
                Me.OnPropertyChanged(SingleLineAdddressDescriptor, PropertyChangeBehaviourEnum.Normal)
                Me.OnPropertyChanged(MultiLineAddressDescriptor, PropertyChangeBehaviourEnum.Normal)
            End If
        End Set
    End Property

    ' Suburb
    Public Shared ReadOnly SuburbDescriptor As BusinessEntityPropertyDescriptor = BusinessEntityPropertyDescriptor.Create(Of String)("Suburb", True)
    Private m_Suburb As String
    <BusinessEntityPropertyDescriptor(SqlDbType.NVarChar, MaxLength:=50, IsNullable:=True, EditableOffline:=True),
     PropertyPermissionToken(PermissionCodeEnum.fcSswOrderCorrections),
     PropertyPermissionToken(PermissionCodeEnum.fcCanUnableContainerMaintanence),
     PropertyPermissionToken(PermissionCodeEnum.fcRegisterAssetEntry)>
    Public Overridable Property Suburb As String
        Get
            Return Me.m_Suburb
        End Get
        Set(value As String)
            ' Trim the string value.
            If Not String.IsNullOrEmpty(value) Then value = value.Trim()

            If Not String.Equals(value, Me.m_Suburb) Then
                Me.m_Suburb = value
                Me.ValidateStringProperty(SuburbDescriptor, Me.m_Suburb)
                Me.OnPropertyChanged(SuburbDescriptor, PropertyChangeBehaviourEnum.Normal)

                ' Single and multi line address properties for GUI
                Me.OnPropertyChanged(SingleLineAdddressDescriptor, PropertyChangeBehaviourEnum.Normal)
                Me.OnPropertyChanged(MultiLineAddressDescriptor, PropertyChangeBehaviourEnum.Normal)
            End If
        End Set
    End Property

    ' State
    Public Shared ReadOnly StateDescriptor As BusinessEntityPropertyDescriptor = BusinessEntityPropertyDescriptor.Create(Of String)("State", True)
    Private m_State As String
    <BusinessEntityPropertyDescriptor(SqlDbType.NVarChar, MaxLength:=20, IsNullable:=True, EditableOffline:=True),
     PropertyPermissionToken(PermissionCodeEnum.fcSswOrderCorrections),
     PropertyPermissionToken(PermissionCodeEnum.fcCanUnableContainerMaintanence),
     PropertyPermissionToken(PermissionCodeEnum.fcRegisterAssetEntry)>
    Public Overridable Property State As String
        Get
            Return Me.m_State
        End Get
        Set(value As String)
            ' Trim the string value.
            If Not String.IsNullOrEmpty(value) Then value = value.Trim()

            If Not String.Equals(value, Me.m_State) Then
                Me.m_State = value
                Me.ValidateStringProperty(StateDescriptor, Me.m_State)
                Me.OnPropertyChanged(StateDescriptor, PropertyChangeBehaviourEnum.Normal)

                ' Single and multi line address properties for GUI
                Me.OnPropertyChanged(SingleLineAdddressDescriptor, PropertyChangeBehaviourEnum.Normal)
                Me.OnPropertyChanged(MultiLineAddressDescriptor, PropertyChangeBehaviourEnum.Normal)
            End If
        End Set
    End Property

    ' PostCode
    Public Shared ReadOnly PostCodeDescriptor As BusinessEntityPropertyDescriptor = BusinessEntityPropertyDescriptor.Create(Of String)("PostCode", True)
    Private m_PostCode As String
    <BusinessEntityPropertyDescriptor(SqlDbType.NVarChar, MaxLength:=10, IsNullable:=True, EditableOffline:=True),
     PropertyPermissionToken(PermissionCodeEnum.fcSswOrderCorrections),
     PropertyPermissionToken(PermissionCodeEnum.fcCanUnableContainerMaintanence),
     PropertyPermissionToken(PermissionCodeEnum.fcRegisterAssetEntry)>
    Public Overridable Property PostCode As String
        Get
            Return Me.m_PostCode
        End Get
        Set(value As String)
            ' Trim the string value.
            If Not String.IsNullOrEmpty(value) Then value = value.Trim()

            If Not String.Equals(value, Me.m_PostCode) Then
                Me.m_PostCode = value
                Me.ValidateStringProperty(PostCodeDescriptor, Me.m_PostCode)
                Me.OnPropertyChanged(PostCodeDescriptor, PropertyChangeBehaviourEnum.Normal)

                ' Single and multi line address properties for GUI
                Me.OnPropertyChanged(SingleLineAdddressDescriptor, PropertyChangeBehaviourEnum.Normal)
                Me.OnPropertyChanged(MultiLineAddressDescriptor, PropertyChangeBehaviourEnum.Normal)
            End If
        End Set
    End Property

    ' Country
    Public Shared ReadOnly CountryDescriptor As BusinessEntityPropertyDescriptor = BusinessEntityPropertyDescriptor.Create(Of String)("Country", True)
    Private m_Country As String
    <BusinessEntityPropertyDescriptor(SqlDbType.NVarChar, MaxLength:=50, IsNullable:=True, EditableOffline:=True),
     PropertyPermissionToken(PermissionCodeEnum.fcSswOrderCorrections),
     PropertyPermissionToken(PermissionCodeEnum.fcCanUnableContainerMaintanence),
     PropertyPermissionToken(PermissionCodeEnum.fcRegisterAssetEntry)>
    Public Overridable Property Country As String
        Get
            Return Me.m_Country
        End Get
        Set(value As String)
            ' Trim the string value.
            If Not String.IsNullOrEmpty(value) Then value = value.Trim()

            If Not String.Equals(value, Me.m_Country) Then
                Me.m_Country = value
                Me.ValidateStringProperty(CountryDescriptor, Me.m_Country)
                Me.OnPropertyChanged(CountryDescriptor, PropertyChangeBehaviourEnum.Normal)

                ' Single and multi line address properties for GUI
                Me.OnPropertyChanged(SingleLineAdddressDescriptor, PropertyChangeBehaviourEnum.Normal)
                Me.OnPropertyChanged(MultiLineAddressDescriptor, PropertyChangeBehaviourEnum.Normal)
            End If
        End Set
    End Property

    ' LotNumber
    Public Shared ReadOnly LotNumberDescriptor As BusinessEntityPropertyDescriptor = BusinessEntityPropertyDescriptor.Create(Of String)("LotNumber", True)
    Private m_LotNumber As String
    <BusinessEntityPropertyDescriptor(SqlDbType.NVarChar, MaxLength:=50, IsNullable:=True, EditableOffline:=True),
     PropertyPermissionToken(PermissionCodeEnum.fcSswOrderCorrections),
     PropertyPermissionToken(PermissionCodeEnum.fcCanUnableContainerMaintanence),
     PropertyPermissionToken(PermissionCodeEnum.fcRegisterAssetEntry)>
    Public Overridable Property LotNumber As String
        Get
            Return Me.m_LotNumber
        End Get
        Set(value As String)
            ' Trim the string value.
            If Not String.IsNullOrEmpty(value) Then value = value.Trim()

            If Not String.Equals(value, Me.m_LotNumber) Then
                Me.m_LotNumber = value
                Me.ValidateStringProperty(LotNumberDescriptor, Me.m_LotNumber)
                Me.OnPropertyChanged(LotNumberDescriptor, PropertyChangeBehaviourEnum.Normal)

                ' Single and multi line address properties for GUI
                Me.OnPropertyChanged(SingleLineAdddressDescriptor, PropertyChangeBehaviourEnum.Normal)
                Me.OnPropertyChanged(MultiLineAddressDescriptor, PropertyChangeBehaviourEnum.Normal)
            End If
        End Set
    End Property

    ' DpLotNumber
    Public Shared ReadOnly DpLotNumberDescriptor As BusinessEntityPropertyDescriptor = BusinessEntityPropertyDescriptor.Create(Of String)("DpLotNumber", True)
    Private m_DpLotNumber As String
    <BusinessEntityPropertyDescriptor(SqlDbType.NVarChar, MaxLength:=50, IsNullable:=True, EditableOffline:=True),
     PropertyPermissionToken(PermissionCodeEnum.fcSswOrderCorrections),
     PropertyPermissionToken(PermissionCodeEnum.fcCanUnableContainerMaintanence),
     PropertyPermissionToken(PermissionCodeEnum.fcRegisterAssetEntry)>
    Public Overridable Property DpLotNumber As String
        Get
            Return Me.m_DpLotNumber
        End Get
        Set(value As String)
            ' Trim the string value.
            If Not String.IsNullOrEmpty(value) Then value = value.Trim()

            If Not String.Equals(value, Me.m_DpLotNumber) Then
                Me.m_DpLotNumber = value
                Me.ValidateStringProperty(DpLotNumberDescriptor, Me.m_DpLotNumber)
                Me.OnPropertyChanged(DpLotNumberDescriptor, PropertyChangeBehaviourEnum.Normal)

                ' Single and multi line address properties for GUI
                Me.OnPropertyChanged(SingleLineAdddressDescriptor, PropertyChangeBehaviourEnum.Normal)
                Me.OnPropertyChanged(MultiLineAddressDescriptor, PropertyChangeBehaviourEnum.Normal)
            End If
        End Set
    End Property

    ' BlockNumber
    Public Shared ReadOnly BlockNumberDescriptor As BusinessEntityPropertyDescriptor = BusinessEntityPropertyDescriptor.Create(Of String)("BlockNumber", True)
    Private m_BlockNumber As String
    <BusinessEntityPropertyDescriptor(SqlDbType.NVarChar, MaxLength:=50, IsNullable:=True, EditableOffline:=True),
     PropertyPermissionToken(PermissionCodeEnum.fcSswOrderCorrections),
     PropertyPermissionToken(PermissionCodeEnum.fcCanUnableContainerMaintanence),
     PropertyPermissionToken(PermissionCodeEnum.fcRegisterAssetEntry)>
    Public Overridable Property BlockNumber As String
        Get
            Return Me.m_BlockNumber
        End Get
        Set(value As String)
            ' Trim the string value.
            If Not String.IsNullOrEmpty(value) Then value = value.Trim()

            ' Block and section are validated as a pair, so changing either one re-checks the
            ' other's "must have a value" rule.
            If Not String.Equals(value, Me.m_BlockNumber) Then
                Me.m_BlockNumber = value

                ' Validate this property.
                Me.ValidateBlockAndSectionNumber()
                Me.OnPropertyChanged(BlockNumberDescriptor, PropertyChangeBehaviourEnum.Normal)

                ' Single and multi line address properties for GUI
                Me.OnPropertyChanged(SingleLineAdddressDescriptor, PropertyChangeBehaviourEnum.Normal)
                Me.OnPropertyChanged(MultiLineAddressDescriptor, PropertyChangeBehaviourEnum.Normal)
            End If
        End Set
    End Property

    ' SectionNumber
    Public Shared ReadOnly SectionNumberDescriptor As BusinessEntityPropertyDescriptor = BusinessEntityPropertyDescriptor.Create(Of String)("SectionNumber", True)
    Private m_SectionNumber As String
    <BusinessEntityPropertyDescriptor(SqlDbType.NVarChar, MaxLength:=50, IsNullable:=True, EditableOffline:=True),
     PropertyPermissionToken(PermissionCodeEnum.fcSswOrderCorrections),
     PropertyPermissionToken(PermissionCodeEnum.fcCanUnableContainerMaintanence),
     PropertyPermissionToken(PermissionCodeEnum.fcRegisterAssetEntry)>
    Public Overridable Property SectionNumber As String
        Get
            Return Me.m_SectionNumber
        End Get
        Set(value As String)
            ' Trim the string value.
            If Not String.IsNullOrEmpty(value) Then value = value.Trim()

            If Not String.Equals(value, Me.m_SectionNumber) Then
                Me.m_SectionNumber = value

                ' Validate this property.
                Me.ValidateBlockAndSectionNumber()
                Me.OnPropertyChanged(SectionNumberDescriptor, PropertyChangeBehaviourEnum.Normal)

                ' Single and multi line address properties for GUI
                Me.OnPropertyChanged(SingleLineAdddressDescriptor, PropertyChangeBehaviourEnum.Normal)
                Me.OnPropertyChanged(MultiLineAddressDescriptor, PropertyChangeBehaviourEnum.Normal)
            End If
        End Set
    End Property

    ' PoBoxNumber
    Public Shared ReadOnly PoBoxNumberDescriptor As BusinessEntityPropertyDescriptor = BusinessEntityPropertyDescriptor.Create(Of String)("PoBoxNumber", True)
    Private m_PoBoxNumber As String
    <BusinessEntityPropertyDescriptor(SqlDbType.NVarChar, MaxLength:=50, IsNullable:=True, EditableOffline:=True),
     PropertyPermissionToken(PermissionCodeEnum.fcSswOrderCorrections),
     PropertyPermissionToken(PermissionCodeEnum.fcCanUnableContainerMaintanence),
     PropertyPermissionToken(PermissionCodeEnum.fcRegisterAssetEntry)>
    Public Overridable Property PoBoxNumber As String
        Get
            Return Me.m_PoBoxNumber
        End Get
        Set(value As String)
            ' Trim the string value.
            If Not String.IsNullOrEmpty(value) Then value = value.Trim()

            If Not String.Equals(value, Me.m_PoBoxNumber) Then
                Me.m_PoBoxNumber = value
                Me.ValidateStringProperty(PoBoxNumberDescriptor, Me.m_PoBoxNumber)
                Me.OnPropertyChanged(PoBoxNumberDescriptor, PropertyChangeBehaviourEnum.Normal)

                ' Single and multi line address properties for GUI
                Me.OnPropertyChanged(SingleLineAdddressDescriptor, PropertyChangeBehaviourEnum.Normal)
                Me.OnPropertyChanged(MultiLineAddressDescriptor, PropertyChangeBehaviourEnum.Normal)
            End If
        End Set
    End Property

    ' PropertyName
    Public Shared ReadOnly PropertyNameDescriptor As BusinessEntityPropertyDescriptor = BusinessEntityPropertyDescriptor.Create(Of String)("PropertyName", True)
    Private m_PropertyName As String
    <BusinessEntityPropertyDescriptor(SqlDbType.NVarChar, MaxLength:=100, IsNullable:=True, EditableOffline:=True),
     PropertyPermissionToken(PermissionCodeEnum.fcSswOrderCorrections),
     PropertyPermissionToken(PermissionCodeEnum.fcCanUnableContainerMaintanence),
     PropertyPermissionToken(PermissionCodeEnum.fcRegisterAssetEntry)>
    Public Overridable Property PropertyName As String
        Get
            Return Me.m_PropertyName
        End Get
        Set(value As String)
            ' Trim the string value.
            If Not String.IsNullOrEmpty(value) Then value = value.Trim()

            If Not String.Equals(value, Me.m_PropertyName) Then
                Me.m_PropertyName = value
                Me.ValidateStringProperty(PropertyNameDescriptor, Me.m_PropertyName)
                Me.OnPropertyChanged(PropertyNameDescriptor, PropertyChangeBehaviourEnum.Normal)

                ' Single and multi line address properties for GUI
                Me.OnPropertyChanged(SingleLineAdddressDescriptor, PropertyChangeBehaviourEnum.Normal)
                Me.OnPropertyChanged(MultiLineAddressDescriptor, PropertyChangeBehaviourEnum.Normal)
            End If
        End Set
    End Property

    ' MapFriendlyAddress
    Public Shared ReadOnly MapFriendlyAddressDescriptor As BusinessEntityPropertyDescriptor = BusinessEntityPropertyDescriptor.Create(Of String)("MapFriendlyAddress", True)
    Private m_MapFriendlyAddress As String
    <BusinessEntityPropertyDescriptor(SqlDbType.NVarChar, MaxLength:=400, IsNullable:=True, EditableOffline:=True),
     PropertyPermissionToken(PermissionCodeEnum.fcSswOrderCorrections),
     PropertyPermissionToken(PermissionCodeEnum.fcCanUnableContainerMaintanence),
     PropertyPermissionToken(PermissionCodeEnum.fcRegisterAssetEntry)>
    Public Overridable Property MapFriendlyAddress As String
        Get
            Return Me.m_MapFriendlyAddress
        End Get
        Set(value As String)
            ' Trim the string value.
            If Not String.IsNullOrEmpty(value) Then value = value.Trim()

            ' No composite notifications are raised here, because MapFriendlyAddress appears in
            ' neither SingleLineAddress nor MultiLineAddress.
            If Not String.Equals(value, Me.m_MapFriendlyAddress) Then
                Me.m_MapFriendlyAddress = value
                Me.ValidateStringProperty(MapFriendlyAddressDescriptor, Me.m_MapFriendlyAddress)
                Me.OnPropertyChanged(MapFriendlyAddressDescriptor, PropertyChangeBehaviourEnum.Normal)
            End If
        End Set
    End Property

    ''' <summary>
    ''' IsEditableOffline indicates whether this record can be edited offline.
    ''' </summary>
    Private Property IsEditableOffline As Boolean

    ''' <summary>
    ''' Checks only the twelve display fields. An address holding nothing but a MapFriendlyAddress
    ''' still counts as empty. A whitespace-only value loaded straight from the database counts as
    ''' non-empty, because IsNullOrEmpty is used here, not IsNullOrWhiteSpace.
    ''' </summary>
    Public ReadOnly Property IsEmpty As Boolean
        Get
            If Not String.IsNullOrEmpty(Me.Address1) Then Return False
            If Not String.IsNullOrEmpty(Me.Address2) Then Return False
            If Not String.IsNullOrEmpty(Me.Suburb) Then Return False
            If Not String.IsNullOrEmpty(Me.State) Then Return False
            If Not String.IsNullOrEmpty(Me.PostCode) Then Return False
            If Not String.IsNullOrEmpty(Me.Country) Then Return False
            If Not String.IsNullOrEmpty(Me.LotNumber) Then Return False
            If Not String.IsNullOrEmpty(Me.DpLotNumber) Then Return False
            If Not String.IsNullOrEmpty(Me.PoBoxNumber) Then Return False
            If Not String.IsNullOrEmpty(Me.BlockNumber) Then Return False
            If Not String.IsNullOrEmpty(Me.SectionNumber) Then Return False
            If Not String.IsNullOrEmpty(Me.PropertyName) Then Return False

            Return True
        End Get
    End Property

    ' SingleLineAddress
    Public Shared ReadOnly SingleLineAdddressDescriptor As BusinessEntityPropertyDescriptor = BusinessEntityPropertyDescriptor.Create(Of String)("SingleLineAddress", True)

    ''' <summary>
    ''' A single line address. Returns the address as an address line.
    ''' </summary>
    <BusinessEntityPropertyDescriptor>
    Public ReadOnly Property SingleLineAddress As String
        Get
            ' Lot No.
            Dim lotNo = If(String.IsNullOrWhiteSpace(Me.LotNumber), Nothing, "Lot " & Me.LotNumber)

            ' DP Lot No.
            Dim dpLotNo = If(String.IsNullOrWhiteSpace(Me.DpLotNumber), Nothing, "DP Lot " & Me.DpLotNumber)

            ' PO Box
            Dim poBoxNo = If(String.IsNullOrWhiteSpace(Me.PoBoxNumber), Nothing, "PO Box " & Me.PoBoxNumber)

            ' A missing half of the block/section pair is shown as a bracketed placeholder. For
            ' example, BlockNumber "3" with no SectionNumber gives "3 of [Section Number]", and
            ' both blank gives no block part at all.
            Dim blockNo As String = Nothing
            If Not String.IsNullOrWhiteSpace(Me.BlockNumber) And Not String.IsNullOrWhiteSpace(Me.SectionNumber) Then
                blockNo = Me.BlockNumber & " of " & Me.SectionNumber
            ElseIf Not String.IsNullOrWhiteSpace(Me.BlockNumber) Then
                blockNo = Me.BlockNumber & " of [Section Number]"
            ElseIf Not String.IsNullOrWhiteSpace(Me.SectionNumber) Then
                ' Example: Lot "5", Block "3", Address1 "10 Main St", Suburb "Smithton", State
                ' "NSW", PostCode "2000" joins to "Lot 5, 3 of [Section Number], 10 Main St,
                ' Smithton NSW 2000". Suburb, State and PostCode are first joined with spaces as
                ' one part. Parts are dropped only when null or empty, so an untrimmed whitespace
                ' value loaded from the database survives as its own part.
                blockNo = "[Block Number] of " & Me.SectionNumber
            End If

            ' Create the single line address string.
            Return String.Join(", ", {lotNo, dpLotNo, blockNo, poBoxNo, Me.PropertyName, Me.Address1, Me.Address2, String.Join(" ", {Me.Suburb, Me.State, Me.PostCode}.Where(Function(s) Not String.IsNullOrEmpty(s))), Me.Country}.Where(Function(s) Not String.IsNullOrEmpty(s)))
        End Get
    End Property

    ' MultiLineAddress
    Public Shared ReadOnly MultiLineAddressDescriptor As BusinessEntityPropertyDescriptor = BusinessEntityPropertyDescriptor.Create(Of String)("MultiLineAddress", True)

    ''' <summary>
    ''' A multi-line address.
    ''' </summary>
    <BusinessEntityPropertyDescriptor>
    Public ReadOnly Property MultiLineAddress As String
        Get
            ' PO Box
            Dim poBoxNo = If(String.IsNullOrWhiteSpace(Me.PoBoxNumber), Nothing, "PO Box " & Me.PoBoxNumber)

            ' Lot No.
            Dim lotNo = If(String.IsNullOrWhiteSpace(Me.LotNumber), Nothing, "Lot " & Me.LotNumber)

            ' DP Lot No.
            Dim dpLotNo = If(String.IsNullOrWhiteSpace(Me.DpLotNumber), Nothing, "DP Lot " & Me.DpLotNumber)

            ' Applies the same placeholder rules as SingleLineAddress, but here the block text
            ' shares a line with the lot numbers and Address1.
            Dim blockNo As String = Nothing
            If Not String.IsNullOrWhiteSpace(Me.BlockNumber) And Not String.IsNullOrWhiteSpace(Me.SectionNumber) Then
                blockNo = BlockNumber & " of " & Me.SectionNumber
            ElseIf Not String.IsNullOrWhiteSpace(Me.BlockNumber) Then
                blockNo = Me.BlockNumber & " of [Section Number]"
            ElseIf Not String.IsNullOrWhiteSpace(Me.SectionNumber) Then
                blockNo = "[Block Number] of " & Me.SectionNumber
            End If

            ' Lines are joined with vbNewLine, and the PO box comes first. Example: PoBox "12",
            ' PropertyName "Hill Farm", Lot "5", Address1 "10 Main St", Suburb "Smithton", State
            ' "NSW", PostCode "2000" gives "PO Box 12", "Hill Farm", "Lot 5, 10 Main St",
            ' "Smithton NSW 2000" on four lines. Whitespace-only parts are dropped at both levels,
            ' unlike the single-line form.
            Return String.Join(vbNewLine, {poBoxNo, Me.PropertyName, String.Join(", ", {lotNo, dpLotNo, blockNo, Me.Address1}.Where(Function(s) Not String.IsNullOrWhiteSpace(s))), Me.Address2, String.Join(" ", {Me.Suburb, Me.State, Me.PostCode}.Where(Function(s) Not String.IsNullOrWhiteSpace(s))), Me.Country}.Where(Function(s) Not String.IsNullOrWhiteSpace(s)))
        End Get
    End Property

    ''' <summary>
    ''' Gets the Google Maps URL.
    ''' </summary>
    Public Function GetGoogleMapsUrl() As String
        ' MapFriendlyAddress is preferred over the composed single-line text. When both are empty,
        ' nothing is appended and an empty string is returned rather than a bare map URL.
        Dim sb As New System.Text.StringBuilder(128)

        If Not String.IsNullOrEmpty(Me.MapFriendlyAddress) Then
            sb.Append("https://www.google.com/maps/place/")
            sb.Append(Me.MapFriendlyAddress.GetSafeUrl(True))
        ElseIf Not String.IsNullOrEmpty(Me.SingleLineAddress) Then
            sb.Append("https://www.google.com/maps/place/")
            sb.Append(Me.SingleLineAddress.GetSafeUrl(True))
        End If

        Return sb.ToString()
    End Function

    ''' <summary>
    ''' Returns true if the given string is contained within the address.
    ''' </summary>
    ''' <param name="stringToFind">A string to find.</param>
    ''' <param name="stringComparison">The StringComparison enum option, defaults to StringComparison.CurrentCultureIgnoreCase.</param>
    Public Function Contains(stringToFind As String,
                             Optional ByVal stringComparison As StringComparison = StringComparison.CurrentCultureIgnoreCase) As Boolean
        ' Commas are removed from both the search text and the candidates, so "10 Main St,
        ' Smithton" matches "10 Main St Smithton". stringToFind must not be Nothing, because
        ' Replace is called on it directly.
        Dim searchString As String = stringToFind.Replace(",", String.Empty)

        ' A blank search, including one made only of commas, matches every address.
        If String.IsNullOrWhiteSpace(searchString) Then Return True

        ' Matches if either the composed single-line address or the map-friendly address contains
        ' the search text, using the caller's comparison mode.
        Return {
            Me.SingleLineAddress,
            Me.MapFriendlyAddress
        }.Any(Function(s) Not String.IsNullOrWhiteSpace(s) AndAlso
            s.Replace(",", String.Empty).Contains(searchString, stringComparison))
    End Function

#End Region

#Region "CDA"

    ''' <summary>
    ''' Copies an address from <paramref name="sourceAddress"/> into the provided <paramref name="destinationAddress"/>.
    ''' </summary>
    ''' <param name="sourceAddress">The <see cref="Address"/> to copy from.</param>
    ''' <param name="destinationAddress">The <see cref="Address"/> to copy into.</param>
    Public Shared Sub Copy(ByVal sourceAddress As Address, destinationAddress As Address)
        ' Assignments go through the destination's setters, so copied values are trimmed,
        ' validated and raise change notifications. The primary key is never copied.
        Dim copyFrom = sourceAddress
        With destinationAddress
            ' The twelve display fields are copied all together or not at all, so the destination
            ' is never left with a mix of old and new parts.
            If .CanEditAllGuiDisplayedAddressProperties Then
                .Address1 = copyFrom.Address1
                .Address2 = copyFrom.Address2
                .Suburb = copyFrom.Suburb
                .State = copyFrom.State
                .PostCode = copyFrom.PostCode
                .Country = copyFrom.Country
                .LotNumber = copyFrom.LotNumber
                .DpLotNumber = copyFrom.DpLotNumber
                .BlockNumber = copyFrom.BlockNumber
                .SectionNumber = copyFrom.SectionNumber
                .PoBoxNumber = copyFrom.PoBoxNumber
                .PropertyName = copyFrom.PropertyName
            End If

            ' The map-friendly address has its own editability check and can be copied even when
            ' the display fields were skipped, or the other way round.
            If CanEditProperty(Of String)(Function() .MapFriendlyAddress) Then
                .MapFriendlyAddress = copyFrom.MapFriendlyAddress
            End If
        End With
    End Sub

    ''' <summary>
    ''' Returns True if all GUI displayed address properties (e.g. Address 1, 2, Suburb, State etc. but not the Map Friendly Address or Primary key) are writetable.
    ''' </summary>
    Public Function CanEditAllGuiDisplayedAddressProperties() As Boolean
        ' The non-short-circuit And evaluates all twelve checks. The result is True only when
        ' every display field is editable.
        Return CanEditProperty(Function() Me.Address1) And
            CanEditProperty(Function() Me.Address2) And
            CanEditProperty(Function() Me.Suburb) And
            CanEditProperty(Function() Me.State) And
            CanEditProperty(Function() Me.PostCode) And
            CanEditProperty(Function() Me.Country) And
            CanEditProperty(Function() Me.LotNumber) And
            CanEditProperty(Function() Me.DpLotNumber) And
            CanEditProperty(Function() Me.BlockNumber) And
            CanEditProperty(Function() Me.SectionNumber) And
            CanEditProperty(Function() Me.PoBoxNumber) And
            CanEditProperty(Function() Me.PropertyName)
    End Function

#End Region

#Region "3G Meta Data Platform"

    ''' <summary>
    ''' Returns a populated SQL load builder that contains column descriptors for the source clause, but NOT the where clause or sort by clause.
    ''' </summary>
    ''' <returns>A populated SQL load builder that contains column descriptors for the source clause, but NOT the where clause or sort by clause.</returns>
    Public Shared Shadows Function GetLoadBuilder3g() As SqlLoadBuilderWithContext(Of Address)
        ' Only the table and the column mappings are set here. The caller adds any filter or sort.
        Dim oSqlLoadBuilder = OnSiteBusinessEntityBaseWithSavePattern.GetLoadBuilder3G(Of Address)()

        ' Get the load builder and setup the data context.
        oSqlLoadBuilder.DatabaseTable = ADDRESS_DATABASE_TABLE

        ' Setup the load source.
        oSqlLoadBuilder.AddColumn(AddressIDDescriptor, Sub(oAddress As Address, ValueFromDatabase As Guid) oAddress.m_AddressID = ValueFromDatabase)
        ' Each mapping writes the private field directly, so loaded data is not trimmed, validated
        ' or announced as a change, and does not mark the entity as edited.
        oSqlLoadBuilder.AddColumn(Address1Descriptor, Sub(oAddress As Address, ValueFromDatabase As String) oAddress.m_Address1 = ValueFromDatabase)
        oSqlLoadBuilder.AddColumn(Address2Descriptor, Sub(oAddress As Address, ValueFromDatabase As String) oAddress.m_Address2 = ValueFromDatabase)
        oSqlLoadBuilder.AddColumn(SuburbDescriptor, Sub(oAddress As Address, ValueFromDatabase As String) oAddress.m_Suburb = ValueFromDatabase)
        oSqlLoadBuilder.AddColumn(StateDescriptor, Sub(oAddress As Address, ValueFromDatabase As String) oAddress.m_State = ValueFromDatabase)
        oSqlLoadBuilder.AddColumn(PostCodeDescriptor, Sub(oAddress As Address, ValueFromDatabase As String) oAddress.m_PostCode = ValueFromDatabase)
        oSqlLoadBuilder.AddColumn(CountryDescriptor, Sub(oAddress As Address, ValueFromDatabase As String) oAddress.m_Country = ValueFromDatabase)
        oSqlLoadBuilder.AddColumn(LotNumberDescriptor, Sub(oAddress As Address, ValueFromDatabase As String) oAddress.m_LotNumber = ValueFromDatabase)
        oSqlLoadBuilder.AddColumn(DpLotNumberDescriptor, Sub(oAddress As Address, ValueFromDatabase As String) oAddress.m_DpLotNumber = ValueFromDatabase)
        oSqlLoadBuilder.AddColumn(BlockNumberDescriptor, Sub(oAddress As Address, ValueFromDatabase As String) oAddress.m_BlockNumber = ValueFromDatabase)
        oSqlLoadBuilder.AddColumn(SectionNumberDescriptor, Sub(oAddress As Address, ValueFromDatabase As String) oAddress.m_SectionNumber = ValueFromDatabase)
        oSqlLoadBuilder.AddColumn(PoBoxNumberDescriptor, Sub(oAddress As Address, ValueFromDatabase As String) oAddress.m_PoBoxNumber = ValueFromDatabase)
        oSqlLoadBuilder.AddColumn(PropertyNameDescriptor, Sub(oAddress As Address, ValueFromDatabase As String) oAddress.m_PropertyName = ValueFromDatabase)
        oSqlLoadBuilder.AddColumn(MapFriendlyAddressDescriptor, Sub(oAddress As Address, ValueFromDatabase As String) oAddress.m_MapFriendlyAddress = ValueFromDatabase)

        ' The resulting mappings match those of GetLoadBuilder one for one. A new column has to be
        ' added to both builders and to GetSaveBuilder.
        Return oSqlLoadBuilder.GetSelf()
    End Function

#End Region

#Region "New SQL Load Builder"

    Public Shared Shadows Function GetLoadBuilder() As NewSqlLoadBuilder(Of Address)
        ' Has the same column set as GetLoadBuilder3g, but built on the newer builder type that
        ' LoadAddress uses.
        Dim oLoadBuilder As NewOnSiteSqlLoadBuilder(Of Address) = OnSiteBusinessEntityBaseWithSavePattern.GetLoadBuilder(Of Address)()

        oLoadBuilder.SqlTable = ADDRESS_DATABASE_TABLE

        ' Setting m_AddressID on load means PrimaryKey returns the stored ID instead of generating
        ' a Guid.
        oLoadBuilder.AddColumn(AddressIDDescriptor, Sub(oAddress As Address, ValueFromDatabase As Guid) oAddress.m_AddressID = ValueFromDatabase)
        oLoadBuilder.AddColumn(Address1Descriptor, Sub(oAddress As Address, ValueFromDatabase As String) oAddress.m_Address1 = ValueFromDatabase)
        oLoadBuilder.AddColumn(Address2Descriptor, Sub(oAddress As Address, ValueFromDatabase As String) oAddress.m_Address2 = ValueFromDatabase)
        oLoadBuilder.AddColumn(SuburbDescriptor, Sub(oAddress As Address, ValueFromDatabase As String) oAddress.m_Suburb = ValueFromDatabase)
        oLoadBuilder.AddColumn(StateDescriptor, Sub(oAddress As Address, ValueFromDatabase As String) oAddress.m_State = ValueFromDatabase)
        oLoadBuilder.AddColumn(PostCodeDescriptor, Sub(oAddress As Address, ValueFromDatabase As String) oAddress.m_PostCode = ValueFromDatabase)
        oLoadBuilder.AddColumn(CountryDescriptor, Sub(oAddress As Address, ValueFromDatabase As String) oAddress.m_Country = ValueFromDatabase)
        oLoadBuilder.AddColumn(LotNumberDescriptor, Sub(oAddress As Address, ValueFromDatabase As String) oAddress.m_LotNumber = ValueFromDatabase)
        oLoadBuilder.AddColumn(DpLotNumberDescriptor, Sub(oAddress As Address, ValueFromDatabase As String) oAddress.m_DpLotNumber = ValueFromDatabase)
        oLoadBuilder.AddColumn(BlockNumberDescriptor, Sub(oAddress As Address, ValueFromDatabase As String) oAddress.m_BlockNumber = ValueFromDatabase)
        oLoadBuilder.AddColumn(SectionNumberDescriptor, Sub(oAddress As Address, ValueFromDatabase As String) oAddress.m_SectionNumber = ValueFromDatabase)
        oLoadBuilder.AddColumn(PoBoxNumberDescriptor, Sub(oAddress As Address, ValueFromDatabase As String) oAddress.m_PoBoxNumber = ValueFromDatabase)
        oLoadBuilder.AddColumn(PropertyNameDescriptor, Sub(oAddress As Address, ValueFromDatabase As String) oAddress.m_PropertyName = ValueFromDatabase)
        oLoadBuilder.AddColumn(MapFriendlyAddressDescriptor, Sub(oAddress As Address, ValueFromDatabase As String) oAddress.m_MapFriendlyAddress = ValueFromDatabase)

        ' The returned builder has no where clause. LoadAddress adds the ID filter.
        Return oLoadBuilder.GetSelf()
    End Function

#End Region

#Region "Save"

    Protected Overrides Function GetSaveBuilder() As SqlBuilder
        ' Every field is written on each save, whether or not it changed.
        Dim oSqlBuilder As SqlBuilder = MyBase.GetSaveBuilder()

        ' Passes PrimaryKey, which creates and caches a Guid if none exists yet, so a new record
        ' gets its ID at save time at the latest.
        oSqlBuilder.AddColumn(AddressIDDescriptor, PrimaryKey).IsPrimaryKeyColumn = True
        oSqlBuilder.AddColumn(Address1Descriptor, Me.Address1)
        oSqlBuilder.AddColumn(Address2Descriptor, Me.Address2)
        oSqlBuilder.AddColumn(SuburbDescriptor, Me.Suburb)
        oSqlBuilder.AddColumn(StateDescriptor, Me.State)
        oSqlBuilder.AddColumn(PostCodeDescriptor, Me.PostCode)
        oSqlBuilder.AddColumn(CountryDescriptor, Me.Country)
        oSqlBuilder.AddColumn(LotNumberDescriptor, Me.LotNumber)
        oSqlBuilder.AddColumn(DpLotNumberDescriptor, Me.DpLotNumber)
        oSqlBuilder.AddColumn(BlockNumberDescriptor, Me.BlockNumber)
        oSqlBuilder.AddColumn(SectionNumberDescriptor, Me.SectionNumber)
        oSqlBuilder.AddColumn(PoBoxNumberDescriptor, Me.PoBoxNumber)
        oSqlBuilder.AddColumn(PropertyNameDescriptor, Me.PropertyName)
        oSqlBuilder.AddColumn(MapFriendlyAddressDescriptor, Me.MapFriendlyAddress)

        ' Create a sql log.
        If Me.PersistenceState = IPersistenceState.PersistenceStateEnum.NewRecord Then
            ' Only new records get a log entry from here. It is written through the same
            ' connection and transaction before the save, so both succeed or fail together.
            oSqlBuilder.AddPreSaveFunction(Function(sqlConn, sqlTrans) OfflineSyncLog.Insert(Me, OfflineSyncLog.ActionEnum.Insert, sqlConn, sqlTrans))
        End If

        ' Returns the builder with all thirteen columns plus, for new records, the pre-save log
        ' step.
        Return oSqlBuilder.GetSelf()
    End Function

#End Region

#Region "SQL Queries"

    ''' <summary>
    ''' Gets the single line address query, to get the full address concatenated from other database properties.
    ''' </summary>
    ''' <param name="tableAlias">The table alias.</param>
    Public Shared Function GetSingleLineAddressQuery(tableAlias As String) As String
        ' Builds a T-SQL expression for use inside a caller's SELECT. The alias is inserted
        ' verbatim, and column names come from the descriptors.
        Dim sb As New System.Text.StringBuilder(128)
        ' Each part adds its own trailing space, and the outer RTRIM removes the last one.
        sb.Append("RTRIM(")

        ' Lot No > DP Lot No > PO BOX | Block Number | Section Number > Name | Address 1 | Address 2 | Suburb | State | Postcode | Country
        sb.Append("COALESCE(<Alias>.<LotNo> + ' ', '') + ")
        ' Under SQL Server's default null handling, a NULL column plus ' ' is NULL, and COALESCE
        ' turns it into '', so a missing part adds nothing. Unlike the property, this query adds
        ' no "Lot", "DP Lot" or "PO Box" labels and uses spaces, not commas, as separators.
        sb.Append("COALESCE(<Alias>.<DpLotNo> + ' ', '') + ")
        ' Applies the same placeholder rule as SingleLineAddress, but on NULL only. Block NULL
        ' with Section '7' yields "[Block Number] of 7 ". An empty-string column is not NULL, so
        ' it still counts as present.
        sb.Append("(CASE WHEN <Alias>.<BlockNumber> IS NOT NULL OR <Alias>.<SectionNumber> IS NOT NULL THEN")
        sb.Append("          COALESCE(<Alias>.<BlockNumber>, '[Block Number]') + ' of ' + COALESCE(<Alias>.<SectionNumber>, '[Section Number]') + ' '")
        sb.Append("      ELSE '' END) + ")
        sb.Append("COALESCE(<Alias>.<PoBox> + ' ', '') + ")
        sb.Append("COALESCE(<Alias>.<PropertyName> + ' ', '') + ")
        sb.Append("COALESCE(<Alias>.<Address1> + ' ', '') + ")
        sb.Append("COALESCE(<Alias>.<Address2> + ' ', '') + ")
        sb.Append("COALESCE(<Alias>.<Suburb> + ' ', '') + ")
        sb.Append("COALESCE(<Alias>.<State> + ' ', '') + ")
        sb.Append("COALESCE(<Alias>.<PostCode> + ' ', '') + ")
        ' Country is last and takes no trailing space, so with only Country set the expression
        ' returns just that value.
        sb.Append("COALESCE(<Alias>.<Country>, '')")

        sb.Append(")")

        ' The placeholders are replaced only after the whole template is built. Every "<Alias>"
        ' occurrence gets the same alias.
        sb.Replace("<Alias>", tableAlias)
        sb.Replace("<LotNo>", LotNumberDescriptor.DatabaseColumnName)
        sb.Replace("<DpLotNo>", DpLotNumberDescriptor.DatabaseColumnName)
        sb.Replace("<BlockNumber>", BlockNumberDescriptor.DatabaseColumnName)
        sb.Replace("<SectionNumber>", SectionNumberDescriptor.DatabaseColumnName)
        sb.Replace("<PoBox>", PoBoxNumberDescriptor.DatabaseColumnName)
        sb.Replace("<PropertyName>", PropertyNameDescriptor.DatabaseColumnName)

        sb.Replace("<Address1>", Address1Descriptor.DatabaseColumnName)
        sb.Replace("<Address2>", Address2Descriptor.DatabaseColumnName)
        sb.Replace("<Suburb>", SuburbDescriptor.DatabaseColumnName)
        sb.Replace("<State>", StateDescriptor.DatabaseColumnName)
        sb.Replace("<PostCode>", PostCodeDescriptor.DatabaseColumnName)
        sb.Replace("<Country>", CountryDescriptor.DatabaseColumnName)

        Return sb.ToString()
    End Function

#End Region

#Region "Load"

    ''' <summary>
    ''' Returns Nothing when no row has this ID. businessEntityConstructorFunction creates the
    ''' instance, so it decides the concrete type and the isEditableOffline value given to New.
    ''' The result is typed Address, so callers cast it to TAddress.
    ''' </summary>
    ''' <summary>
    ''' For load builders: the address with this key already in the DataContext, else a new one
    ''' with that key (not editable offline, like the other loaded addresses), added to it. Rows
    ''' for the same address then fill one instance.
    ''' </summary>
    Public Shared Function FindOrCreate(addressID As Guid) As Address
        ' Reading PrimaryKey on entities already in the context can give a key-less one its
        ' generated Guid, but such a Guid will not equal a loaded ID.
        Dim address = DataContext.GetEntities(Of Address)().FirstOrDefault(Function(a) a.PrimaryKey = addressID)
        If address Is Nothing Then
            ' Setting the backing field before registration means the new instance already reports
            ' addressID as its key, so the next FindOrCreate call finds it.
            address = New Address(False) With {.m_AddressID = addressID}
            ' Registration is what makes repeated calls with one ID return the same instance.
            DataContext.RegisterEntity(address)
        End If
        Return address
    End Function

    ''' <summary>
    ''' The constructor function lets callers materialise a subclass. The builder itself is typed on
    ''' Address, so the return type is Address.
    ''' </summary>
    Public Shared Function LoadAddress(Of TAddress As Address)(addressToLoad As Guid,
                                                               ByVal businessEntityConstructorFunction As Func(Of TAddress),
                                                               ByVal sqlCon As SqlClient.SqlConnection,
                                                               Optional ByVal sqlTrans As SqlClient.SqlTransaction = Nothing) As Address
        Dim oLoadBuilder As NewSqlLoadBuilder(Of Address) = Address.GetLoadBuilder()
        oLoadBuilder.BusinessEntityConstructorFunction = businessEntityConstructorFunction

        ' Filters on the primary key column alone, so at most one row is expected, and
        ' FirstOrDefault takes the first row returned.
        oLoadBuilder.WhereBuilder.Where(AddressIDDescriptor, Op.Equals, addressToLoad)

        Return oLoadBuilder.Load(sqlCon, sqlTrans).FirstOrDefault()
    End Function

#End Region

#Region "Framework Overrides"

    ''' <summary>
    ''' Shadows the base lookup so the gateway-synchronisation property counts as used by this
    ''' class. IsBusinessRuleCompliant reads it.
    ''' </summary>
    Protected Overloads Shared Function IsPropertyUsedInClass(propertyDescriptor As BusinessEntityPropertyDescriptor,
                                                              ByVal intent As BusinessEntityBase.IsPropertyUsedIntentEnum) As Boolean
        If propertyDescriptor Is BusinessEntityBase.SynchronisedByGatewayDescriptor Then
            Return True
        End If

        Return OnSiteBusinessEntityBaseWithSavePattern.IsPropertyUsedInClass(propertyDescriptor, intent)
    End Function

    ''' <summary>
    ''' Always False, so permission relevance is never claimed for addresses. Editability is left to
    ''' IsBusinessRuleCompliant.
    ''' </summary>
    Protected Overrides Function IsPermissionRelevant(ByVal permissionAssister As PermissionAssister) As Boolean
        Return False
    End Function

    Protected Overrides Function IsBusinessRuleCompliant(permissionAssister As PermissionAssister) As Boolean
        ' The order matters: first the base rules, then the offline rule, then the gateway rule,
        ' and each failure returns False at once.
        If Not MyBase.IsBusinessRuleCompliant(permissionAssister) Then Return False

        ' Return false if the network status is offline but is not an offline transaction.
        If OnSiteBusinessEntityBase.Connectivity.IsOffline And Not Me.IsEditableOffline Then Return False

        ' Call IsBusinessRuleCompliant to confirm that the object is compliant.
        If Not MyBase.IsBusinessRuleCompliant(permissionAssister) Then Return False

        ' Check the synch by gateway flag.
        If Not String.Equals(permissionAssister.Name, MapFriendlyAddressDescriptor.Name) AndAlso
                 (Me.SynchronisedByGateway.Contains(GatewayApplicationEnum.CanWEBCN) Or Me.SynchronisedByGateway.Contains(GatewayApplicationEnum.CanMOBCN) Or
                  Me.SynchronisedByGateway.Contains(GatewayApplicationEnum.CT_WEB) Or Me.SynchronisedByGateway.Contains(GatewayApplicationEnum.CT_DEV) Or
                  Me.SynchronisedByGateway.Contains(GatewayApplicationEnum.CT_PROD)) Then
            ' Reached when the record is synchronised by any of the five listed gateways and the
            ' property being checked is not MapFriendlyAddress. Such addresses stay read-only
            ' except for their map-friendly text.
            Return False
        End If

        Return True
    End Function

    ''' <summary>
    ''' Re-checks every stored field with the same rules as the setters, so values loaded directly
    ''' into fields, and so never checked, get checked here.
    ''' </summary>
    Public Overrides Sub Validate()
        MyBase.Validate()

        ValidateStringProperty(Address1Descriptor, Me.Address1)
        ValidateStringProperty(Address2Descriptor, Me.Address2)
        ValidateStringProperty(LotNumberDescriptor, Me.LotNumber)
        ValidateStringProperty(DpLotNumberDescriptor, Me.DpLotNumber)
        ' Block and section go through the pair rule instead of plain string checks, so the
        ' cross-field errors are rebuilt too.
        ValidateBlockAndSectionNumber()
        ValidateStringProperty(PoBoxNumberDescriptor, Me.PoBoxNumber)
        ValidateStringProperty(SuburbDescriptor, Me.Suburb)
        ValidateStringProperty(StateDescriptor, Me.State)
        ValidateStringProperty(PostCodeDescriptor, Me.PostCode)
        ValidateStringProperty(CountryDescriptor, Me.Country)
        ValidateStringProperty(MapFriendlyAddressDescriptor, Me.MapFriendlyAddress)
        ValidateStringProperty(PropertyNameDescriptor, Me.PropertyName)
    End Sub

#End Region

#Region "Validations"

    ''' <summary>
    ''' Must be called by the block and section number property set accessors to validate the properties.
    ''' </summary>
    Private Sub ValidateBlockAndSectionNumber()
        ' Validate the section number first.
        ValidateStringProperty(SectionNumberDescriptor, Me.m_SectionNumber)

        ' If the section number field is valid, ensure section number must have a value if block number has a value.
        If Not HasError(SectionNumberDescriptor) Then
            ' Only runs when the plain string check left no error, so a length error takes
            ' precedence over this rule. Example: Block "3" with Section blank sets the section
            ' error.
            If String.IsNullOrWhiteSpace(Me.SectionNumber) And Not String.IsNullOrWhiteSpace(Me.BlockNumber) Then
                SetError(SectionNumberDescriptor, "Section Number must have a value if Block Number is set.")
            Else
                ' Clears the pair error once the rule holds again, for instance after Block is
                ' cleared or Section is filled.
                SetError(SectionNumberDescriptor, Nothing)
            End If
        End If

        ' Then validate the block number.
        ValidateStringProperty(BlockNumberDescriptor, Me.m_BlockNumber)

        ' If the block number field is valid, ensure block number must have a value if section number is set.
        If Not HasError(BlockNumberDescriptor) Then
            ' Mirrors the section rule. Section "7" with Block blank sets the block error, and
            ' since both setters call this method, fixing either field clears both errors.
            If String.IsNullOrWhiteSpace(Me.BlockNumber) And Not String.IsNullOrWhiteSpace(Me.SectionNumber) Then
                SetError(BlockNumberDescriptor, "Block Number must have a value if Section Number is set.")
            Else
                SetError(BlockNumberDescriptor, Nothing)
            End If
        End If
    End Sub

#End Region

End Class
