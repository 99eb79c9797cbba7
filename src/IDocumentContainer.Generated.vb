Imports FenvoRix.Foundation

Partial Public Interface IDocumentContainer
  Inherits Foundation.IAlias
  Inherits IPrimaryKey(Of Guid)

  Function GetDocumentDirectory() As String

  Function IsDocumentsInstantiated() As Boolean

  Function CanToggleIsSynchronisedWithClientPortal() As Boolean

  Function GetPermissionAssister() As DocumentPermissionAssister

  Sub EnsureDocumentsAreLateLoaded(Optional ByVal sqlConn As SqlClient.SqlConnection = Nothing, Optional ByVal sqlTrans As SqlClient.SqlTransaction = Nothing)

#Region "Permissions"

  ''' <summary>
  ''' Class in charge of handling permission requests for the IDocumentContainer interactions.
  ''' </summary>
  Class DocumentPermissionAssister

    Protected Shared s_DocumentTemplate_GenerateDocumentDescriptor As New Foundation.BusinessEntityMethodDescriptor("GenerateDocument")

    Protected Shared s_DocumentName As String = GetType(Document).Name
    Protected Shared s_DocumentHistoricFileName As String = GetType(DocumentHistoricFile).Name
    ''' <summary>
    ''' A synthetic permission name, "DocumentHistoricFile_ReversionToPDF", so it is never matched
    ''' by the s_DocumentHistoricFileName case.
    ''' </summary>
    Protected Shared s_ReversionToPDF As String = GetType(DocumentHistoricFile).Name & "_ReversionToPDF"
    Protected Shared s_Unversion As String = "Unversion"

    ''' <summary>
    ''' Returns a value indicating whether the current user is able to perform work on Document.
    ''' </summary>
    Public Function CanAttachDocuments() As Boolean
      Return IsAccessible(New Foundation.ClassPermissionAssister(s_DocumentName, Nothing, PermissionRequestEnum.Create))
    End Function

    ''' <summary>
    ''' Returns a value indicating whether the current user is able to call GenerateDocument on a document template (for this document container).
    ''' </summary>
    Public Function CanGenerateDocuments() As Boolean
      Return IsAccessible(New Foundation.MethodPermissionAssister(s_DocumentTemplate_GenerateDocumentDescriptor.Name, Nothing, PermissionRequestEnum.Execute))
    End Function

    ''' <summary>
    ''' Returns a value indicating whether the current user is able to perform changes over Document (delete).
    ''' </summary>
    Public Function CanDeleteDocuments() As Boolean
      Return IsAccessible(New Foundation.ClassPermissionAssister(s_DocumentName, Nothing, PermissionRequestEnum.Delete))
    End Function

    ''' <summary>
    ''' Returns a value indicating whether the current user is able to run changes over Document.DocumentType.
    ''' </summary>
    Public Function CanSetDocument_DocumentType() As Boolean
      Return IsAccessible(New Foundation.PropertyPermissionAssister(Document.DocumentTypeDescriptor.Name, Nothing, PermissionRequestEnum.Set))
    End Function

    ''' <summary>
    ''' Returns a value indicating whether the current user is able to run changes over Document.AvailableOffline.
    ''' </summary>
    Public Function CanSetDocument_AvailableOffline() As Boolean
      Return IsAccessible(New Foundation.PropertyPermissionAssister(Document.AvailableOfflineDescriptor.Name, Nothing, PermissionRequestEnum.Set))
    End Function

    ''' <summary>
    ''' Returns a value indicating whether the current user is able to perform work on Document.
    ''' </summary>
    Public Function CanAttachNewDocumentVersion() As Boolean
      Return IsAccessible(New Foundation.ClassPermissionAssister(s_DocumentHistoricFileName, Nothing, PermissionRequestEnum.Create))
    End Function

    ''' <summary>
    ''' Returns a value indicating whether the current user is able to perform work on Docucument Reversion to PDF..
    ''' </summary>
    Public Function CanReversionToPDF() As Boolean
      Return IsAccessible(New Foundation.ClassPermissionAssister(s_ReversionToPDF, Nothing, PermissionRequestEnum.Create))
    End Function

    ''' <summary>
    ''' Returns a value indicating whether the current user is able to perform changes over Document.Description.
    ''' </summary>
    Public Function CanRenameDocuments() As Boolean
      Return IsAccessible(New Foundation.PropertyPermissionAssister(Document.DescriptionDescriptor.Name, Nothing, PermissionRequestEnum.Set))
    End Function

    ''' <summary>
    ''' Returns a value indicating whether the current user is able to perform changes over DocumentHistoric File (delete).
    ''' </summary>
    Public Function CanDeleteDocumentHistoricFiles() As Boolean
      Return IsAccessible(New Foundation.ClassPermissionAssister(s_DocumentHistoricFileName, Nothing, PermissionRequestEnum.Delete))
    End Function

    ''' <summary>
    ''' Returns a value indicating whether the current user is able to promote DocumentHistoricFiles (change the latest version).
    ''' </summary>
    Public Function CanPromoteDocumentHistoricFiles() As Boolean
      Return IsAccessible(New Foundation.PropertyPermissionAssister(DocumentHistoricFile.VersionDescriptor.Name, Nothing, PermissionRequestEnum.Set))
    End Function

    Public Function CanViewDocumentHistoricFiles() As Boolean
      Return IsAccessible(New Foundation.ClassPermissionAssister(s_DocumentHistoricFileName, Nothing, PermissionRequestEnum.Read))
    End Function

    ''' <summary>
    ''' Returns a value indicating whether the current user is able to perform changes over DocumentHistoricFile.Note.
    ''' </summary>
    Public Function CanEditNoteOnDocumentHistoricFiles() As Boolean
      Return IsAccessible(New Foundation.ClassPermissionAssister(DocumentHistoricFile.NoteDescriptor.Name, Nothing, PermissionRequestEnum.Set))
    End Function

    ''' <summary>
    ''' Returns a value indicating whether IsSynchronisedWithClientPortal can be toggled.
    ''' </summary>
    ''' <param name="isSettingToSynchronisedValue"> if enabling or disabling client portal synchronisation </param>
    Public Function CanSetIsSynchronisedWithClientPortal(isSettingToSynchronisedValue As Boolean) As Boolean
      ' The target state is carried in Value, so an override of GetPermissionCode or
      ' IsBusinessRuleCompliant can treat enabling and disabling differently.
      Dim permissionHelper As New Foundation.PropertyPermissionAssister(Document.IsSynchronisedWithClientPortalDescriptor.Name, Nothing, PermissionRequestEnum.[Set]) With {
        .Value = isSettingToSynchronisedValue
      }

      Return IsAccessible(permissionHelper)
    End Function

    ''' <summary>
    ''' Returns a value indicating whether a version (historical file) can be appended to the version list (as the latest version)
    ''' </summary>
    Public Function CanAppendDocumentAsLatestVersion(doc As Document) As Boolean
      ' Only a document with no previous versions can take an appended latest version. A Nothing
      ' document is refused.
      If (doc Is Nothing) OrElse (doc.PreviousVersions.Any) Then
        Return False
      End If

      Return Me.CanAttachNewDocumentVersion
    End Function

    ''' <summary>
    ''' Returns a value indicating whether the specified <paramref name="doc"/> can be used in the UnVersionDocument method
    ''' </summary>
    Public Function CanUnversionDocument(doc As Document) As Boolean
      ' A Nothing document, or one with no previous versions, cannot be unversioned.
      If Not If(doc?.PreviousVersions.Any, False) Then
        Return False
      End If

      Dim permissionAssister As New Foundation.ClassPermissionAssister(s_Unversion, Nothing, PermissionRequestEnum.Execute)
      Dim pc? As PermissionCodeEnum = Me.GetPermissionCode(permissionAssister)
      ' This is stricter than IsAccessible: a missing permission code denies, and the controller
      ' user gets no bypass. With the base GetPermissionCode, this always returns False.
      If pc Is Nothing OrElse Not User.CurrentlyLoggedInUser.PermissionGroup.HasPermission(pc.Value) Then
        Return False
      End If

      Return Me.IsBusinessRuleCompliant(permissionAssister)
    End Function

    ''' <summary>
    ''' Returns the permission code to be assessed for this specific <paramref name="permissionAssister"/>.
    ''' </summary>
    Public Overridable Function GetPermissionCode(permissionAssister As Foundation.PermissionAssister) As PermissionCodeEnum?
      ' Nothing means no permission code applies, so IsAccessible falls back to the business
      ' rules alone.
      Return Nothing
    End Function

    ''' <summary>
    ''' Returns a value indicating whether the specificed permission request complies with custom business rules.
    ''' </summary>
    Public Overridable Function IsBusinessRuleCompliant(permissionAssister As Foundation.PermissionAssister) As Boolean
      ' The requests are flags, so one request can pass through several of the blocks below.
      If permissionAssister.PermissionRequest.HasFlag(PermissionRequestEnum.Create) Then
        Select Case permissionAssister.Name
          Case s_DocumentHistoricFileName '"DocumentHistoricFile"
            ' New versions need a connection, and they are refused whenever documents are
            ' synchronised with the external gateway.
            If OnSiteBusinessEntityBase.Connectivity.IsOffline Then Return False
            If Document.Options.SynchronisedWithSapEcmZaldatecGateway Then Return False
          Case s_ReversionToPDF
            ' Reversion to PDF is blocked only by gateway synchronisation, not by offline mode.
            If Document.Options.SynchronisedWithSapEcmZaldatecGateway Then Return False
        End Select
      End If

      ' Viewing the version history is refused offline or under gateway synchronisation.
      If permissionAssister.PermissionRequest.HasFlag(PermissionRequestEnum.Read) AndAlso permissionAssister.Name = s_DocumentHistoricFileName Then
        If OnSiteBusinessEntityBase.Connectivity.IsOffline Then Return False
        If Document.Options.SynchronisedWithSapEcmZaldatecGateway Then Return False
      End If

      If permissionAssister.PermissionRequest.HasFlag(PermissionRequestEnum.Delete) Then
        ' Returns early, so a request that also carries the Set flag never reaches the Set
        ' checks. Every delete requires being online.
        Return OnSiteBusinessEntityBase.Connectivity.IsOnline
      End If

      If permissionAssister.PermissionRequest.HasFlag(PermissionRequestEnum.Set) Then
        Select Case permissionAssister.Name
          ' Historic files, their notes and document renames need a connection. Other Set
          ' requests pass.
          Case s_DocumentHistoricFileName, DocumentHistoricFile.NoteDescriptor.Name
            If OnSiteBusinessEntityBase.Connectivity.IsOffline Then Return False
          Case Document.DescriptionDescriptor.Name
            If OnSiteBusinessEntityBase.Connectivity.IsOffline Then Return False
        End Select
      End If

      Return True
    End Function

    ''' <summary>
    ''' Returns a value indicating whether the permission request indicated by <paramref name="permissionAssister"/> is directly allowed as per SecurityGroup + UserRole.
    ''' </summary>
    Private Function IsAccessible(permissionAssister As Foundation.PermissionAssister) As Boolean
      Dim pc? As PermissionCodeEnum = Me.GetPermissionCode(permissionAssister)
      ' The controller user skips the permission group check but is still subject to the
      ' business rules below.
      If (pc IsNot Nothing) AndAlso (Not User.CurrentlyLoggedInUser Is User.Controller) AndAlso (Not User.CurrentlyLoggedInUser.PermissionGroup.HasPermission(pc.Value)) Then
        Return False
      End If

      ' The business rules apply even when the permission check passes, so offline mode and
      ' gateway synchronisation can still deny.
      Return Me.IsBusinessRuleCompliant(permissionAssister)
    End Function

  End Class

#End Region ' Permissions

End Interface
