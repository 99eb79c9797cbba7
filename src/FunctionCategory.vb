' Abstract base for function categories: a trimmed, change-tracked Name, a Functions collection,
' and an ID that each subclass supplies. A generic load builder maps the Name column straight to
' its field. Load builds the category list from the fixed system categories, then passes it with
' the connection and transaction to [Function].Load.
Imports FenvoRix.Foundation

Public MustInherit Class FunctionCategory
  Inherits OnSiteBusinessEntityBase

  Protected Sub New()
    ' Nothing to construct.
  End Sub

  <BusinessEntityPropertyDescriptor(SqlDbType.Variant)>
  Public MustOverride ReadOnly Property CategoryID As Object

  Private m_Name As String

  Public Shared ReadOnly CategoryIDDescriptor As BusinessEntityPropertyDescriptor = BusinessEntityPropertyDescriptor.GetPropertyDescriptor(Function(x As FunctionCategory) x.CategoryID)
  Public Shared ReadOnly NameDescriptor As BusinessEntityPropertyDescriptor = BusinessEntityPropertyDescriptor.GetPropertyDescriptor(Function(x As FunctionCategory) x.Name)

  <BusinessEntityPropertyDescriptor(SqlDbType.VarChar, maxLength:=100)>
  Public Property Name As String
    <DebuggerStepThrough>
        Get
      Return m_Name
    End Get
    Set(value As String)
      ' Non-empty input is trimmed, so "  Job " is stored as "Job", while Nothing passes through
      ' untouched. VB's <> treats Nothing and "" as equal, so blanking an already empty name
      ' raises no events.
      If Not String.IsNullOrEmpty(value) Then
        value = value.Trim()
      End If
      If value <> m_Name Then
        OnPropertyChanging()
        m_Name = value
        OnPropertyChanged(NameDescriptor)
      End If
    End Set
  End Property

  Private m_Functions As New BusinessEntityCollection(Of [Function])
  Public ReadOnly Property Functions As BusinessEntityCollection(Of [Function])
    Get
      Return m_Functions
    End Get
  End Property

  Protected Overloads Shared Function GetLoadBuilder(Of TFunctionCategory As FunctionCategory)() As NewSqlLoadBuilder(Of TFunctionCategory)
    With New NewOnSiteSqlLoadBuilder(Of TFunctionCategory)
      ' The value is written through the FunctionCategory cast straight to m_Name, so loaded names
      ' skip the setter's trimming and change notifications.
      .AddColumn(Of TFunctionCategory, String)(NameDescriptor, Sub(e As TFunctionCategory, ValueFromDatabase As String) DirectCast(e, FunctionCategory).m_Name = ValueFromDatabase)
      Return .GetSelf()
    End With
  End Function

  Public Overloads Shared Function Load(sqlConn As SqlClient.SqlConnection, Optional sqlTrans As SqlClient.SqlTransaction = Nothing) As List(Of FunctionCategory)
    Dim categories As New List(Of FunctionCategory)
    categories.AddRange(SystemFunctionCategory.Load(sqlConn))
    [Function].Load(sqlConn, sqlTrans, categories)
    Return categories
  End Function

End Class
