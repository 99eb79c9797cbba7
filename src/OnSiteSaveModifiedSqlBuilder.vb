''' <summary>
''' Builds the update for a modified business entity using the connectivity query timeout. While
''' offline, it also logs each change to an offline-editable column so the change can be
''' synchronised later.
''' </summary>
Public Class OnSiteSaveModifiedSqlBuilder
  Inherits Foundation.SaveModifiedSqlBuilder
''' <summary>
''' Sets the Command Timeout to the one defined in the Connectivity
''' </summary>
''' <remarks></remarks>
  Public Sub New(businessEntity As Foundation.BusinessEntityBase)
    MyBase.New(businessEntity)
    Me.CommandTimeout = OnSiteBusinessEntityBase.Connectivity.QueryTimeout
  End Sub

  Public Overrides Function AddColumn(propertyDescriptor As Foundation.BusinessEntityPropertyDescriptor, value As Object) As Foundation.SqlBuilder.SqlSaveBuilderColumn

    Dim modifiedSqlBuilderColumn = MyBase.AddColumn(propertyDescriptor, value)

    ' All three conditions must hold. The logging then runs after the save, on the same connection
    ' and transaction, and records an Update for that property.
    If propertyDescriptor.EditableOffline AndAlso OnSiteBusinessEntityBase.Connectivity.IsOffline() AndAlso TypeOf Me.BusinessEntity Is OfflineSyncLog.IOfflineSynchronisable Then
      modifiedSqlBuilderColumn.AddPostSaveFunction(Function(sqlConn, sqlTrans) OfflineSyncLog.Insert(DirectCast(Me.BusinessEntity, OfflineSyncLog.IOfflineSynchronisable), propertyDescriptor, OfflineSyncLog.ActionEnum.Update, sqlConn, sqlTrans))
    End If

    Return modifiedSqlBuilderColumn
  End Function

End Class
