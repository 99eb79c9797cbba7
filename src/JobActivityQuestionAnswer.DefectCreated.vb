' Adds a defect-created answer state to a job activity question answer, beside completed and
' not-applicable, and keeps the three exclusive: each setter changes its value only while the
' other two are false. The shared descriptor ties DefectCreated to a bit column, and both the load
' builder and the save builder use it. IsAnswered counts any of the three as an answer.
Imports System.Collections.Generic
Imports FenvoRix.Foundation

Partial Public Class JobActivityQuestionAnswer
	Inherits QuestionAnswer

#Region "Objects"

	''' <summary>
	''' The same descriptor serves change notification and the load and save columns, so they all
	''' refer to one column.
	''' </summary>
	Public Shared ReadOnly DefectCreatedDescriptor As BusinessEntityPropertyDescriptor = BusinessEntityPropertyDescriptor.GetPropertyDescriptor(Of JobActivityQuestionAnswer, Boolean)(Function(qa) qa.DefectCreated)

#End Region

#Region "Constructor"

	Protected Sub New(ByVal isPersisted As Boolean)
		MyBase.new(isPersisted)
	End Sub

	Public Sub New(ByVal activity As Activity, ByVal question As ServiceQuestion, ByVal isPersisted As Boolean)
		MyBase.new(activity, question, isPersisted)
	End Sub

#End Region


#Region "Public Members"

	'Still required for the job sync process.
	Public Overrides Property Completed As Boolean
		Get
			Return MyBase.Completed
		End Get
		Set(ByVal value As Boolean)
			' With another flag set, the assignment is silently ignored; e.g. DefectCreated True,
			' then Completed = True leaves Completed False until DefectCreated is cleared.
			If (value <> Completed) And (Not NotApplicable) And (Not DefectCreated) Then
				MyBase.Completed = value
			End If
		End Set
	End Property

	'Still required for the job sync process.
	Public Overrides Property NotApplicable As Boolean
		Get
			Return MyBase.NotApplicable
		End Get
		Set(ByVal value As Boolean)
			If (value <> NotApplicable) And (Not Completed) And (Not DefectCreated) Then
				MyBase.NotApplicable = value
			End If
		End Set
	End Property

	<BusinessEntityPropertyDescriptor(SqlDbType.Bit)>
	Public Property DefectCreated As Boolean
		Get
			Return m_DefectCreated
		End Get
		Set(ByVal value As Boolean)
			' OnPropertyChanged is raised only when the stored value actually changes under the
			' exclusivity rule.
			If value <> m_DefectCreated And (Not Completed) And (Not NotApplicable) Then
				m_DefectCreated = value
				OnPropertyChanged(DefectCreatedDescriptor, BusinessEntityBase.PropertyChangeBehaviourEnum.Default)
			End If
		End Set
	End Property

	Public Overrides Function IsAnswered() As Boolean
		Return Completed Or NotApplicable Or DefectCreated
	End Function

#End Region

#Region " SQL Loading / Saving "

	Public Overloads Shared Function GetLoadBuilder(Of TActivity As JobActivity)(activityDict As IDictionary(Of Guid, TActivity), serviceQuestionDict As IDictionary(Of Guid, ServiceQuestion)) As SqlLoadBuilderWithContext(Of JobActivityQuestionAnswer)
		'Wont compile without being prefixed by namespace here, even though namespace is this class's namespace.
		Dim result As FenvoRix.Foundation.SqlLoadBuilderWithContext(Of JobActivityQuestionAnswer) = QuestionAnswer.GetLoadBuilder(Of TActivity, JobActivityQuestionAnswer)(activityDict, serviceQuestionDict, Function() New JobActivityQuestionAnswer(True))
		' The value goes through the property setter, so if Completed or NotApplicable is already
		' true on the instance, a true value from the row is dropped.
		result.AddColumn(JobActivityQuestionAnswer.DefectCreatedDescriptor, Sub(qa As JobActivityQuestionAnswer, valueFromDatabase As Boolean) qa.DefectCreated = valueFromDatabase)
		Return result.GetSelf
	End Function

	Protected Overrides Function GetSaveBuilder() As SqlBuilder
		Dim result As SqlBuilder = MyBase.GetSaveBuilder()
		result.AddColumn(DefectCreatedDescriptor, Me.DefectCreated)
		Return result.GetSelf
	End Function

#End Region

#Region "Fields"

	Private m_Completed As Boolean
	Private m_DefectCreated As Boolean

#End Region

End Class
