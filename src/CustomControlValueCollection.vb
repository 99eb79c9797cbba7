' Keeps a dictionary keyed by custom control ID alongside the base collection, so
' TryGetCustomControlValue finds a value without scanning. The insert and remove hooks keep that
' index in step with the collection; when several values share a control ID, only one of them is
' indexed at a time.
Imports FenvoRix.Foundation

Public Class CustomControlValueCollection
    Inherits BusinessEntityCollection(Of CustomControlValue)

    Private m_CustomControlValueDictionary As Concurrent.ConcurrentDictionary(Of Guid, CustomControlValue)

    Public Sub New()
        Me.m_CustomControlValueDictionary = New Concurrent.ConcurrentDictionary(Of Guid, CustomControlValue)
    End Sub

    ''' <summary>
    ''' Gets the item for the given item for custom control.
    ''' </summary>
    ''' <param name="customControl"></param>
    ''' <returns></returns>
    Public Function TryGetCustomControlValue(customControl As CustomControl) As CustomControlValue

        Dim value As CustomControlValue = Nothing
        ' Returns Nothing when no value for that control ID has been indexed.
        Me.m_CustomControlValueDictionary.TryGetValue(customControl.CustomControlID, value)
        Return value

    End Function

    Protected Overrides Sub OnItemInserted(item As CustomControlValue)
        MyBase.OnItemInserted(item)
        ' TryAdd never replaces an entry, so a later value with an already indexed ID stays out of
        ' the index.
        Me.m_CustomControlValueDictionary.TryAdd(item.CustomControl.CustomControlID, item)
    End Sub

    Protected Overrides Sub OnItemRemoved(item As CustomControlValue)
        MyBase.OnItemRemoved(item)
        Dim id As Guid = item.CustomControl.CustomControlID
        Dim indexed As CustomControlValue = Nothing
        ' Only removing the indexed value changes the entry; it then passes to the first value in
        ' the collection with the same ID, or is dropped when none is found.
        If Me.m_CustomControlValueDictionary.TryGetValue(id, indexed) AndAlso indexed Is item Then
            Dim remaining As CustomControlValue = Me.FirstOrDefault(Function(other) other.CustomControl.CustomControlID = id)
            If remaining Is Nothing Then
                Me.m_CustomControlValueDictionary.TryRemove(id, Nothing)
            Else
                Me.m_CustomControlValueDictionary.TryUpdate(id, remaining, item)
            End If
        End If
    End Sub

End Class
