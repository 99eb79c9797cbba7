''' <summary>
''' Lets an object hand out a DocumentContainerView of its documents.
''' </summary>
Public Interface IDocumentContainerView
    Function GetDocumentContainerView() As DocumentContainerView

End Interface
