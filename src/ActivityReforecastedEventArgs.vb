''' <summary>
''' Event data naming the activity that caused a reforecast, with independent flags for whether its
''' forecasted start and its forecasted completion changed. The constructor fixes every value, and
''' read-only properties expose them.
''' </summary>
Public Class ActivityReforecastedEventArgs
  Inherits EventArgs

  Public Sub New(activityCausingReforecast As Activity, forecastedStartAltered As Boolean, forecastedCompletionAltered As Boolean)
    MyBase.New
    m_ActivityCausingReforecast = activityCausingReforecast
    m_ForecastedStartAltered = forecastedStartAltered
    m_ForecastedCompletionAltered = forecastedCompletionAltered
  End Sub

  Private m_ActivityCausingReforecast As Activity
  Public ReadOnly Property ActivityCausingReforecast As Activity
    Get
      Return m_ActivityCausingReforecast
    End Get
  End Property

  Private m_ForecastedStartAltered As Boolean
  Public ReadOnly Property ForecastedStartAltered As Boolean
    Get
      Return m_ForecastedStartAltered
    End Get
  End Property

  Private m_ForecastedCompletionAltered As Boolean
  Public ReadOnly Property ForecastedCompletionAltered As Boolean
    Get
      Return m_ForecastedCompletionAltered
    End Get
  End Property

End Class
