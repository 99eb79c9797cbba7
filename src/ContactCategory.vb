' Models contact categories as a tree in which each category may have one parent and any number of
' children, and keeps parent and child links and active flags consistent in memory. New categories
' come from CreateNewContactCategory, and stored ones come from Load, which reads every row and
' then joins children to parents once all rows are in. Saving a category first saves its parent
' chain. The collection drops deleted categories from their parents' child lists, and the module
' adds stored categories picked by a ';'-separated list of descriptions.
Imports System.Collections.Concurrent
Imports System.Data.SqlClient
Imports FenvoRix.Foundation

''' <summary>
''' Keeps a record of a category that might be assigned to a contact
''' </summary>
Public Class ContactCategory
    Inherits OnSiteBusinessEntityBaseWithSavePattern
    Implements IPrimaryKey(Of Guid)

#Region " Private Constants "

#End Region

#Region " Public Constants "
    ''' <summary>
    ''' Used both by DatabaseTableName when saving and by Load when reading.
    ''' </summary>
    Public Const CONTACT_CATEGORY_DATABASE_TABLE As String = "ContactCategory"
#End Region

#Region " Business Entity Property Descriptors "

    ' ContactCategoryID -- Primary Entity Key
    Public Shared ReadOnly ContactCategoryIDDescriptor As BusinessEntityPropertyDescriptor
    ''' <summary>
    ''' Nullable so PrimaryKey can assign the Guid the first time it is read.
    ''' </summary>
    Private m_ContactCategoryID As Guid?

    ' Parent
    Public Shared ReadOnly ParentCategoryDescriptor As BusinessEntityPropertyDescriptor
    ''' <summary>
    ''' Has no setter, so it is set only by CreateNewContactCategory or by the linking step in Load.
    ''' </summary>
    Private m_ParentContactCategory As ContactCategory

    ' Description
    Public Shared ReadOnly DescriptionDescriptor As BusinessEntityPropertyDescriptor
    Private m_Description As String

    ' Active
    Public Shared ReadOnly IsActiveDescriptor As BusinessEntityPropertyDescriptor
    Private m_IsActive As Boolean

    ' ChildContactCategories
    Public Shared ReadOnly ChildContactCategoriesDescriptor As BusinessEntityPropertyDescriptor

    ' FullDescription
    Public Shared ReadOnly FullDescriptionDescriptor As BusinessEntityPropertyDescriptor

#End Region

#Region " Constructors and Initialise "
    ''' <summary>
    ''' Private, so instances come only from CreateNewContactCategory or from the factory that Load
    ''' passes to the load builder.
    ''' </summary>
    Private Sub New()

    End Sub
    Protected Overrides Function GetNewDataKey() As DataKey
        Dim newDataKey = New DataKey(Of System.Guid)
        ' Reading PrimaryKey here fixes the entity's Guid if it has not been assigned yet.
        newDataKey.Element1 = newDataKey.GetNewElement(Of Guid)(ContactCategoryIDDescriptor, PrimaryKey)
        Return newDataKey
    End Function

#End Region

#Region " Business Entity Property Accessors "
    <BusinessEntityPropertyDescriptor(SqlDbType.UniqueIdentifier)>
    Public ReadOnly Property PrimaryKey As Guid Implements IPrimaryKey(Of Guid).PrimaryKey
        Get
            If Not m_ContactCategoryID.HasValue Then
                ' A loaded entity takes its key from the data key, and a new one gets a fresh
                ' Guid. From then on the value stays the same.
                m_ContactCategoryID = If(IsDataKeyInitialised, GetDataKey(Of System.Guid).Element1.Value, Guid.NewGuid())
            End If
            Return m_ContactCategoryID.Value
        End Get
    End Property
    <BusinessEntityPropertyDescriptorAttribute(SqlDbType.UniqueIdentifier, DatabaseColumnName:="ParentCategoryID", isnullable:=True)>
    Public ReadOnly Property ParentCategory As ContactCategory
        Get
            Return m_ParentContactCategory
        End Get
    End Property
    <BusinessEntityPropertyDescriptor(SqlDbType.NVarChar, maxLength:=200, isnullable:=False)>
    Public Property Description As String
        Get
            Return m_Description
        End Get
        Set(value As String)
            ' Null and empty values are kept as they are, and anything else is trimmed. For
            ' example, " Sales " is stored as "Sales", and setting "Sales " over "Sales" raises no
            ' change.
            If Not String.IsNullOrEmpty(value) Then
                value = value.Trim()
            End If
            If Not String.Equals(Description, value) Then
                m_Description = value
                ValidateStringProperty(DescriptionDescriptor, m_Description)
                OnPropertyChanged(DescriptionDescriptor)
                ' FullDescription is built from Description, so a change to this property is
                ' reported for both.
                OnPropertyChanged(FullDescriptionDescriptor)
            End If
        End Set
    End Property
    <BusinessEntityPropertyDescriptor(SqlDbType.Bit)>
    Public Property IsActive As Boolean
        Get
            Return m_IsActive
        End Get
        Set(value As Boolean)
            ' True only when the new value differs from the current one.
            If (Not IsActive).Equals(value) Then
                m_IsActive = value
                OnPropertyChanged(IsActiveDescriptor)
                ' Activation runs upward: the parent's own setter repeats this step, so activating
                ' C in A > B > C activates B and then A. Deactivation runs downward: deactivating
                ' A deactivates B and then C. Activating a parent leaves its children as they are.
                If m_IsActive And (Not ParentCategory Is Nothing) Then
                    ParentCategory.IsActive = True
                End If
                If m_IsActive = False Then
                    ChildContactCategories.ForEach(Sub(ccc) ccc.IsActive = False)
                End If
            End If
        End Set
    End Property
    <BusinessEntityPropertyDescriptor>
    Public ReadOnly Property ChildContactCategories As New List(Of ContactCategory)
    <BusinessEntityPropertyDescriptor>
    Public ReadOnly Property FullDescription As String
        Get
            ' Joins the descriptions of all ancestors with " - ". For example, Clients > Retail >
            ' Online gives "Clients - Retail - Online".
            Return If(Not ParentCategory Is Nothing, ParentCategory.FullDescription + " - ", String.Empty) & Description
        End Get
    End Property

#End Region

#Region " Public Functions "
    Public Overrides Function GetAlias() As String
        ' Gives "<friendly name>: <description>, <friendly name>: True" or "...False".
        Return DescriptionDescriptor.FriendlyName & ": " & Description & ", " & IsActiveDescriptor.FriendlyName & ": " & IsActive
    End Function

    Public Function IsSubCategory() As Boolean
        Return Not Me.m_ParentContactCategory Is Nothing
    End Function

    Public Function IsLeaf() As Boolean
        ' True when there are no children or every child is inactive.
        Return ChildContactCategories.All(Function(ccc) Not ccc.IsActive)
    End Function

    ''' <summary>
    ''' Creates a new contact category object
    ''' </summary>
    ''' <param name="description">The category's description</param>
    ''' <param name="parentContactCategory">Optional parent category</param>
    ''' <returns>The newly created instance of ContactCategory</returns>
    Public Shared Function CreateNewContactCategory(description As String, Optional parentContactCategory As ContactCategory = Nothing) As ContactCategory
        ' Blank and whitespace-only descriptions are also rejected here.
        If String.IsNullOrWhiteSpace(description) Then
            Throw New ArgumentNullException("description", "description cannot be null or empty")
        End If
        Dim contactCategory As New ContactCategory With {
            .m_ParentContactCategory = parentContactCategory,
            .Description = description
        }
        ' The null-conditional skips this step for a top-level category.
        parentContactCategory?.ChildContactCategories.Add(contactCategory)
        ' A new instance starts inactive, so this assignment passes the change check and also
        ' activates every ancestor.
        contactCategory.IsActive = True
        Return contactCategory

    End Function
    Public Function IsContactCategoryOrHasContactCategoryAsChild(contactCategoryToCheck As ContactCategory) As Boolean
        ' Compares by PrimaryKey, not by reference, and searches every descendant recursively. A
        ' null argument gives False.
        Return If(contactCategoryToCheck Is Nothing,
               False,
               PrimaryKey.Equals(contactCategoryToCheck.PrimaryKey) OrElse
               ChildContactCategories.Any(Function(ccc) ccc.IsContactCategoryOrHasContactCategoryAsChild(contactCategoryToCheck)))
    End Function
    Public Overrides Sub Validate()
        MyBase.Validate()
        ValidateStringProperty(DescriptionDescriptor, m_Description)
    End Sub
    Protected Overrides ReadOnly Property DatabaseTableName As String
        Get
            Return CONTACT_CATEGORY_DATABASE_TABLE
        End Get
    End Property
    ''' <summary>
    ''' Opens its own connection for callers that hold none. IsBusinessRuleCompliant uses this
    ''' overload, so each delete check opens a connection.
    ''' </summary>
    Public Function IsUsed() As Boolean
        Dim isUsed_ As Boolean
        Using sqlConn As SqlConnection = Connectivity.GetSqlConnection
            sqlConn.Open()
            isUsed_ = IsUsed(sqlConn)
        End Using
        Return isUsed_
    End Function
    Public Function IsUsed(sqlConn As SqlConnection, Optional sqlTrans As SqlTransaction = Nothing) As Boolean
        ' Any child, active or not, counts as a use before the database is queried.
        If ChildContactCategories.Any Then
            Return True
        End If
        ' OrElse skips the client table when a person link is already found.
        Return DependencyInTable(sqlConn, sqlTrans, "PersonContactCategory", "ContactCategoryID") OrElse
            DependencyInTable(sqlConn, sqlTrans, "ClientContactCategory", "ContactCategoryID")
    End Function

#End Region

#Region " Private Functions "
    Private Function DependencyInTable(sqlConn As SqlConnection, sqlTrans As SqlTransaction, tableName As String, Optional fieldName As String = "ContactCategoryID") As Boolean
        Return DoesValueOccurInTable(tableName, fieldName, Me.PrimaryKey, sqlConn, sqlTrans)
    End Function
#End Region

#Region " Save Pattern "
    Protected Overrides Function GetSaveBuilder() As SqlBuilder
        Dim builder = MyBase.GetSaveBuilder()
        builder.AddColumn(ContactCategoryIDDescriptor, Me.PrimaryKey).IsPrimaryKeyColumn = True
        builder.AddColumn(DescriptionDescriptor, Description)
        builder.AddColumn(IsActiveDescriptor, IsActive)
        ' With no parent, Guid.Empty is passed, and SaveGuidEmptyAsNull writes it as NULL.
        builder.AddColumn(ParentCategoryDescriptor, If(ParentCategory Is Nothing, Guid.Empty, ParentCategory.PrimaryKey)).SaveGuidEmptyAsNull = True
        Return builder.GetSelf()
    End Function

#End Region

#Region " Load Pattern "
    Public Shared Function Load(sqlConn As SqlConnection, Optional sqlTrans As SqlTransaction = Nothing) As List(Of ContactCategory)
        ' For management of parent/child
        Dim contactCategories As New ConcurrentDictionary(Of Guid, ContactCategory)
        Dim parentChildTracking As New ConcurrentBagOfValues(Of Guid, ContactCategory)

        Dim loadBuilder As SqlLoadBuilderWithContext(Of ContactCategory) = GetLoadBuilder3G(Of ContactCategory)()
        loadBuilder.DatabaseTable = CONTACT_CATEGORY_DATABASE_TABLE
        loadBuilder.GetAndSetEntityFactory(Of Guid)(Function() New ContactCategory, True).
            AddDataKeyElement(Of Guid)(ContactCategoryIDDescriptor, Sub(dataKey, valueFromDatabase) dataKey.Element1 = valueFromDatabase)
        ' Description goes through its setter, so it is trimmed and validated. IsActive is written
        ' to the field directly, so the activation cascade does not run while parents are still
        ' unlinked.
        loadBuilder.AddColumn(Of String, ContactCategory)(DescriptionDescriptor, Sub(cc, valueFromDatabase) cc.Description = valueFromDatabase)
        loadBuilder.AddColumn(Of Boolean, ContactCategory)(IsActiveDescriptor, Sub(cc, valueFromDatabase) cc.m_IsActive = valueFromDatabase)
        loadBuilder.AddColumn(Of Guid?, ContactCategory)(ParentCategoryDescriptor,
                                                         Sub(cc, valueFromDatabase)
                                                             ' Each entity is registered by key in this column's
                                                             ' setter. TryAdd keeps the first entity if a key
                                                             ' repeats.
                                                             contactCategories.TryAdd(cc.PrimaryKey, cc)
                                                             If valueFromDatabase.HasValue Then
                                                                 ' Child-to-parent pairs are only recorded here and
                                                                 ' resolved after all rows are read, because a parent
                                                                 ' row may arrive after its child.
                                                                 parentChildTracking.Add(valueFromDatabase.Value, cc)
                                                             End If
                                                         End Sub)
        loadBuilder.Load(sqlConn, sqlTrans)
        For Each linkBetweenChildAndParent In parentChildTracking
            Dim childEntity As ContactCategory = linkBetweenChildAndParent.Value2
            ' A parent id with no loaded row raises KeyNotFoundException from the dictionary
            ' indexer.
            Dim parentEntity As ContactCategory = contactCategories(linkBetweenChildAndParent.Value1)
            ' The Contains check stops the same child from being added to a parent twice.
            If Not parentEntity.ChildContactCategories.Contains(childEntity) Then
                linkBetweenChildAndParent.Value2.m_ParentContactCategory = parentEntity
                parentEntity.ChildContactCategories.Add(childEntity)
            End If
        Next

        ' The order of the returned list is not defined by the dictionary.
        Return contactCategories.Values.ToList
    End Function

    Protected Overrides Function SaveAntecedences(sqlConn As SqlConnection, Optional sqlTrans As SqlTransaction = Nothing) As Integer
        ' A non-null parent is saved as well, and its count is added. The parent's own override
        ' does the same, so the whole chain up to the root is saved.
        Dim count As Integer = MyBase.SaveAntecedences(sqlConn, sqlTrans)
        If Not ParentCategory Is Nothing Then
            count += ParentCategory.SaveEntity(sqlConn, sqlTrans)
        End If
        Return count
    End Function

#End Region

#Region " Business Rules "
    Protected Overrides Function IsBusinessRuleCompliant(permissionAssister As PermissionAssister) As Boolean
        ' 1. Property Write permission is denied in the base class if base class is not compliant
        If Not MyBase.IsBusinessRuleCompliant(permissionAssister) Then
            Return False
        End If

        ' 2. All cases where writing to the entity IS NOT allowed for this entity
        If permissionAssister.PermissionRequest = PermissionRequestEnum.WriteData Then
            ' The cast assumes that every WriteData request arrives as a
            ' PropertyPermissionAssister.
            Dim propertyAssister = DirectCast(permissionAssister, PropertyPermissionAssister)
            ' Writing ChildContactCategories is refused on a sub-category, so only top-level
            ' categories may have that property written.
            If BusinessEntityPropertyDescriptor.GetPropertyDescriptors(MyBase.GetType()).GetValueOrDefault(permissionAssister.Name) Is Me.ChildContactCategoriesDescriptor AndAlso
                        IsSubCategory() Then
                Return False
            End If
        End If

        ' 3. Cases where indicators that the business entity has been used are checked here
        If permissionAssister.PermissionRequest = PermissionRequestEnum.DeleteEntity AndAlso IsUsed() Then
            Return False
        End If

        ' 4. At this point we know the rule passed and we can return true, subclasses should override and add restrictions in the same order as 1,2,3,4
        Return True
    End Function

#End Region

End Class

''' <summary>
''' Contact Category Collection
''' </summary>
Public Class ContactCategoryCollection
    Inherits BusinessEntityCollection(Of ContactCategory)

    Sub New(contactCategories As IEnumerable(Of ContactCategory))
        ' Adds the given categories without changing their parent or child links.
        Me.AddRange(contactCategories)
    End Sub
    Public Overrides Function EndSaveDeletedEntities() As BusinessEntityCollection(Of ContactCategory)
        If HasDeletedEntities() Then
            ' Each deleted category is taken out of its parent's child list before the base method
            ' runs, so the parent's IsUsed and IsLeaf no longer count it.
            For Each contactCategory As ContactCategory In DeleteBucket.Where(Function(cc) Not cc.ParentCategory Is Nothing)
                contactCategory.ParentCategory.ChildContactCategories.Remove(contactCategory)
            Next
        End If
        Return MyBase.EndSaveDeletedEntities
    End Function
End Class

''' <summary>
''' Contact categories given as text, as a file import has them.
''' </summary>
Public Module ContactCategoryCollectionExtensions

    ''' <summary>
    ''' Adds the categories named in ';'-separated text, matched on Description without regard to
    ''' case, as the client import does. Unknown names are skipped.
    ''' </summary>
    <Runtime.CompilerServices.Extension()>
    Public Sub LoadDescriptions(categories As BusinessEntityReferenceCollection(Of ContactCategory), descriptions As String)
        ' Null or empty text adds nothing and opens no connection.
        If String.IsNullOrEmpty(descriptions) Then Return
        ' Names are lowercased but not trimmed. "Sales;retail" gives {"sales","retail"}, and
        ' "Sales; Retail" keeps " retail", which matches no trimmed description. Repeated names
        ' collapse in the set.
        Dim names As New HashSet(Of String)(descriptions.ToLower.Split(";"c))
        Using sqlConn = OnSiteBusinessEntityBase.Connectivity.GetSqlConnection
            sqlConn.Open()
            ' Loads every category and filters in memory. A category is added once for each stored
            ' description that matches a name, whether it is active or not.
            categories.AddRange(ContactCategory.Load(sqlConn).Where(Function(cc) names.Contains(cc.Description.ToLower)))
        End Using
    End Sub

End Module
