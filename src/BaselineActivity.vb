' Represents an activity as it stood in a baseline. Timing is read from the baseline values, the
' not-applicable flag is kept locally, and the entity reports that it should not be persisted to
' the database. Completion and forecast passthrough widen the base rules using today's date and
' the service's exclusion flag. The workflow status used for calculation is chosen by the kind of
' workflow the activity belongs to.
Option Strict On
Option Explicit On
Option Infer Off

Imports FenvoRix.Foundation

Public Class BaselineActivity
  Inherits Activity

  Private _NotApplicable As Boolean

#Region "Constructor"

  Public Sub New()
  End Sub

#End Region

#Region "Public, new properties"

  ''' <summary>
  ''' The getter reports BaselineOffset, while the setter stores into the base Offset. Duration
  ''' below splits its getter and setter the same way.
  ''' </summary>
  Public Overrides Property Offset() As Integer
    <DebuggerStepThrough()> Get
      Return BaselineOffset
    End Get
    <DebuggerStepThrough()>
    Set(ByVal value As Integer)
      MyBase.Offset = value
    End Set
  End Property

  Public Overrides Property Duration() As Integer
    <DebuggerStepThrough()> Get
      Return BaselineDuration
    End Get
    <DebuggerStepThrough()>
    Set(ByVal value As Integer)
      MyBase.Duration = value
    End Set
  End Property

  Public Overrides Property NotApplicable() As Boolean
    Get
      Return _NotApplicable
    End Get
    Set(ByVal value As Boolean)
      _NotApplicable = value
    End Set
  End Property

#End Region

#Region "Public New Properties"

  Public Overridable ReadOnly Property ExcludedFromBaseline As Boolean
    Get
      Return Service IsNot Nothing AndAlso Service.ExcludeFromBaseline
    End Get
  End Property

#End Region

#Region "Public, overriden properties"

  ''' <summary>
  ''' Also counts as complete once the forecasted completion date is strictly before today, whatever
  ''' the base says.
  ''' </summary>
  Public Overrides ReadOnly Property IsComplete As Boolean
    Get
      Return MyBase.IsComplete Or (ForecastedCompletionDate < DateTime.Today)
    End Get
  End Property

  Public ReadOnly Property PreferredWorkflowStatusName As String
    Get
      Return Me.GetCalculatableWorkflowStatus()?.Name
    End Get
  End Property

#End Region

#Region "Public Overridden Methods"

  Public Overrides Function SupportsEmailingServiceProvider() As Boolean
    Return True
  End Function

  ''' <summary>
  ''' Job workflows use the service's WorkflowStatus and contact workflows its
  ''' ContactWorkflowStatus. Any other workflow, or a missing service, gives Nothing.
  ''' </summary>
  Public Overrides Function GetCalculatableWorkflowStatus() As WorkflowStatus
    If TypeOf Me.Workflow Is Job Then
      Return Service?.WorkflowStatus
    ElseIf TypeOf Me.Workflow Is ContactWorkflow Then
      Return Service?.ContactWorkflowStatus
    Else
      Return Nothing
    End If
  End Function

#End Region

#Region "Protected overridden functions"

  Protected Overrides Function IsForecastPassthrough() As Boolean
    Return MyBase.IsForecastPassthrough() Or (Service IsNot Nothing AndAlso Service.ExcludeFromBaseline)
  End Function

#End Region

#Region "Internal, overriden functions"

  Protected Overrides Function ShouldPersistEntityToDatabase() As Boolean
    Return False
  End Function

#End Region

End Class
