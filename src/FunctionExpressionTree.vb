' Represents one link in a stored expression tree: a row that ties a parent expression to a next
' expression under a named property, keyed on all three. Saving saves both linked expressions
' first, so their IDs exist for the row. Deleting the link also deletes the next expression, and
' finishing a load finishes the next expression. Clone copies a link under a new parent and clones
' the next expression through FunctionExpression.Clone.
Imports FenvoRix.Foundation

Public Class FunctionExpressionTree
  Inherits FunctionBase

  Private m_ParentExpression As FunctionExpression
  Private m_NextExpression As FunctionExpression

  Public Const FUNCTION_EXPRESSION_TREE_TABLE_NAME As String = "FunctionExpressionTree"


  Public Sub New()
    ' Nothing to construct.
  End Sub

  Protected Overrides Function GetNewDataKey() As Foundation.DataKey
    ' The key is built from the parent's ExpressionID, the next expression's ExpressionID and the
    ' property name, so both expressions must be set before a key is made. Two links differ only
    ' if one of these three differs.
    Dim key As New DataKey(Of Guid, Guid, String)
    key.Element1 = key.GetNewElement(Of Guid)(ParentExpressionDescriptor, ParentExpression.ExpressionID)
    key.Element2 = key.GetNewElement(Of Guid)(NextExpressionDescriptor, NextExpression.ExpressionID)
    key.Element3 = key.GetNewElement(Of String)(ExpressionPropertyDescriptor, ExpressionProperty)
    Return key
  End Function

  Public Shared ReadOnly ParentExpressionDescriptor As BusinessEntityPropertyDescriptor = BusinessEntityPropertyDescriptor.GetPropertyDescriptor(Function(x As FunctionExpressionTree) x.ParentExpression)

  <BusinessEntityPropertyDescriptor(SqlDbType.UniqueIdentifier, DatabaseColumnName:="ParentExpressionID")>
  Public Property ParentExpression As FunctionExpression
    <DebuggerStepThrough>
        Get
      Return m_ParentExpression
    End Get
    Set(value As FunctionExpression)
      ' This is a reference comparison, so assigning the same instance raises no events, while any
      ' other instance does.
      If value IsNot m_ParentExpression Then
        OnPropertyChanging()
        m_ParentExpression = value
        OnPropertyChanged(ParentExpressionDescriptor)
      End If
    End Set
  End Property

  Public Shared ReadOnly NextExpressionDescriptor As BusinessEntityPropertyDescriptor = BusinessEntityPropertyDescriptor.GetPropertyDescriptor(Function(x As FunctionExpressionTree) x.NextExpression)

  <BusinessEntityPropertyDescriptor(SqlDbType.UniqueIdentifier, DatabaseColumnName:="NextExpressionID")>
  Public Property NextExpression As FunctionExpression
    <DebuggerStepThrough>
        Get
      Return m_NextExpression
    End Get
    Set(value As FunctionExpression)
      If value IsNot m_NextExpression Then
        OnPropertyChanging()
        m_NextExpression = value
        OnPropertyChanged(NextExpressionDescriptor)
      End If
    End Set
  End Property

  Private m_ExpressionProperty As String

  Public Shared ReadOnly ExpressionPropertyDescriptor As BusinessEntityPropertyDescriptor = BusinessEntityPropertyDescriptor.GetPropertyDescriptor(Function(x As FunctionExpressionTree) x.ExpressionProperty)

  <BusinessEntityPropertyDescriptor(SqlDbType.VarChar, DatabaseColumnName:="Property", maxLength:=50)>
  Public Property ExpressionProperty As String
    <DebuggerStepThrough>
        Get
      Return m_ExpressionProperty
    End Get
    Set(value As String)
      ' The value is trimmed as Name is. Since VB's <> treats Nothing and "" as equal, replacing
      ' Nothing with "" or with whitespace counts as no change.
      If Not String.IsNullOrEmpty(value) Then
        value = value.Trim()
      End If
      If value <> m_ExpressionProperty Then
        OnPropertyChanging()
        m_ExpressionProperty = value
        OnPropertyChanged(ExpressionPropertyDescriptor)
      End If
    End Set
  End Property

  Protected Overrides Sub EndLoadEntityInternal()
    MyBase.EndLoadEntityInternal()
    ' After the base step, the linked next expression is finished as well. The parent expression
    ' is not touched here.
    NextExpression.EndLoadEntity()
  End Sub

  Protected Overrides ReadOnly Property DatabaseTableName As String
    Get
      Return FUNCTION_EXPRESSION_TREE_TABLE_NAME
    End Get
  End Property

  Public Overloads Shared Function GetLoadBuilder() As NewSqlLoadBuilder(Of FunctionExpressionTree)
    With OnSiteBusinessEntityBaseWithSavePattern.GetLoadBuilder(Of FunctionExpressionTree)()
      .BusinessEntityConstructorFunction = Function() New FunctionExpressionTree()
      .SqlTable = FUNCTION_EXPRESSION_TREE_TABLE_NAME
      ' Loaded values go straight into m_ExpressionProperty and skip trimming and change events.
      .AddColumn(Of FunctionExpressionTree, String)(ExpressionPropertyDescriptor, Sub(e As FunctionExpressionTree, ValueFromDatabase As String) e.m_ExpressionProperty = ValueFromDatabase)
      Return .GetSelf()
    End With
  End Function

  Protected Overrides Function SaveAntecedences(sqlConn As SqlClient.SqlConnection, Optional ByVal sqlTrans As SqlClient.SqlTransaction = Nothing) As Integer
    ' The counts from the base, the parent and the next expression are added together. Both
    ' expressions are saved before this row because GetSaveBuilder writes their ExpressionIDs into
    ' it.
    Return MyBase.SaveAntecedences(sqlConn, sqlTrans) _
      + ParentExpression.SaveEntity(sqlConn, sqlTrans) _
      + NextExpression.SaveEntity(sqlConn, sqlTrans)
  End Function

  Protected Overrides Function GetSaveBuilder() As SqlBuilder
    With MyBase.GetSaveBuilder()
      .AddColumn(ParentExpressionDescriptor, ParentExpression.ExpressionID)
      .AddColumn(NextExpressionDescriptor, NextExpression.ExpressionID)
      .AddColumn(ExpressionPropertyDescriptor, ExpressionProperty)
      Return .GetSelf()
    End With
  End Function


  Protected Overrides Function SaveDeleted(sqlConn As SqlClient.SqlConnection, Optional sqlTrans As SqlClient.SqlTransaction = Nothing) As Integer
    Dim portionSaved As Integer = MyBase.SaveDeleted(sqlConn, sqlTrans)
    ' The next expression is wrapped in a one-item collection, and RemoveAll marks it for removal,
    ' so the shared SaveDeleted deletes it along with this link. Its count is added to the base
    ' count.
    With New BusinessEntityCollection(Of FunctionExpression) From {NextExpression}
      .RemoveAll()
      portionSaved += OnSiteBusinessEntityBaseWithSavePattern.SaveDeleted(Of FunctionExpression)(.GetSelf(), sqlConn, sqlTrans)
    End With
    Return portionSaved
  End Function

  Public Shared Function Clone(functionExpressionTree As FunctionExpressionTree, _
                               parentExpression As FunctionExpression, _
                               alreadyClonedExpressions As IDictionary(Of FunctionExpression, FunctionExpression)) As FunctionExpressionTree
    ' Fields are set directly, so the clone raises no change events. The caller's parentExpression
    ' becomes the new parent, the next expression is cloned with the dictionary passed through,
    ' and the property name is copied.
    Return New FunctionExpressionTree() With {.m_ParentExpression = parentExpression,
                                              .m_NextExpression = FunctionExpression.Clone(functionExpressionTree.m_NextExpression, alreadyClonedExpressions),
                                              .m_ExpressionProperty = functionExpressionTree.m_ExpressionProperty}
  End Function

End Class
