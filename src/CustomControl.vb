' Models one node in a tree of user-defined form elements (regions, tab controls, tab pages, group
' boxes and fields) that is stored in the CustomControl table. Load reads every row and then makes
' a second pass that links each node to its parent, which places the node in that parent's ordered
' child list. SetParentControl and ResequenceChildren keep that list and each child's Sequence in
' step when the editor adds or moves nodes. IsPropertyUsed and IsBusinessRuleCompliant decide, per
' node type and value type, which properties and commands apply. A field whose value type is
' FunctionCall also acts as an IServiceFunction, with its function and service references loaded
' lazily, and deletion is refused while other tables still refer to the control.
Imports System.ComponentModel
Imports System.Text
Imports System.Xml.Serialization
Imports FenvoRix.Foundation
Imports FenvoRix.Foundation.ObjectExtensions
Imports FenvoRix.Foundation.DecimalExtensions
Imports FenvoRix.Foundation.StringExtensions

Partial Public Class CustomControl
    Inherits CustomisableControl
    Implements IServiceFunction

    ''' <summary>
    ''' Node kinds of the layout tree. A Region is the root, a TabControl holds TabPages, and group
    ''' boxes and fields are placed under regions, tab pages or group boxes; the Add and Move
    ''' methods below rely on these roles. The value is stored as an integer in the ControlType
    ''' column, so reordering the members changes what saved rows mean.
    ''' </summary>
    Public Enum CustomControlTypeEnum
        Region
        TabControl
        TabPage
        GroupBox
        Field
    End Enum

    ''' <summary>
    ''' Kind of value a Field holds; it drives Scale, GetReturnType, GetReturnDataType and which
    ''' properties apply. Members start at 1 and are stored as integers, so existing numbers must
    ''' not change; an unset value reads as Text.
    ''' </summary>
    Public Enum CustomControlValueTypeEnum
        Text = 1
        [Date]
        DateAndTime
        Number
        Currency
        Email
        Url
        FunctionCall
        UncPath
    End Enum

    ''' <summary>
    ''' Presentation of a Text field. DropDown and FreeTextDropDown are the two styles that make
    ''' DataSource apply, and the Description attribute supplies the display text for the free-text
    ''' variant.
    ''' </summary>
    Public Enum CustomControlStyleEnum
        Standard
        DropDown
        <Description("Free-Text Drop Down")> FreeTextDropDown
    End Enum

    ''' <summary>
    ''' System codes of the root regions. GetCustomControlBySystemCode finds the region whose
    ''' SystemCode equals one of these, and GetValidFunctionInputTypes maps each code to the entity
    ''' types its functions may take.
    ''' </summary>
    Public Const CLIENT_CUSTOM_CONTROL_REGION As String = "Client"
    Public Const PERSON_CUSTOM_CONTROL_REGION As String = "Person"
    Public Const JOB_CUSTOM_CONTROL_REGION As String = "Job"
    Public Const SERVICE_PROVIDER_CUSTOM_CONTROL_REGION As String = "ServiceProvider"
    Public Const CONTACT_WORKFLOW_CUSTOM_CONTROL_REGION As String = "ContactWorkflow"
    ''' <summary>
    ''' The first table holds a function-call field's service references. The second holds the
    ''' controls themselves and is also searched by IsUsed for rows that name this control as a copy
    ''' target.
    ''' </summary>
    Public Const CUSTOM_CONTROL_SERVICE_DATABASE_TABLE As String = "CustomControlService"
    Public Const CUSTOM_CONTROL_DATABASE_TABLE As String = "CustomControl"

    ''' <summary>
    ''' Method descriptors whose names IsBusinessRuleCompliant compares against an Execute request,
    ''' to decide whether AddItemToDataSource and the four Move operations are currently allowed.
    ''' </summary>
    Private Shared ReadOnly AddItemToDataSourceDescriptor As BusinessEntityMethodDescriptor
    Private Shared ReadOnly MoveUpDescriptor As BusinessEntityMethodDescriptor
    Private Shared ReadOnly MoveDownDescriptor As BusinessEntityMethodDescriptor
    Private Shared ReadOnly MoveInDescriptor As BusinessEntityMethodDescriptor
    Private Shared ReadOnly MoveOutDescriptor As BusinessEntityMethodDescriptor

#Region "Constructor"
    Private Sub New()
        'DO NOT DELETE THIS METHOD.
        ' Used by the load builder.
    End Sub

    ''' <summary>
    ''' Sets the type-specific layout defaults. Values go through the property setters, so each one
    ''' is stored rather than left as Nothing, and each raises its change notification. Example: a
    ''' GroupBox starts with 3 columns and spans 1 column and 1 row, while a Field spans one column,
    ''' starts as a standard Text field and is not editable offline.
    ''' </summary>
    Public Sub New(ByVal controlType As CustomControlTypeEnum)
        ' Set the control type to make the control work as required
        m_ControlType = controlType

        Select Case controlType
            Case CustomControlTypeEnum.Region
                Me.Columns = 1
            Case CustomControlTypeEnum.TabPage
                Me.Columns = 1
            Case CustomControlTypeEnum.GroupBox
                Me.Columns = 3
                Me.ColumnSpan = 1
                Me.RowSpan = 1
            Case CustomControlTypeEnum.Field
                Me.ColumnSpan = 1
                Me.IsEditableOffline = False
                'Mark Field as standard and default to text.
                Me.ValueType = CustomControlValueTypeEnum.Text
                Me.Style = CustomControlStyleEnum.Standard
        End Select

        ' Every new control starts with no business requirement, whatever its type.
        Me.BusinessRequirement = ValidationRequirementEnum.NA
    End Sub

#End Region

    ''' <summary>
    ''' Builds the entity's GUID key from CustomControlID, which fixes that ID on first use if it is
    ''' not yet known.
    ''' </summary>
    Protected Overrides Function GetNewDataKey() As DataKey
        Dim toReturn As New DataKey(Of Guid)
        toReturn.Element1 = DirectCast(toReturn, DataKey).GetNewElement(Of Guid)(CustomControlIDDescriptor, CustomControlID)
        Return toReturn
    End Function

#Region "Properties"
#Region "Database"
    Public Shared ReadOnly CustomControlIDDescriptor As BusinessEntityPropertyDescriptor
    Private m_CustomControlID As Guid?

    <BusinessEntityPropertyDescriptor(SqlDbType.UniqueIdentifier)>
    Public Overloads ReadOnly Property CustomControlID As Guid
        <DebuggerStepThrough>
        Get
            ' The ID is decided once and then cached. An entity whose data key is initialised
            ' takes the key's GUID, and any other entity gets a fresh GUID, so repeated reads
            ' before saving return the same value.
            If Not m_CustomControlID.HasValue Then
                m_CustomControlID = If(IsDataKeyInitialised(), GetDataKey(Of Guid)().Element1.Value, Guid.NewGuid())
            End If
            Return m_CustomControlID.Value
        End Get
    End Property

    ''' <summary>
    ''' Describes how a field's value is validated: nullable text of up to 4000 characters, or a
    ''' decimal with precision 19 kept within the bounds of CustomControlValue's number descriptor.
    ''' </summary>
    Public Overrides ReadOnly Property DataValidationDescriptor As BusinessEntityPropertyDescriptor
        Get
            ' A Static local inside an instance property is kept per instance, so this descriptor
            ' is built once per control. Only Scale is refreshed on each read, because it follows
            ' ValueType and NumberPrecision.
            Static toReturn As New BusinessEntityPropertyDescriptor() With {.IsNullable = True,
                                                                            .MaxLength = 4000,
                                                                            .Precision = 19,
                                                                            .MinDecimal = CustomControlValue.NumberDescriptor.MinDecimal,
                                                                            .MaxDecimal = CustomControlValue.NumberDescriptor.MaxDecimal}
            toReturn.Scale = CByte(Scale)
            Return toReturn
        End Get
    End Property

    Public Shared ReadOnly ParentControlDescriptor As BusinessEntityPropertyDescriptor

    ''' <summary>
    ''' Stored as the parent's ID in the ParentControlID column. Assignment goes through
    ''' SetParentControl, so the control also moves between the old and new parents' child lists.
    ''' </summary>
    <BusinessEntityPropertyDescriptor(SqlDbType.UniqueIdentifier, IsNullable:=True, DatabaseColumnName:="ParentControlID")>
    Public Property ParentControl As CustomControl
        Get
            Return m_ParentControl
        End Get
        Set(ByVal value As CustomControl)
            SetParentControl(value)
        End Set
    End Property

    Private m_ParentControl As CustomControl

    Public Shared ReadOnly SystemCodeDescriptor As BusinessEntityPropertyDescriptor
    Private m_SystemCode As String

    ''' <summary>
    ''' Set only from the database. A non-empty value marks a built-in control (see IsSystemType)
    ''' that cannot be deleted and that hides several properties.
    ''' </summary>
    <BusinessEntityPropertyDescriptor(SqlDbType.VarChar, IsNullable:=True, MaxLength:=50)>
    Public ReadOnly Property SystemCode As String
        <DebuggerStepThrough>
        Get
            Return m_SystemCode
        End Get
    End Property

    Public Shared ReadOnly SequenceDescriptor As BusinessEntityPropertyDescriptor
    Private m_Sequence As Integer

    <BusinessEntityPropertyDescriptor(SqlDbType.Int)>
    Public Property Sequence As Integer
        <DebuggerStepThrough>
        Get
            Return m_Sequence
        End Get
        Set(ByVal value As Integer)
            ' Sequence mirrors the control's index in its parent's child list, and
            ' ResequenceChildren rewrites it. Setting it directly changes only the saved value;
            ' the display order changes only when EndLoadEntityInternal sorts by it on a later
            ' load.
            If Not Object.Equals(value, m_Sequence) Then
                m_Sequence = value
                OnPropertyChanged(SequenceDescriptor)
            End If
        End Set
    End Property

    Public Shared ReadOnly ActiveDescriptor As BusinessEntityPropertyDescriptor
    ''' <summary>
    ''' New controls start active. IsActiveRecurisvely and IsHierarchyActive also require every
    ''' ancestor to be active.
    ''' </summary>
    Private m_Active As Boolean = True

    <BusinessEntityPropertyDescriptor(SqlDbType.Bit)>
    Public Property Active As Boolean
        <DebuggerStepThrough>
        Get
            Return m_Active
        End Get
        Set(ByVal value As Boolean)
            If Not Object.Equals(value, m_Active) Then
                m_Active = value
                OnPropertyChanged(ActiveDescriptor)
            End If
        End Set
    End Property

    Private m_ControlType As CustomControlTypeEnum
    Public Shared ReadOnly ControlTypeDescriptor As BusinessEntityPropertyDescriptor

    <BusinessEntityPropertyDescriptor(SqlDbType.Int)>
    Public ReadOnly Property ControlType As CustomControlTypeEnum
        Get
            Return m_ControlType
        End Get
    End Property

    Private m_Columns As Integer?
    Public Shared ReadOnly ColumnsDescriptor As BusinessEntityPropertyDescriptor

    <BusinessEntityPropertyDescriptor(SqlDbType.Int, MaxInteger:=5, MinInteger:=1, IsNullable:=True)>
    Public Property Columns As Integer
        Get
            ' When nothing is stored, the value reads as the descriptor minimum, 1.
            Return If(m_Columns, ColumnsDescriptor.MinInteger)
        End Get
        Set(ByVal value As Integer)
            ' Clamps into the descriptor range: 7 becomes 5, and 0 or a negative becomes 1. The
            ' backing field is nullable, so assigning 1 to an unset value still counts as a change
            ' and stores 1.
            value = Math.Min(ColumnsDescriptor.MaxInteger, value)
            value = Math.Max(ColumnsDescriptor.MinInteger, value)

            If Not Object.Equals(value, m_Columns) Then
                m_Columns = value
                OnPropertyChanged(ColumnsDescriptor)
            End If
        End Set
    End Property

    Private m_ColumnSpan As Integer?
    Public Shared ReadOnly ColumnSpanDescriptor As BusinessEntityPropertyDescriptor

    <BusinessEntityPropertyDescriptor(SqlDbType.Int, MaxInteger:=5, MinInteger:=1, IsNullable:=True)>
    Public Property ColumnSpan As Integer
        Get
            Return If(m_ColumnSpan, ColumnSpanDescriptor.MinInteger)
        End Get
        Set(ByVal value As Integer)
            ' Same clamping as Columns, to the range 1..5.
            value = Math.Min(ColumnSpanDescriptor.MaxInteger, value)
            value = Math.Max(ColumnSpanDescriptor.MinInteger, value)

            If Not Object.Equals(value, m_ColumnSpan) Then
                m_ColumnSpan = value
                OnPropertyChanged(ColumnSpanDescriptor)
            End If
        End Set
    End Property

    Private m_RowSpan As Integer?
    Public Shared ReadOnly RowSpanDescriptor As BusinessEntityPropertyDescriptor

    <BusinessEntityPropertyDescriptor(SqlDbType.Int, MaxInteger:=50, MinInteger:=1, IsNullable:=True)>
    Public Property RowSpan As Integer
        Get
            Return If(m_RowSpan, RowSpanDescriptor.MinInteger)
        End Get
        Set(ByVal value As Integer)
            ' Only the lower bound is clamped here, so 0 is stored as 1. A large value such as 60
            ' is stored as given and left for ValidateIntegerProperty to check against the
            ' descriptor's range of 1..50.
            value = Math.Max(RowSpanDescriptor.MinInteger, value)

            If Not Object.Equals(value, m_RowSpan) Then
                m_RowSpan = value
                ValidateIntegerProperty(RowSpanDescriptor, RowSpan)
                OnPropertyChanged(RowSpanDescriptor)
            End If
        End Set
    End Property

    Private m_ValueType As CustomControlValueTypeEnum?
    Public Shared ReadOnly ValueTypeDescriptor As BusinessEntityPropertyDescriptor

    <BusinessEntityPropertyDescriptor(SqlDbType.Int, IsNullable:=True)>
    Public Property ValueType As CustomControlValueTypeEnum
        Get
            ' When nothing is stored, the value type reads as Text, which matches what the Field
            ' constructor assigns.
            Return If(m_ValueType, CustomControlValueTypeEnum.Text)
        End Get
        Set(value As CustomControlValueTypeEnum)
            ' Style and DataSource notifications are raised as well, because whether those
            ' properties are accessible depends on ValueType (see IsPropertyUsed). Validate
            ' rechecks the function-call and integer rules for the new type.
            If Not Object.Equals(value, m_ValueType) Then
                m_ValueType = value
                Validate()
                OnPropertyChanged(ValueTypeDescriptor)
                OnPropertyChanged(StyleDescriptor)
                OnPropertyChanged(DataSourceDescriptor)
            End If
        End Set
    End Property

    Private m_Style As CustomControlStyleEnum?
    Public Shared ReadOnly StyleDescriptor As BusinessEntityPropertyDescriptor

    <BusinessEntityPropertyDescriptor(SqlDbType.Int, IsNullable:=True)>
    Public Property Style As CustomControlStyleEnum
        Get
            ' When Style is not accessible, as for a non-Text field or a non-field node, it reads
            ' as Standard even if another style is stored. The And operator evaluates both sides.
            Return If(IsPropertyAccessible(StyleDescriptor) And m_Style.HasValue,
                       m_Style.Value,
                       CustomControlStyleEnum.Standard)
        End Get
        Set(value As CustomControlStyleEnum)
            ' Whether DataSource applies follows Style, which is why the second notification is
            ' raised.
            If Not Object.Equals(value, m_Style) Then
                m_Style = value
                OnPropertyChanged(StyleDescriptor)
                OnPropertyChanged(DataSourceDescriptor)
            End If
        End Set
    End Property

    Public Shared ReadOnly DataSourceDescriptor As BusinessEntityPropertyDescriptor

    <BusinessEntityPropertyDescriptor(SqlDbType.NVarChar, MaxLength:=1073741823, IsNullable:=True)> 'nvarchar(max)
    Public ReadOnly Property DataSource As IEnumerable(Of String)
        Get
            ' Items are exposed only while DataSource is accessible, that is for a Field with a
            ' drop-down style. Otherwise an empty sequence is returned, although the stored list
            ' is kept and still saved from the backing field.
            Return If(IsPropertyAccessible(DataSourceDescriptor),
                       DataSourceInternal,
                       Enumerable.Empty(Of String))
        End Get
    End Property

    Private m_CopyToNewSubJob As Boolean?
    Public Shared ReadOnly CopyToNewSubJobDescriptor As BusinessEntityPropertyDescriptor

    <BusinessEntityPropertyDescriptor(SqlDbType.Bit, IsNullable:=True)>
    Public Property CopyToNewSubJob As Boolean
        Get
            ' When nothing is stored, the value reads as False.
            Return m_CopyToNewSubJob.GetValueOrDefault()
        End Get
        Set(value As Boolean)
            If Not Object.Equals(value, m_CopyToNewSubJob) Then
                m_CopyToNewSubJob = value
                OnPropertyChanged(CopyToNewSubJobDescriptor)
            End If
        End Set
    End Property

    Private m_ShowInJobControl As Boolean
    Public Shared ReadOnly ShowInJobControlDescriptor As BusinessEntityPropertyDescriptor

    <BusinessEntityPropertyDescriptor(SqlDbType.Bit)>
    Public Property ShowInJobControl As Boolean
        Get
            Return m_ShowInJobControl
        End Get
        Set(ByVal value As Boolean)
            If Not Object.Equals(value, m_ShowInJobControl) Then
                m_ShowInJobControl = value
                OnPropertyChanged(ShowInJobControlDescriptor)
            End If
        End Set
    End Property


#End Region
#Region "Model"
#Region "Persisted"
    Public Shared ReadOnly ScaleDescriptor As BusinessEntityPropertyDescriptor

    <BusinessEntityPropertyDescriptor>
    Public ReadOnly Property Scale As Integer
        Get
            ' Number of decimal places for numeric values. Example: Currency gives 2, and Number
            ' with precision 3 gives 3. Number with no stored precision gives 0, because
            ' NumberPrecision substitutes 0 for Nothing. Every other value type gives 0.
            ' GetDecimalFormat and DataValidationDescriptor both use this result.
            If ValueType = CustomControlValueTypeEnum.Currency Then
                'Currency is two decimal points.
                Return 2
            ElseIf ValueType = CustomControlValueTypeEnum.Number Then
                'Number is the value set by the user.
                Return If(Not NumberPrecision.HasValue OrElse NumberPrecision.Value < 0, 1, NumberPrecision.Value)
            Else
                Return 0
            End If
        End Get
    End Property
#End Region

#Region "Not Persisted"


    Private m_DataSource As List(Of String)

    ''' <summary>
    ''' The list is created on first access so that callers can always add to it. m_DataSource stays
    ''' Nothing until then, and ConvertDataSourceToXml saves Nothing as NULL.
    ''' </summary>
    Private ReadOnly Property DataSourceInternal As List(Of String)
        Get
            If m_DataSource Is Nothing Then m_DataSource = New List(Of String)
            Return m_DataSource
        End Get
    End Property

    ''' <summary>
    ''' Read-only view of the children in display order. The order itself is maintained by
    ''' SetParentControl, SwapPositionWithSibling and EndLoadEntityInternal.
    ''' </summary>
    Public ReadOnly Property ChildControls As IEnumerable(Of CustomControl)
        Get
            Return ChildControlsInternal
        End Get
    End Property

    Private ReadOnly Property ChildControlsInternal As SynchronizedCollection(Of CustomControl)
        Get
            ' A Static local in an instance property lives per instance, so each control has its
            ' own synchronised list. The position of a child in this list is its display position,
            ' and Sequence mirrors that index.
            Static ccipi As New SynchronizedCollection(Of CustomControl)
            Return ccipi
        End Get
    End Property

#End Region
#End Region

#Region "Persisted"
    Public Shared ReadOnly SendToClientPortalDescriptor As BusinessEntityPropertyDescriptor
    Private m_SendToClientPortal As Boolean = False

    <BusinessEntityPropertyDescriptor(SqlDbType.Bit)>
    Public Property SendToClientPortal As Boolean
        Get
            Return m_SendToClientPortal
        End Get
        Set(value As Boolean)
            If Not Object.Equals(value, m_SendToClientPortal) Then
                m_SendToClientPortal = value
                OnPropertyChanged(SendToClientPortalDescriptor)
            End If
        End Set
    End Property

    Public Shared ReadOnly ShouldCopyToConvertedJobDescriptor As BusinessEntityPropertyDescriptor
    Private m_ShouldCopyToConvertedJob As Boolean

    <BusinessEntityPropertyDescriptor(SqlDbType.Bit)>
    Public Property ShouldCopyToConvertedJob As Boolean
        Get
            Return m_ShouldCopyToConvertedJob
        End Get
        Set(value As Boolean)
            If Not Object.Equals(value, m_ShouldCopyToConvertedJob) Then
                m_ShouldCopyToConvertedJob = value
                OnPropertyChanged(ShouldCopyToConvertedJobDescriptor)
            End If
        End Set
    End Property

    Public Shared ReadOnly CopyToConvertedJobCustomControlDescriptor As BusinessEntityPropertyDescriptor
    Private m_CopyToConvertedJobCustomControl As CustomControl
    ''' <summary>
    ''' ID read from the database. Load resolves it to the referenced control once all controls
    ''' exist.
    ''' </summary>
    Private m_CopyToConvertedJobCustomControlID As Guid?

    <BusinessEntityPropertyDescriptor(SqlDbType.UniqueIdentifier, IsForeignKey:=True, DatabaseColumnName:="CopyToConvertedJobCustomControlID", IsNullable:=True)>
    Public Property CopyToConvertedJobCustomControl As CustomControl
        Get
            Return m_CopyToConvertedJobCustomControl
        End Get
        Set(value As CustomControl)
            ' The two controls are compared by data key rather than by reference. After a change,
            ' the pairing with ShouldCopyToConvertedJob is revalidated, and the derived label is
            ' announced as changed too.
            If Not IDataKeySupport.Equivalent(m_CopyToConvertedJobCustomControl, value) Then
                m_CopyToConvertedJobCustomControl = value
                ValidateShouldCopyToConvertedJob()
                OnPropertyChanged(CopyToConvertedJobCustomControlDescriptor)
                OnPropertyChanged(CopyToConvertedJobCustomControlLabelDescriptor)
            End If
        End Set
    End Property

    Public Shared ReadOnly FunctionToCallDescriptor As BusinessEntityPropertyDescriptor

    <BusinessEntityPropertyDescriptor()>
    Public Property [Function] As [Function] Implements IServiceFunction.[Function]
        Get
            ' A function is exposed only for FunctionCall fields. When none is held yet but an ID
            ' was loaded, all functions are loaded and the first whose FunctionID text equals the
            ' stored ID is picked; LateLoadHelper is given m_FunctionToCall as the place for the
            ' result.
            If ValueType = CustomControlValueTypeEnum.FunctionCall Then
                If m_FunctionToCall Is Nothing And Not String.IsNullOrEmpty(FunctionID) Then
                    LateLoadHelper.EnsureObjectIsLateLoaded(Of [Function])(Me,
                                                                           Function(sqlConn, sqlTrans, token) Global.FenvoRix.OnSiteBusinessEntities.[Function].Load(sqlConn, sqlTrans, Nothing).FirstOrDefault(Function(f) String.Equals(f.FunctionID.ToString(), FunctionID)),
                                                                           m_FunctionToCall,
                                                                           FunctionToCallDescriptor,
                                                                           Connectivity.GetConnection(),
                                                                           Nothing,
                                                                           Nothing,
                                                                           Nothing,
                                                                           Nothing)
                End If

                Return m_FunctionToCall
            Else
                Return Nothing
            End If
        End Get
        Set(value As [Function])
            ' When the new function has the same ID as the current one, only the object reference
            ' is replaced. No notification, service reset or validation runs, so assigning a
            ' reloaded copy of the current function does not count as an edit.
            If value IsNot Nothing And m_FunctionToCall IsNot Nothing Then
                If Object.Equals(value.FunctionID, m_FunctionToCall.FunctionID) Then
                    m_FunctionToCall = value
                    Return
                End If
            End If

            ' For a different function, the loaded IDs are cleared because CustomFunctionID and
            ' SystemFunctionID now derive from the new object. Services are reset except while
            ' loading, and every derived property is announced as changed.
            If Not IDataKeySupport.Equivalent(value, m_FunctionToCall) Then
                m_CustomFunctionID = Nothing
                m_SystemFunctionID = Nothing
                m_FunctionToCall = value
                If Not IsLoading Then IServiceFunctionExtensions.ResetServices(Me)
                ValidateFunctionToCallProperty()
                OnPropertyChanged(FunctionToCallDescriptor)
                OnPropertyChanged(FunctionDescriptionDescriptor)
                OnPropertyChanged(CustomFunctionIDDescriptor)
                OnPropertyChanged(SystemFunctionIDDescriptor)
            End If
        End Set
    End Property
    Private m_FunctionToCall As [Function]

    ''' <summary>
    ''' A custom function's GUID takes precedence over a system function ID. The text form of the
    ''' result is what the lazy load compares with each function's FunctionID.
    ''' </summary>
    Private ReadOnly Property FunctionID As String
        Get
            Return If(CustomFunctionID.HasValue, CustomFunctionID.Value.ToString(), SystemFunctionID)
        End Get
    End Property

    Public Shared ReadOnly CustomFunctionIDDescriptor As BusinessEntityPropertyDescriptor

    <BusinessEntityPropertyDescriptor(SqlDbType.UniqueIdentifier, IsNullable:=True)>
    Private ReadOnly Property CustomFunctionID As Guid?
        Get
            ' Taken from the held function when it is a CustomFunction, and otherwise from the
            ' value loaded from the database. And evaluates both sides, but TypeOf applied to
            ' Nothing simply gives False.
            Return If(m_FunctionToCall IsNot Nothing And TypeOf m_FunctionToCall Is CustomFunction,
                      New Nullable(Of Guid)(DirectCast(m_FunctionToCall.FunctionID, Guid)),
                      m_CustomFunctionID)
        End Get
    End Property
    Private m_CustomFunctionID As Guid?

    Public Shared ReadOnly SystemFunctionIDDescriptor As BusinessEntityPropertyDescriptor

    <BusinessEntityPropertyDescriptor(SqlDbType.VarChar, IsNullable:=True, MaxLength:=Integer.MaxValue)>
    Private ReadOnly Property SystemFunctionID As String
        Get
            ' Same pattern for system functions, whose ID is kept as text.
            Return If(m_FunctionToCall IsNot Nothing And TypeOf m_FunctionToCall Is SystemFunction,
                      m_FunctionToCall.FunctionID.ToString(),
                      m_SystemFunctionID)
        End Get
    End Property
    Private m_SystemFunctionID As String


    Public ReadOnly Property LabelPedigree As String
        Get
            ' A root control has no pedigree, so the path of a child of the root starts with an
            ' empty segment. Example: Region > tab page 'Details' > field 'Age' gives ' / Details
            ' / Age'.
            Return If(ParentControl Is Nothing,
                        Nothing,
                        $"{ParentControl.LabelPedigree} / {Label}")
        End Get
    End Property

    Public Shared ReadOnly FunctionDescriptionDescriptor As BusinessEntityPropertyDescriptor

    <BusinessEntityPropertyDescriptor()>
    Public ReadOnly Property FunctionDescription As String
        Get
            Return If(Me.[Function] IsNot Nothing, Me.[Function].Name, Nothing)
        End Get
    End Property

    Public Shared ReadOnly CopyToConvertedJobCustomControlLabelDescriptor As BusinessEntityPropertyDescriptor

    <BusinessEntityPropertyDescriptor()>
    Public ReadOnly Property CopyToConvertedJobCustomControlLabel As String
        Get
            ' Builds a readable path for the copy target. Starting from the target, ancestors are
            ' collected upward until one with a system code (a root region) is reached; that
            ' ancestor is left out and the list is reversed. Example: Job region > tab page
            ' 'Details' > field 'Ref' gives 'Details - Ref'.
            If CopyToConvertedJobCustomControl Is Nothing Then Return Nothing
            Dim customControlParentChain = New List(Of CustomControl)({CopyToConvertedJobCustomControl})
            Dim customControlParent = CopyToConvertedJobCustomControl.ParentControl
            While customControlParent IsNot Nothing And String.IsNullOrEmpty(customControlParent.SystemCode)
                customControlParentChain.Add(customControlParent)
                customControlParent = customControlParent.ParentControl
            End While
            customControlParentChain.Reverse()
            Return String.Join(" - ", customControlParentChain.Select(Function(pc) pc.Label))
        End Get
    End Property

    ''' <summary>
    ''' Falls back to the label when the tooltip is null or empty.
    ''' </summary>
    Public Function GetPreferredTooltip() As String
        If Not String.IsNullOrEmpty(Tooltip) Then
            Return Tooltip
        End If
        Return Label
    End Function

    ''' <summary>
    ''' Shared loader that fetches and tracks each control's service references.
    ''' ServiceReferenceCollection, the save and cancel overrides, and validation all use it.
    ''' </summary>
    Public Shared ReadOnly Property CustomControlServiceReferenceLoader As CustomControlServiceReferenceLoader

    ''' <summary>
    ''' The control's own ID also identifies it as a service function.
    ''' </summary>
    Public ReadOnly Property IServiceFunctionID As Guid Implements IServiceFunction.IServiceFunctionID
        Get
            Return CustomControlID
        End Get
    End Property

    Public Shared ReadOnly ServiceReferenceCollectionDescriptor As BusinessEntityPropertyDescriptor

    Public ReadOnly Property ServiceReferenceCollection As PersistedSequencedList(Of FunctionServiceReference) Implements IServiceFunction.ServiceReferenceCollection
        Get
            ' Only a FunctionCall field has service references, and they come from the loader. For
            ' other types a new empty list is returned on each call, so items added to it are not
            ' kept.
            Return If(ValueType = CustomControlValueTypeEnum.FunctionCall,
                      CustomControlServiceReferenceLoader.GetReferencedServices(Me, Nothing, Nothing),
                      New PersistedSequencedList(Of FunctionServiceReference))
        End Get
    End Property

    Public Shared ReadOnly NumberOutputFormatDescriptor As BusinessEntityPropertyDescriptor

    <BusinessEntityPropertyDescriptor(SqlDbType.Int)>
    Public Property NumberOutputFormat As IFunctionOutputFormat.NumberOutputFormatEnum Implements IFunctionOutputFormat.NumberOutputFormat
        Get
            Return m_NumberOutputFormat
        End Get
        Set(ByVal value As IFunctionOutputFormat.NumberOutputFormatEnum)
            If Not Object.Equals(m_NumberOutputFormat, value) Then
                m_NumberOutputFormat = value
                OnPropertyChanged(NumberOutputFormatDescriptor)
            End If
        End Set
    End Property
    Private m_NumberOutputFormat As IFunctionOutputFormat.NumberOutputFormatEnum

    Public Shared ReadOnly DateTimeFormatDescriptor As BusinessEntityPropertyDescriptor

    <BusinessEntityPropertyDescriptor(SqlDbType.Int)>
    Public Property DateTimeFormat As IFunctionOutputFormat.DateFormatPatternEnum Implements IFunctionOutputFormat.DateTimeFormat
        Get
            Return m_DateTimeFormat
        End Get
        Set(ByVal value As IFunctionOutputFormat.DateFormatPatternEnum)
            If Not Object.Equals(m_DateTimeFormat, value) Then
                m_DateTimeFormat = value
                OnPropertyChanged(DateTimeFormatDescriptor)
            End If
        End Set
    End Property
    Private m_DateTimeFormat As IFunctionOutputFormat.DateFormatPatternEnum

    Public Shared ReadOnly NumberScaleDescriptor As BusinessEntityPropertyDescriptor

    <BusinessEntityPropertyDescriptor(SqlDbType.Int, IsNullable:=True, MaxInteger:=4, MinInteger:=0)>
    Public Property NumberPrecision As Integer? Implements IFunctionOutputFormat.NumberPrecision
        Get
            ' GetValueOrDefault without an argument turns an unset precision into 0. This property
            ' therefore never returns Nothing, and an unset precision is saved as 0.
            Return m_NumberScale.GetValueOrDefault
        End Get
        Set(ByVal value As Integer?)
            ' The range 0..4 is checked, not clamped: the value is stored first and
            ' ValidateIntegerProperty then records any violation.
            If Not Object.Equals(m_NumberScale, value) Then
                m_NumberScale = value
                ValidateIntegerProperty(NumberScaleDescriptor, value)
                OnPropertyChanged(NumberScaleDescriptor)
            End If
        End Set
    End Property
    Private m_NumberScale As Integer?

    Public Shared ReadOnly MessageSubjectDescriptor As BusinessEntityPropertyDescriptor

    <BusinessEntityPropertyDescriptor(SqlDbType.Int, IsNullable:=True, MaxInteger:=4, MinInteger:=0)>
    Public Property MessageSubject As String Implements IServiceFunction.MessageSubject
        Get
            Return m_MessageSubject
        End Get
        Set(ByVal value As String)
            ' Non-empty subjects are trimmed before comparison, so ' Hello ' and 'Hello' count as
            ' the same value, and a subject of only spaces becomes an empty string.
            If Not String.IsNullOrEmpty(value) Then value = value.Trim()
            If Not String.Equals(m_MessageSubject, value) Then
                m_MessageSubject = value
                OnPropertyChanged(MessageSubjectDescriptor)
            End If
        End Set
    End Property
    Private m_MessageSubject As String

    Public Shared ReadOnly ServiceReferenceDatabaseTablePrimaryKeyDescriptor As BusinessEntityPropertyDescriptor

    Public Function GetValidFunctionInputTypes() As IEnumerable(Of Type) Implements IServiceFunction.GetValidFunctionInputTypes
        ' Input types depend only on the root region. Each non-region control asks its parent,
        ' climbing the tree until a Region answers. A region with an unrecognised system code
        ' throws NotImplementedException.
        If Me.ControlType <> CustomControlTypeEnum.Region Then
            Return Me.ParentControl.GetValidFunctionInputTypes()
        Else
            Dim toReturn As New List(Of Type)
            Select Case Me.SystemCode
                Case JOB_CUSTOM_CONTROL_REGION
                    toReturn.AddRange(Job.GetValidFunctionInputTypes())
                Case CLIENT_CUSTOM_CONTROL_REGION
                    toReturn.Add(GetType(Client))
                Case PERSON_CUSTOM_CONTROL_REGION
                    toReturn.Add(GetType(Person))
                Case SERVICE_PROVIDER_CUSTOM_CONTROL_REGION
                    toReturn.Add(GetType(ServiceProvider))
                Case CONTACT_WORKFLOW_CUSTOM_CONTROL_REGION
                    ' Contact-workflow functions accept both person and client workflow input
                    ' types, with duplicates removed.
                    toReturn.AddRange(PersonWorkflow.GetValidFunctionInputTypes().Union(
                                             ClientWorkflow.GetValidFunctionInputTypes()).Distinct)
                Case Else
                    Throw New NotImplementedException($"System Code ""{SystemCode}"" is not supported for Custom Functions.")
            End Select
            Return toReturn
        End If
    End Function
    Public Function GetValidMultipleUseFunctionInputTypes() As IEnumerable(Of Type) Implements IServiceFunction.GetValidMultipleUseFunctionInputTypes
        ' Climbs to the root region in the same way as GetValidFunctionInputTypes.
        If Me.ControlType <> CustomControlTypeEnum.Region Then
            Return Me.ParentControl.GetValidMultipleUseFunctionInputTypes()
        Else
            Dim toReturn As New List(Of Type)
            Select Case Me.SystemCode
                Case JOB_CUSTOM_CONTROL_REGION
                    toReturn.AddRange(Job.GetValidMultipleUseFunctionInputTypes())
                Case CLIENT_CUSTOM_CONTROL_REGION, PERSON_CUSTOM_CONTROL_REGION, SERVICE_PROVIDER_CUSTOM_CONTROL_REGION
                    'No reference to Multiple-use Functions for these system objects.
                Case CONTACT_WORKFLOW_CUSTOM_CONTROL_REGION
                    toReturn.AddRange(PersonWorkflow.GetValidMultipleUseFunctionInputTypes().Union(
                                             ClientWorkflow.GetValidMultipleUseFunctionInputTypes()).Distinct)
                Case Else
                    Throw New NotImplementedException($"System Code ""{SystemCode}"" is not supported for Custom Functions.")
            End Select
            Return toReturn
        End If
    End Function

    ''' <summary>
    ''' Only a function-call field holds a function (see [Function]), so only there can it be changed.
    ''' </summary>
    Public Function CanChangeFunction() As Boolean Implements IServiceFunction.CanChangeFunction
        Return ValueType = CustomControlValueTypeEnum.FunctionCall
    End Function

    ''' <summary>
    ''' These four methods tell the shared service-reference code where this control's references
    ''' are stored: the CustomControlService table, linked to the control through
    ''' CustomControlIDDescriptor.
    ''' </summary>
    Public Function GetServiceReferenceDatabaseTableServiceIdBepd() As BusinessEntityPropertyDescriptor Implements IServiceFunction.GetServiceReferenceDatabaseTableServiceIdBepd
        Return ServiceReferenceCollectionDescriptor
    End Function

    Public Function GetServiceReferenceDatabaseTableName() As String Implements IServiceFunction.GetServiceReferenceDatabaseTableName
        Return CUSTOM_CONTROL_SERVICE_DATABASE_TABLE
    End Function

    Public Function GetServiceReferenceDatabaseTableParentObjectIdBepd() As BusinessEntityPropertyDescriptor Implements IServiceFunction.GetServiceReferenceDatabaseTableParentObjectIdBepd
        Return CustomControlIDDescriptor
    End Function

    Public Function GetServiceReferenceDatabaseTablePrimaryKeyBepd() As BusinessEntityPropertyDescriptor Implements IServiceFunction.GetServiceReferenceDatabaseTablePrimaryKeyBepd
        Return ServiceReferenceDatabaseTablePrimaryKeyDescriptor
    End Function

    Public Function GetNumberPrecisionError() As String Implements IFunctionOutputFormat.GetNumberPrecisionError
        ' Reads the error recorded for NumberPrecision through the entity's default indexer, keyed
        ' by the descriptor's name.
        Return Me(NumberScaleDescriptor.Name)
    End Function

    Public Function GetMessageSubjectError() As String Implements IServiceFunction.GetMessageSubjectError
        Return Me(MessageSubjectDescriptor.Name)
    End Function
#End Region
#End Region

#Region "Methods"
    Public Function GetReturnType() As Type Implements IFunctionOutputFormat.GetReturnType
        ' Gives the non-nullable type of the field's value; GetReturnDataType gives the nullable
        ' forms. A FunctionCall field reports its function's return type, or Nothing when no
        ' function is set.
        Select Case Me.ValueType
            Case CustomControlValueTypeEnum.Date,
                 CustomControlValueTypeEnum.DateAndTime
                Return GetType(DateTime)
            Case CustomControlValueTypeEnum.FunctionCall
                Return Me.[Function]?.ReturnType
            Case CustomControlValueTypeEnum.Number,
                CustomControlValueTypeEnum.Currency
                Return GetType(Decimal)
            Case CustomControlValueTypeEnum.Text,
                 CustomControlValueTypeEnum.Email,
                 CustomControlValueTypeEnum.Url,
                 CustomControlValueTypeEnum.UncPath
                Return GetType(String)
            Case Else
                Throw New NotImplementedException($"CustomControlValueTypeEnum value {Me.ValueType.ToString()} not implemented.")
        End Select
    End Function

    Public Overrides Function GetAlias() As String
        Return Label
    End Function

    ''' <summary>
    ''' Each region getter keeps its result in a Static local of a Shared function, shared by all
    ''' callers for the life of the process. The connection and transaction are used only until a
    ''' lookup succeeds, and later calls return the cached control without touching the database.
    ''' </summary>
    Public Shared Function GetClientCustomControlRegion(Optional sqlConn As SqlClient.SqlConnection = Nothing, Optional sqlTrans As SqlClient.SqlTransaction = Nothing) As CustomControl
        Static toReturn As CustomControl
        If toReturn Is Nothing Then toReturn = GetCustomControlBySystemCode(CLIENT_CUSTOM_CONTROL_REGION, sqlConn, sqlTrans)
        Return toReturn
    End Function

    Public Shared Function GetPersonCustomControlRegion(Optional sqlConn As SqlClient.SqlConnection = Nothing, Optional sqlTrans As SqlClient.SqlTransaction = Nothing) As CustomControl
        Static toReturn As CustomControl
        If toReturn Is Nothing Then toReturn = GetCustomControlBySystemCode(PERSON_CUSTOM_CONTROL_REGION, sqlConn, sqlTrans)
        Return toReturn
    End Function

    Public Shared Function GetContactWorkflowCustomControlRegion(Optional sqlConn As SqlClient.SqlConnection = Nothing, Optional sqlTrans As SqlClient.SqlTransaction = Nothing) As CustomControl
        Static toReturn As CustomControl
        If toReturn Is Nothing Then toReturn = GetCustomControlBySystemCode(CONTACT_WORKFLOW_CUSTOM_CONTROL_REGION, sqlConn, sqlTrans)
        Return toReturn
    End Function

    Public Shared Function GetJobCustomControlRegion(Optional sqlConn As SqlClient.SqlConnection = Nothing, Optional sqlTrans As SqlClient.SqlTransaction = Nothing) As CustomControl
        Static toReturn As CustomControl
        If toReturn Is Nothing Then toReturn = GetCustomControlBySystemCode(JOB_CUSTOM_CONTROL_REGION, sqlConn, sqlTrans)
        Return toReturn
    End Function

    Public Shared Function GetServiceProviderCustomControlRegion(Optional sqlConn As SqlClient.SqlConnection = Nothing, Optional sqlTrans As SqlClient.SqlTransaction = Nothing) As CustomControl
        Static toReturn As CustomControl
        If toReturn Is Nothing Then toReturn = GetCustomControlBySystemCode(SERVICE_PROVIDER_CUSTOM_CONTROL_REGION, sqlConn, sqlTrans)
        Return toReturn
    End Function

    Public Function GetReturnDataType() As Type
        ' Like GetReturnType, but gives nullable Decimal and Date so that an empty field can be
        ' represented.
        Select Case Me.ValueType
            Case CustomControlValueTypeEnum.Number,
                 CustomControlValueTypeEnum.Currency
                Return GetType(Decimal?)
            Case CustomControlValueTypeEnum.Date,
                 CustomControlValueTypeEnum.DateAndTime
                Return GetType(Date?)
            Case CustomControlValueTypeEnum.FunctionCall
                Return Me.[Function]?.ReturnType
            Case CustomControlValueTypeEnum.Text,
                 CustomControlValueTypeEnum.Email,
                 CustomControlValueTypeEnum.Url,
                 CustomControlValueTypeEnum.UncPath
                Return GetType(String)
            Case Else
                Throw New NotImplementedException("CustomControlValueTypeEnum does not implemented ValueType")
        End Select
    End Function

    Public Function GetDecimalFormat() As String
        ' Standard numeric format string for the field's scale, for example 'N2' for Currency and
        ' 'N0' for Text.
        Return $"N{Scale.ToString()}"
    End Function

    Public Function IsActiveRecurisvely() As Boolean
        ' True only when this control and every ancestor up to the root are active. The recursion
        ' stops at the first inactive control.
        If Not Me.Active Then
            Return False
        End If

        Dim parent = Me.ParentControl
        Return parent Is Nothing OrElse parent.IsActiveRecurisvely()
    End Function

    Public Function IsSystemType() As Boolean
        ' Tests the loaded system code in the backing field; a non-empty code marks a built-in
        ' control.
        Return Not String.IsNullOrEmpty(Me.m_SystemCode)
    End Function

    Public Function GetAllChildCustomFields() As IEnumerable(Of CustomControl)
        ' Depth-first walk: this control first, then each child's subtree in Sequence order,
        ' keeping only Field nodes. Example: a region with one tab page holding fields A and B
        ' yields A, B; the region and the page are dropped because they are not fields.
        Return (New CustomControl() {Me}).Union(Me.ChildControls.OrderBy(Function(chc) chc.Sequence).SelectMany(Function(chc) chc.GetAllChildCustomFields())).Where(Function(chc) chc.ControlType = CustomControl.CustomControlTypeEnum.Field)
    End Function


#Region "Custom Control Region Sub Field Editing"
    Public Sub AddItemToDataSource(ByVal item As String)
        ' The list is created on first use, and each edit raises a DataSource change so the editor
        ' refreshes. The remove and change methods let the list throw on an out-of-range index.
        Me.DataSourceInternal.Add(item)
        OnPropertyChanged(DataSourceDescriptor)
    End Sub

    Public Sub RemoveItemFromDataSourceAtIndex(ByVal index As Integer)
        Me.DataSourceInternal.RemoveAt(index)
        OnPropertyChanged(DataSourceDescriptor)
    End Sub

    Public Sub ChangeItemInDataSourceAtIntex(ByVal index As Integer, ByVal item As String)
        Me.DataSourceInternal(index) = item
        OnPropertyChanged(DataSourceDescriptor)
    End Sub
#End Region

#Region "Custom Control Editor support methods"
    Public Function AddTabPage() As CustomControl
        ' Called on a region, the new page goes into the region's TabControl child. That tab
        ' control is created on first use, labelled '[Tabs]' and attached through ParentControl.
        If Me.ControlType = CustomControlTypeEnum.Region Then
            Dim parentTabControl = Me.ChildControls.FirstOrDefault(Function(cc) cc.ControlType = CustomControlTypeEnum.TabControl)

            If parentTabControl Is Nothing Then
                parentTabControl = New CustomControl(CustomControlTypeEnum.TabControl) With {.Label = "[Tabs]"}
                parentTabControl.ParentControl = Me
            End If

            Return parentTabControl.AddTabPage()
        End If

        ' From any other node the call climbs the parent chain until it reaches a TabControl or a
        ' Region. Example: called on a field in a group box on a tab page, it climbs from the
        ' field to the group box, then the tab page, and the tab control then creates a sibling
        ' page.
        If Me.ControlType = CustomControlTypeEnum.TabControl Then
            Return New CustomControl(CustomControlTypeEnum.TabPage) With {.Label = "[Tab Page]", .ParentControl = Me}
        Else
            Return Me.ParentControl.AddTabPage()
        End If

    End Function

    Public Function AddGroupBox() As CustomControl
        ' Fields and tab controls cannot hold group boxes, so the request passes to the parent; a
        ' tab control's parent is its region. Any other control makes the new box its own last
        ' child.
        If Me.ControlType = CustomControlTypeEnum.Field Or Me.ControlType = CustomControlTypeEnum.TabControl Then
            Return Me.ParentControl.AddGroupBox
        End If

        Return New CustomControl(CustomControlTypeEnum.GroupBox) With {.Label = "[Group Box]", .ParentControl = Me}
    End Function

    Public Function AddField() As CustomControl
        ' Routed the same way as AddGroupBox, so a field added from a field becomes its sibling.
        If Me.ControlType = CustomControlTypeEnum.Field Or Me.ControlType = CustomControlTypeEnum.TabControl Then
            Return Me.ParentControl.AddField
        End If

        Return New CustomControl(CustomControlTypeEnum.Field) With {.Label = "[Field]", .ParentControl = Me}
    End Function

#Region "Editor Hierarchy Navigation"
    ''' <summary>
    ''' Moves the control one step up in display order. It swaps with the previous sibling when
    ''' there is one; if it is already the first child, it becomes the last child of the parent's
    ''' previous sibling. At the very top nothing happens.
    ''' </summary>
    Public Sub MoveUp()
        Dim previousControl = Me.GetPreviousControl()
        If previousControl IsNot Nothing Then
            Me.SwapPositionWithSibling(previousControl)
        Else
            Dim previousParent = Me.GetPreviousParent
            If previousParent IsNot Nothing Then
                Me.SetParentControl(previousParent)
            End If
        End If
    End Sub

    ''' <summary>
    ''' Mirror of MoveUp. The control swaps with the next sibling, or, when it is the last child, it
    ''' is inserted at index 0 of the parent's next sibling.
    ''' </summary>
    Public Sub MoveDown()
        Dim nextControl = Me.GetNextControl()
        If nextControl IsNot Nothing Then
            Me.SwapPositionWithSibling(nextControl)
        Else
            Dim nextParent = Me.GetNextParent
            If nextParent IsNot Nothing Then
                Me.SetParentControl(nextParent, insertAtIndex:=0)
            End If
        End If
    End Sub

    ''' <summary>
    ''' Moves the control into its next sibling as that sibling's last child, unless the sibling is
    ''' a Field. A tab control is entered through its first tab page. Example: a field followed by
    ''' group box G becomes G's last child.
    ''' </summary>
    Public Sub MoveIn()
        Dim nextControl = Me.GetNextControl()
        If nextControl IsNot Nothing AndAlso nextControl.ControlType <> CustomControlTypeEnum.Field Then
            If nextControl.ControlType = CustomControlTypeEnum.TabControl Then nextControl = nextControl.ChildControls.First
            Me.ParentControl = nextControl
        End If
    End Sub

    Public Sub MoveOut()
        ' Moves the control out one level, to just before its former parent, because inserting at
        ' the parent's Sequence pushes the parent down one place. Example: with the parent at
        ' Sequence 2 in the grandparent, this control takes index 2 and the parent moves to 3.
        ' When the parent is a tab page, the tab control level is skipped and its Sequence is used
        ' instead.
        Dim grandparent = Me.GetGrandparent()
        If grandparent IsNot Nothing Then
            Dim parent As CustomControl = Me.ParentControl
            Dim insertAtIndex As Integer = parent.Sequence
            If parent.ControlType = CustomControlTypeEnum.TabPage Then
                insertAtIndex = parent.ParentControl.Sequence
            End If
            Me.SetParentControl(grandparent, insertAtIndex)
        End If
    End Sub

    Public Function IsHierarchyActive() As Boolean
        ' Gives the same result as IsActiveRecurisvely.
        Return Me.Active And
               (Me.ParentControl Is Nothing OrElse Me.ParentControl.IsHierarchyActive)
    End Function

    Private Shared Function GetCustomControlBySystemCode(ByVal systemCode As String, ByVal sqlConn As SqlClient.SqlConnection, Optional sqlTrans As SqlClient.SqlTransaction = Nothing) As CustomControl
        ' When the caller passes no connection, a new one is opened here, used to repeat the
        ' lookup and then disposed.
        If sqlConn Is Nothing Then
            Using sqlConnection = Connectivity.GetSqlConnection
                sqlConnection.Open()
                Return GetCustomControlBySystemCode(systemCode, sqlConnection)
            End Using
        End If

        ' Loads all controls and requires exactly one with the given code; Single throws when none
        ' or several match.
        Return (Load(sqlConn, sqlTrans).Single(Function(cc) cc.SystemCode = systemCode))
    End Function

    Private Function GetPreviousParent() As CustomControl
        ' The parent's previous sibling. MoveUp uses it when this control is already first.
        Return If(Me.ParentControl Is Nothing, Nothing, Me.ParentControl.GetPreviousControl)
    End Function

    Private Function GetPreviousControl() As CustomControl
        If Me.ParentControl Is Nothing Then Return Nothing
        Dim parentChildControls = Me.ParentControl.ChildControlsInternal
        ' For the first child, IndexOf minus one is -1, and ElementAtOrDefault returns Nothing for
        ' it. MoveUp and the permission check read that Nothing as 'no previous control'.
        Return parentChildControls.ElementAtOrDefault(parentChildControls.IndexOf(Me) - 1)
    End Function

    Private Function GetNextParent() As CustomControl
        Return If(Me.ParentControl Is Nothing, Nothing, Me.ParentControl.GetNextControl)
    End Function

    Private Function GetNextControl() As CustomControl
        If Me.ParentControl Is Nothing Then Return Nothing
        Dim parentChildControls = Me.ParentControl.ChildControlsInternal
        ' For the last child, an index one past the end likewise gives Nothing.
        Return parentChildControls.ElementAtOrDefault(parentChildControls.IndexOf(Me) + 1)
    End Function

    Private Function GetGrandparent() As CustomControl
        If Me.ParentControl Is Nothing Then Return Nothing
        Dim parentParent = Me.ParentControl.ParentControl
        ' A tab page's parent is a tab control. The grandparent used by MoveOut therefore skips
        ' that level and returns the container above it.
        If parentParent IsNot Nothing AndAlso parentParent.ControlType = CustomControlTypeEnum.TabControl Then parentParent = parentParent.ParentControl
        Return parentParent
    End Function

    Private Sub SwapPositionWithSibling(ByVal sibling As CustomControl)
        ' Exchanges the two entries in the parent's list, then renumbers every child so that
        ' Sequence matches the new index. Example: with children A(0) and B(1), swapping B with A
        ' gives B(0) and A(1).
        Dim parentChildControls = Me.ParentControl.ChildControlsInternal
        Dim indexOfMe As Integer = parentChildControls.IndexOf(Me)
        Dim indexOfSibling = parentChildControls.IndexOf(sibling)
        parentChildControls(indexOfMe) = parentChildControls(indexOfSibling)
        parentChildControls(indexOfSibling) = Me
        Me.ParentControl.ResequenceChildren()
    End Sub

    ''' <summary>
    ''' The one place where the parent link and both parents' child lists change together. The
    ''' control is removed from the old list, which is renumbered; it is then inserted at the given
    ''' index or appended, and the new list is renumbered. Assigning an equal parent does nothing.
    ''' </summary>
    Private Sub SetParentControl(ByVal newParent As CustomControl, Optional ByVal insertAtIndex As Integer? = Nothing)
        If Not Object.Equals(m_ParentControl, newParent) Then
            'Remove from current location, if there.
            If m_ParentControl IsNot Nothing Then
                m_ParentControl.ChildControlsInternal.Remove(Me)
                m_ParentControl.ResequenceChildren()
            End If

            m_ParentControl = newParent

            'Insert in new location.
            If m_ParentControl IsNot Nothing Then
                If insertAtIndex.HasValue Then
                    m_ParentControl.ChildControlsInternal.Insert(insertAtIndex.Value, Me)
                Else
                    m_ParentControl.ChildControlsInternal.Add(Me)
                End If
                m_ParentControl.ResequenceChildren()
            End If

            OnPropertyChanged(ParentControlDescriptor)
        End If
    End Sub

    Private Sub ResequenceChildren()
        ' Skipped while loading or reloading, so the Sequence values read from the database
        ' survive until EndLoadEntityInternal sorts the children by them. Otherwise the order in
        ' which Load attaches children would overwrite the stored order.
        If IsLoading Or IsReloading Then Return
        ' Sequence becomes the child's zero-based position in the list.
        Me.ChildControlsInternal.ForEachWithIndex(Sub(cc, index) cc.Sequence = index)
    End Sub
#End Region
#End Region

#Region "ServiceReference relationship methods"
    Private Function ServiceReferencesHasBeenLoaded() As Boolean
        ' Service references are handled only when the loader already holds them for this control
        ' and the function reference is persisted. And evaluates both checks.
        Return CustomControlServiceReferenceLoader.HasReferenceBeenLoaded(Me) And Me.IsPropertyPersisted(FunctionToCallDescriptor)
    End Function
#End Region

#Region "Persitence Methods"
    ''' <summary>
    ''' Serialises the drop-down items as XML for the nvarchar(max) DataSource column. Nothing stays
    ''' Nothing and is saved as NULL.
    ''' </summary>
    Private Shared Function ConvertDataSourceToXml(dataSource As List(Of String)) As String
        If dataSource Is Nothing Then Return Nothing
        Dim xmlSerialiser As New XmlSerializer(GetType(List(Of String)))
        Using stringWriter As New IO.StringWriter()
            xmlSerialiser.Serialize(stringWriter, dataSource)
            Return stringWriter.ToString()
        End Using
    End Function

    Private Shared Function ConvertXmlToDataSource(xmlString As String) As List(Of String)
        ' NULL or empty column text gives Nothing, so the list is created empty again on first
        ' use.
        If String.IsNullOrEmpty(xmlString) Then Return Nothing
        Dim xmlSerialiser As New XmlSerializer(GetType(List(Of String)))

        Using stringReader As New IO.StringReader(xmlString)
            ' While reading, DTDs are rejected and no external resources are resolved.
            Using xmlReader = System.Xml.XmlReader.Create(stringReader, New System.Xml.XmlReaderSettings With {.DtdProcessing = System.Xml.DtdProcessing.Prohibit, .XmlResolver = Nothing})
                Return xmlSerialiser.Deserialize(xmlReader)
            End Using
        End Using
    End Function

    Protected Overrides Sub EndSaveEntityInternal()
        MyBase.EndSaveEntityInternal()

        ' The commit and cancel steps are passed on to the service references only when those
        ' references were loaded for this control.
        If Me.ServiceReferencesHasBeenLoaded() Then
            ServiceReferenceCollection.EndSaveEntities()
        End If
    End Sub

    Protected Overrides Sub CancelSaveEntityInternal()
        MyBase.CancelSaveEntityInternal()

        If Me.ServiceReferencesHasBeenLoaded() Then
            ServiceReferenceCollection.CancelSaveEntities()
        End If
    End Sub

    Protected Overrides Sub EndLoadEntityInternal()
        MyBase.EndLoadEntityInternal()

        'Resequence children.
        Me.ChildControlsInternal.OrderBy(Function(cc) cc.Sequence) _
                                .ToList() _
                                .ForEachWithIndex(Sub(cc, index) Me.ChildControlsInternal(index) = cc)
        ' Sorting works on a ToList snapshot, so the collection can be overwritten by index while
        ' the snapshot is iterated. Example: children stored with Sequence 5 and 2 are put in the
        ' order 2, then 5; ResequenceChildren then renumbers them 0 and 1 unless the entity still
        ' counts as loading.
        Me.ResequenceChildren()
    End Sub

    Protected Overrides ReadOnly Property DatabaseTableName As String
        Get
            Return CUSTOM_CONTROL_DATABASE_TABLE
        End Get
    End Property


    Private Shared Function GetLoadBuilder() As SqlLoadBuilderWithContext(Of CustomControl)
        ' Maps each column straight onto a backing field, so loading bypasses setter clamping,
        ' validation and change notifications. ParentControl is not read here: Load links parents
        ' in a second pass once every control exists. The copy target is kept only as an ID until
        ' Load resolves it.
        Dim toReturn = CustomisableControl.GetLoadBuilder(Of CustomControl)
        toReturn.DatabaseTable = CUSTOM_CONTROL_DATABASE_TABLE
        ' New entities come from the private parameterless constructor, which sets no
        ' type-specific defaults. The GUID key column becomes Element1 of the data key.
        toReturn.GetAndSetEntityFactory(Of Guid)(Function() New CustomControl(), True) _
                .AddDataKeyElement(CustomControlIDDescriptor, Sub(dk As DataKey(Of Guid), val As DataKeyElement(Of Guid)) dk.Element1 = val)

        toReturn.AddColumn(SystemCodeDescriptor, Sub(cc As CustomControl, valueFromDatabase As String) cc.m_SystemCode = valueFromDatabase)
        toReturn.AddColumn(SequenceDescriptor, Sub(cc As CustomControl, valueFromDatabase As Integer) cc.m_Sequence = valueFromDatabase)
        toReturn.AddColumn(ActiveDescriptor, Sub(cc As CustomControl, valueFromDatabase As Boolean) cc.m_Active = valueFromDatabase)
        toReturn.AddColumn(ControlTypeDescriptor, Sub(cc As CustomControl, valueFromDatabase As CustomControlTypeEnum) cc.m_ControlType = valueFromDatabase)
        toReturn.AddColumn(ColumnsDescriptor, Sub(cc As CustomControl, valueFromDatabase As Integer?) cc.m_Columns = valueFromDatabase)
        toReturn.AddColumn(ColumnSpanDescriptor, Sub(cc As CustomControl, valueFromDatabase As Integer?) cc.m_ColumnSpan = valueFromDatabase)
        toReturn.AddColumn(RowSpanDescriptor, Sub(cc As CustomControl, valueFromDatabase As Integer?) cc.m_RowSpan = valueFromDatabase)
        toReturn.AddColumn(ValueTypeDescriptor, Sub(cc As CustomControl, valueFromDatabase As Integer?) cc.m_ValueType = CType(valueFromDatabase, CustomControlValueTypeEnum?))
        toReturn.AddColumn(StyleDescriptor, Sub(cc As CustomControl, valueFromDatabase As Integer?) cc.m_Style = CType(valueFromDatabase, CustomControlStyleEnum?))
        toReturn.AddColumn(DataSourceDescriptor, Sub(cc As CustomControl, valueFromDatabase As String) cc.m_DataSource = ConvertXmlToDataSource(valueFromDatabase))
        toReturn.AddColumn(CopyToNewSubJobDescriptor, Sub(cc As CustomControl, valueFromDatabase As Boolean?) cc.m_CopyToNewSubJob = valueFromDatabase)
        toReturn.AddColumn(CustomFunctionIDDescriptor, Sub(cc As CustomControl, valueFromDatabase As Guid?) cc.m_CustomFunctionID = valueFromDatabase)
        toReturn.AddColumn(SystemFunctionIDDescriptor, Sub(cc As CustomControl, valueFromDatabase As String) cc.m_SystemFunctionID = valueFromDatabase)
        toReturn.AddColumn(SendToClientPortalDescriptor, Sub(cc As CustomControl, valueFromDatabase As Boolean) cc.m_SendToClientPortal = valueFromDatabase)
        toReturn.AddColumn(ShouldCopyToConvertedJobDescriptor, Sub(cc As CustomControl, valueFromDatabase As Boolean) cc.m_ShouldCopyToConvertedJob = valueFromDatabase)
        toReturn.AddColumn(CopyToConvertedJobCustomControlDescriptor, Sub(cc As CustomControl, valueFromDatabase As Guid?) cc.m_CopyToConvertedJobCustomControlID = valueFromDatabase)
        toReturn.AddColumn(NumberScaleDescriptor, Sub(cc As CustomControl, valueFromDatabase As Integer?) cc.m_NumberScale = valueFromDatabase)
        toReturn.AddColumn(ShowInJobControlDescriptor, Sub(cc As CustomControl, valueFromDatabase As Boolean) cc.m_ShowInJobControl = valueFromDatabase)
        toReturn.AddColumn(NumberOutputFormatDescriptor, Sub(cc As CustomControl, valueFromDatabase As Integer) cc.m_NumberOutputFormat = CType(valueFromDatabase, IFunctionOutputFormat.NumberOutputFormatEnum))
        toReturn.AddColumn(DateTimeFormatDescriptor, Sub(cc As CustomControl, valueFromDatabase As Integer) cc.m_DateTimeFormat = CType(valueFromDatabase, IFunctionOutputFormat.DateFormatPatternEnum))
        toReturn.AddColumn(MessageSubjectDescriptor, Sub(cc As CustomControl, valueFromDatabase As String) cc.m_MessageSubject = valueFromDatabase)

        Return toReturn.GetSelf()
    End Function

    Protected Overrides Function GetSaveBuilder() As SqlBuilder
        ' Nullable settings are written from their backing fields, so unset values stay NULL
        ' instead of being saved as the property defaults.
        Dim toReturn = MyBase.GetSaveBuilder()
        toReturn.AddColumn(CustomControlIDDescriptor, Me.CustomControlID).IsPrimaryKeyColumn = True
        ' A root control saves Guid.Empty, which SaveGuidEmptyAsNull writes as NULL.
        toReturn.AddColumn(ParentControlDescriptor, If(Me.ParentControl Is Nothing, Guid.Empty, Me.ParentControl.CustomControlID)).SaveGuidEmptyAsNull = True
        toReturn.AddColumn(SystemCodeDescriptor, Me.SystemCode)
        toReturn.AddColumn(SequenceDescriptor, Me.Sequence)
        toReturn.AddColumn(ActiveDescriptor, Me.Active)
        toReturn.AddColumn(ControlTypeDescriptor, Me.m_ControlType)
        toReturn.AddColumn(ColumnsDescriptor, Me.m_Columns)
        toReturn.AddColumn(ColumnSpanDescriptor, Me.m_ColumnSpan)
        toReturn.AddColumn(RowSpanDescriptor, Me.m_RowSpan)
        toReturn.AddColumn(ValueTypeDescriptor, Me.m_ValueType)
        toReturn.AddColumn(StyleDescriptor, Me.m_Style)
        toReturn.AddColumn(DataSourceDescriptor, ConvertDataSourceToXml(m_DataSource))
        toReturn.AddColumn(CopyToNewSubJobDescriptor, Me.m_CopyToNewSubJob)
        toReturn.AddColumn(SystemFunctionIDDescriptor, Me.SystemFunctionID).SaveStringEmptyOrWhiteSpaceAsNull = True
        toReturn.AddColumn(CustomFunctionIDDescriptor, Me.CustomFunctionID)
        toReturn.AddColumn(SendToClientPortalDescriptor, Me.SendToClientPortal)
        toReturn.AddColumn(ShouldCopyToConvertedJobDescriptor, Me.ShouldCopyToConvertedJob)
        toReturn.AddColumn(NumberScaleDescriptor, Me.NumberPrecision)
        toReturn.AddColumn(ShowInJobControlDescriptor, Me.ShowInJobControl)
        toReturn.AddColumn(NumberOutputFormatDescriptor, Me.m_NumberOutputFormat)
        toReturn.AddColumn(DateTimeFormatDescriptor, Me.m_DateTimeFormat)
        toReturn.AddColumn(MessageSubjectDescriptor, Me.MessageSubject)
        ' The copy target is saved only while ShouldCopyToConvertedJob is set. Otherwise an empty
        ' GUID is written as NULL, so clearing the flag drops the stored link.
        toReturn.AddColumn(CopyToConvertedJobCustomControlDescriptor, If(Me.ShouldCopyToConvertedJob And Me.CopyToConvertedJobCustomControl IsNot Nothing, Me.CopyToConvertedJobCustomControl.CustomControlID, New Guid)).SaveGuidEmptyAsNull = True

        Return toReturn.GetSelf
    End Function

    Public Overloads Shared Function Load(ByVal sqlConn As SqlClient.SqlConnection, Optional sqlTrans As SqlClient.SqlTransaction = Nothing) As List(Of CustomControl)
        ' A Static local in a Shared function, so one preventer serves all callers. When the lock
        ' cannot be taken (sec is Nothing), the controls already held by DataContext are returned
        ' instead of starting another load.
        Static sep As New SimultanousExecutionPreventer(Nothing)
        Dim toReturn As List(Of CustomControl) = Nothing

        Using sec = sep.TryTakeLock(Threading.Thread.CurrentThread.ManagedThreadId)
            If sec Is Nothing Then
                Return DataContext.GetEntities(Of CustomControl)()
            End If

            Dim loadBuilder = GetLoadBuilder()
            ' EndLoadData is turned off for this first pass. The second builder is configured with
            ' EndLoadEntity = True, so end-of-load work runs only after the parents have been
            ' linked.
            loadBuilder.EndLoadData = False
            toReturn = loadBuilder.Load(sqlConn, sqlTrans)
            ' The dictionary lets both the copy-target lookup and the second pass find controls by
            ' ID; ToDictionary throws if two rows share an ID.
            Dim toReturnDic = toReturn.ToDictionary(Function(i) i.CustomControlID)

            ' After Custome Control Regions are loaded, load the CopyToConvertedJobCustomControl
            toReturn.Where(Function(li) li.m_CopyToConvertedJobCustomControlID.HasValue).ToList().ForEach(Sub(li) li.CopyToConvertedJobCustomControl = toReturnDic(li.m_CopyToConvertedJobCustomControlID.Value))

            ' Second pass over the same table. Instead of creating entities, it maps each row's ID
            ' to the instance already loaded and sets ParentControl, which appends the child to
            ' its parent's list. Resequencing is skipped while loading, so each list can then be
            ' sorted by its stored Sequence.
            Dim childLoadBuilder = New NewOnSiteSqlLoadBuilder(Of CustomControl) With {
                                    .BeginLoadEntity = False,
                                    .EndLoadEntity = True,
                                    .SqlTable = CUSTOM_CONTROL_DATABASE_TABLE
                                }
            childLoadBuilder.SetBusinessEntityConstructorFunction(CustomControlIDDescriptor, Function(valueFromDatabase As Guid) toReturnDic(valueFromDatabase))
            childLoadBuilder.AddColumn(ParentControlDescriptor, Sub(cc As CustomControl, valueFromDatabase As Guid?) cc.ParentControl = toReturnDic.GetValueOrDefault(valueFromDatabase))

            childLoadBuilder.Load(sqlConn, sqlTrans)
        End Using

        Return toReturn
    End Function

    Protected Overrides Function SaveAntecedences(sqlConn As SqlClient.SqlConnection, Optional sqlTrans As SqlClient.SqlTransaction = Nothing) As Integer
        ' Referenced controls are saved before this one, so their rows exist when this row points
        ' to them by ID.
        Dim savedItems = MyBase.SaveAntecedences(sqlConn, sqlTrans)

        If Me.m_ParentControl IsNot Nothing Then savedItems += Me.m_ParentControl.SaveEntity(sqlConn, sqlTrans)
        If Me.CopyToConvertedJobCustomControl IsNot Nothing Then savedItems += Me.m_CopyToConvertedJobCustomControl.SaveEntity(sqlConn, sqlTrans)

        Return savedItems
    End Function

    Protected Overrides Function SaveDependencies(sqlConn As SqlClient.SqlConnection, Optional sqlTrans As SqlClient.SqlTransaction = Nothing) As Integer
        Dim savedItems = MyBase.SaveDependencies(sqlConn, sqlTrans)

        ' Service references depend on this row, so they are saved after it, and only when they
        ' were loaded.
        If Me.ServiceReferencesHasBeenLoaded Then
            Dim services = CustomControlServiceReferenceLoader.GetReferencedServices(Me, Nothing, Nothing)
            savedItems += OnSiteBusinessEntityBaseWithSavePattern.Save(services, sqlConn, sqlTrans)
        End If

        Return savedItems
    End Function

    Protected Overrides Function SaveDeleted(sqlConn As SqlClient.SqlConnection, Optional sqlTrans As SqlClient.SqlTransaction = Nothing) As Integer
        ' Deletion is refused while templates, mappings, other controls, function expressions or
        ' report columns still refer to this control.
        If IsUsed(sqlConn, sqlTrans) Then
            Throw New InvalidOperationException("Custom Control can not be removed while still in use.")
        End If

        Dim savedItems As Integer = 0
        ' Loading and clearing the references, then saving the emptied list, removes the control's
        ' service references before its own row.
        Dim services = CustomControlServiceReferenceLoader.GetReferencedServices(Me, sqlConn, sqlTrans)
        services.Clear()

        ' Deletion order: service references first, then stored values and permissions, then the
        ' control's own row.
        Return savedItems +
               OnSiteBusinessEntityBaseWithSavePattern.Save(services, sqlConn, sqlTrans) +
               RemoveValuesAndPermissions(Me, sqlConn, sqlTrans) +
               MyBase.SaveDeleted(sqlConn, sqlTrans)
    End Function

    Protected Shared Function RemoveValuesAndPermissions(customControlToDelete As CustomControl, sqlConn As SqlClient.SqlConnection, Optional sqlTrans As SqlClient.SqlTransaction = Nothing) As Integer
        Dim sqlSB As New StringBuilder(1024)
        Dim customControlParameter = DataHelperModule.CreateNewSqlParameter(CustomControlIDDescriptor, Nothing, Nothing)
        customControlParameter.Value = customControlToDelete.CustomControlID

        ' The statements are written with placeholders. The placeholders are replaced below by
        ' table names, column names and the parameter name, and the statements then run as one
        ' batch.
        sqlSB.AppendLine("DELETE from <ClientTableName>          WHERE <CustomControlValueColumnName> = <CustomControlName>;")
        sqlSB.AppendLine("DELETE from <ClientWorkflowTableName>  WHERE <CustomControlValueColumnName> = <CustomControlName>;")
        sqlSB.AppendLine("DELETE from <JobTableName>             WHERE <CustomControlValueColumnName> = <CustomControlName>;")
        sqlSB.AppendLine("DELETE from <PersonTableName>          WHERE <CustomControlValueColumnName> = <CustomControlName>;")
        sqlSB.AppendLine("DELETE from <PersonWorkflowTableName>  WHERE <CustomControlValueColumnName> = <CustomControlName>;")
        sqlSB.AppendLine("DELETE from <ServiceProviderTableName> WHERE <CustomControlValueColumnName> = <CustomControlName>;")
        ' Permission rows match when the ID's text appears anywhere in the permission column, not
        ' only when the column equals it.
        sqlSB.AppendLine("DELETE from <PermissionGroupPermissionTable>     WHERE <CustomControlPermissionColumnName> LIKE '%' + '<CustomControlIDAsString>' + '%';")
        sqlSB.AppendLine("DELETE from <UserPermissionGroupPermissionTable> WHERE <CustomControlPermissionColumnName> LIKE '%' + '<CustomControlIDAsString>' + '%'")
        sqlSB.AppendLine("DELETE FROM <StoredFilterCollectionItem> WHERE <ItemIdentifier> = <CustomControlName>")
        sqlSB.AppendLine("DELETE FROM <StoredSearchFilterExpressionCollectionItem> WHERE <SecondaryIdentifier> = <CustomControlName>")

        ' Equality matches use the ID parameter; the ID's text form is inlined only inside the
        ' LIKE patterns.
        sqlSB.Replace("<CustomControlName>", customControlParameter.ParameterName)
        sqlSB.Replace("<CustomControlIDAsString>", customControlParameter.Value.ToString())
        sqlSB.Replace("<CustomControlValueColumnName>", CustomControlValue.CustomControlDescriptor.DatabaseColumnName)
        sqlSB.Replace("<CustomControlPermissionColumnName>", CsPermissionReference.PermissionDescriptor.DatabaseColumnName)
        sqlSB.Replace("<ItemIdentifier>", CsStoredFilterCollectionItem.ItemIdentifierDescriptor.DatabaseColumnName)
        sqlSB.Replace("<SecondaryIdentifier>", StoredSearchFilterExpressionCollectionItem.SecondaryIdentifierDescriptor.DatabaseColumnName)
        sqlSB.Replace("<ClientTableName>", "ClientCustomControlValue")
        sqlSB.Replace("<ClientWorkflowTableName>", "ClientWorkflowCustomControlValue")
        sqlSB.Replace("<JobTableName>", "JobCustomControlValue")
        sqlSB.Replace("<PersonTableName>", "PersonCustomControlValue")
        sqlSB.Replace("<PersonWorkflowTableName>", "PersonWorkflowCustomControlValue")
        sqlSB.Replace("<ServiceProviderTableName>", "ServiceProviderCustomControlValue")
        sqlSB.Replace("<StoredFilterCollectionItem>", "StoredFilterCollectionItem")
        sqlSB.Replace("<StoredSearchFilterExpressionCollectionItem>", "StoredSearchFilterExpressionCollectionItem")
        sqlSB.Replace("<PermissionGroupPermissionTable>", "PermissionGroupPermission")
        sqlSB.Replace("<UserPermissionGroupPermissionTable>", "UserPermission")

        ' All the statements share the one parameter and run on the caller's connection and
        ' transaction.
        Using sqlCmd As New SqlClient.SqlCommand(sqlSB.GetSelf().ToString(), sqlConn, sqlTrans)
            sqlCmd.Parameters.Add(customControlParameter)
            Return CInt(sqlCmd.ExecuteScalar())
        End Using
    End Function


    Public Function DoesCustomControlContainValues() As Boolean
        Using sqlConn = Connectivity.GetSqlConnection
            sqlConn.Open()
            Dim sqlTrans As SqlClient.SqlTransaction = Nothing

            ' Checks the six entity value tables in turn; OrElse stops at the first table that
            ' holds a value for this control.
            Return DependencyInTable(sqlConn,
                                     sqlTrans,
                                     "ClientCustomControlValue",
                                     CustomControlIDDescriptor) _
                    OrElse DependencyInTable(sqlConn,
                                             sqlTrans,
                                             "ClientWorkflowCustomControlValue",
                                             CustomControlIDDescriptor) _
                    OrElse DependencyInTable(sqlConn,
                                             sqlTrans,
                                             "JobCustomControlValue",
                                             CustomControlIDDescriptor) _
                    OrElse DependencyInTable(sqlConn,
                                             sqlTrans,
                                             "PersonCustomControlValue",
                                             CustomControlIDDescriptor) _
                    OrElse DependencyInTable(sqlConn,
                                             sqlTrans,
                                             "PersonWorkflowCustomControlValue",
                                             CustomControlIDDescriptor) _
                    OrElse DependencyInTable(sqlConn,
                                             sqlTrans,
                                             "ServiceProviderCustomControlValue",
                                             CustomControlIDDescriptor)
        End Using
    End Function

    Public Overloads Function IsUsed() As Boolean
        Using sqlConn = Connectivity.GetSqlConnection
            sqlConn.Open()
            Return IsUsed(sqlConn)
        End Using
    End Function

    Public Overloads Function IsUsed(sqlConn As SqlClient.SqlConnection, Optional sqlTrans As SqlClient.SqlTransaction = Nothing) As Boolean

        ' In use means referenced by document template bookmarks or cells, by the
        ' HiaContractsOnlineMapping table or by another control's copy-to-converted-job link, or
        ' found as text inside function expressions or report workflow columns.
        Return DependencyInTable(sqlConn,
                                     sqlTrans,
                                     "DocumentTemplateWordBookmark",
                                     CustomControlIDDescriptor) _
                    OrElse DependencyInTable(sqlConn,
                                             sqlTrans,
                                             "DocumentTemplateOutlookBookmark",
                                             CustomControlIDDescriptor) _
                    OrElse DependencyInTable(sqlConn,
                                             sqlTrans,
                                             "DocumentTemplateExcelCell",
                                             CustomControlIDDescriptor) _
                    OrElse DependencyInTable(sqlConn,
                                             sqlTrans,
                                             "HiaContractsOnlineMapping",
                                             DocumentTemplateReference.ReportablePropertyCustomControlIDDescriptor) _
                    OrElse DependencyInTable(sqlConn,
                                             sqlTrans,
                                             CUSTOM_CONTROL_DATABASE_TABLE,
                                             CopyToConvertedJobCustomControlDescriptor) _
                    OrElse DoesVariantColumnContainValueAsString("FunctionExpression",
                                                                 FunctionExpression.ValueDescriptor.DatabaseColumnName,
                                                                 CustomControlID,
                                                                 sqlConn,
                                                                 sqlTrans) _
                    OrElse DoesVariantColumnContainValueAsString("ReportWorkflowColumn",
                                                                 ExecutiveReportColumnCustom.FunctionDescriptor.DatabaseColumnName,
                                                                 CustomControlID,
                                                                 sqlConn,
                                                                 sqlTrans)
    End Function

    Private Function DependencyInTable(sqlConn As SqlClient.SqlConnection, sqlTrans As SqlClient.SqlTransaction, tableName As String, fieldDescriptor As BusinessEntityPropertyDescriptor) As Boolean
        ' Looks for this control's ID in the given column of a table in the dbo schema.
        Return DoesValueOccurInTable(tableName,
                                     fieldDescriptor.DatabaseColumnName,
                                     CustomControlID,
                                     sqlConn,
                                     sqlTrans,
                                     "dbo")
    End Function

    Public Overloads Shared Function DoesVariantColumnContainValueAsString(databaseTableName As String, columnNamesAndValues As IEnumerable(Of Tuple(Of String, Object)), sqlConn As SqlClient.SqlConnection, Optional sqlTrans As SqlClient.SqlTransaction = Nothing) As Boolean
        Dim sqlSB As New StringBuilder(128)
        ' COUNT(*) over an EXISTS test returns 1 or 0. Each column is converted to nvarchar(max)
        ' and must contain its value as text, and all conditions are joined with AND. Example with
        ' one pair: WHERE CONVERT(nvarchar(max), Col) LIKE '%' + @conditionValue0 + '%'.
        sqlSB.Append("SELECT COUNT(*) WHERE EXISTS(SELECT TOP 1 NULL FROM <DatabaseTable> WHERE <Conditions>)")
        sqlSB.Replace("<DatabaseTable>", databaseTableName)
        Dim conditions = columnNamesAndValues.ToList()
        sqlSB.Replace("<Conditions>",
                      String.Join(" AND ",
                                  conditions.Select(Function(columAndValuePair, index) $"CONVERT(nvarchar(max), {columAndValuePair.Item1}) LIKE '%' + @conditionValue{index} + '%'")))

        Using sqlCmd = New SqlClient.SqlCommand(sqlSB.ToString(), sqlConn, sqlTrans)
            For index As Integer = 0 To conditions.Count - 1
                ' Values are bound as parameters in their ToString form, numbered to match the
                ' condition names.
                sqlCmd.Parameters.AddWithValue($"@conditionValue{index}", conditions(index).Item2.ToString())
            Next
            Return CInt(sqlCmd.ExecuteScalar()) <> 0
        End Using
    End Function

    Public Overloads Shared Function DoesVariantColumnContainValueAsString(databaseTableName As String, columnName As String, fieldValue As Object, sqlConn As SqlClient.SqlConnection, Optional sqlTrans As SqlClient.SqlTransaction = Nothing) As Boolean
        ' Single-column form of the search above.
        Return DoesVariantColumnContainValueAsString(databaseTableName, {Tuple.Create(Of String, Object)(columnName, fieldValue)
                                                                        }, sqlConn, sqlTrans)
    End Function


    Public Function ContainsViewableChildNode() As Boolean
        ' True if any direct child may be viewed, or if any child's subtree contains one; the
        ' search is recursive.
        If Me.ChildControls.Where(Function(cc) CanViewInstance(cc)).Any() _
              OrElse Me.ChildControls.Where(Function(cc) cc.ContainsViewableChildNode).Any() Then
            Return True
        End If

        Return False
    End Function
#End Region

#Region "Validation Methods"
    Protected Overloads Shared Function IsPropertyUsedInClass(ByVal propertyDescriptor As BusinessEntityPropertyDescriptor, ByVal intent As BusinessEntityBase.IsPropertyUsedIntentEnum) As Boolean
        ' Label, Tooltip, BusinessRequirement and IsEditableOffline are always used by this class;
        ' every other property is left to CustomisableControl.
        If propertyDescriptor Is CustomisableControl.BusinessRequirementDescriptor Then
            Return True
        ElseIf propertyDescriptor Is CustomisableControl.IsEditableOfflineDescriptor Then
            Return True
        ElseIf propertyDescriptor Is CustomisableControl.LabelDescriptor Then
            Return True
        ElseIf propertyDescriptor Is CustomisableControl.TooltipDescriptor Then
            Return True
        End If
        Return CustomisableControl.IsPropertyUsedInClass(propertyDescriptor, intent)
    End Function

    Protected Overrides Function IsPropertyUsed(ByVal propertyDescriptor As BusinessEntityPropertyDescriptor, intent As BusinessEntityBase.IsPropertyUsedIntentEnum) As Boolean

        ' Label and Tooltip apply to every node type. Each control type then switches off the
        ' properties it has no use for, and anything not listed falls through to the base class.
        If propertyDescriptor Is CustomisableControl.LabelDescriptor Then
            Return True
        ElseIf propertyDescriptor Is CustomisableControl.TooltipDescriptor Then
            Return True

        ElseIf Me.ControlType = CustomControlTypeEnum.Region Then
            If propertyDescriptor Is ColumnSpanDescriptor Then
                Return False
            ElseIf propertyDescriptor Is RowSpanDescriptor Then
                Return False
            ElseIf propertyDescriptor Is ValueTypeDescriptor Then
                Return False
            ElseIf propertyDescriptor Is StyleDescriptor Then
                Return False
            ElseIf propertyDescriptor Is DataSourceDescriptor Then
                Return False
            ElseIf propertyDescriptor Is CopyToNewSubJobDescriptor Then
                Return False
            ElseIf propertyDescriptor Is ScaleDescriptor Then
                Return False
            ElseIf propertyDescriptor Is FunctionToCallDescriptor Then
                Return False
            ElseIf propertyDescriptor Is NumberScaleDescriptor Then
                Return False
            End If

        ElseIf Me.ControlType = CustomControlTypeEnum.TabControl Then
            If propertyDescriptor Is ColumnsDescriptor Then
                Return False
            ElseIf propertyDescriptor Is ColumnSpanDescriptor Then
                Return False
            ElseIf propertyDescriptor Is RowSpanDescriptor Then
                Return False
            ElseIf propertyDescriptor Is ValueTypeDescriptor Then
                Return False
            ElseIf propertyDescriptor Is StyleDescriptor Then
                Return False
            ElseIf propertyDescriptor Is DataSourceDescriptor Then
                Return False
            ElseIf propertyDescriptor Is CopyToNewSubJobDescriptor Then
                Return False
            ElseIf propertyDescriptor Is ScaleDescriptor Then
                Return False
            ElseIf propertyDescriptor Is FunctionToCallDescriptor Then
                Return False
            ElseIf propertyDescriptor Is NumberScaleDescriptor Then
                Return False
            End If

        ElseIf Me.ControlType = CustomControlTypeEnum.TabPage Then
            If propertyDescriptor Is ColumnSpanDescriptor Then
                Return False
            ElseIf propertyDescriptor Is RowSpanDescriptor Then
                Return False
            ElseIf propertyDescriptor Is ValueTypeDescriptor Then
                Return False
            ElseIf propertyDescriptor Is StyleDescriptor Then
                Return False
            ElseIf propertyDescriptor Is DataSourceDescriptor Then
                Return False
            ElseIf propertyDescriptor Is CopyToNewSubJobDescriptor Then
                Return False
            ElseIf propertyDescriptor Is ScaleDescriptor Then
                Return False
            ElseIf propertyDescriptor Is FunctionToCallDescriptor Then
                Return False
            ElseIf propertyDescriptor Is NumberScaleDescriptor Then
                Return False
            End If

        ElseIf Me.ControlType = CustomControlTypeEnum.GroupBox Then
            If propertyDescriptor Is ValueTypeDescriptor Then
                Return False
            ElseIf propertyDescriptor Is StyleDescriptor Then
                Return False
            ElseIf propertyDescriptor Is DataSourceDescriptor Then
                Return False
            ElseIf propertyDescriptor Is CopyToNewSubJobDescriptor Then
                Return False
            ElseIf propertyDescriptor Is ScaleDescriptor Then
                Return False
            ElseIf propertyDescriptor Is FunctionToCallDescriptor Then
                Return False
            ElseIf propertyDescriptor Is NumberScaleDescriptor Then
                Return False
            End If

        ElseIf Me.ControlType = CustomControlTypeEnum.Field Then
            ' Finds the tree's root by following ParentControl, to tell whether the field lives
            ' under the Job region.
            Dim getRootControl As Func(Of CustomControl, CustomControl) = Function(cc) If(cc.ParentControl Is Nothing, cc, getRootControl(cc.ParentControl))

            If propertyDescriptor Is ColumnsDescriptor Then
                Return False
            ElseIf propertyDescriptor Is RowSpanDescriptor And Not Me.ValueType = CustomControlValueTypeEnum.Text And Me.m_Style = CustomControlStyleEnum.Standard Then
                Return False
            ElseIf propertyDescriptor Is StyleDescriptor Then
                ' Style applies only to Text fields.
                Return Me.ValueType = CustomControlValueTypeEnum.Text
            ElseIf propertyDescriptor Is CustomisableControl.BusinessRequirementDescriptor And Not Me.ValueType = CustomControlValueTypeEnum.FunctionCall Then
                Return True
            ElseIf propertyDescriptor Is CustomisableControl.IsEditableOfflineDescriptor And Not Me.ValueType = CustomControlValueTypeEnum.FunctionCall Then
                Return True
            ElseIf propertyDescriptor Is DataSourceDescriptor Then
                ' Drop-down items apply only to the two drop-down styles.
                Return (Me.Style = CustomControlStyleEnum.DropDown OrElse Me.Style = CustomControlStyleEnum.FreeTextDropDown)
            ElseIf propertyDescriptor Is CopyToNewSubJobDescriptor AndAlso Not getRootControl(Me) Is GetJobCustomControlRegion() And Not Me.ValueType = CustomControlValueTypeEnum.FunctionCall Then
                Return False
            ElseIf propertyDescriptor Is NumberScaleDescriptor Then
                ' Precision applies to Number fields and to function-call fields whose function
                ' returns a number.
                Return (Me.ValueType = CustomControlValueTypeEnum.Number) Or
                       (Me.ValueType = CustomControlValueTypeEnum.FunctionCall And Me.ReturnsAsNumber)
            ElseIf propertyDescriptor Is FunctionToCallDescriptor And Not Me.ValueType = CustomControlValueTypeEnum.FunctionCall Then
                Return False
            ElseIf Me.ValueType = CustomControlValueTypeEnum.FunctionCall Then
                If propertyDescriptor Is CustomisableControl.BusinessRequirementDescriptor Then Return False
                If propertyDescriptor Is CustomisableControl.IsEditableOfflineDescriptor Then Return False
                If propertyDescriptor Is CopyToNewSubJobDescriptor Then Return False
            End If
        End If

        Return MyBase.IsPropertyUsed(propertyDescriptor, intent)
    End Function

    Protected Overrides Function IsBusinessRuleCompliant(permissionAssister As PermissionAssister) As Boolean

        ' View checks hide properties that do not apply, Execute checks gate the editor's
        ' commands, and Delete checks protect system controls and nodes that have children. A
        ' request may carry several flags, and any matching section can refuse it.
        If Not MyBase.IsBusinessRuleCompliant(permissionAssister) Then
            Return False

        ElseIf _
            permissionAssister.PermissionRequest.HasFlag(PermissionRequestEnum.View) Then

            ' View requests here are for a property, so the assister is cast to its property form
            ' to read the property name and any proposed value.
            Dim propertyPermissionAssister = DirectCast(permissionAssister, PropertyPermissionAssister)
            Dim propertyDescriptor = BusinessEntityPropertyDescriptor.GetPropertyDescriptors(Of CustomControl)().GetValueOrDefault(propertyPermissionAssister.Name)
            If propertyDescriptor IsNot Nothing AndAlso Not IsPropertyAccessible(propertyDescriptor) Then
                Return False
                'Check for Fields Visibility for System Custom Ctontrols
            ElseIf Me.IsSystemType() Then
                If permissionAssister.Name = ActiveDescriptor.Name Then
                    Return False
                ElseIf permissionAssister.Name = SequenceDescriptor.Name Then
                    Return False
                ElseIf permissionAssister.Name = StyleDescriptor.Name Then
                    Return False
                ElseIf permissionAssister.Name = IsEditableOfflineDescriptor.Name Then
                    Return False
                ElseIf permissionAssister.Name = ShowInJobControlDescriptor.Name Then
                    Return False
                End If
            End If

            If Me.ControlType = CustomControlTypeEnum.Region Then
                If permissionAssister.Name = CustomisableControl.TooltipDescriptor.Name Then
                    Return False
                ElseIf permissionAssister.Name = BusinessRequirementDescriptor.Name Then
                    Return False
                ElseIf permissionAssister.Name = NumberScaleDescriptor.Name Then
                    Return False
                ElseIf permissionAssister.Name = ShowInJobControlDescriptor.Name Then
                    Return False
                End If
            End If

            If Me.ControlType = CustomControlTypeEnum.TabControl Then
                If permissionAssister.Name = CustomisableControl.LabelDescriptor.Name Then
                    Return False
                ElseIf permissionAssister.Name = TooltipDescriptor.Name Then
                    Return False
                ElseIf permissionAssister.Name = BusinessRequirementDescriptor.Name Then
                    Return False
                ElseIf permissionAssister.Name = IsEditableOfflineDescriptor.Name Then
                    Return False
                ElseIf permissionAssister.Name = NumberScaleDescriptor.Name Then
                    Return False
                ElseIf permissionAssister.Name = ShowInJobControlDescriptor.Name Then
                    Return False
                End If
            End If

            If Me.ControlType = CustomControlTypeEnum.TabPage Then
                If permissionAssister.Name = CustomisableControl.TooltipDescriptor.Name Then
                    Return False
                ElseIf permissionAssister.Name = CustomisableControl.BusinessRequirementDescriptor.Name Then
                    Return False
                ElseIf permissionAssister.Name = IsEditableOfflineDescriptor.Name Then
                    Return False
                ElseIf permissionAssister.Name = NumberScaleDescriptor.Name Then
                    Return False
                ElseIf permissionAssister.Name = ShowInJobControlDescriptor.Name Then
                    Return False
                End If
            End If

            If Me.ControlType = CustomControlTypeEnum.GroupBox Then
                If permissionAssister.Name = IsEditableOfflineDescriptor.Name Then
                    Return False
                ElseIf permissionAssister.Name = CustomisableControl.BusinessRequirementDescriptor.Name Then
                    Return False
                ElseIf permissionAssister.Name = NumberScaleDescriptor.Name Then
                    Return False
                ElseIf permissionAssister.Name = ShowInJobControlDescriptor.Name Then
                    Return False
                End If
            End If

            ' Once the control has been saved, its value type is no longer offered.
            If PersistenceState <> PersistenceStateEnum.Unpersisted AndAlso permissionAssister.Name = ValueTypeDescriptor.Name Then
                Return False
            End If

            If (Not Me.ValueType = CustomControlValueTypeEnum.FunctionCall Or Not Me.ControlType = CustomControlTypeEnum.Field) And String.Equals(permissionAssister.Name, FunctionToCallDescriptor.Name) Then
                Return False
            End If
            ' The Job region's label is not exposed.
            If Me Is GetJobCustomControlRegion() AndAlso permissionAssister.Name = CustomisableControl.LabelDescriptor.Name Then
                Return False
            End If

            ' SendToClientPortal appears only for fields under the Job region, and only when
            ' client-portal synchronisation is enabled in the options.
            If String.Equals(permissionAssister.Name, SendToClientPortalDescriptor.Name) AndAlso (Not GetJobCustomControlRegion().GetAllChildCustomFields().Contains(Me) Or Not Options().SynchronisedWithClientPortalGateway) Then
                Return False
            End If

            If String.Equals(permissionAssister.Name, ShowInJobControlDescriptor.Name) Then
                If Me.ValueType = CustomControlValueTypeEnum.FunctionCall Then
                    Return False
                ElseIf Not GetJobCustomControlRegion().GetAllChildCustomFields().Contains(Me) Then
                    Return False
                End If
            End If

            If permissionAssister.Name = NumberScaleDescriptor.Name AndAlso (Me.ValueType <> CustomControlValueTypeEnum.Number) AndAlso
               Not (Me.ValueType = CustomControlValueTypeEnum.FunctionCall AndAlso Me.ReturnsAsNumber) Then
                Return False
            End If

            If (String.Equals(permissionAssister.Name, ShouldCopyToConvertedJobDescriptor.Name) Or
                String.Equals(permissionAssister.Name, CopyToConvertedJobCustomControlDescriptor.Name)) Then
                ' Copying to a converted job applies only to non-function fields under the contact
                ' workflow region. A proposed target must itself be a field under the Job region.
                If Not GetContactWorkflowCustomControlRegion().GetAllChildCustomFields().Contains(Me) Or
                   Me.ControlType <> CustomControlTypeEnum.Field Or
                   Me.ValueType = CustomControlValueTypeEnum.FunctionCall Then
                    Return False
                End If
                If propertyPermissionAssister.IsValueSet AndAlso
                    TypeOf propertyPermissionAssister.Value Is CustomControl Then

                    Dim propertyAsCustomControl = DirectCast(propertyPermissionAssister.Value, CustomControl)

                    If propertyAsCustomControl.ControlType <> CustomControlTypeEnum.Field Or Not GetJobCustomControlRegion.GetAllChildCustomFields.Contains(propertyAsCustomControl) Then
                        Return False
                    End If
                End If
            End If

            If String.Equals(permissionAssister.Name, RowSpanDescriptor.Name) Then
                ' RowSpan applies only to standard Text fields.
                If Not (Me.ControlType = CustomControlTypeEnum.Field And
                        Me.ValueType = CustomControlValueTypeEnum.Text And
                        Me.m_Style = CustomControlStyleEnum.Standard) Then

                    Return False
                End If
            End If
        End If

        If (permissionAssister.PermissionRequest.HasFlag(PermissionRequestEnum.Execute)) Then

            ' Items can be added only while DataSource is accessible, that is for drop-down
            ' fields.
            If permissionAssister.Name = AddItemToDataSourceDescriptor.Name _
                AndAlso
               Not Me.IsPropertyAccessible(DataSourceDescriptor) Then

                Return False

            ElseIf permissionAssister.Name = MoveUpDescriptor.Name Then
                Dim previousControl = Me.GetPreviousControl

                Dim previousParent = Me.GetPreviousParent

                ' MoveUp is refused when there is nowhere to go, when the only destination is a
                ' field (which cannot hold children), or when a tab page is already first and so
                ' cannot leave its tab control.
                If previousControl Is Nothing And previousParent Is Nothing Then
                    Return False
                End If

                If previousControl Is Nothing And previousParent IsNot Nothing _
                    AndAlso previousParent.ControlType = CustomControlTypeEnum.Field Then
                    Return False
                End If

                If previousControl Is Nothing And Me.ControlType = CustomControlTypeEnum.TabPage Then
                    Return False
                End If

            ElseIf permissionAssister.Name = MoveDownDescriptor.Name Then
                Dim nextControl = Me.GetNextControl

                Dim nextParent = Me.GetNextParent

                ' MoveDown is checked in the same way as MoveUp, using the next sibling and the
                ' parent's next sibling.
                If nextControl Is Nothing And nextParent Is Nothing Then
                    Return False
                End If

                If nextControl Is Nothing And nextParent IsNot Nothing _
                    AndAlso nextParent.ControlType = CustomControlTypeEnum.Field Then
                    Return False
                End If

                If nextControl Is Nothing And Me.ControlType = CustomControlTypeEnum.TabPage Then
                    Return False
                End If

            ElseIf permissionAssister.Name = MoveInDescriptor.Name Then
                Dim nextControl = Me.GetNextControl

                ' MoveIn needs a following sibling that can hold children, and tab controls and
                ' tab pages are never moved in.
                If nextControl Is Nothing OrElse
                   nextControl.ControlType = CustomControlTypeEnum.Field Then
                    Return False
                ElseIf Me.ControlType = CustomControlTypeEnum.TabControl Then
                    Return False
                ElseIf Me.ControlType = CustomControlTypeEnum.TabPage Then
                    Return False
                End If

            ElseIf permissionAssister.Name = MoveOutDescriptor.Name Then
                Dim grandparent = Me.GetGrandparent()
                ' MoveOut needs a grandparent, and tab controls and tab pages are not moved out.
                If grandparent Is Nothing Then
                    Return False
                ElseIf Me.ControlType = CustomControlTypeEnum.TabControl Then
                    Return False
                ElseIf Me.ControlType = CustomControlTypeEnum.TabPage Then
                    Return False
                End If

            End If

        End If

        If permissionAssister.PermissionRequest.HasFlag(PermissionRequestEnum.Delete) Then
            ' Built-in controls and controls that still have children cannot be deleted.
            If Me.IsSystemType() Then
                Return False
            ElseIf Not ChildControls.IsNullOrEmpty Then
                Return False
            End If
        End If

        Return True
    End Function

    Protected Overrides Function GetNewPermissionRetriever() As Foundation.PermissionRetriever
        Return New CustomControlPermissionRetriever()
    End Function

    ''' <summary>
    ''' Supplies a view permission ID for each control to the permission system.
    ''' </summary>
    Private Class CustomControlPermissionRetriever
        Inherits Foundation.PermissionRetriever(Of CustomControl)

        Protected Overrides Function GetViewPermissionId(ByVal businessEntity As CustomControl, ByVal permissionAssister As PermissionAssister) As String
            ' An unsaved control has no view permission ID. A saved one joins the permission code
            ' name to the control's GUID, giving 'CustomControl_' followed by the GUID text.
            If businessEntity.PersistenceState = PersistenceStateEnum.Unpersisted Then
                Return Nothing
            Else
                Return PermissionCodeEnum.CustomControl.ToString() & "_" & businessEntity.CustomControlID.ToString
            End If
        End Function
    End Class

    Public Overrides Sub Validate()
        ' Runs the base rules, then this control's own checks, then raises an entity change so
        ' that listeners see the new error state.
        MyBase.Validate()
        ValidateShouldCopyToConvertedJob()
        ValidateFunctionToCallProperty()
        ValidateIntegerProperty(NumberScaleDescriptor, Me.NumberPrecision)
        ValidateIntegerProperty(RowSpanDescriptor, Me.RowSpan)
        MyBase.OnEntityChanged()
    End Sub

    Private Sub ValidateShouldCopyToConvertedJob()
        Dim errorMessage As String = Nothing
        ' Copying is switched on but no target is set. Passing Nothing to SetError clears any
        ' earlier error.
        If Me.ShouldCopyToConvertedJob And Me.CopyToConvertedJobCustomControl Is Nothing Then
            errorMessage = "This Custom Field must have a Job Custom Control to be copied to."
        End If
        SetError(CopyToConvertedJobCustomControlDescriptor, errorMessage)
    End Sub

    Private Sub ValidateFunctionToCallProperty()
        Dim errorMessage As String = Nothing
        ' Only FunctionCall fields need a function; for other types the error is cleared. Detailed
        ' function errors are checked only once the service references have been loaded.
        If Me.ValueType = CustomControlValueTypeEnum.FunctionCall Then
            If String.IsNullOrEmpty(Me.FunctionID) AndAlso
               Me.[Function] Is Nothing Then
                errorMessage = "This Custom Control must have a function to call."
            ElseIf CustomControlServiceReferenceLoader.HasReferenceBeenLoaded(Me) Then
                errorMessage = Me.GetFunctionError
            End If
        End If
        SetError(FunctionToCallDescriptor, errorMessage)
    End Sub

#End Region

    Public Shared Function GetSortBySequenceAscendingSystemCodeAscending() As SortingSupporter(Of CustomControl)
        ' Sorts by Sequence, then by SystemCode. The sorter is held through a WeakReference kept
        ' in a Static local of this Shared function, so it can be reclaimed when unused and is
        ' rebuilt on a later call. The first CompareExchange makes concurrent first calls share
        ' one WeakReference.
        Static sorterReference As WeakReference
        If sorterReference Is Nothing Then Threading.Interlocked.CompareExchange(sorterReference, New WeakReference(Nothing), Nothing)

        Dim toReturn = DirectCast(sorterReference.Target, SortingSupporter(Of CustomControl))
        If toReturn Is Nothing Then
            toReturn = SortingSupporter(Of CustomControl).Create(New ValueTuple(Of String, ListSortDirection)() {
                                                                    (SequenceDescriptor.Name, ListSortDirection.Ascending),
                                                                    (SystemCodeDescriptor.Name, ListSortDirection.Ascending)})
            Dim reference = sorterReference
            Dim target As Object = reference.Target
            Dim previousTarget = Threading.Interlocked.CompareExchange(target, toReturn, Nothing)
            reference.Target = target
            If previousTarget IsNot Nothing Then
                toReturn = DirectCast(sorterReference.Target, SortingSupporter(Of CustomControl))
            End If
        End If

        Return toReturn
    End Function
#End Region

End Class
