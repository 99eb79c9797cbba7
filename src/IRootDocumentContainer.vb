''' <summary>
''' Document container whose document directory number is stored in a database. It names the table,
''' column and sequence for that number, as well as its Guid primary key.
''' </summary>
Public Interface IRootDocumentContainer
    Inherits IDocumentContainer

    ReadOnly Property DocumentDirectoryNumber As Integer

    Function GetDocumentDirectoryNumberDatabaseColumnName() As String

    Function GetDatabaseTableName() As String

    Function GetPrimaryKeyDatabaseTableName() As String

    Function GetDocumentDirectoryNumberDatabaseSequence() As String

    Function GetPrimaryKeyValue() As Guid


End Interface
