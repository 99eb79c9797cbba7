' Stand-in for FenvoRix.Foundation (the maker's framework, which can't be had): one permission of the permission
' tree. Every PermissionCodeEnum member is a permission (PermissionId = the member's name); dynamic permissions
' (src's OscDynamicPermission) hang beneath them through AddChildPermission.
Imports System.Collections.ObjectModel

Namespace FenvoRix.Foundation

    Public Class CsPermission
        Inherits BusinessEntityBaseWithSavePattern

        Private Shared ReadOnly s_Lock As New Object
        Private Shared s_Roots As List(Of CsPermission)
        ' By PermissionId; rebuilt after the tree changes.
        Private Shared s_ById As Dictionary(Of String, CsPermission)

        ''' <summary>
        ''' Where src's callers need one permission beneath another (OscPermissionGroup subclasses filter their
        ''' tokens by DoesPermissionInheritFrom), the code is placed under that parent; all other codes are roots.
        ''' </summary>
        Private Shared ReadOnly s_StaticParents As New Dictionary(Of PermissionCodeEnum, PermissionCodeEnum) From {
            {PermissionCodeEnum.GlobalPermissionGroups, PermissionCodeEnum.AddPermissionGroupPermission},
            {PermissionCodeEnum.AddPermissionToPermissionGroup, PermissionCodeEnum.AddPermissionGroupPermission},
            {PermissionCodeEnum.AddPermissionGroupPermissionToUserPermissionGroup, PermissionCodeEnum.AddPermissionGroupPermission},
            {PermissionCodeEnum.AddUserPermissionUser, PermissionCodeEnum.ViewOptionUser},
            {PermissionCodeEnum.ChangeParentGroupUser, PermissionCodeEnum.ViewOptionUser}}

        Public Shared ReadOnly PermissionIdDescriptor As BusinessEntityPropertyDescriptor = BusinessEntityPropertyDescriptor.GetPropertyDescriptor(Of CsPermission, String)(Function(x) x.PermissionId)

        Private ReadOnly m_Code As PermissionCodeEnum?
        Private ReadOnly m_Children As New List(Of CsPermission)

        Protected Sub New(sequence As Integer)
            MyBase.New()
            Me.Sequence = sequence
        End Sub

        Private Sub New(code As PermissionCodeEnum)
            Me.New(CInt(code))
            m_Code = code
        End Sub

        <BusinessEntityPropertyDescriptor(SqlDbType.VarChar, DatabaseColumnName:="PermissionID", MaxLength:=100, IsNullable:=False)>
        Public Overridable ReadOnly Property PermissionId As String
            Get
                Return m_Code.ToString
            End Get
        End Property

        Public Overridable ReadOnly Property Description As String
            Get
                Return If(m_Code.HasValue, BusinessEntityPropertyDescriptor.SplitPascalCase(m_Code.Value.ToString.Replace("_", " ")), PermissionId)
            End Get
        End Property

        ''' <summary>Order among its siblings.</summary>
        Public Property Sequence As Integer

        Public Property ParentPermission As CsPermission

        Public ReadOnly Property ChildrenPermissions As IList(Of CsPermission)
            Get
                SyncLock s_Lock
                    Return New ReadOnlyCollection(Of CsPermission)(m_Children.ToList)
                End SyncLock
            End Get
        End Property

        Public Sub AddChildPermission(child As CsPermission)
            SyncLock s_Lock
                If m_Children.Contains(child) Then Return
                ' Children stay in Sequence order (stable for equal sequences).
                Dim index = m_Children.FindIndex(Function(c) c.Sequence > child.Sequence)
                If index < 0 Then m_Children.Add(child) Else m_Children.Insert(index, child)
                s_ById = Nothing
            End SyncLock
        End Sub

        Public Sub RemoveChildPermission(child As CsPermission)
            SyncLock s_Lock
                If m_Children.Remove(child) Then s_ById = Nothing
            End SyncLock
            If child.ParentPermission Is Me Then child.ParentPermission = Nothing
        End Sub

        ''' <summary>Every permission beneath this one, depth first.</summary>
        Public Function RecursivelyGetChildPermissions() As IEnumerable(Of CsPermission)
            Return ChildrenPermissions.SelectMany(Function(c) {c}.Concat(c.RecursivelyGetChildPermissions)).ToList
        End Function

        Private Const READ_KIND As PermissionRequestEnum = PermissionRequestEnum.Read
        Private Const WRITE_KIND As PermissionRequestEnum = PermissionRequestEnum.Write Or PermissionRequestEnum.EditEntity Or
            PermissionRequestEnum.AddToList Or PermissionRequestEnum.RemoveFromList Or PermissionRequestEnum.AddReference Or PermissionRequestEnum.Save
        Private Const BASIC_KINDS As PermissionRequestEnum = READ_KIND Or WRITE_KIND Or PermissionRequestEnum.Create Or PermissionRequestEnum.Delete Or PermissionRequestEnum.InvokeMethod

        ''' <summary>The verbs of a code's name tell which kinds of work its token guards.</summary>
        Private Shared ReadOnly s_VerbKinds As New Dictionary(Of String, PermissionRequestEnum)(StringComparer.OrdinalIgnoreCase) From {
            {"View", READ_KIND}, {"Read", READ_KIND}, {"Get", READ_KIND}, {"Open", READ_KIND}, {"Search", READ_KIND}, {"Load", READ_KIND},
            {"Update", WRITE_KIND}, {"Edit", WRITE_KIND}, {"Edits", WRITE_KIND}, {"Write", WRITE_KIND}, {"Modify", WRITE_KIND},
            {"Change", WRITE_KIND}, {"Set", WRITE_KIND}, {"Maintain", WRITE_KIND}, {"Maintains", WRITE_KIND}, {"Maintenance", WRITE_KIND},
            {"Manage", WRITE_KIND}, {"Ammend", WRITE_KIND}, {"Toggle", WRITE_KIND}, {"Elevate", WRITE_KIND}, {"Rename", WRITE_KIND},
            {"Create", PermissionRequestEnum.Create}, {"Add", PermissionRequestEnum.Create}, {"Insert", PermissionRequestEnum.Create},
            {"Delete", PermissionRequestEnum.Delete}, {"Remove", PermissionRequestEnum.Delete},
            {"Execute", PermissionRequestEnum.InvokeMethod}, {"Generate", PermissionRequestEnum.InvokeMethod}, {"Export", PermissionRequestEnum.InvokeMethod}}

        ''' <summary>
        ''' The kinds of work this permission's token guards, from the verbs in the code's name (ClientEntityCodeRead guards
        ''' reading, ClientCreateAndUpdate creating and writing); a name without a verb, or a dynamic permission, guards all.
        ''' </summary>
        Public ReadOnly Property GovernedRequests As PermissionRequestEnum
            Get
                Dim kinds As PermissionRequestEnum = PermissionRequestEnum.None
                If m_Code.HasValue Then
                    For Each word As Text.RegularExpressions.Match In Text.RegularExpressions.Regex.Matches(m_Code.Value.ToString, "[A-Z]?[a-z]+|[A-Z]+(?![a-z])")
                        Dim kind As PermissionRequestEnum
                        If s_VerbKinds.TryGetValue(word.Value, kind) Then kinds = kinds Or kind
                    Next
                End If
                Return If(kinds = PermissionRequestEnum.None, PermissionRequestEnum.Full, kinds)
            End Get
        End Property

        ''' <summary>True when this permission's token guards the request. Method tokens guard every call of their method.</summary>
        Public Function Governs(request As PermissionRequestEnum) As Boolean
            If request.HasFlag(PermissionRequestEnum.InvokeMethod) OrElse (request And BASIC_KINDS) = 0 Then Return True
            Return (request And GovernedRequests) <> 0
        End Function

        ''' <summary>Permissions are defined in code, not stored as rows; only the groups' references to them are.</summary>
        Protected Overrides Function ShouldPersistEntityToDatabase() As Boolean
            Return False
        End Function

#Region "Registry"

        Private Shared Function GetRoots() As List(Of CsPermission)
            SyncLock s_Lock
                If s_Roots Is Nothing Then
                    Dim byCode = [Enum].GetValues(GetType(PermissionCodeEnum)).Cast(Of PermissionCodeEnum).
                        Distinct.ToDictionary(Function(c) c, Function(c) New CsPermission(c))
                    Dim roots As New List(Of CsPermission)
                    For Each pair In byCode.OrderBy(Function(p) p.Key)
                        Dim parentCode As PermissionCodeEnum = 0
                        ' A name such as PersonClient_ViewComment lies beneath the code before its first "_" (PersonClient).
                        Dim prefix = pair.Key.ToString.Split("_"c)(0)
                        If Not s_StaticParents.TryGetValue(pair.Key, parentCode) AndAlso prefix <> pair.Key.ToString Then
                            [Enum].TryParse(prefix, parentCode)
                        End If
                        If parentCode <> 0 AndAlso parentCode <> pair.Key AndAlso byCode.ContainsKey(parentCode) Then
                            pair.Value.ParentPermission = byCode(parentCode)
                            byCode(parentCode).m_Children.Add(pair.Value)
                        Else
                            roots.Add(pair.Value)
                        End If
                    Next
                    ' The static tree is fixed: it counts as loaded, not as new.
                    For Each p In byCode.Values
                        p.BeginLoadEntity()
                        p.EndLoadEntity()
                    Next
                    s_Roots = roots
                End If
                Return s_Roots
            End SyncLock
        End Function

        ''' <summary>Every permission, static and dynamic, depth first with each root before its children.</summary>
        Public Shared Function GetPermissions() As IEnumerable(Of CsPermission)
            Return GetRoots().SelectMany(Function(r) {r}.Concat(r.RecursivelyGetChildPermissions)).ToList
        End Function

        ''' <summary>Every permission by PermissionId, so a dynamic load can reuse the ones it made before.</summary>
        Protected Shared ReadOnly Property PermissionDictionary As IDictionary(Of String, CsPermission)
            Get
                Return New Dictionary(Of String, CsPermission)(GetById())
            End Get
        End Property

        Private Shared Function GetById() As Dictionary(Of String, CsPermission)
            Dim byId = s_ById
            If byId Is Nothing Then
                byId = New Dictionary(Of String, CsPermission)
                For Each p In GetPermissions()
                    If Not byId.ContainsKey(p.PermissionId) Then byId.Add(p.PermissionId, p)
                Next
                s_ById = byId
            End If
            Return byId
        End Function

        ''' <summary>The permission of a code; Nothing for a number that names no permission.</summary>
        Public Shared Function GetPermissionFromCode(code As PermissionCodeEnum) As CsPermission
            Return GetPermissionFromCode(code.ToString)
        End Function

        ''' <summary>The permission with this PermissionId (a code's name or a dynamic id); Nothing when there is none.</summary>
        Public Shared Function GetPermissionFromCode(permissionId As String) As CsPermission
            If String.IsNullOrEmpty(permissionId) Then Return Nothing
            Dim permission As CsPermission = Nothing
            GetById().TryGetValue(permissionId, permission)
            Return permission
        End Function

#End Region

    End Class

End Namespace
