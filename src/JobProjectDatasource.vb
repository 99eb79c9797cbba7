' Exposes a Job as the project-level data source. It supplies the contract number as the name, one
' calendar built from the job's workflow calendar, one ActivityTaskDatasource per activity, and
' the resources gathered from those tasks.
Imports FenvoRix.Foundation

Public Class JobProjectDatasource
    Implements IMicrosoftProjectDataSource

    Private m_SourceJob As Job

    Public Sub New(ByVal job As Job)
        m_SourceJob = job
    End Sub

    Public ReadOnly Property StartDate As Date Implements IMicrosoftProjectDataSource.StartDate
        Get
            Return m_SourceJob.StartDate
        End Get
    End Property

    Public ReadOnly Property Name As String Implements IDataSourceBase.Name
        Get
            Return m_SourceJob.ContractNo
        End Get
    End Property

    Public ReadOnly Property Calendars As IEnumerable(Of IMsProjectCalendarDatasource) Implements IMicrosoftProjectDataSource.Calendars
        Get
            Return {New NonWorkdayCalendarDatasource(m_SourceJob.WorkflowCalendar)}
        End Get
    End Property

    Public ReadOnly Property Tasks As IEnumerable(Of IMsProjectTaskDataSource) Implements IMicrosoftProjectDataSource.Tasks
        Get
            ' Evaluated lazily, so each read creates new task wrappers over the job's current
            ' activities.
            Return m_SourceJob.Activities.Select(Function(x) New ActivityTaskDatasource(x))
        End Get
    End Property

    Public ReadOnly Property Resources As IEnumerable(Of IMsProjectResourceDataSource) Implements IMicrosoftProjectDataSource.Resources
        Get
            ' Flattens each task's resources. Every task yields exactly one, so the result has one
            ' entry per activity, and a provider serving several activities appears once for each
            ' of them.
            Return Me.Tasks.SelectMany(Function(x) x.AssignedResources)
        End Get
    End Property

End Class
