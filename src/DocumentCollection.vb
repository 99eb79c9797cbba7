' Two concrete collections supply the container that DocumentCollection_Base consults when
' resolving path clashes for new documents. DocumentCollection holds the container strongly, while
' DocumentCollection_WeakReference holds it weakly, so the collection does not keep its container
' alive.
Option Compare Binary
Option Explicit On
Option Strict On
Option Infer Off


Public Class DocumentCollection
	Inherits DocumentCollection_Base

#Region "Properties"
	Private _FilePathCalculatableContainer As IDocumentContainer
	Public Sub New(ByVal filePathCalculatableContainer As IDocumentContainer)
		Me._FilePathCalculatableContainer = filePathCalculatableContainer
	End Sub
	Public Overrides ReadOnly Property FilePathCalculatableContainer() As IDocumentContainer
		Get
			Return Me._FilePathCalculatableContainer
		End Get
	End Property

#End Region	'Properties

End Class

Public Class DocumentCollection_WeakReference
	Inherits DocumentCollection_Base

#Region "Properties"
  ''' <summary>
  ''' Weak reference, so this collection alone does not prevent the container from being
  ''' garbage-collected.
  ''' </summary>
  Private m_FilePathCalculatableContainerReference As WeakReference(Of IDocumentContainer)
  Public Sub New(ByVal filePathCalculatableContainer As IDocumentContainer)
    MyBase.New()
    Me.m_FilePathCalculatableContainerReference = New WeakReference(Of IDocumentContainer)(filePathCalculatableContainer)
  End Sub
  Public Overrides ReadOnly Property FilePathCalculatableContainer() As IDocumentContainer
    Get
      Dim retval As IDocumentContainer = Nothing
      ' Once the container has been collected, TryGetTarget leaves retval as Nothing, and the base
      ' class then skips path deduplication.
      Me.m_FilePathCalculatableContainerReference.TryGetTarget(retval)
      Return retval
    End Get
  End Property
#End Region    'Properties
End Class
