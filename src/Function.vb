' Wraps a delegate supplied by a derived class as a named, stored function that can be called with
' loosely typed arguments. Compile asks GetInnerFunction for the typed delegate, records its
' parameter types and builds an Object-in, Object-out wrapper around it. The typed properties and
' invoke methods compile on first use, and InvalidateCompiledFunction forces a rebuild.
' CanCalculateInvoke and CalculateInvoke match supplied arguments to parameters by type rather
' than by position. Name, Description and Active are stored properties that raise change
' notifications, and the load builder fills them directly from the database.
Imports System.ComponentModel
Imports System.Linq.Expressions
Imports System.Threading
Imports FenvoRix.Foundation

Public MustInherit Class [Function]
    Inherits FunctionBase

#Region " Class Inteface Declarations "
    ''' <summary>Returns the ID of this object.</summary>
    ''' <returns>The ID of this object.</returns>
    ''' <remarks>
    ''' Must be implemented by all derived classes.
    ''' </remarks> 
    Public MustOverride ReadOnly Property FunctionID As Object
#End Region

#Region " Class Inteface Overridables "
    ''' <summary>
    ''' Object-typed wrapper built by Compile. A non-Nothing value is what marks the function as
    ''' compiled, so clearing it is enough to force everything to be rebuilt.
    ''' </summary>
    Private m_OuterFunction As [Delegate]
    ''' <summary>
    ''' When True, the calculate methods let a Nothing argument fill a parameter that no typed
    ''' argument matches.
    ''' </summary>
    Public MustOverride ReadOnly Property AreNothingInputsValid As Boolean
    Public MustOverride ReadOnly Property CanBeReferencedByCustomFunctions As Boolean
    Public MustOverride ReadOnly Property IsActivitySearchMethodRelevent As Boolean
#End Region

#Region " Class Scalar Properties "
    Public Shared ReadOnly NameDescriptor As BusinessEntityPropertyDescriptor = BusinessEntityPropertyDescriptor.GetPropertyDescriptor(Of [Function], String)(Function(x) x.Name)
    Private m_Name As String

    <BusinessEntityPropertyDescriptor(SqlDbType.VarChar, MaxLength:=250, IsNullable:=False)>
    Public Property Name() As String
        <DebuggerStepThrough()> _
        Get
            Return Me.m_Name
        End Get
        Set(ByVal value As String)
            ' Trimming happens before the comparison, so assigning " Total " when "Total" is
            ' stored changes nothing and raises no events. VB string comparison treats Nothing and
            ' an empty string as equal, so switching between those two is also ignored.
            If Not String.IsNullOrEmpty(value) Then
                value = value.Trim()
            End If
            If value <> m_Name Then
                ' Changing is raised before the field is written. DisplayName is notified too
                ' because the base DisplayName is derived from Name.
                OnPropertyChanging()
                Me.m_Name = value
                ValidateStringProperty(NameDescriptor, Name)
                OnPropertyChanged(NameDescriptor)
                OnPropertyChanged(DisplayNameDescriptor)
            End If
        End Set
    End Property

    Public Shared ReadOnly DescriptionDescriptor As BusinessEntityPropertyDescriptor = BusinessEntityPropertyDescriptor.GetPropertyDescriptor(Of [Function], String)(Function(x) x.Description)
    Private m_Description As String

    <BusinessEntityPropertyDescriptor(SqlDbType.NVarChar, MaxLength:=1073741823, IsNullable:=True)>
    Public Property Description() As String
        <DebuggerStepThrough()> _
        Get
            Return Me.m_Description
        End Get
        Set(ByVal value As String)
            If Not String.IsNullOrEmpty(value) Then
                value = value.Trim()
            End If
            ' Same trim-then-compare rule as Name, but no other property depends on Description.
            If value <> m_Description Then
                OnPropertyChanging()
                Me.m_Description = value
                ValidateStringProperty(DescriptionDescriptor, Description)
                OnPropertyChanged(DescriptionDescriptor)
            End If
        End Set
    End Property

    Public Shared ReadOnly ActiveDescriptor As BusinessEntityPropertyDescriptor = BusinessEntityPropertyDescriptor.GetPropertyDescriptor(Of [Function], Boolean)(Function(x) x.Active)
    ''' <summary>
    ''' New functions start active. The loader overwrites this field directly.
    ''' </summary>
    Private m_Active As Boolean = True
    <BusinessEntityPropertyDescriptor(SqlDbType.Bit)>
    Public Property Active As Boolean
        <DebuggerStepThrough()> _
        Get
            Return Me.m_Active
        End Get
        Set(ByVal value As Boolean)
            If value <> Me.m_Active Then
                OnPropertyChanging()
                Me.m_Active = value
                OnPropertyChanged(ActiveDescriptor)
            End If
        End Set
    End Property

    Public Shared ReadOnly NothingReturnValueDescriptor As BusinessEntityPropertyDescriptor = BusinessEntityPropertyDescriptor.GetPropertyDescriptor(Of CustomFunction, Object)(Function(x) x.NothingReturnValue)
    Protected m_NothingReturnValue As Object
    <BusinessEntityPropertyDescriptor>
    Public ReadOnly Property NothingReturnValue As Object
        Get
            ' For a value-type return type, the default value is cached on first read: an Int32
            ' return gives 0. Reference types stay Nothing unless a derived class sets the field.
            ' Reading ReturnType compiles the function if needed.
            If m_NothingReturnValue Is Nothing AndAlso ReturnType.IsValueType Then
                m_NothingReturnValue = Activator.CreateInstance(ReturnType)
            End If
            Return m_NothingReturnValue
        End Get
    End Property


    'This should not be a database saved item...because the property of the function does not define the property of the instance.
    'There is no way to purge this vone we delete or replace old default values....just loads up the set.
    Protected m_StringSuggestions As New List(Of String)
    Public ReadOnly Property StringSuggestions As IEnumerable(Of String)
        Get
            Return Me.m_StringSuggestions
        End Get
    End Property

    Public Shared ReadOnly DisplayNameDescriptor As BusinessEntityPropertyDescriptor = BusinessEntityPropertyDescriptor.GetPropertyDescriptor(Of [Function], String)(Function(x) x.DisplayName)
    <BusinessEntityPropertyDescriptor()>
    Public Overridable ReadOnly Property DisplayName As String
        Get
            Return Me.Name
        End Get
    End Property

    Public ReadOnly Property ParameterTypes As List(Of Type)
        Get
            If Not IsCompiled() Then Me.Compile()
            ' A copy is returned so callers cannot alter the cached list used by the matching
            ' methods.
            Return m_ParameterTypes.ToList()
        End Get
    End Property
    Private m_ParameterTypes As IEnumerable(Of Type)

    Public ReadOnly Property InnerFunction As [Delegate]
        Get
            If Not IsCompiled() Then Me.Compile()
            Return m_InnerFunction
        End Get
    End Property
    Private m_InnerFunction As [Delegate]

    Public Shared ReadOnly ReturnTypeDescriptor As BusinessEntityPropertyDescriptor = BusinessEntityPropertyDescriptor.GetPropertyDescriptor(Of [Function], Type)(Function(x) x.ReturnType)
    <BusinessEntityPropertyDescriptor()>
    Public ReadOnly Property ReturnType As Type
        Get
            If Not IsCompiled() Then Me.Compile()
            ' This is the inner delegate's declared return type, not the Object returned by the
            ' wrapper.
            Return m_InnerFunction.Method.ReturnType
        End Get
    End Property
    Public ReadOnly Property ReturnTypeFriendlyName As String
        Get
            Return [Function].GetTypeFriendlyName(Me.ReturnType)
        End Get
    End Property
    Public Shared Function GetTypeFriendlyName(type As Type) As String

        ' Nullable types are judged by their underlying type, so Nullable(Of Decimal) reports
        ' "Number" just like Decimal.
        Dim unwrappedType = Nullable.GetUnderlyingType(type)
        If unwrappedType Is Nothing Then unwrappedType = type
        ' Object must be tested before the number check, because TypeReturnsAsNumber counts Object
        ' as a number.
        If type Is GetType(Object) Then
            Return "Unknown"
        ElseIf [Function].TypeReturnsAsNumber(unwrappedType) Then
            Return "Number"
        ElseIf unwrappedType Is GetType(Date) Or unwrappedType Is GetType(DateTime) Then
            Return "Date"
        ElseIf type Is GetType(OnSiteBusinessEntityBase) Then
            Return "OnSite Item"
        Else
            Return unwrappedType.Name.ToSpaceSeperatedPascalCaseString
        End If
    End Function
#End Region

#Region " Object Inteface Implementations "
    Public Overrides Function GetAlias() As String
        Return Me.Name
    End Function

    Public Shared Function TypeReturnsAsDate(type As Type) As Boolean
        ' The set is built once and compared by exact type, so subclasses and unlisted types
        ' return False.
        Static DateTypes As HashSet(Of Type) = New HashSet(Of Type) From {GetType(DateTime), GetType(Nullable(Of DateTime)), GetType(IConvertible)}
        Return DateTypes.Contains(type)
    End Function
    Public Shared Function TypeReturnsAsNumber(type As Type) As Boolean
        ' Membership is exact. IConvertible and Object are listed, so those loosely declared types
        ' also report True.
        Static number As HashSet(Of Type) = New HashSet(Of Type) From {
            GetType(Int16),
            GetType(Int32),
            GetType(Int64),
            GetType(Decimal),
            GetType(Nullable(Of Int16)),
            GetType(Nullable(Of Int32)),
            GetType(Nullable(Of Int64)),
            GetType(Nullable(Of Decimal)),
            GetType(IConvertible),
            GetType(Object),
            GetType(Double),
            GetType(Nullable(Of Double))
            }
        Return number.Contains(type)
    End Function

    Public Function CanInvoke(ParamArray parameterTypes As Type()) As Boolean
        ' Compile returns at once when the wrapper exists, so after the first call this costs only
        ' a check.
        Me.Compile()
        If parameterTypes.Count <> Me.m_ParameterTypes.Count Then Return False
        Dim index As Integer = 0
        ' Checks position by position: each supplied type must equal the declared type or derive
        ' from it. The index is captured by the lambda and advanced on each call, and All stops at
        ' the first mismatch. For declared (Decimal, Object) and supplied (Decimal, String), both
        ' positions pass because String derives from Object.
        Return Me.m_ParameterTypes.All(Function(t)
                                           Dim expectedType As Type = parameterTypes(index)
                                           index += 1
                                           Return t Is expectedType OrElse expectedType.IsSubclassOf(t)
                                       End Function)
    End Function
    Private Function Invoke(ParamArray parameters As Object()) As Object
        Me.Compile()
        ' Arities up to four are cast to the matching Func type, which is what Expression.Lambda
        ' produced for the wrapper. This avoids late-bound DynamicInvoke, which is used only for
        ' larger arities.
        If parameters.Count = 0 Then Return DirectCast(m_OuterFunction, Func(Of Object)).Invoke()
        If parameters.Count = 1 Then Return DirectCast(m_OuterFunction, Func(Of Object, Object)).Invoke(parameters(0))
        If parameters.Count = 2 Then Return DirectCast(m_OuterFunction, Func(Of Object, Object, Object)).Invoke(parameters(0), parameters(1))
        If parameters.Count = 3 Then Return DirectCast(m_OuterFunction, Func(Of Object, Object, Object, Object)).Invoke(parameters(0), parameters(1), parameters(2))
        If parameters.Count = 4 Then Return DirectCast(m_OuterFunction, Func(Of Object, Object, Object, Object, Object)).Invoke(parameters(0), parameters(1), parameters(2), parameters(3))
        Return m_OuterFunction.DynamicInvoke(parameters)
    End Function

    Public Function CanCalculateInvoke(multipleUseParameterTypes As List(Of Type), ParamArray parameterTypes As Type()) As Boolean
        ' A type counts as a list when it is generic and implements non-generic IEnumerable, for
        ' example List(Of Decimal). Its element type is its first generic argument. Nothing never
        ' counts.
        Dim ToListParameterIsList As Func(Of Type, Boolean) = Function(type As Type) type IsNot Nothing AndAlso type.IsGenericType AndAlso type.GetInterface(GetType(IEnumerable).Name) IsNot Nothing
        Dim inputLaySetParameterTypes As List(Of Type) = parameterTypes.Where(ToListParameterIsList).ToList
        Dim inputLaySetInnerParameterTypes As List(Of Type) = inputLaySetParameterTypes.Select(Function(pt) pt.GetGenericArguments.First).ToList()
        ' Holds the non-list supplied types, including Nothing entries for null arguments. Matches
        ' are removed so each entry serves at most one parameter.
        Dim parameterTypesNotInnerSet As List(Of Type) = parameterTypes.Where(Function(pt) Not inputLaySetParameterTypes.Contains(pt)).ToList()
        For Each parameterType As Type In Me.ParameterTypes.ToList
            ' String parameters are never checked, because CalculateInvoke passes an empty string
            ' when no argument fits.
            If parameterType IsNot GetType(String) Then
                Dim isEnumerableParameter As Boolean = ToListParameterIsList(parameterType)
                ' A candidate taken from a list's element types only fits a parameter that is
                ' itself a list. Otherwise the candidate must equal the parameter type or derive
                ' from it.
                Dim IsCompatable As Func(Of Type, Type, Boolean, Boolean) = Function(comparand As Type, staticType As Type, paramiterIsEnumerable As Boolean)
                                                                                  If Not isEnumerableParameter And paramiterIsEnumerable Then
                                                                                      Return False
                                                                                  Else
                                                                                      Return comparand IsNot Nothing AndAlso (staticType Is comparand Or comparand.IsSubclassOf(staticType))
                                                                                  End If
                                                                              End Function

                ' A list parameter needs some supplied list whose element type fits its own.
                ' Supplied lists are not consumed, so one list can satisfy several list
                ' parameters.
                If ToListParameterIsList(parameterType) Then
                    Dim parameterTypeInnerType As Type = parameterType.GetGenericArguments.First
                    If Not inputLaySetInnerParameterTypes.Any(Function(x) IsCompatable(x, parameterTypeInnerType, True)) Then Return False
                End If
 
                ' For a non-list parameter this element-type lookup can never succeed, because
                ' IsCompatable rejects list candidates for it. Every non-list parameter therefore
                ' goes through the matching below.
                If Not ToListParameterIsList(parameterType) AndAlso inputLaySetInnerParameterTypes.FirstOrDefault(Function(x) IsCompatable(x, parameterType, True)) Is Nothing Then
                    ' Find parameter match
                    Dim match As Type = parameterTypesNotInnerSet.FirstOrDefault(Function(x) IsCompatable(x, parameterType, False))
                    If match IsNot Nothing Then parameterTypesNotInnerSet.Remove(match)
                    ' Entries in multipleUseParameterTypes are never removed, so one entry can
                    ' satisfy any number of parameters.
                    If match Is Nothing And Not multipleUseParameterTypes.IsNullOrEmpty Then
                        match = multipleUseParameterTypes.FirstOrDefault(Function(x) IsCompatable(x, parameterType, False))
                    End If
                    If match Is Nothing Then
                        ' With no match, the parameter is left for a null argument only if the
                        ' function accepts Nothing inputs and a Nothing entry was supplied; that
                        ' entry is not consumed. For example, parameters (Int32, Decimal) with
                        ' supplied (Decimal, Int32) pass, but supplied (Int32) alone fails at
                        ' Decimal.
                        If Not AreNothingInputsValid OrElse Not parameterTypesNotInnerSet.Contains(Nothing) Then Return False
                    End If
                End If
            End If
        Next
        Return True
    End Function
    Public Function CalculateInvoke(ParamArray parameters As Object()) As Object
        Dim parameterList As List(Of Object) = parameters.ToList()
        ' A null argument contributes a Nothing type. A failed check yields Nothing rather than an
        ' exception.
        If Not Me.CanCalculateInvoke(Nothing, parameterList.Select(Function(p) p?.GetType).ToArray()) Then Return Nothing
        Dim functionParameterTypes As List(Of Type) = Me.ParameterTypes.ToList()
        Dim invokeParameters As New List(Of Object)
        For Each parameterType As Type In functionParameterTypes
            ' Each declared parameter takes the first remaining argument whose runtime type equals
            ' it or is assignable to it. When Nothing inputs are valid, a null argument earlier in
            ' the list is taken instead.
            Dim match As Object = parameterList.FirstOrDefault(Function(sp) (sp Is Nothing And Me.AreNothingInputsValid) OrElse ((parameterType Is sp?.GetType) Or parameterType.IsAssignableFrom(sp?.GetType)))
            ' An unmatched string parameter gets an empty string. Any other unmatched parameter
            ' receives Nothing.
            If match Is Nothing And parameterType Is GetType(String) Then match = String.Empty
            invokeParameters.Add(match)
            ' Removing the used argument stops it filling a later parameter. Remove drops only the
            ' first equal element, so for duplicate values only one copy is used up.
            parameterList.Remove(match)
        Next
        Return Me.Invoke(invokeParameters.ToArray())
    End Function
    Public Function ContainsInputParameters(ParamArray parameterTypes As Type()) As Boolean
        Dim parameterTypesList As List(Of Type) = Me.ParameterTypes.ToList()
        For Each requiredParameter As Type In parameterTypes.ToList()
            ' The direction is reversed from CanInvoke: a declared parameter satisfies a required
            ' type when it equals it or derives from it. Each declared parameter is used for at
            ' most one required type.
            Dim match As Type = parameterTypesList.FirstOrDefault(Function(mp) requiredParameter Is mp Or mp.IsSubclassOf(requiredParameter))
            If match Is Nothing Then Return False
            parameterTypesList.Remove(match)
        Next
        Return True
    End Function

    Public Sub Compile()
        If m_OuterFunction Is Nothing Then
            m_InnerFunction = GetInnerFunction()
            ' Delegates compiled from expression trees can carry a leading Closure parameter that
            ' is not a real input, so any parameter type named Closure is dropped here.
            Me.m_ParameterTypes = m_InnerFunction.Method.GetParameters().Select(Function(p) p.ParameterType).Where(Function(t) t.Name <> "Closure").ToList()
            Dim OuterFunctionLambdaParameters As New List(Of ParameterExpression)
            Dim OuterFunctionInvokeParameters As New List(Of UnaryExpression)
            ' Each real parameter becomes an Object parameter converted back to its declared type,
            ' so the wrapper accepts boxed values. The result is converted to Object, which boxes
            ' value-type returns.
            For Each ParameterType As Type In Me.m_ParameterTypes
                OuterFunctionLambdaParameters.Add(Expression.Parameter(GetType(Object)))
                OuterFunctionInvokeParameters.Add(Expression.Convert(OuterFunctionLambdaParameters.Last, ParameterType))
            Next
            ' The wrapper is assigned last, so IsCompiled reports True only after the inner
            ' delegate and parameter types are in place.
            m_OuterFunction = Expression.Lambda(Expression.Convert(Expression.Invoke(Expression.Constant(m_InnerFunction), OuterFunctionInvokeParameters), GetType(Object)), OuterFunctionLambdaParameters).Compile
        End If
    End Sub
    Public Sub InvalidateCompiledFunction()
        ' Only the wrapper is cleared. The next Compile replaces the inner delegate and parameter
        ' types as well.
        Me.m_OuterFunction = Nothing
    End Sub
    Private Function IsCompiled() As Boolean
        Return Me.m_OuterFunction IsNot Nothing
    End Function

    Protected MustOverride Function GetInnerFunction() As [Delegate]

    Protected Shared Function GetLoadBuilder3g(Of TFunction As [Function])() As FenvoRix.Foundation.SqlLoadBuilderWithContext(Of TFunction)
        Dim lb As SqlLoadBuilderWithContext(Of TFunction) = OnSiteBusinessEntityBaseWithSavePattern.GetLoadBuilder3G(Of TFunction)()
        ' The loader writes the backing fields directly, so loaded values skip the setters'
        ' trimming, validation and change notifications.
        lb.AddColumn(Of String, TFunction)(NameDescriptor, Sub(f, ValueFromDatabase) f.m_Name = ValueFromDatabase)
        lb.AddColumn(Of String, TFunction)(DescriptionDescriptor, Sub(f, ValueFromDatabase) f.m_Description = ValueFromDatabase)
        lb.AddColumn(Of Boolean, TFunction)(ActiveDescriptor, Sub(f, ValueFromDatabase) f.m_Active = ValueFromDatabase)
        Return lb.GetSelf
    End Function

    Public Shared Function Load(sqlConn As SqlClient.SqlConnection, Optional ByVal sqlTrans As SqlClient.SqlTransaction = Nothing, Optional categories As List(Of FunctionCategory) = Nothing) As List(Of [Function])
        Dim returnList As New List(Of [Function])
        ' System functions come first, then custom functions. Both are loaded with the same
        ' connection, transaction and categories.
        returnList.AddRange(SystemFunction.Load(sqlConn, sqlTrans, categories))
        returnList.AddRange(CustomFunction.Load(sqlConn, sqlTrans, categories))
        Return returnList.GetSelf
    End Function
    Public Overrides Sub Validate()
        MyBase.Validate()
        ValidateStringProperty(NameDescriptor, Name)
        ' Each string property is validated again and then announced with the InPropertyValidation
        ' behaviour rather than as an ordinary change.
        OnPropertyChanged(NameDescriptor, BusinessEntityBase.PropertyChangeBehaviourEnum.InPropertyValidation)
        ValidateStringProperty(DescriptionDescriptor, Description)
        OnPropertyChanged(DescriptionDescriptor, BusinessEntityBase.PropertyChangeBehaviourEnum.InPropertyValidation)
    End Sub
    Public Shared Function GetSortByNameAscending() As SortingSupporter(Of [Function])
        Static mAscendingNameSort As WeakReference
        ' The weak reference is created once. CompareExchange keeps a concurrent first call from
        ' replacing one already stored.
        If mAscendingNameSort Is Nothing Then Interlocked.CompareExchange(mAscendingNameSort, New WeakReference(Nothing), Nothing)

        ' The sorter is held weakly, so it can be collected when unused. A Nothing target means it
        ' has to be built again.
        Dim result As SortingSupporter(Of [Function]) = DirectCast(mAscendingNameSort.Target, SortingSupporter(Of [Function]))

        If result Is Nothing Then
            result = SortingSupporter(Of [Function]).Create([Function].NameDescriptor.Name, ComponentModel.ListSortDirection.Ascending)

            ' Callers receive whatever StoreUnlessCached returns, not necessarily the sorter just
            ' built.
            result = StoreUnlessCached(mAscendingNameSort, result)
        End If
        Return result
    End Function
#End Region

End Class
