' Keeps document paths unique within a collection as documents are inserted, using the container
' supplied by each subclass to recompute a clashing path.
Option Compare Binary
Option Explicit On
Option Strict On
Option Infer Off


Public MustInherit Class DocumentCollection_Base
	Inherits Foundation.BusinessEntityReferenceCollection(Of Document)

#Region "Properties"
	Public MustOverride ReadOnly Property FilePathCalculatableContainer() As IDocumentContainer
#End Region	'Properties

#Region "Framework"
	Protected Overrides Sub OnItemInserted(ByVal item As Document)
		MyBase.OnItemInserted(item)

		' Only newly created documents that are not being loaded are renamed, and only while a
		' container is available.
		If Me.FilePathCalculatableContainer IsNot Nothing And item.PersistenceState = Foundation.IPersistenceState.PersistenceStateEnum.Created And Not item.IsLoading Then
			Dim numDocumentsWithSamePath As Integer = 0
			' Same-DocumentID entries are excluded so the item never clashes with itself; each
			' clash recomputes the path with counter 1, then 2, and so on, until no other document
			' shares it.
			While Me.Where(Function(x) x.DocumentID <> item.DocumentID).Any(Function(x) String.Equals(x.Path, item.Path))
				numDocumentsWithSamePath = numDocumentsWithSamePath + 1
				item.Path = Document.CalculatePath(item, Me.FilePathCalculatableContainer, New Integer?(numDocumentsWithSamePath))
			End While
		End If
	End Sub

#End Region

End Class
