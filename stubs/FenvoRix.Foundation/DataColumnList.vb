' Stand-in for FenvoRix.Foundation (the maker's framework, which can't be had): ColumnList, named column values used to import and export an entity.
Namespace FenvoRix.Foundation

    ''' <summary>
    ''' Column values by name. Import reads them into an entity through setters; export writes them
    ''' from Item (the entity being exported) through getters, a nested entity through its own exporter.
    ''' </summary>
    Public Class ColumnList
        Private ReadOnly m_Values As New Dictionary(Of String, Object)(StringComparer.OrdinalIgnoreCase)

        ''' <summary>The entity that export getters read.</summary>
        Public Property Item As Object

        Default Public Property Value(columnName As String) As Object
            Get
                Dim result As Object = Nothing
                m_Values.TryGetValue(columnName, result)
                Return result
            End Get
            Set(value As Object)
                m_Values(columnName) = value
            End Set
        End Property

        Public ReadOnly Property ColumnNames As IEnumerable(Of String)
            Get
                Return m_Values.Keys
            End Get
        End Property

        ''' <summary>Import: gives the named value to the setter when the list has it.</summary>
        Public Sub [Set](Of T)(columnName As String, setter As Action(Of T))
            Dim result As Object = Nothing
            If m_Values.TryGetValue(columnName, result) Then setter(DataHelperModule.FromDatabaseValue(Of T)(result))
        End Sub

        ''' <summary>Export: stores the getter's value from Item, or the ColumnList the exporter makes of it.</summary>
        Public Sub [Set](Of T)(columnName As String, getter As Func(Of Object, T), Optional exporter As Func(Of ColumnList, T, ColumnList) = Nothing)
            Dim result = getter(Item)
            If exporter Is Nothing Then
                m_Values(columnName) = result
            Else
                m_Values(columnName) = If(result Is Nothing, Nothing, exporter(New ColumnList With {.Item = result}, result))
            End If
        End Sub
    End Class

End Namespace
