' Stand-in for FenvoRix.Foundation (the maker's framework, which can't be had): small delegates, SequencedList and dictionary helpers.
Imports System.Runtime.CompilerServices

Namespace FenvoRix.Foundation

    ''' <summary>Picks a value (e.g. one of a person's addresses) from a parameter.</summary>
    Public Delegate Function ParameterSelector(Of In T, Out TResult)(parameter As T) As TResult

    ''' <summary>Projects an item to a value (e.g. an activity to its duration).</summary>
    Public Delegate Function UnaryProjection(Of In T, Out TResult)(item As T) As TResult

    ''' <summary>A query run on a connection and transaction.</summary>
    Public Delegate Function SqlConnectionQuery(Of In TConnection, In TTransaction, Out TResult)(connection As TConnection, transaction As TTransaction) As TResult

    ''' <summary>A list (not persisted) of sequenced items; Resequence numbers them 1, 2, 3... in list order.</summary>
    Public Class SequencedList(Of T As ISequencedItem)
        Inherits ObjectModel.Collection(Of T)

        Public Sub AddRange(items As IEnumerable(Of T))
            For Each entry In items.ToList()
                Add(entry)
            Next
        End Sub

        Public Sub Resequence()
            For i = 0 To Count - 1
                Me(i).Sequence = i + 1
            Next
        End Sub

    End Class

    Public Module IDictionary_Of

        ''' <summary>The value under <paramref name="key"/>, or the type's default when the key is absent.</summary>
        <Extension()>
        Public Function GetValueOrDefault(Of TKey, TValue)(dictionary As IDictionary(Of TKey, TValue), key As TKey) As TValue
            Dim value As TValue = Nothing
            If key Is Nothing OrElse Not dictionary.TryGetValue(key, value) Then Return Nothing
            Return value
        End Function

        ''' <summary>As above for a nullable key: no key gives the default.</summary>
        <Extension()>
        Public Function GetValueOrDefault(Of TKey As Structure, TValue)(dictionary As IDictionary(Of TKey, TValue), key As TKey?) As TValue
            If Not key.HasValue Then Return Nothing
            Return GetValueOrDefault(dictionary, key.Value)
        End Function

    End Module

End Namespace
