' Stand-in for FenvoRix.Foundation (the maker's framework, which can't be had): stored (saved) search filters of a form, their captured control values, and users' quick filters.
Imports System.ComponentModel

Namespace FenvoRix.Foundation

    ''' <summary>Property plumbing shared by the stored-filter entities.</summary>
    Public MustInherit Class StoredFilterEntityBase
        Inherits BusinessEntityBase

        ''' <summary>Sets the field and raises the change (changing, then changed) when the value differs.</summary>
        Protected Sub SetValue(Of T)(ByRef field As T, value As T, descriptor As BusinessEntityPropertyDescriptor)
            If Object.Equals(field, value) Then Return
            OnPropertyChanging(descriptor)
            field = value
            OnPropertyChanged(descriptor)
        End Sub

    End Class

    ''' <summary>
    ''' A named, saved state of a form's filter controls (table StoredFilter). Each captured control
    ''' value is a <see cref="CsStoredFilterControl"/>.
    ''' </summary>
    Public Class CsStoredFilter
        Inherits StoredFilterEntityBase

        Public Shared ReadOnly StoredFilterIDDescriptor As BusinessEntityPropertyDescriptor = BusinessEntityPropertyDescriptor.GetPropertyDescriptor(Of CsStoredFilter, Guid)(Function(x) x.StoredFilterID)
        Public Shared ReadOnly FilterNameDescriptor As BusinessEntityPropertyDescriptor = BusinessEntityPropertyDescriptor.GetPropertyDescriptor(Of CsStoredFilter, String)(Function(x) x.FilterName)
        Public Shared ReadOnly FilterDescriptionDescriptor As BusinessEntityPropertyDescriptor = BusinessEntityPropertyDescriptor.GetPropertyDescriptor(Of CsStoredFilter, String)(Function(x) x.FilterDescription)
        Public Shared ReadOnly FilterGroupDescriptor As BusinessEntityPropertyDescriptor = BusinessEntityPropertyDescriptor.GetPropertyDescriptor(Of CsStoredFilter, Integer)(Function(x) x.FilterGroup)
        Public Shared ReadOnly FormNameDescriptor As BusinessEntityPropertyDescriptor = BusinessEntityPropertyDescriptor.GetPropertyDescriptor(Of CsStoredFilter, String)(Function(x) x.FormName)
        Public Shared ReadOnly FilterOwnerDescriptor As BusinessEntityPropertyDescriptor = BusinessEntityPropertyDescriptor.GetPropertyDescriptor(Of CsStoredFilter, IPrimaryKey(Of Guid))(Function(x) x.FilterOwner)
        Public Shared ReadOnly IsDefaultFilterDescriptor As BusinessEntityPropertyDescriptor = BusinessEntityPropertyDescriptor.GetPropertyDescriptor(Of CsStoredFilter, Boolean)(Function(x) x.IsDefaultFilter)
        Public Shared ReadOnly IsCompanyFilterDescriptor As BusinessEntityPropertyDescriptor = BusinessEntityPropertyDescriptor.GetPropertyDescriptor(Of CsStoredFilter, Boolean)(Function(x) x.IsCompanyFilter)
        Public Shared ReadOnly IsQuickFilterDescriptor As BusinessEntityPropertyDescriptor = BusinessEntityPropertyDescriptor.GetPropertyDescriptor(Of CsStoredFilter, Boolean)(Function(x) x.IsQuickFilter)
        Public Shared ReadOnly LastUpdatedOnDescriptor As BusinessEntityPropertyDescriptor = BusinessEntityPropertyDescriptor.GetPropertyDescriptor(Of CsStoredFilter, Date)(Function(x) x.LastUpdatedOn)
        Public Shared ReadOnly LastUpdatedByDescriptor As BusinessEntityPropertyDescriptor = BusinessEntityPropertyDescriptor.GetPropertyDescriptor(Of CsStoredFilter, String)(Function(x) x.LastUpdatedBy)
        Public Shared ReadOnly SequenceDescriptor As BusinessEntityPropertyDescriptor = BusinessEntityPropertyDescriptor.GetPropertyDescriptor(Of CsStoredFilter, Integer)(Function(x) x.Sequence)

        Private m_StoredFilterID As Guid = Guid.NewGuid()
        Private m_FilterName As String = String.Empty
        Private m_FilterDescription As String
        Private m_FilterGroup As Integer
        Private m_FormName As String = String.Empty
        Private m_FilterOwner As IPrimaryKey(Of Guid)
        Private m_IsDefaultFilter As Boolean
        Private m_IsCompanyFilter As Boolean
        Private m_IsQuickFilter As Boolean
        Private m_LastUpdatedOn As Date = Date.Now
        Private m_LastUpdatedBy As String = String.Empty
        Private m_Sequence As Integer

        <BusinessEntityPropertyDescriptor(SqlDbType.UniqueIdentifier, IsNullable:=False)>
        Public Property StoredFilterID As Guid
            Get
                Return m_StoredFilterID
            End Get
            Set(value As Guid)
                SetValue(m_StoredFilterID, value, StoredFilterIDDescriptor)
            End Set
        End Property

        <BusinessEntityPropertyDescriptor(SqlDbType.NVarChar, MaxLength:=100, IsNullable:=False)>
        Public Property FilterName As String
            Get
                Return m_FilterName
            End Get
            Set(value As String)
                SetValue(m_FilterName, value, FilterNameDescriptor)
            End Set
        End Property

        <BusinessEntityPropertyDescriptor(SqlDbType.NVarChar, MaxLength:=1000)>
        Public Property FilterDescription As String
            Get
                Return m_FilterDescription
            End Get
            Set(value As String)
                SetValue(m_FilterDescription, value, FilterDescriptionDescriptor)
            End Set
        End Property

        <BusinessEntityPropertyDescriptor(SqlDbType.Int, IsNullable:=False)>
        Public Property FilterGroup As Integer
            Get
                Return m_FilterGroup
            End Get
            Set(value As Integer)
                SetValue(m_FilterGroup, value, FilterGroupDescriptor)
            End Set
        End Property

        ''' <summary>The form (by name) whose controls the filter holds.</summary>
        <BusinessEntityPropertyDescriptor(SqlDbType.NVarChar, MaxLength:=100, IsNullable:=False)>
        Public Property FormName As String
            Get
                Return m_FormName
            End Get
            Set(value As String)
                SetValue(m_FormName, value, FormNameDescriptor)
            End Set
        End Property

        <BusinessEntityPropertyDescriptor(SqlDbType.UniqueIdentifier, DatabaseColumnName:="FilterOwnerID", IsForeignKey:=True)>
        Public Overridable Property FilterOwner As IPrimaryKey(Of Guid)
            Get
                Return m_FilterOwner
            End Get
            Set(value As IPrimaryKey(Of Guid))
                SetValue(m_FilterOwner, value, FilterOwnerDescriptor)
            End Set
        End Property

        ''' <summary>The owner as shown to the user.</summary>
        Public Overridable ReadOnly Property FilterOwnerDisplayValue As String
            Get
                Return If(FilterOwner Is Nothing, String.Empty, FilterOwner.ToString())
            End Get
        End Property

        <BusinessEntityPropertyDescriptor(SqlDbType.Bit, IsNullable:=False)>
        Public Property IsDefaultFilter As Boolean
            Get
                Return m_IsDefaultFilter
            End Get
            Set(value As Boolean)
                SetValue(m_IsDefaultFilter, value, IsDefaultFilterDescriptor)
            End Set
        End Property

        <BusinessEntityPropertyDescriptor(SqlDbType.Bit, IsNullable:=False)>
        Public Property IsCompanyFilter As Boolean
            Get
                Return m_IsCompanyFilter
            End Get
            Set(value As Boolean)
                SetValue(m_IsCompanyFilter, value, IsCompanyFilterDescriptor)
            End Set
        End Property

        ''' <summary>Whether the filter is offered as a quick filter.</summary>
        Public Overridable Property IsQuickFilter As Boolean
            Get
                Return m_IsQuickFilter
            End Get
            Set(value As Boolean)
                SetValue(m_IsQuickFilter, value, IsQuickFilterDescriptor)
            End Set
        End Property

        <BusinessEntityPropertyDescriptor(SqlDbType.DateTime, DatabaseColumnName:="LastUpdatedOnUTC", IsNullable:=False)>
        Public Property LastUpdatedOn As Date
            Get
                Return m_LastUpdatedOn
            End Get
            Set(value As Date)
                SetValue(m_LastUpdatedOn, value, LastUpdatedOnDescriptor)
            End Set
        End Property

        <BusinessEntityPropertyDescriptor(SqlDbType.NVarChar, MaxLength:=100, IsNullable:=False)>
        Public Property LastUpdatedBy As String
            Get
                Return m_LastUpdatedBy
            End Get
            Set(value As String)
                SetValue(m_LastUpdatedBy, value, LastUpdatedByDescriptor)
            End Set
        End Property

        <BusinessEntityPropertyDescriptor(SqlDbType.Int, IsNullable:=False)>
        Public Property Sequence As Integer
            Get
                Return m_Sequence
            End Get
            Set(value As Integer)
                SetValue(m_Sequence, value, SequenceDescriptor)
            End Set
        End Property

        Public ReadOnly Property FilterControls As New BusinessEntityCollection(Of CsStoredFilterControl)

        ''' <summary>A change made outside loading stamps LastUpdatedOn with its time (which the subclass may answer by stamping LastUpdatedBy).</summary>
        Protected Overrides Sub OnPropertyChanged(propertyDescriptor As BusinessEntityPropertyDescriptor, Optional behaviour As PropertyChangeBehaviourEnum = PropertyChangeBehaviourEnum.None)
            MyBase.OnPropertyChanged(propertyDescriptor, behaviour)
            If Not IsLoading AndAlso propertyDescriptor IsNot LastUpdatedOnDescriptor AndAlso propertyDescriptor IsNot LastUpdatedByDescriptor Then LastUpdatedOn = Date.Now
        End Sub

        Public Overrides Function GetAlias() As String
            Return FilterName
        End Function

    End Class

    ''' <summary>The stored filters of a form (or of a user).</summary>
    Public Class CsStoredFilterCollection
        Inherits BusinessEntityCollection(Of CsStoredFilter)
    End Class

    ''' <summary>One captured control value of a stored filter (table StoredFilterControl).</summary>
    Public Class CsStoredFilterControl
        Inherits StoredFilterEntityBase

        Public Shared ReadOnly StoredFilterControlIDDescriptor As BusinessEntityPropertyDescriptor = BusinessEntityPropertyDescriptor.GetPropertyDescriptor(Of CsStoredFilterControl, Guid)(Function(x) x.StoredFilterControlID)
        Public Shared ReadOnly StoredFilterDescriptor As BusinessEntityPropertyDescriptor = BusinessEntityPropertyDescriptor.GetPropertyDescriptor(Of CsStoredFilterControl, CsStoredFilter)(Function(x) x.StoredFilter)
        Public Shared ReadOnly ControlNameDescriptor As BusinessEntityPropertyDescriptor = BusinessEntityPropertyDescriptor.GetPropertyDescriptor(Of CsStoredFilterControl, String)(Function(x) x.ControlName)
        Public Shared ReadOnly ControlPropertyDescriptor As BusinessEntityPropertyDescriptor = BusinessEntityPropertyDescriptor.GetPropertyDescriptor(Of CsStoredFilterControl, String)(Function(x) x.ControlProperty)
        Public Shared ReadOnly PropertyValueDescriptor As BusinessEntityPropertyDescriptor = BusinessEntityPropertyDescriptor.GetPropertyDescriptor(Of CsStoredFilterControl, Object)(Function(x) x.PropertyValue)

        Private m_StoredFilterControlID As Guid = Guid.NewGuid()
        Private m_StoredFilter As CsStoredFilter
        Private m_ControlName As String = String.Empty
        Private m_ControlProperty As String = String.Empty
        Private m_PropertyValue As Object

        <BusinessEntityPropertyDescriptor(SqlDbType.UniqueIdentifier, IsNullable:=False)>
        Public Property StoredFilterControlID As Guid
            Get
                Return m_StoredFilterControlID
            End Get
            Set(value As Guid)
                SetValue(m_StoredFilterControlID, value, StoredFilterControlIDDescriptor)
            End Set
        End Property

        <BusinessEntityPropertyDescriptor(SqlDbType.UniqueIdentifier, DatabaseColumnName:="StoredFilterID", IsNullable:=False, IsForeignKey:=True)>
        Public Property StoredFilter As CsStoredFilter
            Get
                Return m_StoredFilter
            End Get
            Set(value As CsStoredFilter)
                SetValue(m_StoredFilter, value, StoredFilterDescriptor)
            End Set
        End Property

        <BusinessEntityPropertyDescriptor(SqlDbType.NVarChar, MaxLength:=100, IsNullable:=False)>
        Public Property ControlName As String
            Get
                Return m_ControlName
            End Get
            Set(value As String)
                SetValue(m_ControlName, value, ControlNameDescriptor)
            End Set
        End Property

        <BusinessEntityPropertyDescriptor(SqlDbType.NVarChar, MaxLength:=100, IsNullable:=False)>
        Public Property ControlProperty As String
            Get
                Return m_ControlProperty
            End Get
            Set(value As String)
                SetValue(m_ControlProperty, value, ControlPropertyDescriptor)
            End Set
        End Property

        <BusinessEntityPropertyDescriptor(SqlDbType.Variant)>
        Public Property PropertyValue As Object
            Get
                Return m_PropertyValue
            End Get
            Set(value As Object)
                SetValue(m_PropertyValue, value, PropertyValueDescriptor)
            End Set
        End Property

        ''' <summary>Values of items of a list control (e.g. which entries are ticked).</summary>
        Public ReadOnly Property FilterCollection As New BusinessEntityCollection(Of CsStoredFilterCollectionItem)

    End Class

    ''' <summary>One captured value of an item of a list control (table StoredFilterCollectionItem).</summary>
    Public Class CsStoredFilterCollectionItem
        Inherits StoredFilterEntityBase

        Public Shared ReadOnly StoredFilterCollectionItemIDDescriptor As BusinessEntityPropertyDescriptor = BusinessEntityPropertyDescriptor.GetPropertyDescriptor(Of CsStoredFilterCollectionItem, Guid)(Function(x) x.StoredFilterCollectionItemID)
        Public Shared ReadOnly StoredFilterControlDescriptor As BusinessEntityPropertyDescriptor = BusinessEntityPropertyDescriptor.GetPropertyDescriptor(Of CsStoredFilterCollectionItem, CsStoredFilterControl)(Function(x) x.StoredFilterControl)
        Public Shared ReadOnly ItemIdentifierDescriptor As BusinessEntityPropertyDescriptor = BusinessEntityPropertyDescriptor.GetPropertyDescriptor(Of CsStoredFilterCollectionItem, Object)(Function(x) x.ItemIdentifier)
        Public Shared ReadOnly ItemPropertyDescriptor As BusinessEntityPropertyDescriptor = BusinessEntityPropertyDescriptor.GetPropertyDescriptor(Of CsStoredFilterCollectionItem, String)(Function(x) x.ItemProperty)
        Public Shared ReadOnly PropertyValueDescriptor As BusinessEntityPropertyDescriptor = BusinessEntityPropertyDescriptor.GetPropertyDescriptor(Of CsStoredFilterCollectionItem, Object)(Function(x) x.PropertyValue)

        Private m_StoredFilterCollectionItemID As Guid = Guid.NewGuid()
        Private m_StoredFilterControl As CsStoredFilterControl
        Private m_ItemIdentifier As Object
        Private m_ItemProperty As String
        Private m_PropertyValue As Object

        <BusinessEntityPropertyDescriptor(SqlDbType.UniqueIdentifier, IsNullable:=False)>
        Public Property StoredFilterCollectionItemID As Guid
            Get
                Return m_StoredFilterCollectionItemID
            End Get
            Set(value As Guid)
                SetValue(m_StoredFilterCollectionItemID, value, StoredFilterCollectionItemIDDescriptor)
            End Set
        End Property

        <BusinessEntityPropertyDescriptor(SqlDbType.UniqueIdentifier, DatabaseColumnName:="StoredFilterControlID", IsNullable:=False, IsForeignKey:=True)>
        Public Property StoredFilterControl As CsStoredFilterControl
            Get
                Return m_StoredFilterControl
            End Get
            Set(value As CsStoredFilterControl)
                SetValue(m_StoredFilterControl, value, StoredFilterControlDescriptor)
            End Set
        End Property

        <BusinessEntityPropertyDescriptor(SqlDbType.Variant, IsNullable:=False)>
        Public Property ItemIdentifier As Object
            Get
                Return m_ItemIdentifier
            End Get
            Set(value As Object)
                SetValue(m_ItemIdentifier, value, ItemIdentifierDescriptor)
            End Set
        End Property

        <BusinessEntityPropertyDescriptor(SqlDbType.NVarChar, MaxLength:=100)>
        Public Property ItemProperty As String
            Get
                Return m_ItemProperty
            End Get
            Set(value As String)
                SetValue(m_ItemProperty, value, ItemPropertyDescriptor)
            End Set
        End Property

        <BusinessEntityPropertyDescriptor(SqlDbType.Variant)>
        Public Property PropertyValue As Object
            Get
                Return m_PropertyValue
            End Get
            Set(value As Object)
                SetValue(m_PropertyValue, value, PropertyValueDescriptor)
            End Set
        End Property

    End Class

    ''' <summary>A stored filter a user has put among their quick filters (table QuickFilter; name and form come from StoredFilter).</summary>
    Public Class CsQuickFilter
        Inherits StoredFilterEntityBase

        Public Shared ReadOnly StoredFilterIDDescriptor As BusinessEntityPropertyDescriptor = BusinessEntityPropertyDescriptor.GetPropertyDescriptor(Of CsQuickFilter, Guid)(Function(x) x.StoredFilterID)
        Public Shared ReadOnly QuickFilterOwnerIDDescriptor As BusinessEntityPropertyDescriptor = BusinessEntityPropertyDescriptor.GetPropertyDescriptor(Of CsQuickFilter, Guid)(Function(x) x.QuickFilterOwnerID)
        Public Shared ReadOnly FilterNameDescriptor As BusinessEntityPropertyDescriptor = BusinessEntityPropertyDescriptor.GetPropertyDescriptor(Of CsQuickFilter, String)(Function(x) x.FilterName)
        Public Shared ReadOnly FormNameDescriptor As BusinessEntityPropertyDescriptor = BusinessEntityPropertyDescriptor.GetPropertyDescriptor(Of CsQuickFilter, String)(Function(x) x.FormName)

        Private m_StoredFilterID As Guid
        Private m_QuickFilterOwnerID As Guid
        Private m_FilterName As String = String.Empty
        Private m_FormName As String = String.Empty

        <BusinessEntityPropertyDescriptor(SqlDbType.UniqueIdentifier, IsNullable:=False)>
        Public Property StoredFilterID As Guid
            Get
                Return m_StoredFilterID
            End Get
            Set(value As Guid)
                SetValue(m_StoredFilterID, value, StoredFilterIDDescriptor)
            End Set
        End Property

        <BusinessEntityPropertyDescriptor(SqlDbType.UniqueIdentifier, IsNullable:=False)>
        Public Property QuickFilterOwnerID As Guid
            Get
                Return m_QuickFilterOwnerID
            End Get
            Set(value As Guid)
                SetValue(m_QuickFilterOwnerID, value, QuickFilterOwnerIDDescriptor)
            End Set
        End Property

        <BusinessEntityPropertyDescriptor(SqlDbType.NVarChar, MaxLength:=100)>
        Public Property FilterName As String
            Get
                Return m_FilterName
            End Get
            Set(value As String)
                SetValue(m_FilterName, value, FilterNameDescriptor)
            End Set
        End Property

        <BusinessEntityPropertyDescriptor(SqlDbType.NVarChar, MaxLength:=100)>
        Public Property FormName As String
            Get
                Return m_FormName
            End Get
            Set(value As String)
                SetValue(m_FormName, value, FormNameDescriptor)
            End Set
        End Property

    End Class

End Namespace
