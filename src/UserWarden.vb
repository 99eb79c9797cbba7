Imports FenvoRix.Foundation

''' <summary>
''' Generic wrapper for the user warden object.
''' </summary>
Public Class UserWarden(Of TType As {New})
  Implements IUserWarden(Of TType)

  ''' <summary>This item handles if the business rules support the given user work.</summary>
  Private m_BusinessRuleRegulator As IBusinessRuleRegulator(Of TType)
  Private m_PermissionRetriever As IPermissionRetriever(Of TType)
  Private m_PermissionIdConverter As IPermissionIdConverter

  ''' <summary>
  ''' Creates a new UserWarden.
  ''' </summary>
  Public Sub New(ByVal businessRuleRegulator As IBusinessRuleRegulator(Of TType), ByVal permissionRetriever As IPermissionRetriever(Of TType), ByVal permissionIdConverter As IPermissionIdConverter)
    If businessRuleRegulator Is Nothing Then Throw New ArgumentNullException(NameOf(businessRuleRegulator))
    If permissionRetriever Is Nothing Then Throw New ArgumentNullException(NameOf(permissionRetriever))
    If permissionIdConverter Is Nothing Then Throw New ArgumentNullException(NameOf(permissionIdConverter))

    m_BusinessRuleRegulator = businessRuleRegulator
    m_PermissionRetriever = permissionRetriever
    m_PermissionIdConverter = permissionIdConverter
  End Sub

  Public Function CanUserDoAction(thisUser As User, requestedWork As UserWorkRequestDeclaration, toEntity As TType) As Boolean Implements IUserWarden(Of TType).CanUserDoAction
    ' A request is required even when the user is Nothing.
    If requestedWork Is Nothing Then Throw New ArgumentNullException(NameOf(requestedWork))

    ' If the user is nothing, the permissions are disabled So return allow.
    If thisUser Is Nothing Then
      Return True
    End If

    ' Since the user is set, check to ensure there is something to do with.
    If toEntity Is Nothing Then
      Return False
    End If

    'Since the user is not nothing, check with the permission group.
    Dim permissionId As String = m_PermissionRetriever.GetPermissionID(thisUser, requestedWork, toEntity)
    ' A Nothing or empty ID means no permission is needed, and the business rules alone decide.
    If Not permissionId.IsNullOrEmpty Then
      Dim requiredPermission As CsPermission = m_PermissionIdConverter.ConvertPermissionId(permissionID:=permissionId)
      ' A missing permission returns False before the business rules are checked. The regulator
      ' only ever sees requests that passed the permission check.
      If Not thisUser.PermissionGroup.HasPermission(requiredPermission) Then
        Return False
      End If
    End If

    'Finally check with the business rule regulator
    Return m_BusinessRuleRegulator.DoBusinessRulesSupport(thisUser, requestedWork, toEntity)
  End Function

End Class
