' Extends the Activity entity with forecasting, sequencing, document and message support.
' Reforecast walks the predecessor graph recursively, reforecasting each unprocessed predecessor
' first and recording completion dates in one shared dictionary. ReCalculateForecastedDates then
' derives start and completion dates from the workflow calendar and raises a reforecast event when
' either date changes. Document members mostly forward to Service, while message members late-load
' a filtered MessageCollection and derive an indicator for the logged-in user. Email recipients
' are gathered from the activity's user, its service provider and its messages, then de-duplicated
' by data key.
Imports System.ComponentModel
Imports System.Data.SqlClient
Imports System.Xml.Serialization
Imports FenvoRix.Foundation
Imports FenvoRix.OnSiteBusinessEntities.MessageRecipient
Imports FenvoRix.OnSiteBusinessEntities.Resources.DefaultSystemCodes.MessageContactPerson
Imports FenvoRix.OnSiteBusinessEntities.Resources.DefaultSystemCodes

Partial Public MustInherit Class Activity
  Inherits OnSiteBusinessEntityBaseWithSavePattern
  Implements IMessageContainer
  Implements IPrimaryKey(Of Guid)
  Implements IDocumentContainer, Foundation.ISequencedItem

#Region " Activity Utility Methods "
  ' Depends on Predeccessor as general rule when forecasting

  Public Function Reforecast(Optional ByVal alreadyReforecastedActivities As Dictionary(Of Guid, Date) = Nothing) As IEnumerable(Of Workflow)
    ' The dictionary is created only by the outermost call and passed down, so every recursive
    ' call records into the same map keyed by PrimaryKey.
    If alreadyReforecastedActivities Is Nothing Then
      alreadyReforecastedActivities = New Dictionary(Of Guid, Date)
    End If

    ' An activity already in the map contributes no workflows and is not recalculated a second
    ' time in this pass.
    If alreadyReforecastedActivities.ContainsKey(PrimaryKey) Then
      Return Enumerable.Empty(Of Workflow)()
    Else
      ' The result starts with this activity's own Workflow, and the workflows touched by
      ' predecessors are unioned in below.
      Dim reforecastedWorkOrders As IEnumerable(Of Workflow) = {Workflow}
      ' Only calculate dates from predeccessors when we're basing this activities start date on it's predeccessors.
      Dim latestCompletionDate As Date? = Nothing
      ' Predecessors matter only when the start date is derived from them or the activity passes
      ' its base date through.
      If (ShouldRecalculateForecastedStartDate Or IsForecastPassthrough()) And Predecessors IsNot Nothing Then
        ' Reforecast Predeccessors
        For Each previousActivity As Activity In Predecessors.GetActivities
          Dim previousActivityCompletionDate As Date
          ' An unprocessed predecessor is reforecast first. Its recursive call adds its own key
          ' before returning, which is what makes the lookup on the next line succeed.
          If Not alreadyReforecastedActivities.TryGetValue(previousActivity.PrimaryKey, previousActivityCompletionDate) Then
            reforecastedWorkOrders = reforecastedWorkOrders.Union(previousActivity.Reforecast(alreadyReforecastedActivities))
            previousActivityCompletionDate = alreadyReforecastedActivities(previousActivity.PrimaryKey)
          End If
          ' Nullable.Compare ranks Nothing below any date, so the first predecessor always sets
          ' the value. Predecessors finishing on 3 Mar and 7 Mar leave 7 Mar.
          If Nullable.Compare(Of Date)(previousActivityCompletionDate, latestCompletionDate) > 0 Then
            latestCompletionDate = previousActivityCompletionDate
          End If
        Next
      End If

      ' With no predecessors considered, or none found, the workflow's start date becomes the
      ' base.
      If latestCompletionDate Is Nothing Then
        latestCompletionDate = Workflow.StartDate
      End If
      ReCalculateForecastedDates(latestCompletionDate.Value)
      ' Successors read this entry as their predecessor's completion. A passthrough records the
      ' base date unchanged: with predecessors finishing on 7 Mar it records 7 Mar. Any other
      ' activity records its PreferredCompletionDate.
      alreadyReforecastedActivities.Add(PrimaryKey, If(IsForecastPassthrough(), latestCompletionDate.Value, PreferredCompletionDate))
      ' Distinct keeps a workflow reached through several predecessors from appearing more than
      ' once.
      Return reforecastedWorkOrders.Distinct
    End If

  End Function

  Private Sub ReCalculateForecastedDates(ByVal baseDate As Date)
    'Calculate forecasted dates
    Dim forecastedStartDateChanged As Boolean = False
    If ShouldRecalculateForecastedStartDate Then
      ' The base date is moved by Offset work days using the workflow's calendar, so non-working
      ' days follow that calendar.
      Dim calculatedForecastedStartDate As Date = Workflow.WorkflowCalendar.AddWorkDaysToDate(baseDate, Offset)
      If Not Date.Equals(calculatedForecastedStartDate, m_ForecastedStartDate) Then
        m_ForecastedStartDate = calculatedForecastedStartDate
        ' Reforecast changes mark the entity dirty, whereas the public Set methods below do not.
        OnPropertyChanged(ForecastedStartDateDescriptor, BusinessEntityBase.PropertyChangeBehaviourEnum.MarkDirty)
        forecastedStartDateChanged = True
      End If
    End If

    Dim forecastedCompletionDateChanged As Boolean = False
    If ShouldRecalculateForecastedCompletionDate Then
      ' Completion is Duration - 1 work days after PreferredStartDate, so the start day counts as
      ' day one. This block runs after the start block, so a start date changed above is already
      ' stored.
      Dim calculatedForecastedCompletionDate As Date = Workflow.WorkflowCalendar.AddWorkDaysToDate(PreferredStartDate, Duration - 1)
      If Not Date.Equals(calculatedForecastedCompletionDate, m_ForecastedCompletionDate) Then
        m_ForecastedCompletionDate = calculatedForecastedCompletionDate
        OnPropertyChanged(ForecastedCompletionDateDescriptor, BusinessEntityBase.PropertyChangeBehaviourEnum.MarkDirty)
        forecastedCompletionDateChanged = True
      End If
    End If

    ' A single event carries both flags, so listeners can tell which date moved.
    If forecastedStartDateChanged Or forecastedCompletionDateChanged Then
      OnActivityReforecasted(New ActivityReforecastedEventArgs(Me, forecastedStartDateChanged, forecastedCompletionDateChanged))
    End If
  End Sub

  Public Sub SetForecastedStartDate(ByVal newDate As Date)

    ' The time of day is dropped, so values differing only in time count as equal and raise
    ' nothing.
    newDate = newDate.Date
    If Not Date.Equals(newDate, m_ForecastedStartDate) Then
      m_ForecastedStartDate = newDate
      ' PreferredStartDate is notified too because its value changes together with the forecasted
      ' start.
      OnPropertyChanged(ForecastedStartDateDescriptor, BusinessEntityBase.PropertyChangeBehaviourEnum.DoNotMarkDirty)
      OnPropertyChanged(PreferredStartDateDescriptor, BusinessEntityBase.PropertyChangeBehaviourEnum.DoNotMarkDirty)
    End If
  End Sub

  Public Sub SetForecastedCompletionDate(ByVal newDate As Date)

    newDate = newDate.Date
    If Not Date.Equals(newDate, m_ForecastedCompletionDate) Then
      m_ForecastedCompletionDate = newDate
      ' PreferredCompletionDate is notified too because its value changes together with the
      ' forecasted completion.
      OnPropertyChanged(ForecastedCompletionDateDescriptor, BusinessEntityBase.PropertyChangeBehaviourEnum.DoNotMarkDirty)
      OnPropertyChanged(PreferredCompletionDateDescriptor, BusinessEntityBase.PropertyChangeBehaviourEnum.DoNotMarkDirty)
    End If
  End Sub

  Public Overrides Function GetAlias() As String
    Return Description
  End Function
#End Region

#Region " Sequence "

  Public Property Sequence() As Integer Implements ISequencedItem.Sequence
    <DebuggerStepThrough()>
    Get
      Return m_Sequence
    End Get
    Set(ByVal value As Integer)
      ' Assigning the current value raises no events. OnPropertyChanging is raised before the
      ' field is written.
      If Not Object.Equals(value, m_Sequence) Then
        OnPropertyChanging()
        m_Sequence = value
        OnPropertyChanged(SequenceDescriptor, BusinessEntityBase.PropertyChangeBehaviourEnum.DoNotMarkDirty)
      End If
    End Set
  End Property

  ''' <summary>
  ''' Told of a linked activity's new sequence. This activity's own Sequence stays; the linked
  ''' number shows only in its PredecessorView and SuccessorView, whose change is raised.
  ''' </summary>
  Public Sub SetSequence(ByVal newSequence As Integer)
    OnPropertyChanged(PredecessorViewDescriptor, BusinessEntityBase.PropertyChangeBehaviourEnum.DoNotMarkDirty)
    OnPropertyChanged(SuccessorViewDescriptor, BusinessEntityBase.PropertyChangeBehaviourEnum.DoNotMarkDirty)
  End Sub

  Public Function ShouldResequenceAfterInsert() As Boolean Implements ISequencedItem.ShouldResequenceAfterInsert
    ' Activities added while the entity is loading keep the sequence they were loaded with.
    Return Not IsLoading
  End Function
#End Region

  ''' <summary>
  ''' Shadows makes the base SetError callable from outside the class.
  ''' </summary>
  Public Shadows Sub SetError(propertyDescriptor As BusinessEntityPropertyDescriptor, errorMessage As String)
    MyBase.SetError(propertyDescriptor, errorMessage)
  End Sub

#Region " Documents "
  <Foundation.BusinessEntityPropertyDescriptor()>
  Public ReadOnly Property HasDocuments() As Boolean
    Get
      ' Without a Service the null-conditional yields Nothing, which becomes False.
      Return (Service?.HasDocuments).GetValueOrDefault
    End Get
  End Property

  ReadOnly Property Documents() As DocumentCollection_Base Implements IDocumentContainer.Documents
    Get
      ' Unlike HasDocuments, these members go through Service without a null check.
      Return Service.Documents
    End Get
  End Property

  ReadOnly Property DocumentContainerDescription() As String Implements IDocumentContainer.DocumentContainerDescription
    Get
      Return "Documents for Activity [" & Description & "]"
    End Get
  End Property

  ReadOnly Property DocumentContainerId As String Implements IDocumentContainer.DocumentContainerId
    Get
      Return Description
    End Get
  End Property

  ReadOnly Property DocumentContainerPrimaryKeyName() As String Implements IDocumentContainer.DocumentContainerPrimaryKeyName
    Get
      Throw New NotImplementedException
    End Get
  End Property
  ReadOnly Property DocumentContainerPrefix As String Implements IDocumentContainer.DocumentContainerPrefix
    Get
      Throw New NotImplementedException
    End Get
  End Property

  ReadOnly Property DocumentReferenceTable() As String Implements IDocumentContainer.DocumentReferenceTable
    Get
      Throw New NotImplementedException
    End Get
  End Property


  Public Function CanToggleIsSynchronisedWithClientPortal() As Boolean Implements IDocumentContainer.CanToggleIsSynchronisedWithClientPortal
    ' Portal synchronisation can never be toggled for an activity.
    Return False
  End Function

  Public Function GetPermissionAssister() As IDocumentContainer.DocumentPermissionAssister Implements IDocumentContainer.GetPermissionAssister
    Return New ActivityDocumentPermissionAssister
  End Function

  Public Sub EnsureDocumentsAreLateLoaded(Optional sqlConn As SqlClient.SqlConnection = Nothing, Optional sqlTrans As SqlClient.SqlTransaction = Nothing) Implements IDocumentContainer.EnsureDocumentsAreLateLoaded
    Service.EnsureDocumentsAreLateLoaded(sqlConn, sqlTrans)
  End Sub

  Public Function IsDocumentsInstantiated() As Boolean Implements IDocumentContainer.IsDocumentsInstantiated
    Return Service.IsDocumentsInstantiated
  End Function

#End Region

#Region " Messages "

  <Foundation.BusinessEntityPropertyDescriptor(SqlDbType.Bit)>
  Public Overridable ReadOnly Property MessageIndicator As MessageIndicatorEnum
    <DebuggerStepThrough()>
    Get
      ' The cached indicator is used only while messages are unloaded, which avoids triggering a
      ' late load just to draw the indicator.
      If m_Messages Is Nothing And m_MessageIndicator IsNot Nothing Then
        Return m_MessageIndicator.Value
      ElseIf Not (Messages.Any) Then
        Return MessageIndicatorEnum.NoMessages
      ElseIf User.CurrentlyLoggedInUser Is User.Controller Then
        Return If(Messages.Any(Function(m) m.IsWorkReleaseMessage),
               MessageIndicatorEnum.HasMessagesWorkRelease,
               MessageIndicatorEnum.HasMessages)
      Else
        ' The tests narrow step by step. For one work-release message that neither notifies
        ' everyone nor names the user, the first test finds a match and is skipped, and the second
        ' finds none, giving HasMessagesWorkRelease.
        If Not (Messages.Any(Function(m) m.IsWorkReleaseMessage OrElse m.NotifyEveryone OrElse m.MessageRecipients.Any(Function(mr) mr.Recipient Is User.CurrentlyLoggedInUser))) Then
          Return MessageIndicatorEnum.HasMessages
        ElseIf Not (Messages.Any(Function(m) m.NotifyEveryone OrElse m.MessageRecipients.Any(Function(mr) mr.Recipient Is User.CurrentlyLoggedInUser))) Then
          Return MessageIndicatorEnum.HasMessagesWorkRelease
        ElseIf Not (Messages.Any(Function(m) m.IsWorkReleaseMessage)) Then
          Return MessageIndicatorEnum.HasMessagesAndIsRecipient
        Else
          Return MessageIndicatorEnum.HasMessagesWorkReleaseAndIsRecipient
        End If
      End If
    End Get
  End Property

  <Foundation.DependentProperty(Message.Properties.Activity)>
  <XmlIgnore()>
  ReadOnly Property Messages() As MessageCollection(Of Message) Implements IMessageContainer.Messages
    Get
      If m_Messages Is Nothing Then
        ' The first access late-loads messages with no connection or transaction supplied.
        EnsureMessagesAreLateLoaded(Nothing, Nothing)
      End If
      Return m_Messages
    End Get
  End Property

  ReadOnly Property MessageView As CsMessageView(Of Message) Implements IMessageContainer.MessageView
    Get
      Return Messages.MessageView
    End Get
  End Property

  Public Overridable ReadOnly Property MessageContainerShortDescription As String Implements IMessageContainer.MessageContainerShortDescription
    Get
      ' The base class rejects this, so derived types that hold messages must override it.
      Throw New NotSupportedException(Me.GetType.Name & " does not support Messages.")
    End Get
  End Property

  ReadOnly Property MessageContainerPrimaryKeyName As String Implements IMessageContainer.MessageContainerPrimaryKeyName
    Get
      Return ActivityIDDescriptor.DatabaseColumnName
    End Get
  End Property

  Public Overridable ReadOnly Property MessageReferenceTable() As String Implements IMessageContainer.MessageReferenceTable
    Get
      Throw New NotSupportedException(Me.GetType.Name & " does not support Messages.")
    End Get
  End Property

  Public Overridable ReadOnly Property IsMessageContainerActive As Boolean Implements IMessageContainer.IsMessageContainerActive
    Get
      Return Not IsComplete
    End Get
  End Property

  Public Overridable Function GetDocumentDirectory() As String
    Throw New NotSupportedException(Me.GetType.Name & " does not support Messages.")
  End Function

  Private Function IMessageContainer_GetDocumentDirectory() As String Implements IMessageContainer.GetDocumentDirectory
    ' Both interface members route to the overridable GetDocumentDirectory, so one override serves
    ' messages and documents alike.
    Return GetDocumentDirectory()
  End Function

  Private Function IDocumentContainer_GetDocumentDirectory_NonRecursive() As String Implements IDocumentContainer.GetDocumentDirectory
    Return GetDocumentDirectory()
  End Function

  Public Sub InitialiseMessages(ByVal messages As IEnumerable(Of Message))
    ' Only the first call takes effect; later calls keep the existing collection. A Nothing
    ' argument yields an empty collection.
    If Me.m_Messages Is Nothing Then
      If messages IsNot Nothing Then
        Me.m_Messages = New MessageCollection(Of Message)(messages)
      Else
        Me.m_Messages = New MessageCollection(Of Message)
      End If

      'if user hasn't set this to true, then disable showing replies
      If Not Message.Options.ShowActivityReplies Then
        ' The filter hides replies, meaning messages with a parent, unless the option to show them
        ' is set.
        Me.m_Messages.FilterCollection.Add(Function(m) (m.ParentMessage Is Nothing))
      End If

      ' The handler is attached inside the Nothing check, so it is attached once per collection.
      AddHandler Me.m_Messages.ListChanged, AddressOf Me.m_Messages_ListChanged
    End If
  End Sub

  Public Function GetEmailRecipients() As IEnumerable(Of EmailRecipientWithContainer)
    Dim returnList As New List(Of EmailRecipientWithContainer)
    If Me.User IsNot Nothing Then
      returnList.AddRange(Me.User.GenerateEmailRecipientsWithContainer())
    End If
    If Me.ServiceProvider IsNot Nothing Then
      returnList.AddRange(Me.ServiceProvider.GenerateEmailRecipientsWithContainer())
    End If

    'now search the messages
    For Each msg As Message In Me.Messages.Where(Function(m) m.ServiceProvider IsNot Nothing)
      returnList.AddRange(msg.GetEmailRecipients_NonRecursive())
    Next
    ' Comparing by data key means a recipient found through both the user and a message is listed
    ' once.
    Return returnList.Distinct(IDataKeySupport.GetComparerByDataKey())
  End Function

  Public Function CalculateEmailRecipientRelationshipType(emailRecipientContainer As EmailRecipientWithContainer) As EmailRecipient.EmailSource

    ' Only a recipient matching the activity's user is classified as User; any other recipient
    ' gets NoContactType.
    If User IsNot Nothing AndAlso Object.Equals(User.DataKey, emailRecipientContainer.EmailSourceObject.DataKey) Then
      Return EmailRecipient.EmailSource.User
    End If
    Return EmailRecipient.EmailSource.NoContactType
  End Function

#End Region

End Class
