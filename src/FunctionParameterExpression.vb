' Represents a parameter slot of a stored expression: a row that binds a parent expression to the
' expression supplied at a given integer position. It is keyed on both expression IDs and the
' index. Both expressions are saved before the row that refers to them. Deleting the row also
' deletes the parameter expression, and finishing a load finishes the parameter expression. Clone
' rebuilds the binding under a new parent, with a cloned parameter expression and the same index.
Imports FenvoRix.Foundation

Public Class FunctionParameterExpression
  Inherits FunctionBase

  Private m_ParentExpression As FunctionExpression
  Private m_ParameterExpression As FunctionExpression
  Private m_ParameterIndex As Integer

  Public Const FUNCTION_PARAMETER_EXPRESSION_DATABASE_TABLE As String = "FunctionParameterExpression"

  Public Sub New()
    ' Nothing to construct.
  End Sub

  Protected Overrides Function GetNewDataKey() As Foundation.DataKey
    ' The key elements are the parent ID, the parameter expression ID and ParameterIndex. For
    ' example, parent P at index 0 and at index 1 gives two distinct keys even for the same
    ' parameter expression. Both expressions must be set before a key is made.
    Dim key As New DataKey(Of Guid, Guid, Integer)
    key.Element1 = key.GetNewElement(Of Guid)(ParentExpressionDescriptor, ParentExpression.ExpressionID)
    key.Element2 = key.GetNewElement(Of Guid)(ParameterExpressionDescriptor, ParameterExpression.ExpressionID)
    key.Element3 = key.GetNewElement(Of Integer)(ParameterIndexDescriptor, ParameterIndex)
    Return key
  End Function

  Public Shared ReadOnly ParentExpressionDescriptor As BusinessEntityPropertyDescriptor = BusinessEntityPropertyDescriptor.GetPropertyDescriptor(Function(x As FunctionParameterExpression) x.ParentExpression)
  Public Shared ReadOnly ParameterExpressionDescriptor As BusinessEntityPropertyDescriptor = BusinessEntityPropertyDescriptor.GetPropertyDescriptor(Function(x As FunctionParameterExpression) x.ParameterExpression)
  Public Shared ReadOnly ParameterIndexDescriptor As BusinessEntityPropertyDescriptor = BusinessEntityPropertyDescriptor.GetPropertyDescriptor(Function(x As FunctionParameterExpression) x.ParameterIndex)

  <BusinessEntityPropertyDescriptor(SqlDbType.UniqueIdentifier, DatabaseColumnName:="ParentExpressionID")>
  Public Property ParentExpression As FunctionExpression
    <DebuggerStepThrough>
        Get
      Return m_ParentExpression
    End Get
    Set(value As FunctionExpression)
      If value IsNot m_ParentExpression Then
        OnPropertyChanging()
        m_ParentExpression = value
        OnPropertyChanged(ParentExpressionDescriptor)
      End If
    End Set
  End Property

  <BusinessEntityPropertyDescriptor(SqlDbType.UniqueIdentifier, DatabaseColumnName:="ParameterExpressionID")>
  Public Property ParameterExpression As FunctionExpression
    <DebuggerStepThrough>
        Get
      Return m_ParameterExpression
    End Get
    Set(value As FunctionExpression)
      If value IsNot m_ParameterExpression Then
        OnPropertyChanging()
        m_ParameterExpression = value
        OnPropertyChanged(ParameterExpressionDescriptor)
      End If
    End Set
  End Property

  <BusinessEntityPropertyDescriptor(SqlDbType.Int)>
  Public Property ParameterIndex As Integer
    <DebuggerStepThrough>
        Get
      Return m_ParameterIndex
    End Get
    Set(value As Integer)
      ' This is a value comparison, so setting 2 when the index is already 2 raises no events. No
      ' range is enforced, so negative values are accepted.
      If value <> m_ParameterIndex Then
        OnPropertyChanging()
        m_ParameterIndex = value
        OnPropertyChanged(ParameterIndexDescriptor)
      End If
    End Set
  End Property

  Protected Overrides Sub EndLoadEntityInternal()
    MyBase.EndLoadEntityInternal()
    ' Only the parameter expression's load is completed here, after the base step.
    ParameterExpression.EndLoadEntity()
  End Sub

  Protected Overrides ReadOnly Property DatabaseTableName As String
    Get
      Return FUNCTION_PARAMETER_EXPRESSION_DATABASE_TABLE
    End Get
  End Property

  Public Overloads Shared Function GetLoadBuilder() As NewSqlLoadBuilder(Of FunctionParameterExpression)
    With OnSiteBusinessEntityBaseWithSavePattern.GetLoadBuilder(Of FunctionParameterExpression)()
      .BusinessEntityConstructorFunction = Function() New FunctionParameterExpression
      .SqlTable = FUNCTION_PARAMETER_EXPRESSION_DATABASE_TABLE
      ' The index read from the database is written to the field and skips the setter's change
      ' events.
      .AddColumn(Of FunctionParameterExpression, Integer)(ParameterIndexDescriptor, Sub(e As FunctionParameterExpression, ValueFromDatabase As Integer) e.m_ParameterIndex = ValueFromDatabase)
      Return .GetSelf()
    End With
  End Function

  Protected Overrides Function SaveAntecedences(sqlConn As SqlClient.SqlConnection, Optional ByVal sqlTrans As SqlClient.SqlTransaction = Nothing) As Integer
    ' Returns the sum of rows saved by the base, the parent and the parameter expression. The two
    ' expressions go first because GetSaveBuilder reads their ExpressionIDs for this row.
    Return MyBase.SaveAntecedences(sqlConn, sqlTrans) _
      + ParentExpression.SaveEntity(sqlConn, sqlTrans) _
      + ParameterExpression.SaveEntity(sqlConn, sqlTrans)
  End Function

  Protected Overrides Function GetSaveBuilder() As SqlBuilder
    With MyBase.GetSaveBuilder()
      .AddColumn(ParentExpressionDescriptor, ParentExpression.ExpressionID)
      .AddColumn(ParameterExpressionDescriptor, ParameterExpression.ExpressionID)
      .AddColumn(ParameterIndexDescriptor, ParameterIndex)
      Return .GetSelf()
    End With
  End Function

  Protected Overrides Function SaveDeleted(sqlConn As SqlClient.SqlConnection, Optional sqlTrans As SqlClient.SqlTransaction = Nothing) As Integer
    Dim deletedCount As Integer = MyBase.SaveDeleted(sqlConn, sqlTrans)
    ' A one-item collection holds the parameter expression, and RemoveAll marks it removed so
    ' SaveDeleted deletes it after the base deletion. Both counts are returned together from
    ' inside the With block.
    With New BusinessEntityCollection(Of FunctionExpression)
      .Add(ParameterExpression)
      .RemoveAll()
      Return deletedCount + OnSiteBusinessEntityBaseWithSavePattern.SaveDeleted(Of FunctionExpression)(.GetSelf(), sqlConn, sqlTrans)
    End With

  End Function

  Public Shared Function Clone(functionParameterExpression As FunctionParameterExpression, _
                               parentExpression As FunctionExpression, _
                               alreadyClonedExpressions As IDictionary(Of FunctionExpression, FunctionExpression)) As FunctionParameterExpression
    ' The copy is built field by field without change events. The given parentExpression is used
    ' as is, the parameter expression goes through FunctionExpression.Clone with the dictionary
    ' passed on, and the index is copied.
    Return New FunctionParameterExpression() With {.m_ParentExpression = parentExpression,
                                                   .m_ParameterExpression = FunctionExpression.Clone(functionParameterExpression.m_ParameterExpression, alreadyClonedExpressions),
                                                   .m_ParameterIndex = functionParameterExpression.m_ParameterIndex}
  End Function

End Class
