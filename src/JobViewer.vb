' Read-only wrapper around one Job that exposes selected job fields and orders viewers by contract
' number. Every property reads the wrapped Job each time it is called, so nothing is cached.
Imports FenvoRix.Foundation

Public Class JobViewer

	Implements IComparable

	Public ReadOnly Property JobID As Guid
		Get
			Return m_Job.JobID
		End Get
	End Property

	Public ReadOnly Property ClientName As String
		Get
			Return m_Job.Client.OrganisationName
		End Get
	End Property

	Public ReadOnly Property Address As String
		Get
			Return m_Job.SingleLineAddress
		End Get
	End Property

	Public ReadOnly Property ContractNo As String
		Get
			Return m_Job.ContractNo
		End Get
	End Property

	Public ReadOnly Property Activities As SequencedActivityList(Of JobActivity)
		Get
			Return m_Job.Activities
		End Get
	End Property

	Public ReadOnly Property Job As Job
		Get
			Return m_Job
		End Get
	End Property

	Public ReadOnly Property Client As Client
		Get
			Return m_Job.Client
		End Get
	End Property

	Private m_Job As Job

	Public ReadOnly Property PreferredProgressStatusFlag As Job.TimelineProgressStatusEnum
		Get
			Return (m_Job.PreferredProgressStatusFlag)
		End Get
	End Property

	''' <summary>
	''' Reads the Job's ProgressStatusValue.
	''' </summary>
	Public ReadOnly Property PreferredProgressStatusValue As Integer?
		Get
			Return (m_Job.ProgressStatusValue)
		End Get
	End Property


	''' <summary>
	''' Job is a class, so this stores a reference to the same Job.
	''' </summary>
	Public Sub New(viewedJob As Job)
		Me.m_Job = viewedJob
	End Sub


	''' <summary>
	''' Uses culture-sensitive string comparison. An obj that is not a JobViewer makes the cast
	''' throw.
	''' </summary>
	Public Function CompareTo(obj As Object) As Integer Implements System.IComparable.CompareTo
		Return ContractNo.CompareTo(CType(obj, JobViewer).ContractNo)

	End Function
End Class
