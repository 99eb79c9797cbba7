' Keeps a copy of another workflow's activities as a baseline and rebuilds that copy on demand.
' The constructor takes the owning workflow and its start date. RecalculateBaselineActivities
' copies the owning workflow's activities into new baseline activities, links each source to its
' copy, and clears BaselineIsInvalid so later calls skip the work until the flag is set again. The
' non-work-day calendar is a nested type whose parent is the owning workflow's calendar, and
' status recalculation and baseline use are switched off for this workflow.
Imports FenvoRix.Foundation
Imports FenvoRix.OnSiteBusinessEntities.TimeWork

''' <summary>
''' Represents the work of baselining.
''' </summary>
Public Class BaselineWorkflow
    Inherits Workflow(Of BaselineActivity)

    Private m_BaselineIsInvalid As Boolean = True


    ''' <summary>
    ''' Initializes a new instance of the <see cref="BaselineWorkflow" /> class.
    ''' </summary>
    ''' <param name="workflow">The owning workflow.</param>
    Public Sub New(workflow As Workflow)

        _OwningWorkflow = workflow
        StartDate = workflow.StartDate
    End Sub

    ''' <summary>
    ''' Label of workflow.
    ''' </summary>
    Public Overrides ReadOnly Property Label As String
        Get
            Return "Baseline Of " & OwningWorkflow.Label
        End Get
    End Property

    ''' <summary>
    ''' Gets the owning workflow.
    ''' </summary>
    Public ReadOnly Property OwningWorkflow As Workflow


    ''' <summary>
    ''' Starts True, so the first call to RecalculateBaselineActivities always rebuilds.
    ''' </summary>
    Private _BaselineIsInvalid As Boolean = True

    Public Property BaselineIsInvalid() As Boolean
        Get
            Return _BaselineIsInvalid
        End Get
        Set(value As Boolean)
            _BaselineIsInvalid = value
        End Set
    End Property


    Public Function RecalculateBaselineActivities() As Boolean

        ' A current baseline returns False without touching the activities; set BaselineIsInvalid
        ' to True to force a rebuild.
        If Not BaselineIsInvalid Then Return False

        Dim sw = Stopwatch.StartNew()


        Try
            ' The flag stays set for the whole copy, and the Finally block clears it even when the
            ' copy throws.
            BulkAddingWorkflowActivities = True
            ' Both the activities and the delete bucket are emptied, so the rebuild starts from
            ' nothing.
            Activities.Clear()
            Activities.DeleteBucket.Clear()
            Activities.CopyActivitiesFrom(OwningWorkflow.Activities,
                                          Function(sourceActivity As Activity)
                                              ' For each source activity, a new instance is made,
                                              ' put into load mode, filled from the source, and
                                              ' linked back through BaselineActivity;
                                              ' EndLoadEntity runs later in the separate callback.
                                              Dim newActivity = sourceActivity.GetNewBaselineActivityInstance()
                                              newActivity.BeginLoadEntity()
                                              sourceActivity.PopulateBaselineActivity(newActivity)
                                              sourceActivity.BaselineActivity = newActivity
                                              Return newActivity
                                          End Function,
                                          Nothing,
                                          Sub(newActivity As BaselineActivity) newActivity.EndLoadEntity(),
                                          Workflow.ContractActiveSectionsEnum.None
                                          )

        Finally
            BulkAddingWorkflowActivities = False
        End Try
        sw.Stop()
        ' Only reached when the copy did not throw, so a failed rebuild leaves the flag True and
        ' the next call tries again.
        BaselineIsInvalid = False

        Return True

    End Function

    ''' <summary>
    ''' Handles a property change in activity.
    ''' </summary>
    ''' <param name="activity">The activity.</param>
    ''' <param name="propertyName">Name of the property.</param>
    Public Overrides Sub ProcessActivityPropertyChanged(activity As Activity, propertyName As String)
        MyBase.ProcessActivityPropertyChanged(activity, propertyName)

    End Sub

    ''' <summary>
    ''' Gets the type of the workflow.
    ''' </summary>
    ''' <returns>Type of workflow.</returns>
    Public Overrides Function GetWorkflowType() As WorkflowTypeEnum
        Return WorkflowTypeEnum.Baseline
    End Function

    ''' <summary>
    ''' Returns te activities that can affect the reforecast.
    ''' </summary>
    ''' <returns>List of activities.</returns>
    Public Function GetAffectingBaselineActivities() As IEnumerable(Of BaselineActivity)

        ' An activity is kept unless it is NotApplicable or ExcludedFromBaseline; Or evaluates
        ' both properties.
        Return Activities.Where(Function(ba) Not (ba.NotApplicable Or ba.ExcludedFromBaseline))

    End Function


    Protected Overrides Function CanRecalculateWorkflowStatus() As Boolean
        Return False
    End Function

    Private Class NonWorkDayBaselineCalendar
        Inherits NonWorkDayWorkflowCalendar

        Public Sub New(baselineWorkflow As BaselineWorkflow)
            Me.Workflow = baselineWorkflow
            ' Non-work days not set on this calendar come from the owning workflow's calendar as
            ' parent.
            ParentCalendar = baselineWorkflow.OwningWorkflow.WorkflowCalendar
        End Sub


        Public Overrides Function GetNewEvent() As NonWorkDayEvent
            Return New NonWorkdayDayBaselineEvent
        End Function


    End Class

    Private Class NonWorkdayDayBaselineEvent
        Inherits NonWorkDayEvent

    End Class

    Protected Overrides Function GetNewNonWorkDayCalendar() As NonWorkDayWorkflowCalendar

        ' The nested calendar type links this workflow to the owning workflow's calendar.
        Return New NonWorkDayBaselineCalendar(Me)
    End Function

    Protected Overrides Function GetNewWorkflowActivity() As BaselineActivity
        Return New BaselineActivity
    End Function

    Protected Overrides Function UseBaseline() As Boolean
        Return False
    End Function
End Class
