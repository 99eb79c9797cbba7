' Models one row of the InspectionTemplate table together with its child template questions. The
' shared Load fills a filter table from the load options and then uses the builder from
' GetLoadBuilder, which writes each column straight into the private fields. Saving writes the
' template's own columns through GetSaveBuilder and then saves any loaded questions in
' SaveDependencies; deleting removes all questions before the template row. Questions are fetched
' lazily on first use, on the caller's connection if one is given and otherwise on a fresh one. A
' nested permission retriever falls back to the ManageSettings permission for create, edit and
' delete.
Imports System.Data.SqlClient
Imports System.Text
Imports FenvoRix.Foundation

Namespace Inspections
  Public Class InspectionTemplate
    Inherits OnSiteBusinessEntityBaseWithSavePattern
    Implements IPrimaryKey(Of Guid)

    ''' <summary>
    ''' Shared by DatabaseTableName and the load builder, so loading and saving address the same
    ''' table.
    ''' </summary>
    Public Const INSPECTION_TEMPLATE_DATABASE_TABLE As String = "InspectionTemplate"

#Region " Entity base overrides "

    ''' <summary>
    ''' The single key element comes from PrimaryKey, so a template that has no ID yet gets one
    ''' generated at this point.
    ''' </summary>
    Protected Overrides Function GetNewDataKey() As Foundation.DataKey
      Dim NewDataKey As New DataKey(Of Guid)
      NewDataKey.Element1 = NewDataKey.GetNewElement(InspectionTemplateIDDescriptor, PrimaryKey)
      Return NewDataKey
    End Function

    Protected Overrides ReadOnly Property DatabaseTableName As String
      Get
        Return INSPECTION_TEMPLATE_DATABASE_TABLE
      End Get
    End Property

#End Region

#Region " Inspection Template columns "

    ''' <summary>
    ''' The ID is fixed on first read. It is taken from the data key when that key is initialised;
    ''' otherwise a new Guid is generated and stored, so an unsaved template returns the same ID on
    ''' every later read and save.
    ''' </summary>
    <BusinessEntityPropertyDescriptor(SqlDbType.UniqueIdentifier)>
    Public ReadOnly Property PrimaryKey As Guid Implements IPrimaryKey(Of Guid).PrimaryKey
      Get
        If Not m_InspectionTemplateID.HasValue Then
          m_InspectionTemplateID = If(IsDataKeyInitialised(), GetDataKey(Of Guid)().Element1.Value, Guid.NewGuid)
        End If
        Return m_InspectionTemplateID.Value
      End Get
    End Property
    Private m_InspectionTemplateID As Nullable(Of Guid)
    ''' <summary>
    ''' Descriptor for the ID column. It is used for the data key, the load column, the save column
    ''' and the filter-table join.
    ''' </summary>
    Public Shared ReadOnly InspectionTemplateIDDescriptor As BusinessEntityPropertyDescriptor

    <BusinessEntityPropertyDescriptor(SqlDbType.NVarChar, MaxLength:=250)>
    Public Property Name As String
      Get
        Return m_Name
      End Get
      Set(value As String)
        ' String.Equals here is ordinal and case-sensitive, so only a real change raises the
        ' notification. Assigning "abc" over "abc" does nothing, while "ABC" over "abc" does
        ' notify.
        If Not String.Equals(value, Name) Then
          m_Name = value
          OnPropertyChanged(NameDescriptor)
        End If
      End Set
    End Property
    Private m_Name As String
    Public Shared ReadOnly NameDescriptor As BusinessEntityPropertyDescriptor

    ''' <summary>
    ''' Persisted as the category's ID in the DefectCategoryID column. Unlike Name and Active, this
    ''' setter notifies even when the same category is assigned again.
    ''' </summary>
    <BusinessEntityPropertyDescriptor(SqlDbType.UniqueIdentifier, DatabaseColumnName:="DefectCategoryID")>
    Public Property DefectCategory As DefectCategory
      Get
        Return m_DefectCategory
      End Get
      Set(value As DefectCategory)
        m_DefectCategory = value
        OnPropertyChanged(DefectCategoryDescriptor)
      End Set
    End Property
    Private m_DefectCategory As DefectCategory
    Public Shared ReadOnly DefectCategoryDescriptor As BusinessEntityPropertyDescriptor

    ''' <summary>
    ''' The first read may query the database on a new connection. Later reads return the same
    ''' collection object.
    ''' </summary>
    Public ReadOnly Property InspectionTemplateQuestions As BusinessEntityCollection(Of InspectionTemplateQuestion)
      Get
        EnsureInspectionTemplateQuestionsAreLateLoaded()
        Return m_InspectionTemplateQuestions
      End Get
    End Property
    Private m_InspectionTemplateQuestions As BusinessEntityCollection(Of InspectionTemplateQuestion)

    ''' <summary>
    ''' Stored as an integer in the DefaultResponse column.
    ''' </summary>
    <BusinessEntityPropertyDescriptor(SqlDbType.Int, DatabaseColumnName:="DefaultResponse")>
    Public Property DefaultAnswerResponse As InspectionQuestionResponseEnum
      Get
        Return m_DefaultAnswerResponse
      End Get
      Set(value As InspectionQuestionResponseEnum)
        m_DefaultAnswerResponse = value
        OnPropertyChanged(DefaultAnswerResponseDescriptor)
      End Set
    End Property
    Private m_DefaultAnswerResponse As InspectionQuestionResponseEnum
    Public Shared ReadOnly DefaultAnswerResponseDescriptor As BusinessEntityPropertyDescriptor

    <BusinessEntityPropertyDescriptor(SqlDbType.Bit)>
    Public Property Active As Boolean
      Get
        Return m_Active
      End Get
      Set(value As Boolean)
        ' Notifies only when the value actually flips.
        If m_Active <> value Then
          m_Active = value
          OnPropertyChanged(ActiveDescriptor)
        End If
      End Set
    End Property
    Private m_Active As Boolean
    Public Shared ReadOnly ActiveDescriptor As BusinessEntityPropertyDescriptor

#End Region


#Region " Loading "

    ''' <summary>
    ''' When the options carry no cached categories, they are loaded here so that every template row
    ''' can resolve its DefectCategoryID to an object. The filter table exists only inside the Using
    ''' block, so the builder's load must run within it.
    ''' </summary>
    Public Overloads Shared Function Load(loadOptions As InspectionTemplateLoadOptions, sqlConn As SqlConnection, Optional sqlTrans As SqlTransaction = Nothing) As List(Of InspectionTemplate)
      If loadOptions.CachedDefectCategories Is Nothing Then
        loadOptions.CachedDefectCategories = DefectCategory.Load(sqlConn, sqlTrans, False)
      End If
      Dim LoadedObjects As List(Of InspectionTemplate)
      Using loadOptions.CreateAndPopulateFilterTable(sqlConn, sqlTrans)
        ' Keyed by category ID. ToDictionary throws if the cached categories contain two entries
        ' with the same ID.
        Dim LoadBuilder As SqlLoadBuilderWithContext(Of InspectionTemplate) = GetLoadBuilder(loadOptions.CachedDefectCategories.ToDictionary(Function(dc) dc.PrimaryKey))
        Dim sb As New StringBuilder(64)
        ' When no filter table was created, no join line is appended.
        If loadOptions.WasFilterTableCreated Then
          ' The inner join on the template ID keeps only the templates whose IDs the options wrote
          ' to the filter table. For example, a filter holding two IDs yields at most two
          ' templates. The placeholder tokens are swapped for the real table and column names just
          ' below.
          sb.AppendLine("INNER JOIN <FilterTable> ft ON t.<InspectionQuestionIDColumn> = ft.<InspectionQuestionIDColumn>")
        End If
        sb.Replace("<FilterTable>", loadOptions.FilterTableName)
        sb.Replace("<InspectionQuestionIDColumn>", InspectionTemplateIDDescriptor.DatabaseColumnName)
        LoadBuilder.DatabaseTableJoinQuery = sb.ToString
        LoadedObjects = LoadBuilder.Load(sqlConn, sqlTrans)
      End Using
      Return LoadedObjects
    End Function

    ''' <summary>
    ''' Each AddColumn lambda writes directly to a private field, so loading raises no
    ''' property-change notifications.
    ''' </summary>
    Public Overloads Shared Function GetLoadBuilder(defectCategoryDictionary As IDictionary(Of Guid, DefectCategory)) As SqlLoadBuilderWithContext(Of InspectionTemplate)
      Dim LoadBuilder As SqlLoadBuilderWithContext(Of InspectionTemplate) = GetLoadBuilder3G(Of InspectionTemplate)()
      LoadBuilder.DatabaseTable = INSPECTION_TEMPLATE_DATABASE_TABLE

      ' Registers the factory for new instances and makes the ID column the data-key element.
      ' PrimaryKey reads that element whenever its own field is unset.
      LoadBuilder.GetAndSetEntityFactory(Of Guid)(Function() New InspectionTemplate(), True).AddDataKeyElement(InspectionTemplateIDDescriptor, Sub(dataKey, valueFromDatabase) dataKey.Element1 = valueFromDatabase)
      LoadBuilder.AddColumn(Of Guid)(InspectionTemplateIDDescriptor, Sub(i, ValueFromDatabase) i.m_InspectionTemplateID = ValueFromDatabase)
      LoadBuilder.AddColumn(Of String)(NameDescriptor, Sub(i, ValueFromDatabase) i.m_Name = ValueFromDatabase)
      ' Looks the category up by the row's ID. If that ID is not in the dictionary, this throws
      ' KeyNotFoundException.
      LoadBuilder.AddColumn(Of Guid)(DefectCategoryDescriptor, Sub(i, ValueFromDatabase) i.m_DefectCategory = defectCategoryDictionary(ValueFromDatabase))
      ' CType keeps the stored integer unchanged, so values outside the enum's named members still
      ' load.
      LoadBuilder.AddColumn(Of Integer)(DefaultAnswerResponseDescriptor, Sub(i, ValueFromDatabase) i.m_DefaultAnswerResponse = CType(ValueFromDatabase, InspectionQuestionResponseEnum))
      LoadBuilder.AddColumn(Of Boolean)(ActiveDescriptor, Sub(i, ValueFromDatabase) i.m_Active = ValueFromDatabase)
      Return LoadBuilder.GetSelf
    End Function

#End Region

#Region " Saving "

    ''' <summary>
    ''' Adds this class's columns to the base builder, with the ID column flagged as the primary
    ''' key. DefectCategory must be set: with Nothing, reading its PrimaryKey throws
    ''' NullReferenceException.
    ''' </summary>
    Protected Overrides Function GetSaveBuilder() As SqlBuilder
      Dim sb As SqlBuilder = MyBase.GetSaveBuilder
      sb.AddColumn(InspectionTemplateIDDescriptor, PrimaryKey).IsPrimaryKeyColumn = True
      sb.AddColumn(NameDescriptor, Name)
      sb.AddColumn(DefectCategoryDescriptor, DefectCategory.PrimaryKey)
      sb.AddColumn(DefaultAnswerResponseDescriptor, DefaultAnswerResponse)
      sb.AddColumn(ActiveDescriptor, Active)
      Return sb.GetSelf
    End Function

    ''' <summary>
    ''' Questions are saved only if the collection was ever created by access or copying, so an
    ''' untouched template skips the child save. The result is the base row count plus the
    ''' questions' row count.
    ''' </summary>
    Protected Overrides Function SaveDependencies(sqlConn As SqlConnection, Optional sqlTrans As SqlTransaction = Nothing) As Integer
      Dim RowsAffected As Integer = MyBase.SaveDependencies(sqlConn, sqlTrans)
      If m_InspectionTemplateQuestions IsNot Nothing Then
        RowsAffected += Save(Of InspectionTemplateQuestion)(m_InspectionTemplateQuestions, sqlConn, sqlTrans)
      End If
      Return RowsAffected
    End Function

    ''' <summary>
    ''' Both cancel and end act only while a save is in progress. They cascade to the question
    ''' collection, so the parent and its children leave the saving state together.
    ''' </summary>
    Protected Overrides Sub CancelSaveEntityInternal()
      If IsSaving Then
        MyBase.CancelSaveEntityInternal()
        If m_InspectionTemplateQuestions IsNot Nothing Then m_InspectionTemplateQuestions.CancelSaveEntities()
      End If
    End Sub
    Protected Overrides Sub EndSaveEntityInternal()
      If IsSaving Then
        MyBase.EndSaveEntityInternal()
        If m_InspectionTemplateQuestions IsNot Nothing Then m_InspectionTemplateQuestions.EndSaveEntities()
      End If
    End Sub

    ''' <summary>
    ''' Children go first. Questions are late-loaded on the save's own connection and transaction if
    ''' needed, all of them are marked removed and saved, and only then does the base delete the
    ''' template row.
    ''' </summary>
    Protected Overrides Function SaveDeleted(sqlConn As SqlConnection, Optional sqlTrans As SqlTransaction = Nothing) As Integer
      Dim RowsAffected As Integer = 0
      EnsureInspectionTemplateQuestionsAreLateLoaded(sqlConn, sqlTrans)
      InspectionTemplateQuestions.RemoveAll()
      RowsAffected += Save(Of InspectionTemplateQuestion)(m_InspectionTemplateQuestions, sqlConn, sqlTrans)
      Return RowsAffected + MyBase.SaveDeleted(sqlConn, sqlTrans)
    End Function

#End Region

#Region " Inspection Templates "

    ''' <summary>
    ''' The copy gets a new ID on its first PrimaryKey read, and is always Active even when the
    ''' source is not. Its name combines the source name with the current time in the "g" short date
    ''' and time pattern. It shares the same DefectCategory object as the source.
    ''' </summary>
    Public Overloads Function CopyTemplate() As InspectionTemplate
      Dim NewInspTemplate As New InspectionTemplate() With {.Name = String.Format("Copy of {0} [{1:g}]", Name, Date.Now),
                                                            .DefectCategory = DefectCategory,
                                                            .DefaultAnswerResponse = DefaultAnswerResponse,
                                                            .Active = True} '--> Copy questions
      ' Select is lazy, so AddRange is what runs CopyQuestionToTemplate for each question. Reading
      ' either template's InspectionTemplateQuestions may trigger a late load, including a
      ' database query for the copy's new ID before the copies are added.
      Dim NewQuestions As IEnumerable(Of InspectionTemplateQuestion) = InspectionTemplateQuestions.Select(Function(x) x.CopyQuestionToTemplate(NewInspTemplate))
      NewInspTemplate.InspectionTemplateQuestions.AddRange(NewQuestions)
      Return NewInspTemplate
    End Function

    ''' <summary>
    ''' The template itself, not a copy, is passed to the Inspection constructor along with the
    ''' current logged-in user.
    ''' </summary>
    Public Function CreateInspectionFromTemplate(ByVal job As Job, ByVal inspectionRetriever As IInspectionRepository) As Inspection
      Return New Inspection(job, Me, User.CurrentlyLoggedInUser, inspectionRetriever)
    End Function

#End Region

#Region " Late Loading "

    ''' <summary>
    ''' This runs once per instance. The empty collection is assigned before the load, so if the
    ''' load returns nothing or throws, later accesses do not query again. With a given connection,
    ''' the load uses the caller's transaction; otherwise a new connection is opened without a
    ''' transaction and disposed afterwards.
    ''' </summary>
    Private Sub EnsureInspectionTemplateQuestionsAreLateLoaded(Optional sqlConn As SqlConnection = Nothing, Optional sqlTrans As SqlTransaction = Nothing)
      If m_InspectionTemplateQuestions Is Nothing Then
        Dim LoadOptions As New InspectionTemplateQuestionLoadOptions
        LoadOptions.CachedInspectionTemplates = {Me}
        ' Restricts the question load to this template's ID, with this instance supplied as the
        ' cached template.
        LoadOptions.InspectionTemplateIDs = {PrimaryKey}
        m_InspectionTemplateQuestions = New BusinessEntityCollection(Of InspectionTemplateQuestion)
        If sqlConn IsNot Nothing Then
          m_InspectionTemplateQuestions.AddRangeFromDatabase(InspectionTemplateQuestion.Load(LoadOptions, sqlConn, sqlTrans))
        Else
          Using newSqlConn As SqlConnection = Connectivity.GetSqlConnection()
            newSqlConn.Open()
            m_InspectionTemplateQuestions.AddRangeFromDatabase(InspectionTemplateQuestion.Load(LoadOptions, newSqlConn))
          End Using
        End If
      End If
    End Sub

#End Region

#Region " Property Updating "

    ''' <summary>
    ''' Does nothing while the entity is loading, so values read from the database are not
    ''' overwritten. When no time is supplied, the local Date.Now is used.
    ''' </summary>
    Public Overloads Sub UpdateLastUpdatedOnProperties(updatingName As String, Optional updatedTime As Nullable(Of DateTime) = Nothing)
      If IsLoading Then Return
      LastUpdatedBy = updatingName
      LastUpdatedOn = If(updatedTime.HasValue, updatedTime.Value, Date.Now)
    End Sub

#End Region

#Region " Permissions "

    ''' <summary>
    ''' Returns whether or not the property is actually used (i.e. read and written to) in this class when saved.
    ''' </summary>
    ''' <param name="propertyDescriptor">The PropertyDescriptor with which to find out whether or not the property is used in this class.</param>
    ''' <returns>True if the property is used in this class; False otherwise.</returns>
    Protected Overloads Shared Function IsPropertyUsedInClass(propertyDescriptor As BusinessEntityPropertyDescriptor, intent As BusinessEntityBase.IsPropertyUsedIntentEnum) As Boolean
      ' The two last-updated columns are reported as used for any intent. Every other descriptor
      ' defers to the base class's rule.
      If propertyDescriptor Is OnSiteBusinessEntityBaseWithSavePattern.LastUpdatedByDescriptor Then
        Return True
      ElseIf propertyDescriptor Is OnSiteBusinessEntityBaseWithSavePattern.LastUpdatedOnDescriptor Then
        Return True
      Else
        Return OnSiteBusinessEntityBaseWithSavePattern.IsPropertyUsedInClass(propertyDescriptor, intent)
      End If
    End Function

    Protected Overrides Function GetNewPermissionRetriever() As PermissionRetriever
      Return New InspectionTemplatePermissionRetriever
    End Function

    Private Class InspectionTemplatePermissionRetriever
      Inherits PermissionRetriever(Of InspectionTemplate)

      ''' <summary>
      ''' The base permission ID wins when it is not Nothing. Otherwise the enum member's name is
      ''' used, so a base result of Nothing becomes "ManageSettings". Edit and delete below follow
      ''' the same rule.
      ''' </summary>
      Protected Overrides Function GetCreatePermissionId(businessEntity As InspectionTemplate, permissionAssister As PermissionAssister) As String
        Dim permissionId As String = MyBase.GetCreatePermissionId(businessEntity, permissionAssister)
        If permissionId Is Nothing Then
          permissionId = PermissionCodeEnum.ManageSettings.ToString
        End If
        Return permissionId
      End Function

      Protected Overrides Function GetDeletePermissionId(businessEntity As InspectionTemplate, permissionAssister As PermissionAssister) As String
        Dim permissionId As String = MyBase.GetDeletePermissionId(businessEntity, permissionAssister)
        If permissionId Is Nothing Then
          permissionId = PermissionCodeEnum.ManageSettings.ToString
        End If
        Return permissionId
      End Function

      Protected Overrides Function GetEditPermissionId(businessEntity As InspectionTemplate, permissionAssister As PermissionAssister) As String
        Dim permissionId As String = MyBase.GetEditPermissionId(businessEntity, permissionAssister)
        If permissionId Is Nothing Then
          permissionId = PermissionCodeEnum.ManageSettings.ToString
        End If
        Return permissionId
      End Function

    End Class

#End Region

  End Class

End Namespace
