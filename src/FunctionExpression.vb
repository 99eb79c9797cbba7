' Represents one node of a stored function expression tree: a node type, an optional value,
' parameter expressions and child expression links, persisted in the FunctionExpression table. The
' ID is assigned lazily and is then fixed, and the value is converted to a database-friendly form
' on save. Clone copies a whole graph and uses a shared map to reuse clones of nodes that are
' reached more than once. Saves write the node before its parameters and children, deletes remove
' children and parameters before the node, and deletion is refused while other rows still
' reference the node. Validation checks that Invoke nodes supply as many parameters as the invoked
' function declares.
Imports System.Data.SqlClient

Imports FenvoRix.Foundation

Partial Public Class FunctionExpression

  Inherits FunctionBase

  ''' <summary>
  ''' These numbers are stored as an Int column and cast back on load, so renumbering a member would
  ''' change the meaning of rows already saved.
  ''' </summary>
  Public Enum FunctionCall
    Lambda = 1
    Invoke = 2
    Constant = 3
    Parameter = 4
    Add = 5
    Subtract = 6
    Multiply = 7
    Divide = 8
    Concatenation = 9
    IfCondition = 10
    IfTrueOnly = 11
    IfFalseOnly = 12
    EqualTo = 13
    GreaterThan = 14
    GreaterThanOrEqualTo = 15
    LessThan = 16
    LessThanOrEqualTo = 17
    Between = 18
  End Enum

  Private m_ExpressionID As Guid?
  Private m_Value As Object
  Private m_ExpressionNodeType As FunctionCall
  Private m_ChildExpressions As New BusinessEntityCollection(Of FunctionExpressionTree)
  Private m_ParameterExpressions As New BusinessEntityCollection(Of FunctionParameterExpression)

  Public Const FUNCTION_EXPRESSION_TABLE_NAME As String = "FunctionExpression"

  ''' <summary>
  ''' Shared by every instance of the class.
  ''' </summary>
  Private Shared s_FunctionExpressions As New BusinessEntityCollection(Of FunctionExpression)

  Public Shared ReadOnly ExpressionIDDescriptor As BusinessEntityPropertyDescriptor = BusinessEntityPropertyDescriptor.GetPropertyDescriptor(Of FunctionExpression, Guid)(Function(x) x.ExpressionID)
  Public Shared ReadOnly ValueDescriptor As BusinessEntityPropertyDescriptor = BusinessEntityPropertyDescriptor.GetPropertyDescriptor(Of FunctionExpression, Object)(Function(x) x.Value)
  Public Shared ReadOnly ExpressionNodeTypeDescriptor As BusinessEntityPropertyDescriptor = BusinessEntityPropertyDescriptor.GetPropertyDescriptor(Of FunctionExpression, FunctionCall)(Function(x) x.ExpressionNodeType)
  Public Shared ReadOnly ParameterExpressionsDescriptor As BusinessEntityPropertyDescriptor = BusinessEntityPropertyDescriptor.GetPropertyDescriptor(Of FunctionExpression, BusinessEntityCollection(Of FunctionParameterExpression))(Function(x) x.ParameterExpressions)

  ''' <summary>
  ''' The data key wraps ExpressionID alone, so reading the key makes the lazily created ID
  ''' permanent.
  ''' </summary>
  Protected Overrides Function GetNewDataKey() As DataKey
    Dim newKey = New DataKey(Of Guid)
    newKey.Element1 = newKey.GetNewElement(Of Guid)(ExpressionIDDescriptor, Me.ExpressionID)
    Return newKey
  End Function

  <BusinessEntityPropertyDescriptor(SqlDbType.UniqueIdentifier)>
  Public ReadOnly Property ExpressionID As Guid
    <DebuggerStepThrough()>
    Get
      If Not m_ExpressionID.HasValue Then
        ' A node with an initialised data key (for example, one that was loaded) takes its ID from
        ' that key; any other node gets a new Guid on first read, and the cached value is returned
        ' from then on.
        m_ExpressionID = If(Me.IsDataKeyInitialised(), Me.GetDataKey(Of Guid)().Element1.Value, Guid.NewGuid())
      End If
      Return m_ExpressionID.Value
    End Get
  End Property

  <BusinessEntityPropertyDescriptor(SqlDbType.Variant, IsNullable:=True)>
  Public Property Value As Object
    <DebuggerStepThrough()>
    Get
      Return m_Value
    End Get
    Set(newValue As Object)
      If newValue IsNot m_Value Then
        MyBase.OnPropertyChanging()
        m_Value = newValue
        Me.OnPropertyChanged(ValueDescriptor)
      End If
    End Set
  End Property

  <BusinessEntityPropertyDescriptor(SqlDbType.Int)>
  Public Property ExpressionNodeType As FunctionCall
    <DebuggerStepThrough()>
    Get
      Return m_ExpressionNodeType
    End Get
    Set(newValue As FunctionCall)
      If newValue <> m_ExpressionNodeType Then
        MyBase.OnPropertyChanging()
        m_ExpressionNodeType = newValue
        Me.OnPropertyChanged(ExpressionNodeTypeDescriptor)
      End If
    End Set
  End Property

  Public ReadOnly Property ChildExpressions As BusinessEntityCollection(Of FunctionExpressionTree)
    Get
      Return m_ChildExpressions
    End Get
  End Property

  <BusinessEntityPropertyDescriptor()>
  Public ReadOnly Property ParameterExpressions As BusinessEntityCollection(Of FunctionParameterExpression)
    Get
      Return m_ParameterExpressions
    End Get
  End Property

  ''' <summary>
  ''' One dictionary is passed down through every parameter and child clone, so a source node that
  ''' already has an entry there is reused instead of being cloned a second time.
  ''' </summary>
  Public Shared Function Clone(functionExpression As FunctionExpression, Optional alreadyDefinedExpressions As IDictionary(Of FunctionExpression, FunctionExpression) = Nothing) As FunctionExpression
    alreadyDefinedExpressions = If(alreadyDefinedExpressions, New Dictionary(Of FunctionExpression, FunctionExpression))

    Return alreadyDefinedExpressions.GetOrAdd(functionExpression, Function(fe) FunctionExpression.Clone_Internal(fe, alreadyDefinedExpressions))
  End Function

  Private Shared Function Clone_Internal(functionExpression As FunctionExpression, alreadyDefinedExpressions As IDictionary(Of FunctionExpression, FunctionExpression)) As FunctionExpression
    ' The clone does not copy the source ID, so it gets its own ID the first time ExpressionID is
    ' read.
    Dim fe = New FunctionExpression()
    fe.Value = functionExpression.Value
    fe.ExpressionNodeType = functionExpression.ExpressionNodeType

    Dim pEs = functionExpression.ParameterExpressions.Select(Function(pe) FunctionParameterExpression.Clone(pe, fe, alreadyDefinedExpressions)).ToList
    fe.ParameterExpressions.AddRange(pEs)

    Dim cEs = functionExpression.ChildExpressions.Select(Function(ce) FunctionExpressionTree.Clone(ce, fe, alreadyDefinedExpressions)).ToList
    fe.ChildExpressions.AddRange(cEs)

    Return fe
  End Function

  Protected Overrides Sub EndLoadEntityInternal()
    MyBase.EndLoadEntityInternal()
    Me.ParameterExpressions.EndLoadEntities()
    Me.ChildExpressions.EndLoadEntities()
  End Sub

  Protected Overrides Sub EndSaveEntityInternal()
    MyBase.EndSaveEntityInternal()
    Me.ParameterExpressions.EndSaveEntities()
    Me.ChildExpressions.EndSaveEntities()
  End Sub

  Protected Overrides Sub CancelSaveEntityInternal()
    MyBase.CancelSaveEntityInternal()
    Me.ParameterExpressions.CancelSaveEntities()
    Me.ChildExpressions.CancelSaveEntities()
  End Sub

  ''' <summary>
  ''' Converts the value for storage: a Function becomes its FunctionID, a Type becomes its full
  ''' name, and any other value is passed through as it is.
  ''' </summary>
  Private Function GetValueForDatabase() As Object
    If TypeOf Me.Value Is [Function] Then
      Return CType(Me.Value, [Function]).FunctionID
    ElseIf TypeOf Me.Value Is Type Then
      Return CType(Me.Value, Type).FullName
    Else
      Return Me.Value
    End If
  End Function

  Public Shared Shadows Function GetLoadBuilder() As NewSqlLoadBuilder(Of FunctionExpression)
    Dim loadBuilder = OnSiteBusinessEntityBaseWithSavePattern.GetLoadBuilder(Of FunctionExpression)()
    loadBuilder.BusinessEntityConstructorFunction = Function() New FunctionExpression
    loadBuilder.SqlTable = FUNCTION_EXPRESSION_TABLE_NAME
    ' The ID and Value loaders write the backing fields directly, so loading them raises no change
    ' notifications; Value therefore holds whatever the column returned, for example a FunctionID
    ' rather than a Function object.
    loadBuilder.AddColumn(Of FunctionExpression, Guid)(ExpressionIDDescriptor, Sub(e, ValueFromDatabase)
                                                                                 e.m_ExpressionID = ValueFromDatabase
                                                                               End Sub)
    loadBuilder.AddColumn(Of FunctionExpression, Object)(ValueDescriptor, Sub(e, ValueFromDatabase)
                                                                            e.m_Value = ValueFromDatabase
                                                                          End Sub)
    ' The stored integer is cast back to the enum, which is why the enum numbering must stay
    ' stable.
    loadBuilder.AddColumn(Of FunctionExpression, Integer)(ExpressionNodeTypeDescriptor, Sub(e, ValueFromDatabase)
                                                                                          e.ExpressionNodeType = CType(ValueFromDatabase, FunctionCall)
                                                                                        End Sub)
    Return loadBuilder.GetSelf
  End Function

  Protected Overrides ReadOnly Property DatabaseTableName As String
    Get
      Return FUNCTION_EXPRESSION_TABLE_NAME
    End Get
  End Property

  Protected Overrides Function GetSaveBuilder() As SqlBuilder
    Dim saveBuilder = MyBase.GetSaveBuilder()
    saveBuilder.AddColumn(ExpressionIDDescriptor, Me.ExpressionID).IsPrimaryKeyColumn = True
    ' A value of Nothing is written as DBNull because the Value column is declared nullable.
    saveBuilder.AddColumn(ValueDescriptor, If(Me.GetValueForDatabase(), DBNull.Value))
    saveBuilder.AddColumn(ExpressionNodeTypeDescriptor, Me.ExpressionNodeType)
    Return saveBuilder.GetSelf
  End Function

  ''' <summary>
  ''' Child links are deleted first, then parameter expressions, and finally the node's own row, so
  ''' no dependent rows remain when the node is removed.
  ''' </summary>
  Protected Overrides Function SaveDeleted(sqlConn As SqlConnection, Optional sqlTrans As SqlTransaction = Nothing) As Integer
    Me.ChildExpressions.RemoveAll()
    Dim savedCount As Integer = OnSiteBusinessEntityBaseWithSavePattern.SaveDeleted(Of FunctionExpressionTree)(Me.ChildExpressions, sqlConn, sqlTrans)
    Me.ParameterExpressions.RemoveAll()
    Return savedCount + OnSiteBusinessEntityBaseWithSavePattern.SaveDeleted(Of FunctionParameterExpression)(Me.ParameterExpressions, sqlConn, sqlTrans) + MyBase.SaveDeleted(sqlConn, sqlTrans)
  End Function

  ''' <summary>
  ''' Deletion is refused while this ID still appears in a FunctionParameterExpression parameter
  ''' column or a FunctionExpressionTree next-expression column, because another expression still
  ''' points at this node.
  ''' </summary>
  Public Overrides Function CanDeleteFromDatabase(sqlConn As SqlConnection, Optional sqlTrans As SqlTransaction = Nothing) As Boolean
    If OnSiteBusinessEntityBase.DoesValueOccurInTable("FunctionParameterExpression", FunctionParameterExpression.ParameterExpressionDescriptor.DatabaseColumnName, Me.ExpressionID, sqlConn, sqlTrans, "dbo") Then
      Return False
    ElseIf OnSiteBusinessEntityBase.DoesValueOccurInTable("FunctionExpressionTree", FunctionExpressionTree.NextExpressionDescriptor.DatabaseColumnName, Me.ExpressionID, sqlConn, sqlTrans, "dbo") Then
      Return False
    Else
      Return True
    End If
  End Function

  ''' <summary>
  ''' The base dependencies are saved first, then parameters, then child links.
  ''' </summary>
  Protected Overrides Function SaveDependencies(sqlConn As SqlConnection, Optional sqlTrans As SqlTransaction = Nothing) As Integer
    Return MyBase.SaveDependencies(sqlConn, sqlTrans) +
           OnSiteBusinessEntityBaseWithSavePattern.Save(Of FunctionParameterExpression)(Me.ParameterExpressions, sqlConn, sqlTrans) +
           OnSiteBusinessEntityBaseWithSavePattern.Save(Of FunctionExpressionTree)(Me.ChildExpressions, sqlConn, sqlTrans)
  End Function

  Public Overrides Sub Validate()
    MyBase.Validate()
    Me.ValidateInputs()
  End Sub

  ''' <summary>
  ''' Only Invoke nodes are checked. If the counts match, errorMessage stays Nothing and is passed
  ''' to SetError as it is. For example, a function with two parameter types and three parameter
  ''' expressions produces "&lt;name&gt; is expecting less parameters."
  ''' </summary>
  Public Sub ValidateInputs()
    If Me.ExpressionNodeType = FunctionCall.Invoke Then
      Dim func = CType(Me.Value, [Function])
      Dim errorMessage As String = Nothing
      If Me.ParameterExpressions.Count <> func.ParameterTypes.Count Then
        errorMessage = String.Format("{0} is expecting {1} parameters.", func.Name, If(Me.ParameterExpressions.Count > func.ParameterTypes.Count, "less", "more"))
      End If
      MyBase.SetError(ParameterExpressionsDescriptor, errorMessage)
      ' The property change is raised with NoValidation, which reports the updated error state
      ' without starting another validation run.
      Me.OnPropertyChanged(ParameterExpressionsDescriptor, BusinessEntityBase.PropertyChangeBehaviourEnum.NoValidation)
    End If
  End Sub

End Class
