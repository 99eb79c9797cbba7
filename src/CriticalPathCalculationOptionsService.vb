' Holds critical-path options whose ends are chosen by Service rather than by activity, and finds
' a workflow's start and end activities under the selected calculation option. The two Service
' properties feed the read-only descriptions and the summary text. Their setters raise change
' notifications under the inherited description descriptor names, so bound views refresh those
' derived values. Copying, the copy constructor and restoring from a saved set all go through
' those setters, so each route raises the same notifications.
Imports FenvoRix.Foundation
Imports System.Data.SqlClient
Imports System.ComponentModel
Public Class CriticalPathCalculationOptionsService
  Inherits CriticalPathCalculationOptions

#Region " Constructor plus its helpers "

  Public Sub New()
    ' empty constructor so this business entity behaves like a normal businessentity behaves when instantiated
  End Sub

  ''' <summary>
  ''' Runs the empty constructor first, then copies the base options and both Services from the
  ''' given instance.
  ''' </summary>
  Public Sub New(ByVal criticalPathOptionsToCopy As CriticalPathCalculationOptionsService)
    Me.New()
    Me.Copy(criticalPathOptionsToCopy)
  End Sub

#End Region

#Region " Properties "

  Private m_StartService As Service
  Public Property StartService As Service
    Get
      Return m_StartService
    End Get
    Set(value As Service)
      ' Notifies under the start description's name rather than this property's, because
      ' StartActivityDescription is derived from this value; assigning the same Service again
      ' raises nothing.
      If Not Object.Equals(m_StartService, value) Then
        m_StartService = value
        OnPropertyChanged(CriticalPathCalculationOptions.StartActivityDescriptionDescriptor.Name)
      End If
    End Set
  End Property

  Private m_EndService As Service
  Public Property EndService As Service
    Get
      Return m_EndService
    End Get
    Set(value As Service)
      If Not Object.Equals(m_EndService, value) Then
        m_EndService = value
        OnPropertyChanged(CriticalPathCalculationOptions.EndActivityDescriptionDescriptor.Name)
      End If
    End Set
  End Property

#End Region

#Region " Read Only Properties "

  Public Overrides ReadOnly Property StartActivityDescription As String
    Get
      Return StartService?.Description
    End Get
  End Property

  Public Overrides ReadOnly Property EndActivityDescription As String
    Get
      Return EndService?.Description
    End Get
  End Property

  Public Overrides ReadOnly Property CriticalPathSummary As String
    Get
      ' The checks run in priority order: when AreStartEndEndActivitiesCalculated is true, the
      ' selected option decides the text and the chosen Services are ignored, and only otherwise
      ' does a missing Service produce the prompt.
      If Me.AreStartEndEndActivitiesCalculated Then
        Return $"Critical Path is calculated by {Me.ActivityCalculationOption.GetDescriptionOrDefault()}"
      ElseIf Me.StartService Is Nothing Or Me.EndService Is Nothing Then
        Return "A Critical Path Start/End Service hasn't been selected."
      Else
        Return $"A Critical Path between the first Activity with a Service of ""{Me.StartActivityDescription}"" 
and the last Activity with a Service of ""{Me.EndActivityDescription}"""
      End If
    End Get
  End Property

#End Region

#Region " Methods "

  Public Overrides Sub Copy(source As CriticalPathCalculationOptions)
    ' The cast throws if source is any other options type, so both sides must be this
    ' Service-based kind.
    Dim sourceAsActivityDateCalc = DirectCast(source, CriticalPathCalculationOptionsService)
    MyBase.Copy(source)
    Me.StartService = sourceAsActivityDateCalc.StartService
    Me.EndService = sourceAsActivityDateCalc.EndService
  End Sub

  Public Function GetStartEndActivities(forWorkflow As Workflow) As (Activity, Activity)
    Dim startActivity As Activity = Nothing
    Dim endActivity As Activity = Nothing

    ' In every handled option, an empty Activities collection gives Nothing for both ends of the
    ' returned pair.
    Select Case Me.ActivityCalculationOption
      Case CriticalPathCalculationOptions.ActivityCalculationOptionEnum.Between2Activities
        ' Takes the first activity using the start Service and the last using the end Service, in
        ' the collection's own order rather than by Sequence. Either is Nothing when no activity
        ' matches or its Service isn't chosen.
        startActivity = forWorkflow.Activities.FirstOrDefault(Function(a) (a.Service.PrimaryKey = Me.StartService?.PrimaryKey).GetValueOrDefault)
        endActivity = forWorkflow.Activities.LastOrDefault(Function(a) (a.Service.PrimaryKey = Me.EndService?.PrimaryKey).GetValueOrDefault)
      Case CriticalPathCalculationOptions.ActivityCalculationOptionEnum.PreferredDates
        ' Picks the group with the earliest preferred start date, then the lowest Sequence inside
        ' it. For example, activities on day 1 with Sequences 4 and 2 and one on day 3 with
        ' Sequence 1 give the day-1 activity with Sequence 2. The end mirrors this with the latest
        ' completion date and the highest Sequence.
        startActivity = forWorkflow.Activities.GroupBy(Function(x) x.PreferredStartDate).OrderBy(Function(x) x.Key).FirstOrDefault?.OrderBy(Function(x) x.Sequence).FirstOrDefault
        endActivity = forWorkflow.Activities.GroupBy(Function(x) x.PreferredCompletionDate).OrderByDescending(Function(x) x.Key).FirstOrDefault?.OrderByDescending(Function(x) x.Sequence).FirstOrDefault
      Case CriticalPathCalculationOptions.ActivityCalculationOptionEnum.Sequence
        ' A workflow with a single activity returns that activity as both start and end.
        startActivity = forWorkflow.Activities.OrderBy(Function(x) x.Sequence).FirstOrDefault
        endActivity = forWorkflow.Activities.OrderByDescending(Function(x) x.Sequence).FirstOrDefault
      Case Else
        Throw New NotImplementedException($"{NameOf(ActivityCalculationOptionEnum)} value ""{Me.ActivityCalculationOption.ToString}"" not implemented.")
    End Select

    Return (startActivity, endActivity)
  End Function

#End Region

#Region " Protected overridden methods "

  Protected Overrides Sub RestoreFromSet_Internal(criticalPathSet As CriticalPathSet)
    ' Assigned through the properties so that restoring raises the same change notifications as an
    ' edit.
    Me.StartService = criticalPathSet.StartService
    Me.EndService = criticalPathSet.EndService
  End Sub

#End Region

End Class
