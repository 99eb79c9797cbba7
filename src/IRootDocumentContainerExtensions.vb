''' <summary>
''' Derives a root document container's directory number from a database sequence and builds its
''' folder path under the shared document root; one overload runs the number lookup inside its own
''' transaction.
''' </summary>
Public Module IRootDocumentContainerExtensions

    <Runtime.CompilerServices.Extension()>
    Public Function CalculateDocumentDirectoryNumber(thisIRootDocumentContainer As IRootDocumentContainer, asNegative As Boolean, sqlConn As SqlClient.SqlConnection) As Integer
        Dim returnInteger As Integer = 0

        ' The transaction is committed only after the number is computed; if the call throws,
        ' disposal rolls it back.
        Using sqlTran = sqlConn.BeginTransaction
            returnInteger = thisIRootDocumentContainer.CalculateDocumentDirectoryNumber(asNegative, sqlConn, sqlTran)
            sqlTran.Commit()
        End Using

        Return returnInteger
    End Function

    <Runtime.CompilerServices.Extension()>
    Public Function CalculateDocumentDirectoryNumber(thisIRootDocumentContainer As IRootDocumentContainer, asNegative As Boolean, sqlConn As SqlClient.SqlConnection, sqlTran As SqlClient.SqlTransaction) As Integer
        ' Every table, key, sequence and column name comes from the container, so each container
        ' type supplies its own storage details.
        Return OnSiteBusinessEntities.Document.GenerateNextDocumentDirectoryNumber(thisIRootDocumentContainer.GetDatabaseTableName, thisIRootDocumentContainer.DocumentContainerPrimaryKeyName, thisIRootDocumentContainer.GetDocumentDirectoryNumberDatabaseSequence, thisIRootDocumentContainer.GetDocumentDirectoryNumberDatabaseColumnName, thisIRootDocumentContainer.PrimaryKey, sqlConn, sqlTran, asNegative)
    End Function

    <Runtime.CompilerServices.Extension()>
    Public Function CalculateDocumentDirectory(thisIRootDocumentContainer As IRootDocumentContainer) As String
        Return IO.Path.Combine(OnSiteBusinessEntities.Document.Options.DocumentDirectoryMultipleRoot, OnSiteBusinessEntities.Document.CalculateDocumentContainerDirectory(thisIRootDocumentContainer.DocumentContainerPrefix, thisIRootDocumentContainer.DocumentDirectoryNumber))
    End Function

End Module
