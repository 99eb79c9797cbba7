' Lists bookmarks in Open XML Word content and deletes what lies between a bookmark's start and
' end markers. Deletion walks forward from the start marker, queuing siblings and each paragraph
' it leaves, until it meets the end marker with the same Id. It then removes the queue and
' re-creates other bookmarks' markers whose partners lie outside the removed range.
Imports System.Runtime.CompilerServices
Imports DocumentFormat.OpenXml
Imports DocumentFormat.OpenXml.Wordprocessing

Public Module OpenXmlExtensions

  <Extension>
  Public Function GetBookmarks(Of TElement As OpenXmlElement)(fromElement As TElement, Optional includeHiddenBookmarks As Boolean = False) As IEnumerable(Of BookmarkStart)

    Dim result As IEnumerable(Of BookmarkStart)

    If fromElement Is Nothing Then
      result = Enumerable.Empty(Of BookmarkStart)()
    Else
      ' Ids starting with an underscore are skipped unless hidden bookmarks are asked for; ToList
      ' fixes the result before callers change the tree.
      result = fromElement.Descendants(Of BookmarkStart)().Where(Function(bs) includeHiddenBookmarks OrElse Not bs.Id.Value.StartsWith("_")).ToList()
    End If

    Return result

  End Function

  <Extension>
  Public Sub DeleteContent(fromBookmark As BookmarkStart)

    Dim startParagraph As Paragraph = fromBookmark.Ancestors(Of Paragraph)().FirstOrDefault()
    Dim currentElement As OpenXmlElement = fromBookmark.NextSibling()
    Dim currentParagraph As Paragraph = startParagraph
    Dim nextParagraph As Paragraph
    Dim elementsToDelete As New List(Of OpenXmlElement)
    Dim bookmarkStarts As IEnumerable(Of BookmarkStart)
    Dim bookmarkEnds As IEnumerable(Of BookmarkEnd)
    Dim endParagraph As Paragraph
    Dim elementToDelete As OpenXmlElement

    ' Walks the siblings in the current paragraph. When they run out, it queues that paragraph
    ' and continues from the first child after the properties of the next one.
    While currentParagraph IsNot Nothing Or currentElement IsNot Nothing

      ' The matching end marker is kept and later anchors re-created starts.
      If TypeOf currentElement Is BookmarkEnd AndAlso DirectCast(currentElement, BookmarkEnd).Id = fromBookmark.Id Then Exit While

      If currentElement IsNot Nothing Then
        elementToDelete = currentElement
        currentElement = currentElement.NextSibling()
        elementsToDelete.Add(elementToDelete)
      ElseIf currentParagraph IsNot Nothing Then
        nextParagraph = TryCast(currentParagraph.NextSibling(), Paragraph)
        If nextParagraph IsNot Nothing Then
          currentElement = nextParagraph.ChildElements.FirstOrDefault(Function(child) Not TypeOf child Is ParagraphProperties)
        Else
          ' A following non-paragraph sibling, such as a table, is walked with no current
          ' paragraph.
          currentElement = currentParagraph.NextSibling()
        End If
        elementsToDelete.Add(currentParagraph)
        currentParagraph = nextParagraph
      End If

    End While

    ' This keeps the paragraph holding the start marker; only its content after the marker goes.
    elementsToDelete.Remove(fromBookmark.Ancestors(Of Paragraph)().FirstOrDefault())

    bookmarkStarts = elementsToDelete.OfType(Of BookmarkStart)().Union(elementsToDelete.SelectMany(Function(para) para.Descendants(Of BookmarkStart)()))
    bookmarkEnds = elementsToDelete.OfType(Of BookmarkEnd)().Union(elementsToDelete.SelectMany(Function(para) para.Descendants(Of BookmarkEnd)()))

    ' Bookmark A wholly inside the range is dropped with it, while B, starting inside and ending
    ' later, keeps its start.
    Dim excludedIds As List(Of StringValue) = bookmarkStarts.Select(Function(bs) bs.Id).Intersect(bookmarkEnds.Select(Function(be) be.Id)).ToList()

    endParagraph = currentElement.Ancestors(Of Paragraph)().FirstOrDefault()
    ' Used only when the end marker sits outside any paragraph.
    nextParagraph = If(currentElement.NextSibling(Of Paragraph)(), currentElement.Parent.NextSibling(Of Paragraph)())

    For Each element As OpenXmlElement In elementsToDelete
      element.Remove()
    Next

    For Each startToCopy As BookmarkStart In bookmarkStarts.Where(Function(bs) Not excludedIds.Contains(bs.Id))
      If endParagraph IsNot Nothing Then
        ' Re-created starts follow the end marker, so bookmarks begun in the removed range now
        ' begin there.
        endParagraph.InsertAfter(startToCopy.CloneNode(True), currentElement)
      Else
        nextParagraph.PrependChild(startToCopy.CloneNode(True))
      End If
    Next

    For Each endToCopy As BookmarkEnd In bookmarkEnds.Where(Function(be) Not excludedIds.Contains(be.Id))
      ' Ends whose starts survive move to the beginning of the paragraph that held the start
      ' marker.
      startParagraph.PrependChild(endToCopy.CloneNode(True))
    Next

  End Sub

End Module
