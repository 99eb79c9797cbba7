''' <summary>
''' Contract for a Guid-keyed, aliased object that owns messages. It gives the message collection
''' together with a view over it, plus the table, key column name and document directory that tie
''' those messages back to the container.
''' </summary>
Public Interface IMessageContainer
    Inherits Foundation.IAlias
    Inherits Foundation.IPrimaryKey(Of Guid)

    ReadOnly Property Messages As MessageCollection(Of Message)

    ReadOnly Property MessageView As CsMessageView(Of Message)

    ReadOnly Property MessageContainerShortDescription As String

    ReadOnly Property MessageContainerPrimaryKeyName As String

    ReadOnly Property MessageReferenceTable As String

    ReadOnly Property IsMessageContainerActive As Boolean

    Function GetDocumentDirectory() As String


End Interface
