' Holds one saved link from a workflow template activity to a service, and turns it into a live
' link between two activities of a real workflow. ActivityLinkType decides whether the origin
' activity is the source or the destination, and whether a start link or a work-chain link is
' built. WorkflowLinkType decides which workflow is searched for the other activity.
' CreateActivitiyLink runs GetWorkflowToLink, then GetSourceActivity and GetDestinationActivity,
' then builds and associates the link. The work-chain link types are held to CurrentWorkflow in
' three places: the ActivityLinkType setter, the WorkflowLinkType getter and the edit permission
' check. Loading fills fields from dictionaries of already loaded services and activities, and
' saving writes the same five columns plus the key.
Option Strict On

Imports FenvoRix.Foundation
Imports FenvoRix.Foundation.ObjectExtensions
Imports FenvoRix.Foundation.DataTypeShared
Imports System.Data.SqlClient

Public Class WorkflowTemplateActivityServiceLink
	Inherits OnSiteBusinessEntityBaseWithSavePattern
	Implements ISequencedItem
#Region " Constructors "
	''' <summary>
	''' Chains to the parameterless constructor so base setup runs first, then fixes the ID so the
	''' lazy getter never generates one.
	''' </summary>
	Public Sub New(ByVal primaryKey As Guid)
		MyClass.New()
		m_WorkflowTemplateActivityServiceLinkID = primaryKey
	End Sub

	Public Sub New()
		MyBase.New()
	End Sub
#End Region


#Region " Data/DB Constants "
	Public Const WORKFLOW_TEMPLATE_ACTIVITY_SERVICE_LINK_DATABASE_TABLE As String = "WorkflowTemplateActivityServiceLink"

	''' <summary>
	''' Reading WorkflowTemplateActivityServiceLinkID here can itself assign a new Guid for an
	''' unsaved entity.
	''' </summary>
	Protected Overrides Function GetNewDataKey() As Foundation.DataKey
		Dim DataKey As New Foundation.DataKey(Of Guid)()
		DataKey.Element1 = DataKey.GetNewElement(WorkflowTemplateActivityServiceLinkIDDescriptor, Me.WorkflowTemplateActivityServiceLinkID)
		Return DataKey
	End Function

	Public Shared ReadOnly WorkflowTemplateActivityServiceLinkIDDescriptor As BusinessEntityPropertyDescriptor = BusinessEntityPropertyDescriptor.GetPropertyDescriptor(Of WorkflowTemplateActivityServiceLink, Guid)(Function(s) s.WorkflowTemplateActivityServiceLinkID)
	''' <summary>
	''' Nullable so the getter can tell "not yet assigned" apart from any Guid value.
	''' </summary>
	Private m_WorkflowTemplateActivityServiceLinkID As Guid?
	<Foundation.BusinessEntityPropertyDescriptor(Data.SqlDbType.UniqueIdentifier)>
	Public ReadOnly Property WorkflowTemplateActivityServiceLinkID() As Guid
		Get
			' Assigned once and then stable: an entity with an initialised data key, such as one
			' built by the load factory, takes the key's element, and a new entity gets a fresh
			' Guid the first time the ID is read.
			If Not m_WorkflowTemplateActivityServiceLinkID.HasValue Then m_WorkflowTemplateActivityServiceLinkID = If(IsDataKeyInitialised(), GetDataKey(Of Guid)().Element1.Value, Guid.NewGuid())
			Return m_WorkflowTemplateActivityServiceLinkID.Value
		End Get
	End Property

	''' <summary>
	''' Stored as an Int column and cast straight back from the integer on load, so the order of
	''' these members fixes their stored values.
	''' </summary>
	Public Enum ActivityLinkTypeEnum
		Predecessor
		Successor
		PreviousWorkchain
		NextWorkchain
	End Enum

	''' <summary>
	''' Stored as an Int column in the same way as ActivityLinkTypeEnum, so reordering these members
	''' changes the meaning of saved rows.
	''' </summary>
	Public Enum WorkflowLinkTypeEnum
		MasterJob
		PreviousSubJob
		NextSubJob
		CurrentWorkflow
	End Enum

	Public Shared ReadOnly ActivityLinkTypeDescriptor As BusinessEntityPropertyDescriptor = BusinessEntityPropertyDescriptor.GetPropertyDescriptor(Of WorkflowTemplateActivityServiceLink, ActivityLinkTypeEnum)(Function(x) x.ActivityLinkType)
	Private m_ActivityLinkType As ActivityLinkTypeEnum
	<Foundation.BusinessEntityPropertyDescriptor(Data.SqlDbType.Int)>
	Public Property ActivityLinkType() As ActivityLinkTypeEnum
		Get
			Return m_ActivityLinkType
		End Get
		Set(value As ActivityLinkTypeEnum)
			If Not Object.Equals(m_ActivityLinkType, value) Then
				m_ActivityLinkType = value
				OnPropertyChanged(ActivityLinkTypeDescriptor)
				' The description is derived from the link type, so its listeners are told as
				' well.
				OnPropertyChanged(ActivityLinkTypeDescriptionDescriptor)
				' Work-chain links only join activities within one workflow, so the stored
				' workflow link type is forced to match what the getter will report.
				If value = ActivityLinkTypeEnum.PreviousWorkchain Or value = ActivityLinkTypeEnum.NextWorkchain Then
					WorkflowLinkType = WorkflowLinkTypeEnum.CurrentWorkflow
				End If
			End If
		End Set
	End Property

	Public Shared ReadOnly WorkflowLinkTypeDescriptor As BusinessEntityPropertyDescriptor = BusinessEntityPropertyDescriptor.GetPropertyDescriptor(Of WorkflowTemplateActivityServiceLink, WorkflowLinkTypeEnum)(Function(x) x.WorkflowLinkType)
	''' <summary>
	''' CurrentWorkflow is the default, so a new link searches the origin's own workflow.
	''' </summary>
	Private m_WorkflowLinkType As WorkflowLinkTypeEnum = WorkflowLinkTypeEnum.CurrentWorkflow
	<Foundation.BusinessEntityPropertyDescriptor(Data.SqlDbType.Int)>
	Public Property WorkflowLinkType() As WorkflowLinkTypeEnum
		Get
			' Overrides the stored field for work-chain types, so a row loaded with another value
			' still reads as CurrentWorkflow, and so do its description and saved value.
			If ActivityLinkType = ActivityLinkTypeEnum.PreviousWorkchain Or ActivityLinkType = ActivityLinkTypeEnum.NextWorkchain Then
				Return WorkflowLinkTypeEnum.CurrentWorkflow
			End If
			Return m_WorkflowLinkType
		End Get
		Set(value As WorkflowLinkTypeEnum)
			If Not Object.Equals(m_WorkflowLinkType, value) Then
				m_WorkflowLinkType = value
				OnPropertyChanged(WorkflowLinkTypeDescriptor)
				OnPropertyChanged(WorkflowLinkTypeDescriptionDescriptor)
			End If
		End Set
	End Property


	Public Shared ReadOnly ActivityDescriptor As BusinessEntityPropertyDescriptor = BusinessEntityPropertyDescriptor.GetPropertyDescriptor(Of WorkflowTemplateActivityServiceLink, WorkflowTemplateActivity)(Function(x) x.Activity)
	Private m_Activity As WorkflowTemplateActivity
	''' <summary>
	''' Saved as a foreign key in the ActivityID column, holding the activity's primary key.
	''' </summary>
	<Foundation.BusinessEntityPropertyDescriptor(Data.SqlDbType.UniqueIdentifier, IsForeignKey:=True, DatabaseColumnName:="ActivityID")>
	Public Property Activity() As WorkflowTemplateActivity
		Get
			Return m_Activity
		End Get
		Set(value As WorkflowTemplateActivity)
			If Not Object.Equals(m_Activity, value) Then
				m_Activity = value
				OnPropertyChanged(ActivityDescriptor)
			End If
		End Set
	End Property


	Public Shared ReadOnly ServiceDescriptor As BusinessEntityPropertyDescriptor = BusinessEntityPropertyDescriptor.GetPropertyDescriptor(Of WorkflowTemplateActivityServiceLink, Service)(Function(x) x.Service)
	Private m_Service As Service
	<Foundation.BusinessEntityPropertyDescriptor(Data.SqlDbType.UniqueIdentifier, IsForeignKey:=True, DatabaseColumnName:="ServiceID")>
	Public Property Service() As Service
		Get
			Return m_Service
		End Get
		Set(value As Service)
			If Not Object.Equals(m_Service, value) Then
				m_Service = value
				' ValidateService reads Activity.WorkflowTemplate whenever Service is not Nothing,
				' so Activity must be assigned before a service is set.
				ValidateService()
				' Refreshes the owning activity's comma-delimited display of its service links;
				' skipped when there is no activity.
				Activity?.UpdateActivityServiceLinksCommaDelimitedDisplay()
				OnPropertyChanged(ServiceDescriptor)
				OnPropertyChanged(ServiceDescriptionDescriptor)
				' LinkDescription and ServiceDescription both come from Service, so both are
				' announced.
				OnPropertyChanged(LinkDescriptionDescriptor)
			End If
		End Set
	End Property

	Public Shared ReadOnly SequenceDescriptor As BusinessEntityPropertyDescriptor = BusinessEntityPropertyDescriptor.GetPropertyDescriptor(Of WorkflowTemplateActivityServiceLink, Integer)(Function(x) x.Sequence)
	Private m_Sequence As Integer
	''' <summary>
	''' IsBusinessRuleCompliant uses this to stop the first link moving earlier and the last moving
	''' later.
	''' </summary>
	Public Property Sequence As Integer Implements ISequencedItem.Sequence
		Get
			Return m_Sequence
		End Get
		Set(value As Integer)
			If Not Object.Equals(m_Sequence, value) Then
				m_Sequence = value
				OnPropertyChanged(SequenceDescriptor)
			End If
		End Set
	End Property

	Public Shared ReadOnly LinkDescriptionDescriptor As BusinessEntityPropertyDescriptor = BusinessEntityPropertyDescriptor.GetPropertyDescriptor(Of WorkflowTemplateActivityServiceLink, String)(Function(x) x.LinkDescription)
	<Foundation.BusinessEntityPropertyDescriptor>
	Public ReadOnly Property LinkDescription As String
		Get
			Return ServiceDescription
		End Get
	End Property

	Public Shared ReadOnly ServiceDescriptionDescriptor As BusinessEntityPropertyDescriptor = BusinessEntityPropertyDescriptor.GetPropertyDescriptor(Of WorkflowTemplateActivityServiceLink, String)(Function(x) x.ServiceDescription)
	<Foundation.BusinessEntityPropertyDescriptor>
	Public ReadOnly Property ServiceDescription As String
		Get
			' Nothing when no service is set.
			Return Service?.Description
		End Get
	End Property

	Public Shared ReadOnly WorkflowLinkTypeDescriptionDescriptor As BusinessEntityPropertyDescriptor = BusinessEntityPropertyDescriptor.GetPropertyDescriptor(Of WorkflowTemplateActivityServiceLink, String)(Function(x) x.WorkflowLinkTypeDescription)
	<Foundation.BusinessEntityPropertyDescriptor>
	Public ReadOnly Property WorkflowLinkTypeDescription() As String
		Get
			' Built from the getter, not the field, so work-chain links always describe
			' CurrentWorkflow.
			Return WorkflowLinkType.ToString.ToSpaceSeperatedPascalCaseString()
		End Get
	End Property

	Public Shared ReadOnly ActivityLinkTypeDescriptionDescriptor As BusinessEntityPropertyDescriptor = BusinessEntityPropertyDescriptor.GetPropertyDescriptor(Of WorkflowTemplateActivityServiceLink, String)(Function(x) x.ActivityLinkTypeDescription)
	<Foundation.BusinessEntityPropertyDescriptor>
	Public ReadOnly Property ActivityLinkTypeDescription() As String
		Get
			Return ActivityLinkType.ToString.ToSpaceSeperatedPascalCaseString()
		End Get
	End Property

#End Region

	''' <summary>
	''' Work-chain form of IActivityLink, which sets the next and previous work-chain pointers of
	''' two live activities in both directions.
	''' </summary>
	Private Class WorkchainActivityLink
		Implements IActivityLink

		Private _SourceActivity As Activity
		Private _DestinationActivity As Activity
		Public Sub New(sourceActivity As Activity, destinationActivity As Activity)
			Me._SourceActivity = sourceActivity
			Me._DestinationActivity = destinationActivity
		End Sub

		Public ReadOnly Property SourceActivity As Activity Implements IActivityLink.SourceActivity
			Get
				Return _SourceActivity
			End Get
		End Property

		Public ReadOnly Property DestinationActivity As Activity Implements IActivityLink.DestinationActivity
			Get
				Return _DestinationActivity
			End Get
		End Property

		Public Sub AssociateSourceToDestination() Implements IActivityLink.AssociateSourceToDestination
			SourceActivity.WorkChainNextActivity = DestinationActivity
			DestinationActivity.WorkChainPreviousActivity = SourceActivity
		End Sub

		Public Sub DisassociateSourceToDestination() Implements IActivityLink.DisassociateSourceToDestination
			' Clears both pointers without checking that they still point at each other.
			SourceActivity.WorkChainNextActivity = Nothing
			DestinationActivity.WorkChainPreviousActivity = Nothing
		End Sub
	End Class


	''' <summary>
	''' Worked case: a Successor link with PreviousSubJob, whose origin sits in sub job 3, searches
	''' sub job 2. Its source is the earliest activity there with this service, and the origin is
	''' the destination. Nothing is returned when no workflow, activity or allowed link is found.
	''' Otherwise the link has already been applied before it is returned.
	''' </summary>
	Public Function CreateActivitiyLink(originActivity As Activity) As IActivityLink
		Dim workflowToLink As Workflow = GetWorkflowToLink(originActivity.Workflow)
		If workflowToLink Is Nothing Then Return Nothing
		Dim sourceActivity As Activity = GetSourceActivity(workflowToLink, originActivity)
		Dim destinationActivity As Activity = GetDestinationActivity(workflowToLink, originActivity)
		' Both activities are looked up first, so a missing one on either side stops the link from
		' being built.
		If sourceActivity Is Nothing Or destinationActivity Is Nothing Then Return Nothing
		Dim createdLink As IActivityLink = Nothing
		Select Case Me.ActivityLinkType
			Case ActivityLinkTypeEnum.Predecessor, ActivityLinkTypeEnum.Successor
				Dim link As New ActivityStartLink(sourceActivity, destinationActivity)
				' A start link is kept only when CanCreateInstance accepts it; otherwise the
				' result is Nothing.
				If CanCreateInstance(link) Then
					createdLink = link
				End If
			Case ActivityLinkTypeEnum.PreviousWorkchain, ActivityLinkTypeEnum.NextWorkchain
				' A work-chain link is made only when the destination is one of the source's
				' eligible next work-chain activities.
				If sourceActivity.GetEligibleWorkChainNextActivities.Contains(destinationActivity) Then
					createdLink = New WorkflowTemplateActivityServiceLink.WorkchainActivityLink(sourceActivity, destinationActivity)
				End If
			Case Else
				Throw New NotImplementedException("ActivityLinkType has not been implmeneted for value """ & Me.ActivityLinkType.ToString & """")
		End Select

		If createdLink Is Nothing Then Return Nothing
		createdLink.AssociateSourceToDestination()
		Return createdLink
	End Function

	''' <summary>
	''' No resequencing while loading, so stored Sequence values stay as read.
	''' </summary>
	Public Function ShouldResequenceAfterInsert() As Boolean Implements ISequencedItem.ShouldResequenceAfterInsert
		Return Not Me.IsLoading
	End Function

	''' <summary>
	''' Sub jobs are found by SubJobSequence plus or minus one under the same MasterJob. A missing
	''' SubJobSequence counts as 0, so "next" looks for 1 and "previous" for -1. Every type except
	''' CurrentWorkflow gives Nothing when the workflow is not a Job.
	''' </summary>
	Private Function GetWorkflowToLink(workflow As Workflow) As Workflow
		Dim activityJob As Job = TryCast(workflow, Job)
		Select Case Me.WorkflowLinkType
			Case WorkflowLinkTypeEnum.NextSubJob
				If activityJob Is Nothing Then Return Nothing
				Dim nextSequence As Integer = activityJob.SubJobSequence.GetValueOrDefault() + 1
				' Example: SubJobSequence 2 looks for the sibling with 3. There is no result if
				' the job has no master or no sibling has that number.
				Return activityJob.MasterJob?.SubJobs.FirstOrDefault(Function(sj) Nullable.Equals(sj.SubJobSequence, New Integer?(nextSequence)))
			Case WorkflowLinkTypeEnum.PreviousSubJob
				If activityJob Is Nothing Then Return Nothing
				Dim previousSequence As Integer = activityJob.SubJobSequence.GetValueOrDefault() - 1
				Return activityJob.MasterJob?.SubJobs.FirstOrDefault(Function(sj) Nullable.Equals(sj.SubJobSequence, New Integer?(previousSequence)))
			Case WorkflowLinkTypeEnum.MasterJob
				If activityJob Is Nothing Then Return Nothing
				Return activityJob.MasterJob
			Case WorkflowLinkTypeEnum.CurrentWorkflow
				' Works for any workflow, Job or not.
				Return workflow
			Case Else
				Throw New NotImplementedException("WorkflowLinkType has not been implmeneted for value """ & Me.WorkflowLinkType.ToString & """")
		End Select
	End Function

	''' <summary>
	''' Mirrors GetDestinationActivity: with Predecessor or NextWorkchain the origin is the source,
	''' and with Successor or PreviousWorkchain the origin is the destination. Both methods must
	''' change together.
	''' </summary>
	Private Function GetSourceActivity(workflow As Workflow, originActivity As Activity) As Activity
		Select Case Me.ActivityLinkType
			Case ActivityLinkTypeEnum.Predecessor, ActivityLinkTypeEnum.NextWorkchain
				Return originActivity
			Case ActivityLinkTypeEnum.Successor, ActivityLinkTypeEnum.PreviousWorkchain
				Return GetLinkedActivity(workflow)
			Case Else
				Throw New NotImplementedException("ActivityLinkType has not been implmeneted for value """ & Me.ActivityLinkType.ToString & """")
		End Select
	End Function

	Private Function GetDestinationActivity(workflow As Workflow, originActivity As Activity) As Activity
		Select Case Me.ActivityLinkType
			Case ActivityLinkTypeEnum.Successor, ActivityLinkTypeEnum.PreviousWorkchain
				Return originActivity
			Case ActivityLinkTypeEnum.Predecessor, ActivityLinkTypeEnum.NextWorkchain
				Return GetLinkedActivity(workflow)
			Case Else
				Throw New NotImplementedException("ActivityLinkType has not been implmeneted for value """ & Me.ActivityLinkType.ToString & """")
		End Select
	End Function

	''' <summary>
	''' Matches activities by service primary key. In the current workflow the highest Sequence
	''' wins, and in any other workflow the lowest does. Example: matching activities with sequences
	''' 1, 4 and 7 give 7 in the current workflow and 1 elsewhere.
	''' </summary>
	Private Function GetLinkedActivity(workflow As Workflow) As Activity
		If Me.WorkflowLinkType = WorkflowLinkTypeEnum.CurrentWorkflow Then
			Return workflow.Activities.OrderByDescending(Function(x) x.Sequence).FirstOrDefault(Function(x) Equals(x.Service.PrimaryKey, Me.Service.PrimaryKey))
		Else
			Return workflow.Activities.OrderBy(Function(x) x.Sequence).FirstOrDefault(Function(x) Equals(x.Service.PrimaryKey, Me.Service.PrimaryKey))
		End If
	End Function

	''' <summary>
	''' Edit rules on top of the base rules. A link cannot move earlier when it is first in its
	''' activity's ServiceLinks, or later when it is last. A work-chain link cannot take any
	''' workflow link type but CurrentWorkflow. Example: the first link, at Sequence 1, asked to
	''' move to 0, is refused.
	''' </summary>
	Protected Overrides Function IsBusinessRuleCompliant(permissionAssister As PermissionAssister) As Boolean
		If Not MyBase.IsBusinessRuleCompliant(permissionAssister) Then Return False
		If permissionAssister.PermissionRequest = PermissionRequestEnum.Edit Then
			' Edit requests must come as PropertyPermissionAssister, or CType throws
			' InvalidCastException.
			Dim propertyAssister = CType(permissionAssister, PropertyPermissionAssister)
			If permissionAssister.Name = WorkflowTemplateActivityServiceLink.SequenceDescriptor.Name And propertyAssister.IsValueSet Then
				Dim newSequence = CInt(propertyAssister.Value)
				' With no activity, FirstOrDefault and LastOrDefault are never this link, so the
				' move is allowed.
				If newSequence < Me.Sequence And Me.Activity?.ServiceLinks.FirstOrDefault Is Me Then Return False
				If newSequence > Me.Sequence And Me.Activity?.ServiceLinks.LastOrDefault Is Me Then Return False
			End If
			If permissionAssister.Name = WorkflowTemplateActivityServiceLink.WorkflowLinkTypeDescriptor.Name And propertyAssister.IsValueSet Then
				Dim newWorkflowLinkType = DirectCast(propertyAssister.Value, WorkflowTemplateActivityServiceLink.WorkflowLinkTypeEnum)
				If (Me.ActivityLinkType = WorkflowTemplateActivityServiceLink.ActivityLinkTypeEnum.NextWorkchain Or Me.ActivityLinkType = WorkflowTemplateActivityServiceLink.ActivityLinkTypeEnum.PreviousWorkchain) And newWorkflowLinkType <> WorkflowTemplateActivityServiceLink.WorkflowLinkTypeEnum.CurrentWorkflow Then Return False
			End If
		End If

		Return True
	End Function

	Public Overrides Sub Validate()
		MyBase.Validate()
		' Runs the same service check as the Service setter, so a failed check is reported again
		' at full validation.
		ValidateService()
	End Sub

	Private Sub ValidateService()
		Dim error_ As String = Nothing
		' Each flag needs a non-null Service and then reads the activity's template, so Activity
		' must be set whenever Service is.
		Dim isLinkedToContactTemplateWithNonContactService = Me.Service IsNot Nothing AndAlso Me.Activity.WorkflowTemplate.IsContactTemplate AndAlso Not Me.Service.IsContactService
		Dim isLinkedToJobTemplateWithNonJobService = Me.Service IsNot Nothing AndAlso Me.Activity.WorkflowTemplate.IsJobTemplate AndAlso Not Me.Service.IsJobService
		Dim isLinkedToJobVariationTemplateWithNonJobVariationService = Me.Service IsNot Nothing AndAlso Me.Activity.WorkflowTemplate.IsJobVariationTemplate AndAlso Not Me.Service.IsJobVariationService
		' EmptyService counts as no service, and the template mismatch flags are ignored then.
		If Me.Service Is Nothing Or Me.Service Is Service.EmptyService Then
			error_ = "Service Link must have a Service."
		Else
			' Adds one indented line for each template kind the service doesn't fit, so one
			' message can list several reasons.
			If isLinkedToContactTemplateWithNonContactService Or isLinkedToJobTemplateWithNonJobService Or isLinkedToJobVariationTemplateWithNonJobVariationService Then
				error_ = "The Service is not valid for this type of Template."
				If isLinkedToContactTemplateWithNonContactService Then error_ &= vbCrLf & vbTab & " - Service cannot be added to a Contact."
				If isLinkedToJobTemplateWithNonJobService Then error_ &= vbCrLf & vbTab & " - Service cannot be added to a Job."
				If isLinkedToJobVariationTemplateWithNonJobVariationService Then error_ &= vbCrLf & vbTab & " - Service cannot be added to a Job Variation."
			End If
		End If

		' When error_ is still Nothing, that is what gets set for the Service property.
		MyBase.SetError(ServiceDescriptor, error_)
	End Sub

	Protected Overrides ReadOnly Property DatabaseTableName As String
		Get
			Return WORKFLOW_TEMPLATE_ACTIVITY_SERVICE_LINK_DATABASE_TABLE
		End Get
	End Property

	''' <summary>
	''' Each Activity and Service ID read must be in the given dictionaries, or the indexer throws
	''' KeyNotFoundException. The setters write backing fields directly, so loading raises no change
	''' notifications, runs no validation and skips the work-chain coercion.
	''' </summary>
	Public Shared Function GetLoadBuilder(services As IDictionary(Of Guid, Service), sourceActivities As IDictionary(Of Guid, WorkflowTemplateActivity), sqlConn As System.Data.SqlClient.SqlConnection, Optional sqlTrans As SqlTransaction = Nothing) As SqlLoadBuilderWithContext(Of WorkflowTemplateActivityServiceLink)
		Dim sqlLoadBuilder As SqlLoadBuilderWithContext(Of WorkflowTemplateActivityServiceLink) = GetLoadBuilder3G(Of WorkflowTemplateActivityServiceLink)()
		sqlLoadBuilder.DatabaseTable = WORKFLOW_TEMPLATE_ACTIVITY_SERVICE_LINK_DATABASE_TABLE

		' Entities come from the parameterless constructor with the ID placed in the data key, so
		' the lazy ID getter later reads it from there.
		sqlLoadBuilder.GetAndSetEntityFactory(Of Guid)(Function() New WorkflowTemplateActivityServiceLink, False).AddDataKeyElement(WorkflowTemplateActivityServiceLinkIDDescriptor, Sub(dataKey, valueFromDatabase) dataKey.Element1 = valueFromDatabase)

		sqlLoadBuilder.AddColumn(Of Guid, WorkflowTemplateActivityServiceLink)(ActivityDescriptor, Sub(s, valueFromDatabase) s.m_Activity = sourceActivities(valueFromDatabase))
		sqlLoadBuilder.AddColumn(Of Guid, WorkflowTemplateActivityServiceLink)(ServiceDescriptor, Sub(s, valueFromDatabase) s.m_Service = services(valueFromDatabase))
		' The integer is cast with no range check, so an unknown number reaches the
		' NotImplementedException branches when a link is created.
		sqlLoadBuilder.AddColumn(Of Integer, WorkflowTemplateActivityServiceLink)(ActivityLinkTypeDescriptor, Sub(s, valueFromDatabase) s.m_ActivityLinkType = CType(valueFromDatabase, ActivityLinkTypeEnum))
		sqlLoadBuilder.AddColumn(Of Integer, WorkflowTemplateActivityServiceLink)(WorkflowLinkTypeDescriptor, Sub(s, valueFromDatabase) s.m_WorkflowLinkType = CType(valueFromDatabase, WorkflowLinkTypeEnum))
		sqlLoadBuilder.AddColumn(Of Integer, WorkflowTemplateActivityServiceLink)(SequenceDescriptor, Sub(s, valueFromDatabase) s.m_Sequence = valueFromDatabase)

		Return sqlLoadBuilder.GetSelf
	End Function

	''' <summary>
	''' Activity and Service are read for their primary keys, so both must be set before saving.
	''' </summary>
	Protected Overrides Function GetSaveBuilder() As SqlBuilder
		Dim sqlBuilder As SqlBuilder = MyBase.GetSaveBuilder

		' Marked as the primary key; for a new entity, reading the ID here creates it.
		sqlBuilder.AddColumn(WorkflowTemplateActivityServiceLinkIDDescriptor, Me.WorkflowTemplateActivityServiceLinkID).IsPrimaryKeyColumn = True
		sqlBuilder.AddColumn(ActivityDescriptor, Me.Activity.PrimaryKey)
		sqlBuilder.AddColumn(ServiceDescriptor, Me.Service.PrimaryKey)
		sqlBuilder.AddColumn(ActivityLinkTypeDescriptor, Me.ActivityLinkType)
		' Uses the getter, so work-chain rows always save CurrentWorkflow.
		sqlBuilder.AddColumn(WorkflowLinkTypeDescriptor, Me.WorkflowLinkType)
		sqlBuilder.AddColumn(SequenceDescriptor, Me.Sequence)

		Return sqlBuilder.GetSelf()
	End Function

End Class
