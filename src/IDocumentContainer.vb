Partial Public Interface IDocumentContainer

  ''' <summary>
  ''' The documents held by this container.
  ''' </summary>
  ReadOnly Property Documents As DocumentCollection_Base

  ReadOnly Property DocumentContainerDescription As String

  ''' <summary>
  ''' The identifier shown for the container, also used in document file names.
  ''' </summary>
  ReadOnly Property DocumentContainerId As String

  ''' <summary>
  ''' The key column of the container in its document reference table.
  ''' </summary>
  ReadOnly Property DocumentContainerPrimaryKeyName As String

  ReadOnly Property DocumentContainerPrefix As String

  ''' <summary>
  ''' The table linking documents to containers of this kind.
  ''' </summary>
  ReadOnly Property DocumentReferenceTable As String

End Interface
