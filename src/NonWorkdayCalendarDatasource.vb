' Presents a non-workday calendar together with all of its ancestor calendars as a single source
' of exceptions.
Imports FenvoRix.Foundation

Public Class NonWorkdayCalendarDatasource
    Implements IMsProjectCalendarDatasource

    Private m_SourceCalendar As NonWorkDayCalendar

    Public Sub New(ByVal calendar As NonWorkDayCalendar)
        m_SourceCalendar = calendar
    End Sub

    Public ReadOnly Property Exceptions As IEnumerable(Of IMsProjectExceptionDataSource) Implements IMsProjectCalendarDatasource.Exceptions
        Get
            Dim allEvents As New List(Of IMsProjectExceptionDataSource)
            ' Walks up the ParentCalendar chain until it reaches Nothing. The calendar's own
            ' events come first, then its parent's, then the grandparent's, and duplicates are
            ' kept.
            Dim currentParent As NonWorkDayCalendar = m_SourceCalendar
            While Not currentParent Is Nothing
                allEvents.AddRange(currentParent.Events)
                currentParent = currentParent.ParentCalendar
            End While
            Return allEvents
        End Get
    End Property

    Public ReadOnly Property Name As String Implements IDataSourceBase.Name
        Get
            Return m_SourceCalendar.Name
        End Get
    End Property

End Class
