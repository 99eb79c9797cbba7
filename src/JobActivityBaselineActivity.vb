' Extends the baseline activity with a stoppage kind that can only change while the entity is
' still in the Created persistence state. A non-reportable stoppage both excludes the activity
' from the baseline and makes its forecast pass through. These rules add to the service-based
' rules inherited from the base.
Option Strict On
Option Explicit On
Option Infer Off

Imports FenvoRix.Foundation

Public Class JobActivityBaselineActivity
  Inherits BaselineActivity

  Private m_Stoppage As JobActivity.StoppageTypeEnum = JobActivity.StoppageTypeEnum.NotStoppage
  Public Shared ReadOnly StoppageDescriptor As BusinessEntityPropertyDescriptor =
    BusinessEntityPropertyDescriptor.GetPropertyDescriptor(Of JobActivityBaselineActivity, JobActivity.StoppageTypeEnum)(
    Function(jba As JobActivityBaselineActivity) jba.Stoppage)

#Region "Public New Properties"

  Public Overrides ReadOnly Property ExcludedFromBaseline() As Boolean
    Get
      Return MyBase.ExcludedFromBaseline Or (Stoppage = JobActivity.StoppageTypeEnum.NonReportableStoppage)
    End Get
  End Property

  <BusinessEntityPropertyDescriptor(SqlDbType.Bit)>
  Public Property Stoppage() As JobActivity.StoppageTypeEnum
    <DebuggerStepThrough()> Get
      Return m_Stoppage
    End Get
    Set(ByVal value As JobActivity.StoppageTypeEnum)
      ' Assigning the current value does nothing in any state. A different value outside Created
      ' throws before any change notification.
      If value <> m_Stoppage Then
        If PersistenceState <> IPersistenceState.PersistenceStateEnum.Created Then
          Throw New InvalidOperationException("Can only set a JobActivity's Stoppage flag when the PersistanceState = Created.")
        End If

        OnPropertyChanging()
        m_Stoppage = value
        OnPropertyChanged(StoppageDescriptor, BusinessEntityBase.PropertyChangeBehaviourEnum.Normal)
      End If
    End Set
  End Property

#End Region

#Region "Public, overriden functions"

  ''' <summary>
  ''' Any kind other than NotStoppage counts, including non-reportable stoppages.
  ''' </summary>
  Public Function IsStoppage() As Boolean
    Return Stoppage <> JobActivity.StoppageTypeEnum.NotStoppage
  End Function

#End Region

#Region "Protected overridden functions"

  Protected Overrides Function IsForecastPassthrough() As Boolean
    Return MyBase.IsForecastPassthrough() Or (Stoppage = JobActivity.StoppageTypeEnum.NonReportableStoppage)
  End Function

#End Region

End Class
