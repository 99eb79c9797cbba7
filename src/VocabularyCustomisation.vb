' Keeps the customisable display terms stored in the Vocabulary table, keyed by a fixed integer
' ID, where only Term is editable and saved. The named shared properties such as Defect and Gst
' pass a fixed ID and a fallback term to GetVocabularybyID. If the shared connection is not
' initialised, that returns cached dummy entities built from the fallback term. Otherwise it reads
' the shared dictionary, which is loaded from the database on first access and reused afterwards.
' Creating new rows and deleting rows both throw NotSupportedException.
Imports System.Collections.Concurrent
Imports FenvoRix.Foundation
Imports <xmlns=""> ' Disabled VB Namespace-to-Folder warning

''' <summary>
''' Table holding terms and their customised values.
''' E.g. 'Defect' may be called 'Issue' in a given implementation.
''' </summary>
<DebuggerDisplay("DefaultTerm = {DefaultTerm}, Term = {Term}")>
Public Class VocabularyCustomisation
  Inherits OnSiteBusinessEntityBaseWithSavePattern

#Region "Members for Static Class Variables"
  ''' <summary>
  ''' We need this as a dictionary. It is used to enforce setting the Customised titling without
  ''' impacting data lookup performance.
  ''' </summary>
  Private Shared s_VocabularyCustomisations As Dictionary(Of Integer, VocabularyCustomisation)
#End Region

#Region "Constant Values"
  ''' <summary>
  ''' Each named property below passes one of these IDs. Once connected, each ID must exist as a
  ''' VocabularyCustomisationID row, or Dictionary.Item throws KeyNotFoundException.
  ''' </summary>
  Private Const DEFECT_ID As Integer = 1
  Private Const VARIATION_ID As Integer = 2
  Private Const GST_ID As Integer = 3
  Private Const ENTITY_ID As Integer = 4
  Private Const WHS_ID As Integer = 5
  Private Const ABN_ID As Integer = 6
#End Region

#Region "Member Variables"
  Private m_VocabularyCustomisationID As Integer
  Private m_DefaultTerm As String
  Private m_Term As String
  Private m_Description As String
#End Region

#Region "Constructors"
  ''' <summary>
  ''' Creates an empty VocabularyCustomisation, which is filled in when loaded from the database.
  ''' </summary>
  Public Sub New()
  End Sub

  ''' <summary>
  ''' Creates a VocabularyCustomisation with the given values.
  ''' </summary>
  Private Sub New(ByVal vocabularyCustomisationID As Integer, ByVal defaultTerm As String, ByVal term As String, ByVal description As String)
    ' Only GetDummy calls this constructor. It writes the fields directly, so no property change
    ' notifications are raised.
    m_VocabularyCustomisationID = vocabularyCustomisationID
    m_DefaultTerm = defaultTerm
    m_Term = term
    m_Description = description
  End Sub
#End Region

#Region "Property Descriptors"
  ''' <summary>
  ''' These descriptors name the columns in the load builder, the save builder and the Term change
  ''' notification.
  ''' </summary>
  Public Shared ReadOnly VocabularyCustomisationIDDescriptor As BusinessEntityPropertyDescriptor = BusinessEntityPropertyDescriptor.GetPropertyDescriptor(Of VocabularyCustomisation, Integer)(Function(x) x.VocabularyCustomisationID)
  Public Shared ReadOnly DefaultTermDescriptor As BusinessEntityPropertyDescriptor = BusinessEntityPropertyDescriptor.GetPropertyDescriptor(Of VocabularyCustomisation, String)(Function(x) x.DefaultTerm)
  Public Shared ReadOnly TermDescriptor As BusinessEntityPropertyDescriptor = BusinessEntityPropertyDescriptor.GetPropertyDescriptor(Of VocabularyCustomisation, String)(Function(x) x.Term)
  Public Shared ReadOnly DescriptionDescriptor As BusinessEntityPropertyDescriptor = BusinessEntityPropertyDescriptor.GetPropertyDescriptor(Of VocabularyCustomisation, String)(Function(x) x.Description)
#End Region

#Region "Properties"
  <BusinessEntityPropertyDescriptor(SqlDbType.Int, DatabaseColumnName:="VocabularyCustomisationID", IsNullable:=False)>
  Public ReadOnly Property VocabularyCustomisationID As Integer
    Get
      Return m_VocabularyCustomisationID
    End Get
  End Property

  <BusinessEntityPropertyDescriptor(SqlDbType.NVarChar, DatabaseColumnName:="DefaultTerm", MaxLength:=50, IsNullable:=False)>
  Public ReadOnly Property DefaultTerm As String
    Get
      Return m_DefaultTerm
    End Get
  End Property

  <BusinessEntityPropertyDescriptor(SqlDbType.NVarChar, DatabaseColumnName:="Term", MaxLength:=50, IsNullable:=False)>
  Public Property Term As String
    Get
      Return m_Term
    End Get
    Set(value As String)
      ' The changing notification is raised before the field is stored, and the changed
      ' notification after it, with TermDescriptor. Unlike the other columns, the load builder
      ' sets Term through this setter, so loading raises these notifications too.
      OnPropertyChanging()
      m_Term = value
      OnPropertyChanged(TermDescriptor)
    End Set
  End Property

  <BusinessEntityPropertyDescriptor(SqlDbType.NVarChar, DatabaseColumnName:="Description", MaxLength:=200, IsNullable:=False)>
  Public ReadOnly Property Description As String
    Get
      Return m_Description
    End Get
  End Property

  ''' <summary>
  ''' Dictionary of all VocabularyCustomisations, keyed by their ID.
  ''' </summary>
  Public Shared ReadOnly Property VocabularyCustomisations As Dictionary(Of Integer, VocabularyCustomisation)
    Get
      ' The first access runs the database load. Later accesses return the same dictionary without
      ' touching the database.
      EnsureVocabularyCustomisationsAreLateLoaded()
      Return s_VocabularyCustomisations
    End Get
  End Property

  Public Shared ReadOnly Property Abn As VocabularyCustomisation
    Get
      Dim toReturn As VocabularyCustomisation
      ' The second argument is used only when there is no initialised connection. For example, it
      ' gives a Term of "ABN(Dummy)".
      toReturn = GetVocabularybyID(ABN_ID, "ABN")
      If toReturn Is Nothing Then
        Throw New Exception("ABN VocabularyCustomisation not Loaded")
      End If
      Return toReturn
    End Get
  End Property

  Public Shared ReadOnly Property Defect As VocabularyCustomisation
    Get
      Dim toReturn As VocabularyCustomisation
      toReturn = GetVocabularybyID(DEFECT_ID, "Defect")
      If toReturn Is Nothing Then
        Throw New Exception("Defect VocabularyCustomisation not Loaded")
      End If
      Return toReturn
    End Get
  End Property

  Public Shared ReadOnly Property Gst As VocabularyCustomisation
    Get
      Dim toReturn As VocabularyCustomisation
      toReturn = GetVocabularybyID(GST_ID, "GST")
      If toReturn Is Nothing Then
        Throw New Exception("GST VocabularyCustomisation not Loaded")
      End If
      Return toReturn
    End Get
  End Property

  Public Shared ReadOnly Property Entity As VocabularyCustomisation
    Get
      Dim toReturn As VocabularyCustomisation
      toReturn = GetVocabularybyID(ENTITY_ID, "Entity")
      If toReturn Is Nothing Then
        Throw New Exception("Entity VocabularyCustomisation not Loaded")
      End If
      Return toReturn
    End Get
  End Property

  Public Shared ReadOnly Property Variation As VocabularyCustomisation
    Get
      Dim toReturn As VocabularyCustomisation
      toReturn = GetVocabularybyID(VARIATION_ID, "Variation")
      If toReturn Is Nothing Then
        Throw New Exception("Variation VocabularyCustomisation not Loaded")
      End If
      Return toReturn
    End Get
  End Property

  Public Shared ReadOnly Property Whs As VocabularyCustomisation
    Get
      Dim toReturn As VocabularyCustomisation
      toReturn = GetVocabularybyID(WHS_ID, "WHS")
      If toReturn Is Nothing Then
        Throw New Exception("WHS VocabularyCustomisation not Loaded")
      End If
      Return toReturn
    End Get
  End Property

#End Region

#Region "Database Interaction"

  ''' <summary>
  ''' The database table holding the VocabularyCustomisations.
  ''' </summary>
  Public Const VOCABULARYCUSTOMISATION_DATABASE_TABLE As String = "Vocabulary"

  Protected Overrides ReadOnly Property DatabaseTableName As String
    Get
      Return VOCABULARYCUSTOMISATION_DATABASE_TABLE
    End Get
  End Property

  Protected Overloads Shared Function GetLoadBuilder() As NewOnSiteSqlLoadBuilder(Of VocabularyCustomisation)
    ' The builder creates blank entities through the public parameterless constructor and fills
    ' them column by column.
    Dim toReturn As NewOnSiteSqlLoadBuilder(Of VocabularyCustomisation) = GetLoadBuilder(Of VocabularyCustomisation)()
    With toReturn
      .BusinessEntityConstructorFunction = Function() New VocabularyCustomisation
      .SqlTable = VOCABULARYCUSTOMISATION_DATABASE_TABLE
      ' ID, DefaultTerm and Description are read-only properties, so their values are written
      ' straight to the backing fields.
      .AddColumn(VocabularyCustomisationIDDescriptor, Sub(vo As VocabularyCustomisation, ValueFromDatabase As Integer) vo.m_VocabularyCustomisationID = ValueFromDatabase)
      .AddColumn(DefaultTermDescriptor, Sub(vo As VocabularyCustomisation, ValueFromDatabase As String) vo.m_DefaultTerm = ValueFromDatabase)
      .AddColumn(TermDescriptor, Sub(vo As VocabularyCustomisation, ValueFromDatabase As String) vo.Term = ValueFromDatabase)
      .AddColumn(DescriptionDescriptor, Sub(vo As VocabularyCustomisation, ValueFromDatabase As String) vo.m_Description = ValueFromDatabase)

      Return .GetSelf
    End With
  End Function

  Protected Overrides Function GetSaveBuilder() As Foundation.SqlBuilder
    ' A Nonpersistent entity has never been saved, so creating a row is refused. Only updates of
    ' loaded rows reach the base builder.
    If PersistenceState = Foundation.IPersistenceState.PersistenceStateEnum.Nonpersistent Then
      Throw New NotSupportedException("Creating VocabularyCustomisations in OnSite is not supported.")
    End If
    Dim toReturn As Foundation.SqlBuilder = MyBase.GetSaveBuilder
    ' This column is created in the base class, but we must look up the object by this ID so we need to set it as the ID column.
    toReturn.AddColumn(VocabularyCustomisationIDDescriptor, Me.VocabularyCustomisationID).IsPrimaryKeyColumn = True
    ' Term is the only column added because it is the only property with a public setter.
    toReturn.AddColumn(TermDescriptor, Me.Term)
    Return toReturn.GetSelf
  End Function

  Public Shared Function Load(ByVal sqlConn As SqlClient.SqlConnection, Optional ByVal sqlTrans As SqlClient.SqlTransaction = Nothing) As List(Of VocabularyCustomisation)
    ' A fresh builder is made on every call, so each call returns a new list of new entities. The
    ' sqlTrans argument is passed through unchanged.
    Dim loadBuilder As NewOnSiteSqlLoadBuilder(Of VocabularyCustomisation) = GetLoadBuilder()
    loadBuilder.Load(sqlConn, sqlTrans)
    Return loadBuilder.LoadedItems
  End Function

  Protected Overrides Function SaveDeleted(sqlConn As SqlClient.SqlConnection, Optional sqlTrans As SqlClient.SqlTransaction = Nothing) As Integer
    ' Deletion is refused outright, so the fixed IDs used by the named properties cannot be
    ' removed through this class.
    Throw New NotSupportedException("Deleting VocabularyCustomisations in OnSite is not supported.")
  End Function
#End Region

#Region "Shared Methods"

  ''' <summary>
  ''' Loads the VocabularyCustomisations from the database the first time they are needed.
  ''' </summary>
  ''' <remarks>
  ''' This function is called late, meaning the VocabularyCustomisations are retrieved
  ''' after connectivity is made with the database.
  ''' </remarks>
  Private Shared Sub EnsureVocabularyCustomisationsAreLateLoaded()
    ' The Nothing check acts as the load-once flag. If Load throws, the field stays Nothing and
    ' the next access tries the load again.
    If s_VocabularyCustomisations Is Nothing Then
      ' The Using block disposes the connection even when Load fails.
      Using SQLConnection As SqlClient.SqlConnection = OnSiteBusinessEntityBase.Connectivity.GetSqlConnection
        SQLConnection.Open()
        Dim typeList As List(Of VocabularyCustomisation) = Load(SQLConnection)
        ' ToDictionary throws ArgumentException if two loaded rows share an ID.
        s_VocabularyCustomisations = typeList.ToDictionary(Function(f) f.VocabularyCustomisationID)
      End Using
    End If
  End Sub

  Public Sub ResetToDefault()
    ' This goes through the Term setter, so change notifications fire and a later save writes the
    ' default term back to the database.
    Me.Term = DefaultTerm
  End Sub

  Private Shared Function GetVocabularybyID(ByVal id As Integer, Optional dummyTerm As String = Nothing) As VocabularyCustomisation
    ' The initialisation state is checked on every call. The same property can return a dummy
    ' before the connection is initialised and the real row afterwards.
    If OnSiteBusinessEntityBase.Connectivity.GetConnection.IsInitialised = False Then
      Return GetDummy(id, dummyTerm)
    End If
    Return VocabularyCustomisations.Item(id)
  End Function

  ''' <summary>
  ''' If there is no initialised connection, fake entities will be returned instead.
  ''' </summary>
  ''' <param name="idNumber">The Vocabulary ID of the Vocabulary being returned.</param>
  Private Shared Function GetDummy(ByVal idNumber As Integer, Optional dummyTerm As String = Nothing) As VocabularyCustomisation
    Static DummyVocabulary As ConcurrentDictionary(Of Integer, VocabularyCustomisation) = Nothing
    If DummyVocabulary Is Nothing Then
      ' If several threads see Nothing at the same time, CompareExchange stores only the first new
      ' dictionary. All callers then share that one instance.
      Threading.Interlocked.CompareExchange(DummyVocabulary, New ConcurrentDictionary(Of Integer, VocabularyCustomisation), Nothing)
    End If
    ' ContainsKey followed by TryAdd can race between threads, but TryAdd keeps the first entry.
    ' Because the result is read back from the dictionary, each ID always maps to a single dummy.
    If Not DummyVocabulary.ContainsKey(idNumber) Then
      If Not String.IsNullOrWhiteSpace(dummyTerm) Then
        ' For example, id 3 with "GST" gives DefaultTerm and Term "GST(Dummy)" and Description
        ' "Dummy Vocabulary. ID: 3 Term: GST".
        DummyVocabulary.TryAdd(idNumber, New VocabularyCustomisation(idNumber, dummyTerm & "(Dummy)", dummyTerm & "(Dummy)", "Dummy Vocabulary. ID: " & idNumber.ToString & " Term: " & dummyTerm))
      Else
        ' For example, id 7 with no term gives "Dummy DefaultTerm: 7", "Dummy Term: 7" and "Dummy
        ' Description:7".
        DummyVocabulary.TryAdd(idNumber, New VocabularyCustomisation(idNumber, "Dummy DefaultTerm: " & idNumber.ToString, "Dummy Term: " & idNumber.ToString, "Dummy Description:" & idNumber.ToString))
      End If
    End If
    Return DummyVocabulary(idNumber)
  End Function

#End Region

End Class
