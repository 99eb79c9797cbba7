' Links two activities as a predecessor record, keyed by the source and destination activity
' primary keys. A link is built either from two activities or by a load builder that resolves both
' foreign key columns through a dictionary of activities that are already loaded.
' AssociateSourceToDestination then records the link in the destination's Successors and the
' source's Predecessors. Saving writes both keys and the destination's parent workflow ID into the
' table that the destination activity names. New links are also written to the offline sync log,
' and a save is refused for self links, disallowed cross-workflow links, duplicates and loops.
Imports System.Data.SqlClient
Imports FenvoRix.Foundation

Public Class ActivityStartLink
  Inherits OnSiteBusinessEntityBaseWithSavePattern
  Implements IActivityLink

  ''' <summary>
  ''' Despite the field names, SuccessorDescriptor describes SourceActivity (column ActivityID), and
  ''' PredecessorDescriptor describes DestinationActivity (column PredecessorID).
  ''' </summary>
  Public Shared ReadOnly SuccessorDescriptor As BusinessEntityPropertyDescriptor = BusinessEntityPropertyDescriptor.GetPropertyDescriptor(Of ActivityStartLink, Activity)(Function(x) x.SourceActivity)
  Private m_Successor As Activity
  Public Shared ReadOnly PredecessorDescriptor As BusinessEntityPropertyDescriptor = BusinessEntityPropertyDescriptor.GetPropertyDescriptor(Of ActivityStartLink, Activity)(Function(x) x.DestinationActivity)
  Private m_Predecessor As Activity
  Public Shared ReadOnly PredecessorWorkflowDescriptor As BusinessEntityPropertyDescriptor

  ''' <summary>
  ''' The first argument becomes SourceActivity and the second becomes DestinationActivity.
  ''' </summary>
  Public Sub New(successorActivity As Activity, predecessorActivity As Activity)
    Me.New()
    m_Successor = successorActivity
    m_Predecessor = predecessorActivity
  End Sub

  ''' <summary>
  ''' The load builder uses this constructor and fills both activity fields afterwards through its
  ''' column setters.
  ''' </summary>
  Private Sub New()
    ' Every activity link must have a predecessor and a successor.  for 'end of cycle activities' we require
    'links points back to the job itself.
    MyBase.New()
  End Sub

  ''' <summary>
  ''' The key is the pair (source primary key, destination primary key), so both activities must be
  ''' set before it is built.
  ''' </summary>
  Protected Overrides Function GetNewDataKey() As DataKey
    Dim returnValue As New DataKey(Of Guid, Guid)
    returnValue.Element1 = returnValue.GetNewElement(Of Guid)(SuccessorDescriptor, SourceActivity.PrimaryKey)
    returnValue.Element2 = returnValue.GetNewElement(Of Guid)(PredecessorDescriptor, DestinationActivity.PrimaryKey)
    Return returnValue
  End Function

  <BusinessEntityPropertyDescriptor(Data.SqlDbType.UniqueIdentifier, IsForeignKey:=True, DatabaseColumnName:="ActivityID")>
  Public ReadOnly Property SourceActivity As Activity Implements IActivityLink.SourceActivity
    Get
      Return m_Successor
    End Get
  End Property

  <BusinessEntityPropertyDescriptor(Data.SqlDbType.UniqueIdentifier, IsForeignKey:=True, DatabaseColumnName:="PredecessorID")>
  Public ReadOnly Property DestinationActivity As Activity Implements IActivityLink.DestinationActivity
    Get
      Return m_Predecessor
    End Get
  End Property

  <BusinessEntityPropertyDescriptor(Data.SqlDbType.UniqueIdentifier, IsForeignKey:=True, DatabaseColumnName:="WorkflowID")>
  Public ReadOnly Property PredecessorWorkflow As Workflow
    Get
      ' Nothing is stored here; the workflow always comes from the destination activity.
      Return DestinationActivity.Workflow
    End Get
  End Property

  Public ReadOnly Property PredecessorShortDescription As String
    Get
      ' For example, a destination with sequence 3 in workflow "B", linked to a source in a
      ' different workflow, gives "3!B". In the same workflow it gives just "3".
      Dim rtnVal = DestinationActivity.Sequence.ToString
      If DoesLinkGoAcrossWorkflows() Then
        rtnVal = rtnVal & "!" & DestinationActivity.Workflow.Label
      End If

      Return rtnVal

    End Get
  End Property

  Public ReadOnly Property SuccessorShortDescription As String
    Get
      Dim rtnVal As String = SourceActivity.Sequence.ToString
      If DoesLinkGoAcrossWorkflows() Then
        rtnVal = rtnVal & "!" & SourceActivity.Workflow.Label
      End If

      Return rtnVal

    End Get
  End Property

  ''' <summary>
  ''' For loaders that read the predecessor column themselves (the activities' load).
  ''' </summary>
  Friend Sub SetPredecessor(predecessorActivity As Activity)
    ' Only the destination side is replaced; the source side and any collection membership stay as
    ' they are.
    m_Predecessor = predecessorActivity
  End Sub

  Public Sub AssociateSourceToDestination() Implements IActivityLink.AssociateSourceToDestination
    ' The link object is shared by both activities' collections, so
    ' DisassociateSourceToDestination must remove this same instance.
    DestinationActivity.Successors.AddFromDatabase(Me)
    SourceActivity.Predecessors.AddFromDataBase(Me)
  End Sub

  Public Sub DisassociateSourceToDestination() Implements IActivityLink.DisassociateSourceToDestination
    DestinationActivity.Successors.Remove(Me)
    SourceActivity.Predecessors.Remove(Me)
  End Sub

  Public Function DoesLinkGoAcrossWorkflows() As Boolean
    ' Workflows are compared by primary key, not by reference.
    Return Not Equals(DestinationActivity.Workflow.PrimaryKey, SourceActivity.Workflow.PrimaryKey)
  End Function

  Public Shared Function GetLinkableMasterSubJobs(forJob As Job) As IEnumerable(Of Job)
    ' Union drops duplicates, so forJob appears once even though a master's SubJobs already
    ' contains it. ToList takes a snapshot of the result.
    Dim forJobAsIEnumerable = {forJob}.AsEnumerable

    Dim returnValue As IEnumerable(Of Job) = forJobAsIEnumerable

    If forJob.IsSubJob Then
      returnValue = returnValue.Union({forJob.MasterJob}).Union(forJob.MasterJob.SubJobs)
    End If

    If forJob.IsMasterJob Then
      returnValue = returnValue.Union(forJob.SubJobs)
    End If

    Return returnValue.ToList

  End Function

  Protected Overrides ReadOnly Property DatabaseTableName As String
    Get
      ' The destination activity picks the table, so different activity kinds can store their
      ' links in different tables.
      Return DestinationActivity.GetPredecessorDatabaseTableName()
    End Get
  End Property

  Public Shared Function GetLoadBuilder(Of TActivity As Activity)(predecessorTable As String,
                                                                   predecessorWorkflowColumnDescriptor As BusinessEntityPropertyDescriptor,
                                                                   activitiesToAssociate As IDictionary(Of Guid, TActivity)) As NewOnSiteSqlLoadBuilder(Of ActivityStartLink)

    Dim returnValue = OnSiteBusinessEntityBaseWithSavePattern.GetLoadBuilder(Of ActivityStartLink)()
    returnValue.SqlTable = predecessorTable
    returnValue.BusinessEntityConstructorFunction = Function() New ActivityStartLink()
    ' The dictionary indexer throws if a stored ID has no matching entry in activitiesToAssociate,
    ' so the dictionary must hold every activity referenced by the table.
    returnValue.AddColumn(PredecessorDescriptor, Sub(x As ActivityStartLink, valueFromDatabase As Guid) x.m_Predecessor = activitiesToAssociate(valueFromDatabase))
    returnValue.AddColumn(SuccessorDescriptor, Sub(x As ActivityStartLink, valueFromDatabase As Guid) x.m_Successor = activitiesToAssociate(valueFromDatabase))

    Return returnValue.GetSelf()
  End Function

  Protected Overrides Function GetSaveBuilder() As SqlBuilder
    Dim returnValue = MyBase.GetSaveBuilder
    returnValue.AddColumn(SuccessorDescriptor, SourceActivity.PrimaryKey)
    returnValue.AddColumn(PredecessorDescriptor, DestinationActivity.PrimaryKey)
    Dim workflowColumnDescriptor As BusinessEntityPropertyDescriptor = DestinationActivity.GetPredecessorWorkflowColumnDescriptor
    ' The destination also picks the workflow column and supplies its parent workflow ID.
    returnValue.AddColumn(workflowColumnDescriptor, DestinationActivity.GetParentWorkflowID)

    ' Only links not yet persisted are logged. The post-save function receives the same connection
    ' and transaction as the save.
    If Me.PersistenceState = Foundation.IPersistenceState.PersistenceStateEnum.New Then
      returnValue.AddPostSaveFunction(
        Function(sqlConn As SqlConnection, sqlTrans As SqlTransaction)
          Return OfflineSyncLog.InsertActivityPredecessor(SourceActivity, DestinationActivity, OfflineSyncLog.ActionEnum.Insert, sqlConn, sqlTrans)
        End Function)
    End If

    Return returnValue.GetSelf()
  End Function

  Protected Overrides Function SaveAntecedences(sqlConn As SqlConnection, Optional sqlTrans As SqlTransaction = Nothing) As Integer
    Dim returnValue = MyBase.SaveAntecedences(sqlConn, sqlTrans)

    ' Both activities are saved through the same connection and transaction as the link.
    DestinationActivity.SaveEntity(sqlConn, sqlTrans)
    SourceActivity.SaveEntity(sqlConn, sqlTrans)
    Return returnValue
  End Function

  Protected Overrides Function IsBusinessRuleCompliant(permissionAssister As PermissionAssister) As Boolean
    If Not MyBase.IsBusinessRuleCompliant(permissionAssister) Then
      Return False
    End If

    ' These checks run only for Save requests; any other request passes once the base check
    ' passes. Excluding Me lets a link that is already registered in Destination.Successors pass
    ' without being counted as its own duplicate.
    If permissionAssister.PermissionRequest = PermissionRequestEnum.Save Then

      ' This rejects a self link and a cross-workflow link unless both workflows allow it. It also
      ' rejects another link that already exists in either direction, and one where a path already runs
      ' between the two, which would close a loop.
      If (DestinationActivity Is SourceActivity) OrElse
         (DoesLinkGoAcrossWorkflows() And
         Not (DestinationActivity.Workflow.SupportsCrossWorkflowActivityLinking And
              SourceActivity.Workflow.SupportsCrossWorkflowActivityLinking)) OrElse
         DestinationActivity.Successors.Any(Function(x) x IsNot Me AndAlso x.SourceActivity Is SourceActivity) OrElse
         DestinationActivity.Predecessors.Any(Function(x) x.DestinationActivity Is SourceActivity) OrElse
         SourceActivity.Successors.Any(Function(x) x.SourceActivity Is DestinationActivity) OrElse
         DestinationActivity.GetAllPredecessors.Contains(SourceActivity) OrElse
         SourceActivity.GetAllSuccessors.Contains(DestinationActivity) Then Return False
    End If

    Return True

  End Function

End Class
