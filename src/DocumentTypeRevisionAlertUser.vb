Public Class DocumentTypeRevisionAlertUser
  Inherits DocumentTypeRevisionAlert

#Region " Codebase- DO NOT EDIT "

  Public Const DOCUMENTTYPE_REVISIONALERT_USER_TABLE As String = "DocumentTypeRevisionAlertUser"
  Public Shared DocumentTypeIDDescriptor As FenvoRix.Foundation.BusinessEntityPropertyDescriptor = FenvoRix.Foundation.BusinessEntityPropertyDescriptor.GetPropertyDescriptor(Of DocumentTypeRevisionAlertUser, System.Guid)(Function(a) a.DocumentTypeID)
  Public Shared UserIDDescriptor As FenvoRix.Foundation.BusinessEntityPropertyDescriptor = FenvoRix.Foundation.BusinessEntityPropertyDescriptor.GetPropertyDescriptor(Of DocumentTypeRevisionAlertUser, System.Guid)(Function(a) a.UserID)
  Public Shared ReadOnly UserFullNameDescriptor As FenvoRix.Foundation.BusinessEntityPropertyDescriptor = FenvoRix.Foundation.BusinessEntityPropertyDescriptor.GetPropertyDescriptor(Of DocumentTypeRevisionAlertUser, System.String)(Function(dt) dt.UserFullName)

  Public Sub New()
  End Sub

  Protected Overrides Function GetNewDataKey() As FenvoRix.Foundation.DataKey

    Dim dk As New FenvoRix.Foundation.DataKey(Of System.Guid, System.Guid)
    dk.Element1 = dk.GetNewElement(Of System.Guid)(FenvoRix.OnSiteBusinessEntities.DocumentTypeRevisionAlertUser.UserIDDescriptor, UserID)
    dk.Element2 = dk.GetNewElement(Of System.Guid)(FenvoRix.OnSiteBusinessEntities.DocumentTypeRevisionAlertUser.DocumentTypeIDDescriptor, DocumentTypeID)
    Return dk

  End Function

  <FenvoRix.Foundation.BusinessEntityPropertyDescriptor(System.Data.SqlDbType.UniqueIdentifier)> Public ReadOnly Property DocumentTypeID() As System.Guid
    Get
      If Not IsDataKeyInitialised() Then
        Return Me.DocumentType.TypeID
      Else
        Return GetDataKey(Of System.Guid, System.Guid).Element2.Value
      End If
    End Get
  End Property

  <FenvoRix.Foundation.BusinessEntityPropertyDescriptor(System.Data.SqlDbType.UniqueIdentifier)> Public ReadOnly Property UserID() As System.Guid
    Get
      If Not IsDataKeyInitialised() Then
        Return Me.User.UserID
      Else
        Return GetDataKey(Of System.Guid, System.Guid).Element1.Value
      End If
    End Get
  End Property

  Public Property User As User
  Public Property DocumentType As DocumentType

  <FenvoRix.Foundation.BusinessEntityPropertyDescriptor()> Public ReadOnly Property UserFullName As String
    Get
      Return If(Me.User?.FullName, Nothing)
    End Get
  End Property

  Protected Overrides ReadOnly Property DatabaseTableName() As String
    Get
      Return DOCUMENTTYPE_REVISIONALERT_USER_TABLE
    End Get
  End Property

  Protected Overrides Function GetSaveBuilder() As FenvoRix.Foundation.SqlBuilder
    Dim sb As FenvoRix.Foundation.SqlBuilder = MyBase.GetSaveBuilder

    sb.AddColumn(FenvoRix.OnSiteBusinessEntities.DocumentTypeRevisionAlertUser.UserIDDescriptor, UserID).IsPrimaryKeyColumn = True
    sb.AddColumn(FenvoRix.OnSiteBusinessEntities.DocumentTypeRevisionAlertUser.DocumentTypeIDDescriptor, DocumentTypeID).IsPrimaryKeyColumn = True

    Return sb.GetSelf()
  End Function

  Public Overloads Shared Function Load(
        ByVal userDictionary As System.Collections.Generic.IDictionary(Of System.Guid, FenvoRix.OnSiteBusinessEntities.User),
        ByVal documentTypeDictionary As System.Collections.Generic.IDictionary(Of System.Guid, FenvoRix.OnSiteBusinessEntities.DocumentType),
        ByVal sqlConn As System.Data.SqlClient.SqlConnection, Optional ByVal sqlTrans As System.Data.SqlClient.SqlTransaction = Nothing
    ) As System.Collections.Generic.List(Of DocumentTypeRevisionAlertUser)

    Dim lb As FenvoRix.Foundation.SqlLoadBuilderWithContext(Of DocumentTypeRevisionAlertUser) = GetLoadBuilder3G(Of DocumentTypeRevisionAlertUser)()
    lb.DatabaseTable = DocumentTypeRevisionAlertUser.DOCUMENTTYPE_REVISIONALERT_USER_TABLE

    If Not Foundation.IEnumerableExtensions.IsNullOrEmpty(documentTypeDictionary) Then
      lb.WhereBuilder.Where(lb.DatabaseTableAlias & "." & FenvoRix.OnSiteBusinessEntities.DocumentTypeRevisionAlertUser.DocumentTypeIDDescriptor.DatabaseColumnName & " IN ('" & String.Join("','", documentTypeDictionary.Keys) & "')")
    End If

    With lb.GetAndSetEntityFactory(Of System.Guid, System.Guid)(Function() New DocumentTypeRevisionAlertUser, False)
      .AddDataKeyElement(Of System.Guid)(FenvoRix.OnSiteBusinessEntities.DocumentTypeRevisionAlertUser.UserIDDescriptor, Sub(dataKey, valueFromDatabase) dataKey.Element1 = valueFromDatabase)
      .AddDataKeyElement(Of System.Guid)(FenvoRix.OnSiteBusinessEntities.DocumentTypeRevisionAlertUser.DocumentTypeIDDescriptor, Sub(dataKey, valueFromDatabase) dataKey.Element2 = valueFromDatabase)
    End With
    lb.AddColumn(Of System.Guid, DocumentTypeRevisionAlertUser)(FenvoRix.OnSiteBusinessEntities.DocumentTypeRevisionAlertUser.UserIDDescriptor, Sub(sgu, valueFromDatabase) sgu.User = Foundation.DictionaryExtensions.GetValue(userDictionary, valueFromDatabase))
    lb.AddColumn(Of System.Guid, DocumentTypeRevisionAlertUser)(FenvoRix.OnSiteBusinessEntities.DocumentTypeRevisionAlertUser.DocumentTypeIDDescriptor, Sub(sgu, valueFromDatabase) documentTypeDictionary.TryGetValue(valueFromDatabase, sgu.DocumentType))

    Return lb.Load(sqlConn, sqlTrans)
  End Function

#End Region

End Class
