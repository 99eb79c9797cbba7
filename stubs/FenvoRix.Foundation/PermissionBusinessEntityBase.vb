' Stand-in for FenvoRix.Foundation (the maker's framework, which can't be had): the permission part of
' BusinessEntityBase. A check takes the tokens on the class, property or method, weighs each one the entity calls
' relevant (IsPermissionRelevant) against the permission group, then the permission the entity's retriever names,
' and finally the entity's business rules (IsBusinessRuleCompliant). With no permission group the permission
' checks are off and only the business rules decide.
Imports System.Collections.Concurrent
Imports System.Linq.Expressions
Imports System.Reflection

Namespace FenvoRix.Foundation

    Partial Public Class BusinessEntityBase

#Region "Hooks for entities"

        ''' <summary>
        ''' Whether the token being weighed (permissionAssister.Permission) counts for this request. By default a token
        ''' counts when its permission guards this kind of work (CsPermission.Governs).
        ''' </summary>
        Protected Overridable Function IsPermissionRelevant(permissionAssister As PermissionAssister) As Boolean
            Return permissionAssister.Permission Is Nothing OrElse permissionAssister.Permission.Governs(permissionAssister.PermissionRequest)
        End Function

        ''' <summary>Whether the entity's own rules allow the request. By default they do.</summary>
        Protected Overridable Function IsBusinessRuleCompliant(permissionAssister As PermissionAssister) As Boolean
            Return True
        End Function

        ''' <summary>The permission group the entity's own checks are weighed against (Nothing: permissions off).</summary>
        Protected Overridable Function GetCalculatablePermissionGroup() As CsPermissionGroup
            Return Nothing
        End Function

        ''' <summary>The entity's retriever of further permissions; Nothing when it has none.</summary>
        Protected Overridable Function GetNewPermissionRetriever() As PermissionRetriever
            Return Nothing
        End Function

#End Region

#Region "The check"

        Private Shared ReadOnly s_Retrievers As New ConcurrentDictionary(Of Type, PermissionRetriever)

        ''' <summary>The entity's permission retriever (one per entity type); one that asks for nothing when it has none.</summary>
        Public Shared Function GetPermissionRetriever(businessEntity As BusinessEntityBase) As PermissionRetriever
            If businessEntity Is Nothing Then Return New PermissionRetriever.NoPermissionRetriever
            Return s_Retrievers.GetOrAdd(businessEntity.GetType, Function(t) If(businessEntity.GetNewPermissionRetriever(), New PermissionRetriever.NoPermissionRetriever))
        End Function

        ''' <summary>
        ''' Whether the request is allowed: every relevant token's permission and the retriever's permission must be
        ''' granted by the group, then the business rules must agree.
        ''' </summary>
        Private Function IsRequestPermitted(permissionAssister As PermissionAssister, permissionGroup As CsPermissionGroup, tokenCodes As IEnumerable(Of PermissionCodeEnum)) As Boolean
            Return IsRequestGranted(permissionAssister, permissionGroup, tokenCodes) AndAlso IsBusinessRuleCompliant(permissionAssister)
        End Function

        ''' <summary>Whether the group grants every relevant token's permission and the retriever's permission.</summary>
        Private Function IsRequestGranted(permissionAssister As PermissionAssister, permissionGroup As CsPermissionGroup, tokenCodes As IEnumerable(Of PermissionCodeEnum)) As Boolean
            If permissionGroup IsNot Nothing Then
                For Each code In tokenCodes.Distinct
                    Dim permission = CsPermission.GetPermissionFromCode(code)
                    If permission Is Nothing Then Continue For
                    If IsPermissionRelevant(permissionAssister.WithPermission(permission)) AndAlso Not permissionGroup.HasPermission(permission) Then Return False
                Next
                Dim permissionId = GetPermissionRetriever(Me).GetPermissionId(Me, permissionAssister.PermissionRequest, permissionAssister)
                If Not String.IsNullOrEmpty(permissionId) AndAlso Not permissionGroup.HasPermission(CsPermission.GetPermissionFromCode(permissionId)) Then Return False
            End If
            Return True
        End Function

        Private Shared Function GetTokenCodes(Of TToken As PermissionTokenAttribute)(member As MemberInfo) As IEnumerable(Of PermissionCodeEnum)
            If member Is Nothing Then Return Enumerable.Empty(Of PermissionCodeEnum)
            Return Attribute.GetCustomAttributes(member, GetType(TToken), True).Cast(Of TToken).SelectMany(Function(t) t.PermissionCodes).ToList
        End Function

        Private Function CanDoToMe(request As PermissionRequestEnum, permissionGroup As CsPermissionGroup) As Boolean
            Dim assister As New ClassPermissionAssister(Me.GetType.Name, Nothing, request)
            Return IsRequestPermitted(assister, permissionGroup, GetTokenCodes(Of ClassPermissionTokenAttribute)(Me.GetType))
        End Function

        ''' <summary>A new instance is also one to be saved: the entity's Save rules (e.g. a link's self link, repeat or loop) must agree too.</summary>
        Public Function CanCreateMe(permissionGroup As CsPermissionGroup) As Boolean
            Return CanDoToMe(PermissionRequestEnum.Create, permissionGroup) AndAlso AreSaveRulesMet()
        End Function

        Public Function CanDeleteMe(permissionGroup As CsPermissionGroup) As Boolean
            Return CanDoToMe(PermissionRequestEnum.Delete, permissionGroup)
        End Function

        Public Function CanEditMe(permissionGroup As CsPermissionGroup) As Boolean
            Return CanDoToMe(PermissionRequestEnum.EditEntity, permissionGroup)
        End Function

        ''' <summary>A view request comes as a PropertyPermissionAssister (of no value), as src's view rules (CustomControl) read it.</summary>
        Public Function CanViewMe(permissionGroup As CsPermissionGroup) As Boolean
            Dim assister As New PropertyPermissionAssister(Me.GetType.Name, Nothing, PermissionRequestEnum.View)
            Return IsRequestPermitted(assister, permissionGroup, GetTokenCodes(Of ClassPermissionTokenAttribute)(Me.GetType))
        End Function

        ''' <summary>Whether a property of this entity may be worked on (set, edited, read).</summary>
        Private Function CanDoToProperty(propertyName As String, request As PermissionRequestEnum, permissionGroup As CsPermissionGroup) As Boolean
            Dim assister As New PropertyPermissionAssister(propertyName, Nothing, request)
            Return IsRequestPermitted(assister, permissionGroup, GetTokenCodes(Of PropertyPermissionTokenAttribute)(FindProperty(propertyName)))
        End Function

        ''' <summary>The property of that name on the entity's own type (the most derived one when a part shadows it).</summary>
        Private Function FindProperty(propertyName As String) As PropertyInfo
            Return Me.GetType.GetProperties(BindingFlags.Public Or BindingFlags.NonPublic Or BindingFlags.Instance Or BindingFlags.Static).
                Where(Function(p) p.Name = propertyName).OrderBy(Function(p) If(p.DeclaringType Is Me.GetType, 0, 1)).FirstOrDefault
        End Function

        ''' <summary>
        ''' Whether the property is used by the entity (IsPropertyUsed) and may be read by its permission group. The business
        ''' rules are not asked: they ask this themselves (CustomControl's view rules).
        ''' </summary>
        Public Function IsPropertyAccessible(propertyDescriptor As BusinessEntityPropertyDescriptor) As Boolean
            Dim assister As New PropertyPermissionAssister(propertyDescriptor.Name, Nothing, PermissionRequestEnum.GetValue)
            Return IsPropertyUsed(propertyDescriptor, IsPropertyUsedIntentEnum.PermissionRequest) AndAlso
                IsRequestGranted(assister, GetCalculatablePermissionGroup, GetTokenCodes(Of PropertyPermissionTokenAttribute)(FindProperty(propertyDescriptor.Name)))
        End Function

        ''' <summary>Whether a method of this entity may be called with these arguments.</summary>
        Private Function CanDoMethod(method As MethodInfo, arguments As IList(Of Object), permissionGroup As CsPermissionGroup) As Boolean
            Dim assister As New MethodPermissionAssister(method.Name, Nothing, PermissionRequestEnum.Execute) With {.Arguments = arguments}
            Return IsRequestPermitted(assister, permissionGroup, GetTokenCodes(Of MethodPermissionTokenAttribute)(method))
        End Function

#End Region

#Region "Checks from lambdas"

        Private Shared Function Evaluate(expression As Expression) As Object
            If expression Is Nothing Then Return Nothing
            Return Expression.Lambda(Of Func(Of Object))(Expression.Convert(expression, GetType(Object))).Compile()()
        End Function

        Private Shared Function Unwrap(body As Expression) As Expression
            Do While body.NodeType = ExpressionType.Convert OrElse body.NodeType = ExpressionType.ConvertChecked
                body = DirectCast(body, UnaryExpression).Operand
            Loop
            Return body
        End Function

        ''' <summary>
        ''' Whether the method called in the lambda may be called on the entity it is called on (e.g.
        ''' <c>Sub() job.UnlinkFromMasterJob()</c>), with the arguments given there.
        ''' </summary>
        Public Shared Function CanAccessMethod(methodLambda As Expression(Of Action)) As Boolean
            Return CanAccessMethod(Nothing, methodLambda)
        End Function

        ''' <summary>As CanAccessMethod; <paramref name="businessEntity"/>, when given, is the entity whose rules decide (for Shared methods).</summary>
        Public Shared Function CanAccessMethod(businessEntity As BusinessEntityBase, methodLambda As Expression(Of Action)) As Boolean
            Dim callExpression = TryCast(Unwrap(methodLambda.Body), MethodCallExpression)
            If callExpression Is Nothing Then Throw New ArgumentException("The lambda must call a method.", NameOf(methodLambda))
            Dim arguments As IList(Of Object) = callExpression.Arguments.Select(Function(a) Evaluate(a)).ToList
            Dim target = If(businessEntity, TryCast(Evaluate(callExpression.Object), BusinessEntityBase))
            If target Is Nothing Then target = arguments.OfType(Of BusinessEntityBase).FirstOrDefault
            If target Is Nothing Then Return True
            Return target.CanDoMethod(callExpression.Method, arguments, target.GetCalculatablePermissionGroup)
        End Function

        ''' <summary>
        ''' Whether the item may be added to the entity's list property, as in <c>Sub() client.ContactCategories.Add(category)</c>:
        ''' an AddToList request on that property with the item as its Value.
        ''' </summary>
        Public Shared Function CanAddItemToList(addLambda As Expression(Of Action)) As Boolean
            Dim callExpression = TryCast(Unwrap(addLambda.Body), MethodCallExpression)
            Dim listExpression = TryCast(If(callExpression Is Nothing, Nothing, Unwrap(callExpression.Object)), MemberExpression)
            If listExpression Is Nothing OrElse callExpression.Arguments.Count <> 1 Then Throw New ArgumentException("The lambda must add one item to a list property.", NameOf(addLambda))
            Dim owner = TryCast(Evaluate(listExpression.Expression), BusinessEntityBase)
            If owner Is Nothing Then Return True
            Dim assister As New PropertyPermissionAssister(listExpression.Member.Name, Nothing, PermissionRequestEnum.AddToList) With {.Value = Evaluate(callExpression.Arguments(0))}
            Return owner.IsRequestPermitted(assister, owner.GetCalculatablePermissionGroup, GetTokenCodes(Of PropertyPermissionTokenAttribute)(owner.FindProperty(listExpression.Member.Name)))
        End Function

        Private Shared Function CanDoToPropertyOf(Of T)(propertyLambda As Expression(Of Func(Of T)), request As PermissionRequestEnum) As Boolean
            Dim memberExpression = TryCast(Unwrap(propertyLambda.Body), MemberExpression)
            If memberExpression Is Nothing Then
                ' Function() Me.Name() of a property with parentheses still reads the property.
                Dim callExpression = TryCast(Unwrap(propertyLambda.Body), MethodCallExpression)
                If callExpression Is Nothing OrElse Not callExpression.Method.IsSpecialName Then Throw New ArgumentException("The lambda must read a property.", NameOf(propertyLambda))
                Dim owner = TryCast(Evaluate(callExpression.Object), BusinessEntityBase)
                Return owner Is Nothing OrElse owner.CanDoToProperty(callExpression.Method.Name.Substring(4), request, owner.GetCalculatablePermissionGroup)
            End If
            Dim target = TryCast(Evaluate(memberExpression.Expression), BusinessEntityBase)
            If target Is Nothing Then Return True
            Return target.CanDoToProperty(memberExpression.Member.Name, request, target.GetCalculatablePermissionGroup)
        End Function

        ''' <summary>
        ''' Whether the property read in the lambda (e.g. <c>Function() job.ContractNo</c>) may be set on its entity. The
        ''' plain request is asked (for rules that compare it exactly), then again with the Save flag, so the entity's save
        ''' rules on that property (Calendar's) are asked too.
        ''' </summary>
        Public Shared Function CanSetProperty(Of T)(propertyLambda As Expression(Of Func(Of T))) As Boolean
            Return CanDoToPropertyOf(propertyLambda, PermissionRequestEnum.SetValue) AndAlso CanDoToPropertyOf(propertyLambda, PermissionRequestEnum.SetValue Or PermissionRequestEnum.Save)
        End Function

        ''' <summary>Whether the property read in the lambda may be edited on its entity (plain and with the Save flag, as CanSetProperty).</summary>
        Public Shared Function CanEditProperty(Of T)(propertyLambda As Expression(Of Func(Of T))) As Boolean
            Return CanDoToPropertyOf(propertyLambda, PermissionRequestEnum.Edit) AndAlso CanDoToPropertyOf(propertyLambda, PermissionRequestEnum.Edit Or PermissionRequestEnum.Save)
        End Function

#End Region

    End Class

End Namespace
