' Defines a user-built function whose logic is stored as a graph of FunctionExpression nodes and
' compiled into a delegate. Load reads expressions, their child links, their parameter links, the
' function rows and the system functions in stages, and resolves the stored IDs through
' dictionaries before any entity finishes loading. GetInnerFunction walks the graph from
' LambdaRootNode with BuildExpressionTree, converting each node once into a
' System.Linq.Expressions node, and then compiles the resulting lambda. The root node is held in
' an entity collection, so saving, deleting and completing a load all pass on to it. Validation
' checks that the root is present and checks every node reachable from it.
Option Explicit On
Option Strict On
Imports FenvoRix.Foundation
Imports System.Data.SqlClient
Imports System.Linq.Expressions

''' <summary>
''' A function whose body is an editable expression graph rather than fixed code, persisted in the
''' "[Function]" table and identified by a Guid data key.
''' </summary>
Public Class CustomFunction
    Inherits [Function]

#Region " Constants "

    ''' <summary>
    ''' Shared by all instances; maps a stored type name to the resolved Type so that each distinct
    ''' name is looked up only once across loads.
    ''' </summary>
    Private Shared ReadOnly s_ReflectionTypeLookup As New Dictionary(Of String, Type)

    ''' <summary>
    ''' These values are matched against FunctionExpressionTree.ExpressionProperty to pick out a
    ''' child node by its role, so they must equal what is stored for those links.
    ''' </summary>
    Public Const LEFT_HAND_SIDE_BINARY_EXPRESSION As String = "Left"
    Public Const RIGHT_HAND_SIDE_BINARY_EXPRESSION As String = "Right"
    '' IF Statement Constants
    Public Const BODY_NODE_EXPRESSION As String = "Body"
    Public Const TEST_NODE_EXPRESSION As String = "Test"
    Public Const IF_TRUE_NODE_EXPRESSION As String = "IfTrue"
    Public Const IF_FALSE_NODE_EXPRESSION As String = "IfFalse"
    '' Between Statement Constants
    Public Const BETWEEN_LEFT_HAND_SIDE_COMPARISON_EXPRESSION As String = "Left"
    ''' <summary>
    ''' The Between constants reuse the same "Left" and "Right" strings as the binary operators;
    ''' only "Comparand" is specific to Between.
    ''' </summary>
    Public Const BETWEEN_COMPARAND_EXPRESSION As String = "Comparand"
    Public Const BETWEEN_RIGHT_HAND_SIDE_COMPARISON_EXPRESSION As String = "Right"

#End Region

#Region "Overrides"
    ''' <summary>
    ''' Builds a one-element Guid key from FunctionID. On a new entity, that getter generates the
    ''' Guid which then becomes the key.
    ''' </summary>
    Protected Overrides Function GetNewDataKey() As DataKey
        Dim dataKey As New DataKey(Of Guid)

        dataKey.Element1 = dataKey.GetNewElement(FunctionIDDescriptor, CType(FunctionID, Guid))

        Return dataKey
    End Function
#End Region

#Region " Fields "

    ''' <summary>
    ''' Descriptors like this one name the property for change notification, error setting and
    ''' database column mapping in the load and save builders below.
    ''' </summary>
    Public Shared ReadOnly FunctionIDDescriptor As BusinessEntityPropertyDescriptor = BusinessEntityPropertyDescriptor.GetPropertyDescriptor(Of CustomFunction, Object)(Function(x) x.FunctionID)
    ''' <summary>
    ''' Nullable so the getter can tell "not yet assigned" apart from an assigned Guid and generate
    ''' or fetch one lazily.
    ''' </summary>
    Private m_FunctionID As Guid?

    Public Shared ReadOnly LambdaRootNodeDescriptor As BusinessEntityPropertyDescriptor = BusinessEntityPropertyDescriptor.GetPropertyDescriptor(Of CustomFunction, FunctionExpression)(Function(x) x.LambdaRootNode)
    ''' <summary>
    ''' Holds at most one node, because the setter removes the old root before adding the new one. A
    ''' collection is used so the root takes part in the collection-level load, save and delete
    ''' calls.
    ''' </summary>
    Private m_LambdaRootNode As New BusinessEntityCollection(Of FunctionExpression)

    Public Shared ReadOnly FunctionCategoryDescriptor As BusinessEntityPropertyDescriptor = BusinessEntityPropertyDescriptor.GetPropertyDescriptor(Of CustomFunction, FunctionCategory)(Function(x) x.FunctionCategory)
    Private m_FunctionCategory As FunctionCategory

    Public Const FUNCTION_DATABASE_TABLE As String = "[Function]"

#End Region

#Region " Properties "

    ''' <summary>
    ''' Declared as Object by the base class, but the value returned is always a boxed Guid.
    ''' </summary>
    <BusinessEntityPropertyDescriptor(SqlDbType.UniqueIdentifier)> Public Overrides ReadOnly Property FunctionID As Object
        <DebuggerStepThrough()> Get
            If Not m_FunctionID.HasValue Then
                ' Taken from the data key when one exists, so a loaded function keeps its stored
                ' ID. Otherwise a fresh Guid is used. Once cached, the value never changes for
                ' this instance.
                m_FunctionID = If(IsDataKeyInitialised(), GetDataKey(Of Guid).Element1.Value, Guid.NewGuid)
            End If
            Return m_FunctionID.Value
        End Get
    End Property

    <BusinessEntityPropertyDescriptor(SqlDbType.UniqueIdentifier, DatabaseColumnName:="LambdaRootNodeID")>
    Public Property LambdaRootNode As FunctionExpression
        <DebuggerStepThrough()> Get
            ' SingleOrDefault yields Nothing when no root is set.
            Return m_LambdaRootNode.SingleOrDefault
        End Get

        Set(value As FunctionExpression)
            ' Assigning the current root again does nothing, so the compiled delegate survives and
            ' no change is raised.
            If Not Object.Equals(value, LambdaRootNode) Then
                ' The old root is removed from the collection first so the collection never holds
                ' two roots, which would make the getter's SingleOrDefault throw.
                If LambdaRootNode IsNot Nothing Then m_LambdaRootNode.Remove(LambdaRootNode)
                If value IsNot Nothing Then m_LambdaRootNode.Add(value)
                ' The compiled delegate no longer matches the graph. It is discarded before
                ' validation and notification so that listeners never see a stale compile.
                InvalidateCompiledFunction()
                PerformNothingValidationOnRootNode()
                OnPropertyChanged(LambdaRootNodeDescriptor)
            End If
        End Set
    End Property

    <BusinessEntityPropertyDescriptor(SqlDbType.UniqueIdentifier, DatabaseColumnName:="FunctionCategoryID")>
    Public Property FunctionCategory As FunctionCategory
        Get
            Return m_FunctionCategory
        End Get
        Set(value As FunctionCategory)
            ' Change detection goes through IDataKeySupport.Equivalent rather than reference
            ' equality. An equivalent category object does not replace the stored one and raises
            ' no notification.
            If Not IDataKeySupport.Equivalent(value, m_FunctionCategory) Then
                m_FunctionCategory = value
                OnPropertyChanged(FunctionCategoryDescriptor)
            End If
        End Set
    End Property

    ''' <summary>
    ''' Returning True lets other functions' Invoke nodes call this function.
    ''' </summary>
    Public Overrides ReadOnly Property CanBeReferencedByCustomFunctions As Boolean
        Get
            Return True
        End Get
    End Property

    ''' <summary>
    ''' Because this is True, BuildExpressionTree adds no Nothing-input guard around an Invoke of a
    ''' custom function; its inputs reach the inner delegate as they are.
    ''' </summary>
    Public Overrides ReadOnly Property AreNothingInputsValid As Boolean
        Get
            Return True
        End Get
    End Property

    Public Overrides ReadOnly Property IsActivitySearchMethodRelevent As Boolean
        Get
            Return True
        End Get
    End Property

#End Region

#Region " Methods "
    ''' <summary>
    ''' Produces an unsaved copy with a new FunctionID, a deep-cloned expression graph and a
    ''' timestamped name, and compiles it straight away. The source function is not modified.
    ''' </summary>
    Public Shared Function Clone(customFunction As CustomFunction) As CustomFunction
        Dim clonedFunction As New CustomFunction
        With clonedFunction
            .Active = customFunction.Active

            .Description = customFunction.Description

            .FunctionCategory = customFunction.FunctionCategory
            ' The clone is registered in the category's function list directly, in addition to
            ' setting its category property. With no category, the null-conditional skips the
            ' step.
            .FunctionCategory?.Functions.Add(clonedFunction)

            ' The graph is cloned rather than shared, so editing the copy's nodes cannot affect
            ' the source function's root.
            .LambdaRootNode = FunctionExpression.Clone(customFunction.LambdaRootNode, Nothing)

            ' For example, a function named "Margin" copied at 14:05 becomes "Copy of Margin
            ' [<short date> 14:05]", using the current culture's formats.
            .Name = $"Copy of {customFunction.Name} [{Date.Now.ToShortDateString} {Date.Now.ToShortTimeString}]"

            ' Compiling here means a graph that cannot be built into a delegate fails during
            ' Clone, not on first use.
            .Compile()
        End With

        Return clonedFunction
    End Function
    ''' <summary>
    ''' Each call converts the whole graph afresh into a new dictionary, so no converted expression
    ''' carries over from an earlier compile.
    ''' </summary>
    Protected Overrides Function GetInnerFunction() As [Delegate]
        Dim convertedExpressionDict As New Dictionary(Of Guid, Expression)
        BuildExpressionTree(convertedExpressionDict, LambdaRootNode)

        ' ValidateInputs runs after the tree is built, so the structure error on LambdaRootNode
        ' reflects the graph that was just converted.
        ValidateInputs()

        ' The root must be a Lambda node, because its converted expression is cast to
        ' LambdaExpression before compiling.
        Return DirectCast(convertedExpressionDict(LambdaRootNode.ExpressionID), LambdaExpression).Compile
    End Function

    ''' <summary>
    ''' Returns Nothing for a Nothing input or for text that Convert.ToDecimal cannot parse. Other
    ''' exceptions from Convert.ToDecimal are not caught here.
    ''' </summary>
    Private Function DecimalConversion(itemToConvert As Object) As Decimal?
        If itemToConvert Is Nothing Then
            Return Nothing
        Else
            Try
                ' For example, "12.5" gives 12.5 and "abc" raises FormatException, which leads to
                ' Nothing.
                Return Convert.ToDecimal(itemToConvert)
            Catch ex As FormatException
                Return Nothing
            End Try
        End If
    End Function

    ''' <summary>
    ''' Used by Concatenation and by the IfCondition fallback to turn any value into text; Nothing
    ''' stays Nothing.
    ''' </summary>
    Private Function StringConversion(itemToConvert As Object) As String
        If TypeOf itemToConvert Is Date Or TypeOf itemToConvert Is Date Then
            Dim dateToConvert As Date = DirectCast(itemToConvert, Date)
            ' A date whose time part is midnight equals its own Date component, so it is shown as
            ' a short date alone. Any other time of day uses the full ToString form.
            If Object.Equals(dateToConvert.Date, itemToConvert) Then
                Return dateToConvert.ToShortDateString
            Else
                Return dateToConvert.ToString
            End If
        End If

        Return itemToConvert?.ToString
    End Function

    ''' <summary>
    ''' Post-order conversion: all child and parameter nodes are converted before the current node,
    ''' so their results can be read from the dictionary. The dictionary also memoizes by
    ''' ExpressionID, which makes a shared node convert once. For a Parameter node, that means the
    ''' lambda's parameter list and its body refer to the same ParameterExpression object.
    ''' </summary>
    Private Sub BuildExpressionTree(convertedExpressions As Dictionary(Of Guid, Expression), currentNode As FunctionExpression)
        ' An already-converted node is skipped entirely, so a node reached along two paths is
        ' neither rebuilt nor added twice.
        If Not convertedExpressions.ContainsKey(currentNode.ExpressionID) Then

            For Each childExpression In currentNode.ChildExpressions
                BuildExpressionTree(convertedExpressions, childExpression.NextExpression)
            Next

            For Each parameter In currentNode.ParameterExpressions
                BuildExpressionTree(convertedExpressions, parameter.ParameterExpression)
            Next

            Select Case currentNode.ExpressionNodeType
                ' Invoke embeds another Function's compiled delegate as a constant and calls it
                ' with this node's parameters, matched by ParameterIndex to the callee's
                ' ParameterTypes.
                Case FunctionExpression.FunctionCall.Invoke
                    Dim innerFunction As [Function] = DirectCast(currentNode.Value, [Function])
                    ' The callee is compiled first so that its InnerFunction and ParameterTypes
                    ' are available.
                    innerFunction.Compile()

                    Dim parameterTypes As List(Of Type) = innerFunction.ParameterTypes

                    ' Parameters are ordered by ParameterIndex, not by collection order, so
                    ' position i lines up with parameterTypes(i).
                    Dim convertedParameters As List(Of Expression) = (From pe As FunctionParameterExpression In currentNode.ParameterExpressions
                                                                      Order By pe.ParameterIndex
                                                                      Select convertedExpressions(pe.ParameterExpression.ExpressionID)).ToList

                    Dim newConvertedParameters As New List(Of Expression)
                    Dim nothingValidationOrClause As Expression = Nothing

                    ' The loop follows the callee's parameter count. Missing arguments become
                    ' constant Nothing; for example, a callee with 3 parameters and a node with 2
                    ' gets a Nothing third argument.
                    For i As Integer = 0 To parameterTypes.Count - 1
                        Dim parameterType As Type = parameterTypes(i)
                        Dim parameter As Expression = If(i < convertedParameters.Count, convertedParameters(i), Expression.Constant(Nothing))

                        ' Each argument is converted to the callee's exact parameter type, which
                        ' Expression.Invoke requires.
                        If Not parameter.Type Is parameterType Then parameter = Expression.Convert(parameter, parameterType)

                        Dim equalToNothingCode As BinaryExpression = Expression.Equal(parameter, Expression.Convert(Expression.Constant(Nothing), parameterType))
                        ' Builds "p0 = Nothing Or p1 = Nothing Or ...". Expression.Or evaluates
                        ' every comparison rather than stopping at the first true one.
                        nothingValidationOrClause = If(nothingValidationOrClause IsNot Nothing, Expression.Or(nothingValidationOrClause, equalToNothingCode), equalToNothingCode)

                        newConvertedParameters.Add(parameter)
                    Next

                    ' The inner function's delegate is captured as a constant at build time, so
                    ' later changes to the callee take effect only when this function is compiled
                    ' again.
                    Dim convertedFunction As Expression = Expression.Invoke(Expression.Constant(innerFunction.InnerFunction), newConvertedParameters)
                    '' we'll need to put a check here and a convert, this is another sub route basically,
                    '' and some of the converted parameters might be null.
                    If Not innerFunction.AreNothingInputsValid And nothingValidationOrClause IsNot Nothing Then
                        ' When any argument is Nothing and the callee rejects Nothing inputs, the
                        ' call is skipped. The callee's NothingReturnValue property, converted to
                        ' its ReturnType, is returned instead.
                        Dim returnNothingExpression As Expression = Expression.Convert(Expression.Property(Expression.Constant(innerFunction), NothingReturnValueDescriptor.Name), innerFunction.ReturnType)
                        convertedFunction = Expression.Condition(nothingValidationOrClause, returnNothingExpression, convertedFunction)
                    End If

                    ' The result is registered before the parameter trimming below, so the
                    ' trimming only affects the stored graph, not this converted call.
                    convertedExpressions.Add(currentNode.ExpressionID, convertedFunction)

                    ' Drops the highest-indexed parameter links until the node has no more
                    ' parameters than the callee declares. For example, 4 links against a
                    ' 2-parameter callee removes the two links with the highest ParameterIndex.
                    While newConvertedParameters.Count < currentNode.ParameterExpressions.Count
                        Dim lastParameterExpression As FunctionParameterExpression = currentNode.ParameterExpressions.OrderByDescending(Function(pe) pe.ParameterIndex).FirstOrDefault
                        currentNode.ParameterExpressions.Remove(lastParameterExpression)
                    End While

                ' A Lambda node needs exactly one child, which is its body; Single throws
                ' otherwise.
                Case FunctionExpression.FunctionCall.Lambda
                    Dim lambdaBody As Expression = convertedExpressions(currentNode.ChildExpressions.Single.NextExpression.ExpressionID)
                    ' OfType keeps only the converted parameters that are ParameterExpressions.
                    ' Any other kind of node linked as a parameter is left out of the lambda's
                    ' signature.
                    Dim parameters As IEnumerable(Of ParameterExpression) = currentNode.ParameterExpressions.
                        OrderBy(Function(pe) pe.ParameterIndex).
                        [Select](Function(pe) convertedExpressions(pe.ParameterExpression.ExpressionID)).
                        OfType(Of ParameterExpression)()

                    convertedExpressions.Add(currentNode.ExpressionID, Expression.Lambda(lambdaBody, parameters))

                ' All ten operators share the same shape: two operands boxed to Object, passed to
                ' a .NET delegate chosen below and embedded as a constant Invoke.
                Case FunctionExpression.FunctionCall.Add,
                     FunctionExpression.FunctionCall.Subtract,
                     FunctionExpression.FunctionCall.Multiply,
                     FunctionExpression.FunctionCall.Divide,
                     FunctionExpression.FunctionCall.Concatenation,
                     FunctionExpression.FunctionCall.EqualTo,
                     FunctionExpression.FunctionCall.GreaterThan,
                    FunctionExpression.FunctionCall.GreaterThanOrEqualTo,
                    FunctionExpression.FunctionCall.LessThan,
                    FunctionExpression.FunctionCall.LessThanOrEqualTo

                    ' First throws when no child has the role "Left", so every binary node must
                    ' have both a Left and a Right link.
                    Dim leftHandSideId As Guid = currentNode.ChildExpressions.First(Function(e) e.ExpressionProperty = LEFT_HAND_SIDE_BINARY_EXPRESSION).NextExpression.ExpressionID
                    ' Operands are boxed to Object because every operation delegate takes Object
                    ' arguments, whatever type the operand nodes produce.
                    Dim leftHandSide As Expression = ConvertTypeToObject(convertedExpressions(leftHandSideId))

                    Dim rightHandSideId As Guid = currentNode.ChildExpressions.First(Function(e) e.ExpressionProperty = RIGHT_HAND_SIDE_BINARY_EXPRESSION).NextExpression.ExpressionID
                    Dim rightHandSide As Expression = ConvertTypeToObject(convertedExpressions(rightHandSideId))

                    '' For the purposes of these following delegates D1 can be LHS and D2 can be RHS
                    Dim decimalArithmeticInvoker = Function(d1 As Object, d2 As Object, op As Func(Of Decimal, Decimal, Decimal)) As Decimal
                                                       ' If either operand cannot be made a Decimal, the
                                                       ' function returns Nothing, which as a Decimal is 0.
                                                       ' For example, Add("abc", 5) gives 0.
                                                       Dim decimal1 As Decimal? = DecimalConversion(d1)
                                                       Dim decimal2 As Decimal? = DecimalConversion(d2)

                                                       ' And evaluates both tests, which is harmless here
                                                       ' because both operands are already converted.
                                                       If decimal1 Is Nothing Or decimal2 Is Nothing Then
                                                           Return Nothing
                                                       Else
                                                           Return op(decimal1.Value, decimal2.Value)
                                                       End If
                                                   End Function

                    ' If an operand cannot be made a Decimal, the comparison is False, so both
                    ' "abc" > 1 and "abc" < 1 give False.
                    Dim decimalComparisonInvoker = Function(d1 As Object, d2 As Object, op As Func(Of Decimal, Decimal, Boolean)) As Boolean
                                                       Dim decimal1 As Decimal? = DecimalConversion(d1)
                                                       Dim decimal2 As Decimal? = DecimalConversion(d2)

                                                       If decimal1 Is Nothing Or decimal2 Is Nothing Then
                                                           Return False
                                                       Else
                                                           Return op(decimal1.Value, decimal2.Value)
                                                       End If
                                                   End Function

                    Dim operation As [Delegate] = Nothing

                    Select Case currentNode.ExpressionNodeType
                        Case FunctionExpression.FunctionCall.Add
                            operation = Function(o1 As Object, o2 As Object) decimalArithmeticInvoker(o1, o2, Function(d1, d2) d1 + d2)

                        Case FunctionExpression.FunctionCall.Subtract
                            operation = Function(o1 As Object, o2 As Object) decimalArithmeticInvoker(o1, o2, Function(d1, d2) d1 - d2)

                        Case FunctionExpression.FunctionCall.Multiply
                            operation = Function(o1 As Object, o2 As Object) decimalArithmeticInvoker(o1, o2, Function(d1, d2) d1 * d2)

                        Case FunctionExpression.FunctionCall.Divide
                            ' Comparing a Decimal with Nothing tests for zero, so 10 / 0 takes the
                            ' Nothing branch and yields 0 instead of raising
                            ' DivideByZeroException.
                            operation = Function(o1 As Object, o2 As Object) decimalArithmeticInvoker(o1, o2, Function(d1, d2) If(d2 = Nothing, Nothing, d1 / d2))

                        Case FunctionExpression.FunctionCall.Concatenation
                            ' A Nothing operand joins as an empty string and Trim removes the
                            ' spare space. For example, "Total" and Nothing give "Total", and "a"
                            ' and "b" give "a b".
                            operation = Function(s1 As Object, s2 As Object) String.Join(" ", StringConversion(s1), StringConversion(s2)).Trim

                        Case FunctionExpression.FunctionCall.EqualTo
                            ' Equality is tried in this order: both Nothing are equal, one Nothing
                            ' is unequal, then string, number, date and finally Object.Equals.
                            operation = Function(s1 As Object, s2 As Object) As Boolean
                                            If s1 Is Nothing And s2 Is Nothing Then
                                                Return True
                                            ElseIf s1 Is Nothing Or s2 Is Nothing Then
                                                Return False
                                            Else
                                                If TypeOf s1 Is String Or TypeOf s2 Is String Then
                                                    ' If either side is a String, both sides are
                                                    ' compared as text ignoring case in the current
                                                    ' culture. For example, "ABC" equals "abc", and 5
                                                    ' equals "5" because 5.ToString is "5".
                                                    Return (String.Equals(s1.ToString, s2.ToString, StringComparison.CurrentCultureIgnoreCase))
                                                ElseIf IsNumeric(s1) And IsNumeric(s2) Then
                                                    ' Numbers of different types are compared by value;
                                                    ' for example, Integer 5 equals Decimal 5.0.
                                                    Return decimalComparisonInvoker(s1, s2, Function(d1, d2) d1 = d2)
                                                ElseIf IsDate(s1) And IsDate(s2) Then
                                                    ' Both values are passed through CDate, so for
                                                    ' example two dates differing only in their time
                                                    ' part are not equal.
                                                    Return CDate(s1) = CDate(s2)
                                                Else
                                                    Return Object.Equals(s1, s2)
                                                End If
                                            End If
                                        End Function

                        Case FunctionExpression.FunctionCall.GreaterThan
                            ' The remaining comparisons all run through decimalComparisonInvoker,
                            ' so they only work on values that convert to Decimal; dates and plain
                            ' text compare as False.
                            operation = Function(o1 As Object, o2 As Object) decimalComparisonInvoker(o1, o2, Function(d1, d2) d1 > d2)

                        Case FunctionExpression.FunctionCall.LessThan
                            operation = Function(o1 As Object, o2 As Object) decimalComparisonInvoker(o1, o2, Function(d1, d2) d1 < d2)

                        Case FunctionExpression.FunctionCall.LessThanOrEqualTo
                            operation = Function(o1 As Object, o2 As Object) decimalComparisonInvoker(o1, o2, Function(d1, d2) d1 <= d2)

                        Case FunctionExpression.FunctionCall.GreaterThanOrEqualTo
                            operation = Function(o1 As Object, o2 As Object) decimalComparisonInvoker(o1, o2, Function(d1, d2) d1 >= d2)

                        Case Else
                            ' Unreachable for the ten operators listed in the outer Case, but it
                            ' keeps a new operator added there from silently getting no operation.
                            Throw New NotImplementedException("Function Call """ & currentNode.ExpressionNodeType.ToString & """ is not implemented.")

                    End Select

                    ' The operation delegate is captured as a constant and called through
                    ' Expression.Invoke, so the compiled function calls back into these closures
                    ' at run time.
                    Dim operationDelegate As ConstantExpression = Expression.Constant(operation)
                    Dim newExpression As Expression = Expression.Invoke(operationDelegate, leftHandSide, rightHandSide)

                    convertedExpressions.Add(currentNode.ExpressionID, newExpression)

                Case FunctionExpression.FunctionCall.Parameter
                    ' The node's Value holds a Type, resolved from the stored type name during
                    ' Load. The new ParameterExpression is memoized so every reference to this
                    ' node shares it.
                    convertedExpressions.Add(currentNode.ExpressionID, Expression.Parameter(DirectCast(currentNode.Value, Type)))

                Case FunctionExpression.FunctionCall.Constant
                    ' The constant's expression type is taken from the runtime type of Value; a
                    ' Nothing value gives an Object-typed constant.
                    convertedExpressions.Add(currentNode.ExpressionID, Expression.Constant(currentNode.Value))

                Case FunctionExpression.FunctionCall.IfCondition
                    ' IfCondition needs exactly the Test, IfTrue and IfFalse roles; a missing role
                    ' makes First throw.
                    Dim testID As Guid = currentNode.ChildExpressions.First(Function(e) e.ExpressionProperty = TEST_NODE_EXPRESSION).NextExpression.ExpressionID
                    Dim test As Expression = convertedExpressions(testID)

                    Dim ifTrueID As Guid = currentNode.ChildExpressions.First(Function(e) e.ExpressionProperty = IF_TRUE_NODE_EXPRESSION).NextExpression.ExpressionID
                    Dim ifTrue As Expression = convertedExpressions(ifTrueID)

                    Dim ifFalseID As Guid = currentNode.ChildExpressions.First(Function(e) e.ExpressionProperty = IF_FALSE_NODE_EXPRESSION).NextExpression.ExpressionID
                    Dim ifFalse As Expression = convertedExpressions(ifFalseID)

                    '' Books says need to cast to highest common type, unfortunately it looks like
                    '' this might not be possible, need to think about this more later.
                    If Not ifTrue.Type Is ifFalse.Type Then
                        ' When one branch type can be assigned from the other, the narrower branch
                        ' is converted to the wider type. For example, an Integer branch paired
                        ' with an Object branch becomes Object.
                        If ifTrue.Type.IsAssignableFrom(ifFalse.Type) Then
                            ifFalse = Expression.Convert(ifFalse, ifTrue.Type)
                        ElseIf ifFalse.Type.IsAssignableFrom(ifTrue.Type) Then
                            ifTrue = Expression.Convert(ifTrue, ifFalse.Type)
                        Else
                            '' the common denominator between types is object but is not possible in 
                            '' Expression.Convert, so cast the result of string conversion.
                            Dim stringConverter = Function(o As Object) StringConversion(o)
                            ' The fallback for unrelated branch types: both branches are boxed and
                            ' passed through StringConversion. For example, an Integer branch and
                            ' a Date branch both produce String.
                            Dim stringConversionConstant As ConstantExpression = Expression.Constant(stringConverter)

                            ifTrue = Expression.Invoke(stringConversionConstant, ConvertTypeToObject(ifTrue))
                            ifFalse = Expression.Invoke(stringConversionConstant, ConvertTypeToObject(ifFalse))
                        End If
                    End If

                    ' Expression.Condition requires the Test to be a Boolean expression, so the
                    ' Test child must produce Boolean.
                    convertedExpressions.Add(currentNode.ExpressionID, Expression.Condition(test, ifTrue, ifFalse))

                ' IfTrueOnly yields the IfTrue value when the test holds, and Nothing otherwise.
                Case FunctionExpression.FunctionCall.IfTrueOnly
                    Dim testID As Guid = currentNode.ChildExpressions.First(Function(e) e.ExpressionProperty = TEST_NODE_EXPRESSION).NextExpression.ExpressionID
                    Dim test As Expression = convertedExpressions(testID)

                    Dim ifTrueID As Guid = currentNode.ChildExpressions.First(Function(e) e.ExpressionProperty = IF_TRUE_NODE_EXPRESSION).NextExpression.ExpressionID
                    Dim ifTrue As Expression = convertedExpressions(ifTrueID)

                    ' A non-nullable value type cannot hold Nothing, so it is widened first; for
                    ' example, Integer becomes Integer? so the false branch can be a null
                    ' Integer?.
                    If ifTrue.Type.IsValueType And Nullable.GetUnderlyingType(ifTrue.Type) Is Nothing Then
                        '' force the nullable type if ValueType
                        ifTrue = Expression.Convert(ifTrue, GetType(Nullable(Of )).MakeGenericType({ifTrue.Type}))
                    End If

                    '' And need to do the same for the false-part
                    Dim ifFalse As UnaryExpression = Expression.Convert(Expression.Constant(Nothing), ifTrue.Type)

                    ' Both branches now share ifTrue's type: the false branch is Nothing converted
                    ' to that type.
                    convertedExpressions.Add(currentNode.ExpressionID, Expression.Condition(test, ifTrue, ifFalse))

                ' IfFalseOnly mirrors IfTrueOnly: it yields the IfFalse value when the test fails
                ' and Nothing when it holds.
                Case FunctionExpression.FunctionCall.IfFalseOnly

                    Dim testID As Guid = currentNode.ChildExpressions.First(Function(e) e.ExpressionProperty = TEST_NODE_EXPRESSION).NextExpression.ExpressionID
                    Dim test As Expression = convertedExpressions(testID)

                    Dim ifFalseID As Guid = currentNode.ChildExpressions.First(Function(e) e.ExpressionProperty = IF_FALSE_NODE_EXPRESSION).NextExpression.ExpressionID
                    Dim ifFalse As Expression = convertedExpressions(ifFalseID)

                    If ifFalse.Type.IsValueType And Nullable.GetUnderlyingType(ifFalse.Type) Is Nothing Then
                        '' force the nullable type if ValueType
                        ifFalse = Expression.Convert(ifFalse, GetType(Nullable(Of )).MakeGenericType({ifFalse.Type}))
                    End If

                    '' And need to do the same for the true-part
                    Dim ifTrue As UnaryExpression = Expression.Convert(Expression.Constant(Nothing), ifFalse.Type)

                    ' Both branches now share ifFalse's type: the true branch is Nothing converted
                    ' to that type.
                    convertedExpressions.Add(currentNode.ExpressionID, Expression.Condition(test, ifTrue, ifFalse))

                ' Between tests whether Comparand lies strictly between Left and Right, with all
                ' three values converted to Decimal.
                Case FunctionExpression.FunctionCall.Between
                    Dim leftHandSideId As Guid = currentNode.ChildExpressions.First(Function(e) e.ExpressionProperty = BETWEEN_LEFT_HAND_SIDE_COMPARISON_EXPRESSION).NextExpression.ExpressionID
                    Dim leftHandSide As Expression = ConvertTypeToObject(convertedExpressions(leftHandSideId))

                    Dim comparandId As Guid = currentNode.ChildExpressions.First(Function(e) e.ExpressionProperty = BETWEEN_COMPARAND_EXPRESSION).NextExpression.ExpressionID
                    Dim comparandExpression As Expression = ConvertTypeToObject(convertedExpressions(comparandId))

                    Dim rightHandSideId As Guid = currentNode.ChildExpressions.First(Function(e) e.ExpressionProperty = BETWEEN_RIGHT_HAND_SIDE_COMPARISON_EXPRESSION).NextExpression.ExpressionID
                    Dim rightHandSide As Expression = ConvertTypeToObject(convertedExpressions(rightHandSideId))

                    ' If any of the three values cannot be made a Decimal, the result is False.
                    Dim between = Function(lhs As Object, comparand As Object, rhs As Object) As Boolean
                                      Dim d1 As Decimal? = DecimalConversion(lhs)
                                      Dim d2 As Decimal? = DecimalConversion(comparand)
                                      Dim d3 As Decimal? = DecimalConversion(rhs)

                                      If d1 Is Nothing Or d2 Is Nothing Or d3 Is Nothing Then
                                          Return False
                                      Else
                                          ' The bounds are exclusive and their order matters. For
                                          ' example, Left 1, Comparand 5, Right 10 gives True;
                                          ' Comparand 10 gives False; and Left 10, Right 1 is
                                          ' always False.
                                          Return (d1 < d2 AndAlso d2 < d3).GetValueOrDefault()
                                      End If
                                  End Function

                    Dim betweenExpression As ConstantExpression = Expression.Constant(between)
                    convertedExpressions.Add(currentNode.ExpressionID, Expression.Invoke(betweenExpression, leftHandSide, comparandExpression, rightHandSide))

                Case Else
                    ' Any node type without a branch here stops the build, so the graph cannot be
                    ' compiled until this method handles that type.
                    Throw New NotImplementedException("Expression of type " & currentNode.ExpressionNodeType.ToString & " is not implemented.")
            End Select

        End If
    End Sub

    Private Shared Function GetReflectionType(classAssemblyName As String) As Type
        ' Type.GetType resolves the stored name, which must be assembly-qualified unless the type
        ' is in the calling assembly or mscorlib.
        Return s_ReflectionTypeLookup.GetOrAdd(classAssemblyName, Function(can) Type.GetType(can))
    End Function

    ''' <summary>
    ''' Leaves an expression that is already Object untouched and boxes any other type to Object, so
    ''' that it can be passed to the Object-typed operation delegates.
    ''' </summary>
    Private Function ConvertTypeToObject(expressionToConvert As Expression) As Expression
        If expressionToConvert.Type Is GetType(Object) Then
            Return expressionToConvert
        Else
            Return Expression.Convert(expressionToConvert, GetType(Object))
        End If
    End Function

    ''' <summary>
    ''' Collects every node reachable through parameter and child links. The root itself appears
    ''' only if some link leads back to it.
    ''' </summary>
    Private Function GetAllFunctionCallChildren(currentNode As FunctionExpression, Optional expandedItems As HashSet(Of FunctionExpression) = Nothing) As IEnumerable(Of FunctionExpression)
        ' A Nothing root yields an empty sequence, which lets ValidateInputs run before any root
        ' is set.
        If currentNode Is Nothing Then Return Enumerable.Empty(Of FunctionExpression)()

        ' A single set is shared by the whole recursion. A node already expanded is not expanded
        ' again, so shared nodes and cycles cannot recurse forever.
        expandedItems = If(expandedItems, New HashSet(Of FunctionExpression))

        expandedItems.Add(currentNode)

        ' Union removes duplicates, so a node linked both as a parameter and as a child is listed
        ' once.
        Dim immediateChildren As IEnumerable(Of FunctionExpression) = currentNode.ParameterExpressions.Select(Function(pe) pe.ParameterExpression).Union(currentNode.ChildExpressions.Select(Function(ce) ce.NextExpression))

        ' The sequence is lazy: the visited-set check and the recursion only run when the result
        ' is enumerated, as ValidateInputs does with ToList.
        Return immediateChildren.Union(immediateChildren.
            Where(Function(cn) Not expandedItems.Contains(cn)).
            SelectMany(Function(cn) GetAllFunctionCallChildren(cn, expandedItems)))
    End Function

    ''' <summary>
    ''' Runs when a loaded function is finished. The function registers itself in the system
    ''' custom-function category, which Load clears first, and then finishes loading its root node.
    ''' </summary>
    Protected Overrides Sub EndLoadEntityInternal()
        MyBase.EndLoadEntityInternal()

        ' Uses AddFromDataBase rather than Add, so the registration comes from data already
        ' stored, not from a user edit.
        SystemFunctionCategory.CustomFunctionCategory.Functions.AddFromDataBase(Me)

        m_LambdaRootNode.EndLoadEntities()

    End Sub

    ''' <summary>
    ''' The root node collection shares this entity's save outcome, ending its save here and
    ''' cancelling it in CancelSaveEntityInternal.
    ''' </summary>
    Protected Overrides Sub EndSaveEntityInternal()
        MyBase.EndSaveEntityInternal()

        m_LambdaRootNode.EndSaveEntities()
    End Sub

    Protected Overrides Sub CancelSaveEntityInternal()
        MyBase.CancelSaveEntityInternal()

        m_LambdaRootNode.CancelSaveEntities()
    End Sub

    ''' <summary>
    ''' Loads all custom functions and their expression graphs. Expressions are loaded unfinished
    ''' (EndLoadEntity = False) and completed only after all links and references are resolved. The
    ''' categories parameter is not used in this body.
    ''' </summary>
    Public Shared Function Load(sqlConn As SqlConnection, Optional sqlTrans As SqlTransaction = Nothing, Optional categories As List(Of FunctionCategory) = Nothing) As List(Of CustomFunction)
        Dim loadedFunctions As List(Of CustomFunction) = Nothing

        ' The category is rebuilt from scratch: each function re-adds itself during EndLoadEntity
        ' at the end of this method.
        SystemFunctionCategory.CustomFunctionCategory.Functions.Clear()

        ' Need to stage the loading of the function expressions 
        ' all the way down the Function.LambdaRootNode as that
        ' is by who they are populated.
        Dim functionExpressionLoadBuilder As NewSqlLoadBuilder(Of FunctionExpression) = FunctionExpression.GetLoadBuilder
        functionExpressionLoadBuilder.EndLoadEntity = False

        ' Every expression is loaded, not only those under the requested functions, so every link
        ' below can be resolved by ID. A link to an ID missing from this dictionary throws
        ' KeyNotFoundException.
        Dim expressionsById As Dictionary(Of Guid, FunctionExpression) = functionExpressionLoadBuilder.Load(sqlConn, sqlTrans).
            ToDictionary(Function(e) e.ExpressionID, Function(e) e)

        functionExpressionLoadBuilder = Nothing

        Dim expressionTreeLoadBuilder As NewSqlLoadBuilder(Of FunctionExpressionTree) = FunctionExpressionTree.GetLoadBuilder
        expressionTreeLoadBuilder.EndLoadEntity = False
        ' Each tree link row connects a parent to its next node, and is also added to the parent's
        ' ChildExpressions so that BuildExpressionTree can follow it.
        expressionTreeLoadBuilder.AddColumn(BusinessEntityPropertyDescriptor.GetPropertyDescriptor(Of FunctionExpressionTree, FunctionExpression)(Function(fet) fet.ParentExpression),
                                            Sub(et As FunctionExpressionTree, ValueFromDatabase As Guid)
                                                et.ParentExpression = expressionsById(ValueFromDatabase)
                                                et.ParentExpression.ChildExpressions.AddFromDataBase(et)
                                            End Sub)
        expressionTreeLoadBuilder.AddColumn(BusinessEntityPropertyDescriptor.GetPropertyDescriptor(Of FunctionExpressionTree, FunctionExpression)(Function(fet) fet.NextExpression),
                                            Sub(et As FunctionExpressionTree, ValueFromDatabase As Guid) et.NextExpression = expressionsById(ValueFromDatabase))
        expressionTreeLoadBuilder.Load(sqlConn, sqlTrans)
        expressionTreeLoadBuilder = Nothing

        ' Parameter links are resolved the same way and added to the parent's
        ' ParameterExpressions.
        Dim parameterExpressionLoadBuilder As NewSqlLoadBuilder(Of FunctionParameterExpression) = FunctionParameterExpression.GetLoadBuilder
        parameterExpressionLoadBuilder.EndLoadEntity = False
        parameterExpressionLoadBuilder.AddColumn(BusinessEntityPropertyDescriptor.GetPropertyDescriptor(Of FunctionParameterExpression, FunctionExpression)(Function(fpe) fpe.ParentExpression),
                                                 Sub(pe As FunctionParameterExpression, ValueFromDatabase As Guid)
                                                     pe.ParentExpression = expressionsById(ValueFromDatabase)
                                                     pe.ParentExpression.ParameterExpressions.AddFromDataBase(pe)
                                                 End Sub)
        parameterExpressionLoadBuilder.AddColumn(BusinessEntityPropertyDescriptor.GetPropertyDescriptor(Of FunctionParameterExpression, FunctionExpression)(Function(fpe) fpe.ParameterExpression),
                                                 Sub(pe As FunctionParameterExpression, ValueFromDatabase As Guid) pe.ParameterExpression = expressionsById(ValueFromDatabase))
        parameterExpressionLoadBuilder.Load(sqlConn, sqlTrans)
        parameterExpressionLoadBuilder = Nothing

        Dim customFunctionLoadBuilder As SqlLoadBuilderWithContext(Of CustomFunction) = GetLoadBuilder3g(Of CustomFunction)()

        ' The entity factory builds the data key from the stored FunctionID, so the FunctionID
        ' getter of a loaded function returns the stored value rather than a new one.
        customFunctionLoadBuilder.GetAndSetEntityFactory(Of Guid)(Function() New CustomFunction, False).
            AddDataKeyElement(Of Guid)(FunctionIDDescriptor, Sub(dataKey, valueFromDatabase) dataKey.Element1 = valueFromDatabase)

        customFunctionLoadBuilder.DatabaseTable = FUNCTION_DATABASE_TABLE
        ' Leaves each function unfinished, because EndLoadEntity must wait until its Invoke nodes
        ' point at real Function objects.
        customFunctionLoadBuilder.EndLoadData = False

        customFunctionLoadBuilder.AddColumn(FunctionIDDescriptor, Sub(f As CustomFunction, ValueFromDatabase As Guid) f.m_FunctionID = ValueFromDatabase)
        ' A NULL LambdaRootNodeID leaves the function without a root, which
        ' PerformNothingValidationOnRootNode later reports.
        customFunctionLoadBuilder.AddColumn(LambdaRootNodeDescriptor, Sub(f As CustomFunction, ValueFromDatabase As Guid?)
                                                                          If ValueFromDatabase.HasValue Then
                                                                              f.m_LambdaRootNode.AddFromDataBase(expressionsById(ValueFromDatabase.Value))
                                                                          End If
                                                                      End Sub)

        loadedFunctions = customFunctionLoadBuilder.Load(sqlConn, sqlTrans)
        ' Custom and system functions are merged so that an Invoke node can reference either kind.
        ' Duplicate FunctionIDs make ToDictionary throw.
        Dim fullFunctionDatabase As IEnumerable(Of [Function]) = loadedFunctions.OfType(Of [Function])().Union(SystemFunction.Load(sqlConn, sqlTrans, Nothing))
        Dim allFunctionLookup As Dictionary(Of Object, [Function]) = fullFunctionDatabase.ToDictionary(Function(f) f.FunctionID)

        For Each expressionKvp As KeyValuePair(Of Guid, FunctionExpression) In expressionsById
            Dim expression As FunctionExpression = expressionKvp.Value

            ' Invoke and Parameter nodes hold raw stored values at this point: a function ID and a
            ' type name. These are replaced in place with the resolved Function and Type that
            ' BuildExpressionTree casts to.
            If expression.ExpressionNodeType = FunctionExpression.FunctionCall.Invoke Then
                Dim referencedFunction As [Function] = Nothing

                If allFunctionLookup.TryGetValue(expression.Value, referencedFunction) Then
                    '' Found a Previously loaded function reference
                    expression.Value = referencedFunction
                Else
                    ' An Invoke whose target function no longer exists fails the whole load
                    ' instead of leaving an unresolved node.
                    Throw New KeyNotFoundException("Function Expression " & expression.Value.ToString & " is not in the Dictionary.")
                End If

            ElseIf expression.ExpressionNodeType = FunctionExpression.FunctionCall.Parameter Then
                expression.Value = GetReflectionType(CStr(expression.Value))
            End If

        Next

        ' Finishing happens last, once every reference is resolved; each call registers the
        ' function in its category and completes its root collection.
        loadedFunctions.ForEach(Sub(f) f.EndLoadEntity())

        Return loadedFunctions
    End Function

#End Region

#Region " Save "

    Protected Overrides ReadOnly Property DatabaseTableName As String
        Get
            Return FUNCTION_DATABASE_TABLE
        End Get
    End Property

    ''' <summary>
    ''' A function cannot be deleted while its ID appears in any of three places: a report column, a
    ''' FunctionExpression value (an Invoke from another function) or a custom control.
    ''' </summary>
    Public Overrides Function CanDeleteFromDatabase(sqlConn As SqlConnection, Optional sqlTrans As SqlTransaction = Nothing) As Boolean
        '' if referenced by executive report column or function expression
        If OnSiteBusinessEntityBase.DoesValueOccurInTable("ReportWorkflowColumn",
                                        ExecutiveReportColumnCustom.FunctionDescriptor.DatabaseColumnName,
                                        FunctionID,
                                        sqlConn,
                                        sqlTrans,
                                        "dbo") _
            OrElse
           (OnSiteBusinessEntityBase.DoesValueOccurInTable("FunctionExpression",
                                                           FunctionExpression.ValueDescriptor.DatabaseColumnName,
                                                           FunctionID,
                                                           sqlConn,
                                                           sqlTrans,
                                                           "dbo") OrElse
            OnSiteBusinessEntityBase.DoesValueOccurInTable("CustomControl",
                                          CustomControl.CustomFunctionIDDescriptor.DatabaseColumnName,
                                          FunctionID,
                                          sqlConn,
                                          sqlTrans,
                                          "dbo")) Then
            Return False
        Else
            Return True
        End If
    End Function

    ''' <summary>
    ''' The root node is saved before this row, because the row stores LambdaRootNodeID.
    ''' </summary>
    Protected Overrides Function SaveAntecedences(sqlConn As SqlConnection, Optional sqlTrans As SqlTransaction = Nothing) As Integer
        Dim savedCount As Integer = MyBase.SaveAntecedences(sqlConn, sqlTrans)

        savedCount += OnSiteBusinessEntityBaseWithSavePattern.SaveEntities(m_LambdaRootNode, sqlConn, sqlTrans)

        Return savedCount
    End Function

    Protected Overrides Function SaveDependencies(sqlConn As SqlConnection, Optional sqlTrans As SqlTransaction = Nothing) As Integer
        Dim savedCount As Integer = MyBase.SaveDependencies(sqlConn, sqlTrans)

        ' Deletions in the root collection, such as a root replaced through the setter, are
        ' written after this row has been saved.
        savedCount += OnSiteBusinessEntityBaseWithSavePattern.SaveDeleted(m_LambdaRootNode, sqlConn, sqlTrans)

        Return savedCount
    End Function

    Protected Overrides Function GetSaveBuilder() As SqlBuilder
        With MyBase.GetSaveBuilder()
            .AddColumn(FunctionIDDescriptor, FunctionID).IsPrimaryKeyColumn = True
            ' Reads LambdaRootNode.ExpressionID, so a root must be set before saving;
            ' PerformNothingValidationOnRootNode reports it when absent.
            .AddColumn(LambdaRootNodeDescriptor, LambdaRootNode.ExpressionID)
            .AddColumn(NameDescriptor, Name)
            ' DBNullString is used so that the Description column is written through that helper
            ' rather than as the raw string.
            .AddColumn(DescriptionDescriptor, DBNullString(Description))
            .AddColumn(ActiveDescriptor, Active)

            Return .GetSelf()
        End With
    End Function

    ''' <summary>
    ''' On delete, this row goes first and the root is then removed and its deletion saved, so the
    ''' graph is deleted together with the function.
    ''' </summary>
    Protected Overrides Function SaveDeleted(sqlConn As SqlConnection, Optional sqlTrans As SqlTransaction = Nothing) As Integer
        Dim savedCount As Integer = MyBase.SaveDeleted(sqlConn, sqlTrans)

        m_LambdaRootNode.RemoveAll()

        savedCount += OnSiteBusinessEntityBaseWithSavePattern.SaveDeleted(m_LambdaRootNode, sqlConn, sqlTrans)

        Return savedCount
    End Function

#End Region

#Region " Validation "

    Protected Overrides Function IsBusinessRuleCompliant(permissionAssister As PermissionAssister) As Boolean
        If Not MyBase.IsBusinessRuleCompliant(permissionAssister) Then Return False

        ' This only applies to updates of ReturnType on an existing entity. It keeps saved callers
        ' working by allowing only the same type, or a change within the number family or within
        ' the date family.
        If permissionAssister.PermissionRequest.HasFlag(PermissionRequestEnum.UpdateProperty) AndAlso String.Equals(permissionAssister.Name, ReturnTypeDescriptor.Name) Then
            Dim propertyPermissionAssister As PropertyPermissionAssister = DirectCast(permissionAssister, PropertyPermissionAssister)
            If propertyPermissionAssister.IsValueSet Then

                Dim newReturnType As Type = DirectCast(propertyPermissionAssister.Value, Type)

                ' While the persistence state is NotSet, any return type is accepted.
                If Not PersistenceState = IPersistenceState.PersistenceStateEnum.NotSet Then

                    Dim equalType As Boolean = Object.Equals(propertyPermissionAssister.Value, ReturnType)
                    ' For example, a change between two types that TypeReturnsAsNumber accepts
                    ' passes, while a change from a number type to a type that neither helper
                    ' accepts is refused.
                    Dim bothNumbers As Boolean = TypeReturnsAsNumber(newReturnType) And TypeReturnsAsNumber(ReturnType)
                    Dim bothDates As Boolean = TypeReturnsAsDate(newReturnType) And TypeReturnsAsDate(ReturnType)

                    If Not equalType And Not bothNumbers And Not bothDates Then Return False
                End If
            End If
        End If

        Return True
    End Function

    Public Overrides Sub Validate()
        MyBase.Validate()

        ' Order matters: ValidateInputs overwrites the LambdaRootNode error, and the root check
        ' that follows replaces it with its own message when the root is missing.
        ValidateInputs()
        PerformNothingValidationOnRootNode()
    End Sub

    ''' <summary>
    ''' Validates every node reachable from the root and reduces the results to a single error on
    ''' LambdaRootNode, clearing it when no node has errors.
    ''' </summary>
    Public Sub ValidateInputs()
        Dim allChildExpressions As List(Of FunctionExpression) = GetAllFunctionCallChildren(LambdaRootNode, Nothing).ToList

        allChildExpressions.ForEach(Sub(ce) ce.Validate())

        Dim errorMessage As String = Nothing

        If allChildExpressions.Any(Function(ce) ce.HasErrors) Then
            errorMessage = "There is an issue with the Function's structure."
        End If

        ' Setting Nothing clears any previous error on the property, including the missing-root
        ' message.
        SetError(LambdaRootNodeDescriptor, errorMessage)
        ' NoHistory raises the change so bound views refresh, without recording it as a user edit.
        OnPropertyChanged(LambdaRootNodeDescriptor, BusinessEntityBase.PropertyChangeBehaviourEnum.NoHistory)
    End Sub

    ''' <summary>
    ''' A missing root sets its own message. Otherwise that message is cleared, and any other
    ''' current error on the property is left as it stands.
    ''' </summary>
    Private Sub PerformNothingValidationOnRootNode()
        ' Reads the current error for the property by name through the entity's default indexer.
        Dim currentError As String = Me(LambdaRootNodeDescriptor.Name)
        If String.Equals(currentError, "Root Node must have a value") Then currentError = Nothing
        SetError(LambdaRootNodeDescriptor, If(LambdaRootNode Is Nothing, "Root Node must have a value", currentError))
    End Sub

#End Region

End Class
