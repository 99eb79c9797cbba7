' Maps a numbered, named user-defined field title to its own table, keyed by an integer counter,
' and removes the job-document link rows that reference it when it is deleted. The counter comes
' either from the public constructor or, for loaded rows, from the data key that the load builder
' fills. UdfCounter reconciles the two and feeds both the new data key and the save builder's
' primary-key column. Loading writes straight into backing fields, while the public setters trim,
' compare and raise change notifications through the shared descriptors.
Imports System.Data.SqlClient
Imports FenvoRix.Foundation
Public Class DocumentDatabuildUdfTitle
  Inherits OnSiteBusinessEntityBaseWithSavePattern

  Public Const DOCUMENT_DATABUILD_UDF_TITLE_TABLE As String = "DocumentDatabuildUdfTitle"
  ''' <summary>
  ''' Shared descriptors tie each property to its database column and are reused for loading, saving
  ''' and change notification.
  ''' </summary>
  Public Shared ReadOnly UdfCounterDescriptor As BusinessEntityPropertyDescriptor = BusinessEntityPropertyDescriptor.GetPropertyDescriptor(Of DocumentDatabuildUdfTitle, Integer)(Function(a) a.UdfCounter)
  Public Shared ReadOnly UdfNameDescriptor As BusinessEntityPropertyDescriptor = BusinessEntityPropertyDescriptor.GetPropertyDescriptor(Of DocumentDatabuildUdfTitle, String)(Function(a) a.UdfName)
  Public Shared ReadOnly UdfNumberDescriptor As BusinessEntityPropertyDescriptor = BusinessEntityPropertyDescriptor.GetPropertyDescriptor(Of DocumentDatabuildUdfTitle, Integer?)(Function(a) a.UdfNumber)

  ''' <summary>
  ''' Kept parameterless and private, so only the load builder's factory inside this class creates
  ''' an empty instance to fill from the database.
  ''' </summary>
  Private Sub New()
    ' For loading purposes
  End Sub

  ''' <summary>
  ''' Sets the backing fields directly, so a new title raises no change notifications and already
  ''' has a counter before any data key exists.
  ''' </summary>
  Public Sub New(udfCounter As Integer, udfName As String, udfNumber As Integer?)
    Me.New()
    m_UdfCounter = udfCounter
    m_UdfName = udfName
    m_UdfNumber = udfNumber
  End Sub

  Protected Overrides Function GetNewDataKey() As DataKey
    Dim newDataKey As New DataKey(Of Integer)
    ' The key holds a single element, the counter, so the counter must be known before a key is
    ' made.
    newDataKey.Element1 = newDataKey.GetNewElement(UdfCounterDescriptor, UdfCounter)
    Return newDataKey
  End Function

  Private m_UdfCounter As Integer?
  <BusinessEntityPropertyDescriptor(SqlDbType.Int)>
  Public ReadOnly Property UdfCounter As Integer
    <System.Diagnostics.DebuggerStepThrough>
    Get
      ' A counter from the constructor wins; otherwise it is read once from the loaded data key
      ' and cached, and with neither available the getter throws.
      If Not m_UdfCounter.HasValue Then
        If Not IsDataKeyInitialised() Then Throw New Exception("UDF Counter must be set or initialised")
        m_UdfCounter = GetDataKey(Of Integer).Element1.Value
      End If
      Return m_UdfCounter.Value
    End Get
  End Property

  Private m_UdfName As String
  <BusinessEntityPropertyDescriptor(SqlDbType.NVarChar, IsNullable:=True, MaxLength:=50)>
  Public Property UdfName As String
    Get
      Return m_UdfName
    End Get
    Set(value As String)
      ' Trimming before comparing means that setting "Name " over "Name" is not a change, while
      ' empty and Nothing are left untrimmed and stay distinct.
      If Not String.IsNullOrEmpty(value) Then value = value.Trim()
      If Not String.Equals(m_UdfName, value) Then
        m_UdfName = value
        OnPropertyChanged(UdfNameDescriptor)
      End If
    End Set
  End Property

  Private m_UdfNumber As Integer?
  <BusinessEntityPropertyDescriptor(SqlDbType.Int, IsNullable:=True)>
  Public Property UdfNumber As Integer?
    Get
      Return m_UdfNumber
    End Get
    Set(value As Integer?)
      ' The shared Equals treats two Nothing values as equal, so clearing an already empty number
      ' raises nothing.
      If Not Equals(m_UdfNumber, value) Then
        m_UdfNumber = value
        OnPropertyChanged(UdfNumberDescriptor)
      End If
    End Set
  End Property

  Public Shared ReadOnly Property DocumentDatabuildUdfCustomControlLinkID As Guid
    Get
      Return New Guid("EADC6355-E139-45ED-8B57-02D500C1E9C4")
    End Get
  End Property

  ''' <summary>
  ''' With UdfNumber 3, UdfName "Cost" and no link this gives "3. Cost - Unassigned". A linked UDF
  ''' shows its document's description instead, and a Nothing number leaves the text before the dot
  ''' empty.
  ''' </summary>
  Public Function GetUdfDescription(Optional ByVal withUdfDocumentLink As JobDocumentDatabuildUdf = Nothing) As String
    Dim udfLinkLabel As String = If(withUdfDocumentLink Is Nothing, "Unassigned", withUdfDocumentLink.Document.Description)
    Return $"{Me.UdfNumber}. {Me.UdfName} - {udfLinkLabel}"
  End Function

#Region " Loading & Saving "

  Protected Overrides ReadOnly Property DatabaseTableName As String
    Get
      Return DOCUMENT_DATABUILD_UDF_TITLE_TABLE
    End Get
  End Property

  Public Overloads Shared Function GetLoadBuilder3g() As SqlLoadBuilderWithContext(Of DocumentDatabuildUdfTitle)
    Dim loader = GetLoadBuilder3G(Of DocumentDatabuildUdfTitle)()
    loader.DatabaseTable = DOCUMENT_DATABUILD_UDF_TITLE_TABLE

    ' The factory uses the private constructor, and the database key goes into the data key's
    ' first element, which UdfCounter later reads.
    loader _
        .GetAndSetEntityFactory(Of Integer)(Function() New DocumentDatabuildUdfTitle, False) _
        .AddDataKeyElement(UdfCounterDescriptor, Sub(x, valueFromDatabase) x.Element1 = valueFromDatabase)

    ' Columns are written to backing fields, bypassing the setters, so loaded names are not
    ' trimmed and loading raises no change notifications.
    loader.AddColumn(UdfNameDescriptor, Sub(x, valueFromDatabase) x.m_UdfName = valueFromDatabase)
    loader.AddColumn(UdfNumberDescriptor, Sub(x, valueFromDatabase) x.m_UdfNumber = valueFromDatabase)

    Return loader.GetSelf
  End Function

  Protected Overrides Function GetSaveBuilder() As SqlBuilder
    Dim saver As SqlBuilder = MyBase.GetSaveBuilder

    saver.AddColumn(UdfCounterDescriptor, Me.UdfCounter).IsPrimaryKeyColumn = True
    saver.AddColumn(UdfNameDescriptor, Me.UdfName)
    saver.AddColumn(UdfNumberDescriptor, Me.UdfNumber)

    Return saver.GetSelf
  End Function

  Public Overloads Shared Function Load(sqlconn As SqlConnection, Optional sqlTrans As SqlTransaction = Nothing) As List(Of DocumentDatabuildUdfTitle)
    ' Adds no filter of its own, so it returns whatever rows the builder reads from the table.
    Return GetLoadBuilder3g.Load(sqlconn, sqlTrans)
  End Function

  Protected Overrides Function SaveDeleted(sqlConn As SqlClient.SqlConnection, Optional sqlTrans As SqlClient.SqlTransaction = Nothing) As Integer
    Dim numberOfRowsDeleted = 0
    Dim sqlBuilder = New System.Text.StringBuilder(256)

    Dim udfCounterParameter = DataHelperModule.CreateNewSqlParameter(JobDocumentDatabuildUdf.DocumentDatabuildUdfTitleDescriptor, Me.UdfCounter)
    ' for the JobDocumentDatabuildUdf's that have this one loaded
    sqlBuilder.AppendLine($"DELETE FROM {"JobDocumentDatabuildUdf"}")
    sqlBuilder.AppendLine($"WHERE {JobDocumentDatabuildUdf.DocumentDatabuildUdfTitleDescriptor.DatabaseColumnName} = {udfCounterParameter.ParameterName}")
    Using sqlComm = New SqlCommand(sqlBuilder.ToString, sqlConn, sqlTrans)
      sqlComm.Parameters.Add(udfCounterParameter)
      ' Link rows are deleted first, so none are left pointing at a title whose row is removed
      ' next; the total counts both deletions.
      numberOfRowsDeleted += sqlComm.ExecuteNonQuery
    End Using
    sqlBuilder = Nothing

    ' for the UDF Control 
    numberOfRowsDeleted += MyBase.SaveDeleted(sqlConn, sqlTrans)

    Return numberOfRowsDeleted
  End Function

#End Region

End Class
