' Keeps a workflow's activities in a sequenced list and reforecasts them when the contents change
' or an activity asks for it. Inserting an activity subscribes to its ReforecastNeeded event,
' points it at this list and the parent workflow, and notifies the workflow; removing undoes those
' links. Reforecast raises a cancellable starting event and then either records a pending
' reforecast while a suppressor is active or asks every activity to reforecast and returns the
' distinct workflows they report. Suppressors come from a generator holding two callbacks, one
' that marks a reforecast as pending and one that runs it if pending.
Imports System
Imports System.Collections.Generic
Imports System.ComponentModel
Imports FenvoRix.Foundation

Public Class WorkflowActivityList(Of TActivity As Activity)
  Inherits SequencedActivityList(Of TActivity)

#Region "Public Events"
  ''' <summary>
  ''' Notificaiton that reforecasting has begun
  ''' </summary>
  Public Event ReforecastStarting As EventHandler(Of CancelEventArgs)
  ''' <summary>
  ''' Notification that reforecasting has been completed
  ''' </summary>
  Public Event ReforecastCompleted As EventHandler(Of EventArgs)
#End Region

#Region "Constructors"
  ''' <summary>
  ''' Private, so every instance goes through the public constructor and gets a parent workflow.
  ''' </summary>
  Private Sub New()
    MyBase.New
  End Sub

  Public Sub New(ByVal parentWorkflow As Workflow)
    Me.New()
    ' The field is assigned before the check, but a Nothing argument throws, so no instance is
    ' ever built without a workflow.
    _ParentWorkflow = parentWorkflow
    If parentWorkflow Is Nothing Then Throw New ArgumentNullException("parentWorkflow", "The WorkflowActivityCollection constructor must have a valid Workflow")
  End Sub
#End Region

#Region "Public Properties"
  ''' <summary>
  ''' The parent workflow
  ''' </summary>
  Public ReadOnly Property ParentWorkflow As Workflow

  Private m_Name As String

  Public Property Name As String
    Get
      ' Nothing, empty or whitespace-only names read back as the default text, so the getter never
      ' returns a blank name.
      If String.IsNullOrWhiteSpace(m_Name) Then Return "Workflow Activities Collection"
      Return m_Name
    End Get
    Set(value As String)
      m_Name = value
    End Set
  End Property

#End Region

#Region "Properties"
  ''' <summary>
  ''' Defines whether the collection should automatically relink and reforecast when
  ''' activities are added, removed, or modified
  ''' </summary>
  Private ReadOnly Property ReforecastSuppressorGenerator As SuppressorGenerator = New SuppressorGenerator(Sub()
                                                                                                            ' First generator callback: marks a reforecast as
                                                                                                            ' pending.
                                                                                                            m_ReforecastRequired = True
                                                                                                          End Sub, Sub()
                                                                                                                     ' Second generator callback: reforecasts only if
                                                                                                                     ' something was marked pending, so an unchanged list
                                                                                                                     ' costs nothing.
                                                                                                                     If m_ReforecastRequired Then
                                                                                                                       Reforecast()
                                                                                                                     End If
                                                                                                                   End Sub)

  ''' <summary>
  ''' If set to true, then a reforecast is required
  ''' </summary>
  Private m_ReforecastRequired As Boolean
#End Region

#Region "Collection overrides"
  ''' <summary>
  ''' The activity is linked to this list before the base insert, and its workflow is set before the
  ''' workflow is notified. Activities flagged as loading skip the reforecast, so a bulk load does
  ''' not reforecast once per item.
  ''' </summary>
  Protected Overrides Sub InsertItem(ByVal index As Integer, ByVal item As TActivity)
    AddHandler item.ReforecastNeeded, AddressOf ActivityReforecastNeededHandler
    item.PrimaryActivityCollection = Me
    MyBase.InsertItem(index, item)
    item.Workflow = ParentWorkflow
    ParentWorkflow.ProcessActivityInserted(item)
    If Not item.IsLoading Then Reforecast()
  End Sub

  Protected Overrides Function RemoveItem(ByVal item As TActivity) As Boolean
    ' Handlers, links and workflow notification are undone only when the base list actually held
    ' the item; otherwise this returns False with no side effects.
    If MyBase.RemoveItem(item) Then
      RemoveHandler item.ReforecastNeeded, AddressOf ActivityReforecastNeededHandler
      ' The primary collection is cleared only if it is this list, since the activity may belong
      ' primarily to another one.
      If item.PrimaryActivityCollection Is Me Then item.PrimaryActivityCollection = Nothing
      'Unlink the activity 
      item.RemoveAllActivityLinks()
      ParentWorkflow.ProcessActivityRemoved(item)
      Return True
    End If
    Return False
  End Function

  Protected Overrides Sub ClearItems()
    ' Holds a suppressor while clearing so reforecast requests raised during the clear are
    ' deferred. Unlike RemoveItem, this only detaches handlers and primary collection; activity
    ' links and the workflow's removal processing are not run.
    Using noReforecastSuppressor As Suppressor = GetReforecastSuppressor()
      ' Runs before the base clear because that empties the list being enumerated.
      For Each currentActivity As TActivity In Me
        RemoveHandler currentActivity.ReforecastNeeded, AddressOf ActivityReforecastNeededHandler
        If currentActivity.PrimaryActivityCollection Is Me Then
          currentActivity.PrimaryActivityCollection = Nothing
        End If
      Next
      MyBase.ClearItems()
    End Using
  End Sub
#End Region

#Region "Iterfaces"
  ''' <summary>
  ''' Returs a suppressor that will disable the reforecasts
  ''' </summary>
  Public Overrides Function GetReforecastSuppressor() As Suppressor
    Return ReforecastSuppressorGenerator.GetSuppressor
  End Function
  ''' <summary>
  ''' Returns true if a reforecast is disabled
  ''' </summary>
  Public Overrides Function IsReforecastSuppressed() As Boolean
    Return ReforecastSuppressorGenerator.IsSuppressed
  End Function
  ''' <summary>
  ''' Reforecasts the activities and returns the affected workflows
  ''' </summary>
  Public Overrides Function Reforecast() As System.Collections.Generic.IEnumerable(Of Workflow)

    ' Subscribers can cancel; a cancelled run returns nothing and, unlike a suppressed one, leaves
    ' no pending flag. ReforecastStarting is raised even when suppression then stops the run.
    Dim cancelEventArgs As New CancelEventArgs
    OnReforecastStarting(cancelEventArgs)
    If cancelEventArgs.Cancel Then Return Enumerable.Empty(Of Workflow)
    If IsReforecastSuppressed() Then
      m_ReforecastRequired = True
      Return Enumerable.Empty(Of Workflow)
    End If

    ' One dictionary is shared by every activity's Reforecast call in this pass.
    Dim reforecasted = New Dictionary(Of Guid, DateTime)
    Dim start = Stopwatch.StartNew
    Dim uniqueWorkflows As New Dictionary(Of Guid, Workflow)
    For Each currentActivity In Me
      ' Collects each workflow once by primary key: if A reports W1 and W2 and B reports W2 and
      ' W3, the result holds W1, W2 and W3.
      For Each changedWorkflow In currentActivity.Reforecast(reforecasted).Where(Function(x) Not uniqueWorkflows.ContainsKey(x.PrimaryKey)).ToList
        uniqueWorkflows.Add(changedWorkflow.PrimaryKey, changedWorkflow)
      Next
    Next
    start.Stop()

    OnReforecastCompleted()
    Return uniqueWorkflows.Values
  End Function

#End Region

#Region "Event wrappers"
  Protected Overridable Sub OnReforecastStarting(ByVal cancelEventArgs As CancelEventArgs)
    If ReforecastStartingEvent IsNot Nothing Then RaiseEvent ReforecastStarting(Me, cancelEventArgs)
  End Sub

  Protected Overridable Sub OnReforecastCompleted()
    If ReforecastCompletedEvent IsNot Nothing Then RaiseEvent ReforecastCompleted(Me, EventArgs.Empty)
  End Sub
#End Region

#Region "Event handlers"
  ''' <summary>
  ''' Any activity's request triggers a full-list reforecast, still subject to cancellation and
  ''' suppression.
  ''' </summary>
  Private Sub ActivityReforecastNeededHandler(sender As Object, e As EventArgs)
    Reforecast()
  End Sub
#End Region

End Class
