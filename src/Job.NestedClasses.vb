' These are the nested helper types of Job. A combined document view asks its examined jobs in
' turn for email-recipient details and limits what document permissions it grants. A document
' wrapper forwards almost every member to an inner document but prefixes the description with the
' job alias and re-raises the inner document's property changes. The job's document collection
' also removes matching order documents when a document leaves it. The non-work-day types point
' calendar events at the job event table and add offline sync entries when an event is saved, and
' the sub-job collection keeps SubJobSequence in step with list position.
Imports FenvoRix.Foundation
Imports System.IO

Partial Public Class Job
    Inherits ProductionWorkflow(Of JobActivity)
    Implements IMessageContainer
    Implements OfflineSyncLog.IOfflineSynchronisable
    Implements ICustomControlValueContainer
    Implements IRootDocumentContainer

#Region "Functions to Save to the Database"


#End Region

#Region "Calculated Properties and Functions"

    Partial Public Class MasterSubJobDocumentView
        Implements IDocumentContainer
        Implements IEmailRecipientContainer
        Implements IDocumentContainerView

        ''' <summary>
        ''' Asks each examined job in turn and returns the first description that is not empty. The
        ''' result is Nothing when no job gives one or when there are no examined jobs.
        ''' </summary>
        Public Function CalculateEmailRecipientRelationshipDescription(emailRecipient As EmailRecipientWithContainer) As String Implements IEmailRecipientContainer.CalculateEmailRecipientRelationshipDescription
            Return ExaminedJobs.Select(Function(j) j.CalculateEmailRecipientRelationshipDescription(emailRecipient)).FirstOrDefault(Function(x) Not String.IsNullOrEmpty(x))
        End Function

        ''' <summary>
        ''' Returns the first job answer other than NoContactType. When every job answers
        ''' NoContactType, or there are no jobs, FirstOrDefault gives the enum's zero value, which
        ''' need not be NoContactType.
        ''' </summary>
        Public Function CalculateEmailRecipientRelationshipType(emailRecipient As EmailRecipientWithContainer) As EmailRecipient.EmailSource Implements IEmailRecipientContainer.CalculateEmailRecipientRelationshipType
            Return ExaminedJobs.Select(Function(j) j.CalculateEmailRecipientRelationshipType(emailRecipient)).FirstOrDefault(Function(x) x <> EmailRecipient.EmailSource.NoContactType)
        End Function

        Public Function CalculateAssignedCategorySuffixes(emailRecipient As EmailRecipientWithContainer) As EmailRecipientWithContainer.CategorySuffixType Implements IEmailRecipientContainer.CalculateAssignedCategorySuffixes
            ' Takes the first job answer other than None. When none exists, the result is
            ' the enum's zero value.
            Return ExaminedJobs.Select(Function(j) j.CalculateAssignedCategorySuffixes(emailRecipient)).FirstOrDefault(Function(x) x <> EmailRecipientWithContainer.CategorySuffixType.None)
        End Function

        ''' <summary>
        ''' The inherited job and variation rules still apply first. On top of them, any request
        ''' carrying the Insert, Delete or Copy flag is refused, so only requests without those
        ''' flags can pass.
        ''' </summary>
        Private Class MasterSubJobDocumentPermissionAssister
            Inherits JobAndVariationDocumentPermissionAssister

            Public Overrides Function IsBusinessRuleCompliant(permissionAssister As Foundation.PermissionAssister) As Boolean
                If MyBase.IsBusinessRuleCompliant(permissionAssister) = False Then
                    Return False
                End If

                ' HasFlag tests each flag on its own, so a combined request that also carries
                ' other flags is still refused.
                If permissionAssister.PermissionRequest.HasFlag(PermissionRequestEnum.Insert) Then
                    Return False
                ElseIf permissionAssister.PermissionRequest.HasFlag(PermissionRequestEnum.Delete) Then
                    Return False
                ElseIf permissionAssister.PermissionRequest.HasFlag(PermissionRequestEnum.Copy) Then
                    Return False
                End If
                Return True
            End Function

        End Class

        Public Function GetDocumentContainerView() As DocumentContainerView Implements IDocumentContainerView.GetDocumentContainerView
            ' Presents this view as a single container, passing itself in both roles.
            Return DocumentContainerViewSingle.GetSingleContainerView(Me, Me)
        End Function

    End Class

    Public Class JobDocumentWrapper
        Inherits Document

        ''' <summary>
        ''' Keeps callers from building a wrapper without a job and a document, because every
        ''' forwarding member would then dereference a Nothing field.
        ''' </summary>
        Private Sub New()
        End Sub

        Public Sub New(wrappedJob As Job, wrappedDocument As Document)
            ' Both arguments are checked before either field is set, so a wrapper never exists
            ' with only one of them.
            If wrappedJob Is Nothing Then Throw New ArgumentNullException("wrappedJob", "Argument must contain a Job")
            If wrappedDocument Is Nothing Then Throw New ArgumentNullException("wrappedDocument", "Argument must contain a Document")
            m_Job = wrappedJob
            m_Document = wrappedDocument
        End Sub

        ''' <summary>
        ''' Declared WithEvents so that PropertyChanged on the inner document reaches
        ''' m_Document_PropertyChanged.
        ''' </summary>
        Private WithEvents m_Document As Document
        Private m_Job As Job

        Public Overrides ReadOnly Property DocumentID As Guid
            <DebuggerStepThrough>
            Get
                Return m_Document.DocumentID
            End Get
        End Property

        Public Overrides Property AvailableOffline As Boolean
            <DebuggerStepThrough>
            Get
                Return m_Document.AvailableOffline
            End Get
            <DebuggerStepThrough>
            Set(value As Boolean)
                m_Document.AvailableOffline = value
            End Set
        End Property

        Public Overrides Property Path As String
            <DebuggerStepThrough>
            Get
                Return m_Document.Path
            End Get
            <DebuggerStepThrough>
            Set(value As String)
                m_Document.Path = value
            End Set
        End Property

        Public Overrides ReadOnly Property FileName As String
            <DebuggerStepThrough>
            Get
                Return m_Document.FileName
            End Get
        End Property

        Public Overrides ReadOnly Property FileExtension As String
            <DebuggerStepThrough>
            Get
                Return m_Document.FileExtension
            End Get
        End Property

        Public Overrides ReadOnly Property FullPath As String
            <DebuggerStepThrough>
            Get
                Return m_Document.FullPath
            End Get
        End Property

        Public Overrides Property Description As String
            Get
                ' For example, alias "J100" and description "Plan" give "[J100 ] Plan", with a
                ' space before the closing bracket. The setter stores only the inner description,
                ' so after setting "X" the getter returns the prefixed form.
                Return "[" & m_Job.GetAlias() & " ] " & m_Document.Description
            End Get
            <DebuggerStepThrough>
            Set(value As String)
                m_Document.Description = value
            End Set
        End Property

        Public Overloads Overrides Property DocumentType(Optional raiseEvents As Boolean = True) As DocumentType
            <DebuggerStepThrough>
            Get
                ' The getter always passes True to the inner document. Only the setter forwards
                ' the caller's raiseEvents value.
                Return m_Document.DocumentType(True)
            End Get
            <DebuggerStepThrough>
            Set(value As DocumentType)
                m_Document.DocumentType(raiseEvents) = value
            End Set
        End Property

        Public Overrides ReadOnly Property DocumentTypeDescription As String
            <DebuggerStepThrough>
            Get
                ' Goes through the wrapper's own DocumentType, which reads the inner one, and
                ' returns an empty string when no type is set.
                If Me.DocumentType(True) Is Nothing Then Return String.Empty
                Return m_Document.DocumentTypeDescription
            End Get
        End Property

        Public Overrides Property SendToClient As Boolean
            <DebuggerStepThrough>
            Get
                Return m_Document.SendToClient
            End Get
            <DebuggerStepThrough>
            Set(value As Boolean)
                m_Document.SendToClient = value
            End Set
        End Property

        Public Overrides Property SendToServiceProvider As Boolean
            <DebuggerStepThrough>
            Get
                Return m_Document.SendToServiceProvider
            End Get
            <DebuggerStepThrough>
            Set(value As Boolean)
                m_Document.SendToServiceProvider = value
            End Set
        End Property

        Public Overrides Property CreationTime As Date
            <DebuggerStepThrough>
            Get
                Return m_Document.CreationTime
            End Get
            <DebuggerStepThrough>
            Set(value As Date)
                m_Document.CreationTime = value
            End Set
        End Property

        Public Overrides Property CreatedBy As String
            <DebuggerStepThrough>
            Get
                Return m_Document.CreatedBy
            End Get
            <DebuggerStepThrough>
            Set(value As String)
                m_Document.CreatedBy = value
            End Set
        End Property

        Public Overrides Property Version As Integer
            <DebuggerStepThrough>
            Get
                Return m_Document.Version
            End Get
            <DebuggerStepThrough>
            Set(value As Integer)
                m_Document.Version = value
            End Set
        End Property

        Public Overrides ReadOnly Property PreviousVersions As BusinessEntityCollection(Of DocumentHistoricFile)
            Get
                ' Hands back the inner document's history collection itself, so changes to it
                ' affect the wrapped document.
                Return m_Document.PreviousVersions
            End Get
        End Property

        Private Sub m_Document_PropertyChanged(sender As Object, e As System.ComponentModel.PropertyChangedEventArgs) Handles m_Document.PropertyChanged
            ' Looks up Document's property descriptor by the changed property's name and raises
            ' the change as the wrapper's own, with a behaviour value of zero.
            OnPropertyChanged(Foundation.BusinessEntityPropertyDescriptor.GetPropertyDescriptors(Of Document)()(e.PropertyName), CType(0, Foundation.BusinessEntityBase.PropertyChangeBehaviourEnum))
        End Sub


    End Class

    Private Class JobDocumentCollection
        Inherits DocumentCollection

        Public Sub New(linkedJob As Job)
            MyBase.New(linkedJob)
        End Sub

        Public ReadOnly Property LinkedJob As Job
            Get
                ' The job given to the constructor is passed to the base as the container, and
                ' this property reads it back as a Job.
                Return FilePathCalculatableContainer
            End Get
        End Property

        Protected Overrides Sub OnItemRemoved(item As Document)
            Dim correspondingOrderDocument As Document = Nothing
            ' For each of the job's orders, an order document with the same DocumentID is removed
            ' too. This runs before the base removal handling. TryGetValue overwrites the shared
            ' variable on every pass.
            For Each jobOrder In LinkedJob.Orders
                If jobOrder.Documents.GuidIndex.TryGetValue(item.DocumentID, correspondingOrderDocument) Then
                    jobOrder.Documents.Remove(correspondingOrderDocument)
                End If
            Next
            MyBase.OnItemRemoved(item)
        End Sub
    End Class

    Private Class DebugLoadTimer
        Implements IDisposable

        Public Sub New(typeName As String)

        End Sub

        Private Sub New()

        End Sub


        Private disposedValue As Boolean ' To detect redundant calls
        ''' <summary>
        ''' Callers can record how many records were loaded. The value stays Nothing until a caller
        ''' sets it.
        ''' </summary>
        Public Property LoadedRecords As Integer?

        ' IDisposable
        Protected Overridable Sub Dispose(disposing As Boolean)
            If Not Me.disposedValue Then
            End If
            ' Set after the check, so a second Dispose call finds it already True.
            Me.disposedValue = True
        End Sub

        Public Sub Dispose() Implements IDisposable.Dispose
            Dispose(True)
            ' Tells the runtime that no finalizer needs to run for this object.
            GC.SuppressFinalize(Me)
        End Sub
    End Class


#Region "Load Functions"


#End Region

#End Region

#Region "Custom Control Value Functions"

#End Region

#Region "Custom Document Category Functions"

#End Region

#Region "Non Work Day Calendar Implementation"

    Private Class NonWorkDayJobCalendar
        Inherits NonWorkDayWorkflowCalendar

        Public Overrides Function GetNewEvent() As NonWorkDayEvent
            ' New events are job events, so they map to the job event table and JobID column.
            Return New NonWorkDayJobEvent
        End Function

    End Class

    Public Class NonWorkDayJobEvent
        Inherits NonWorkDayEvent

        ''' <summary>
        ''' Friend, so code in this assembly creates the events, for example through GetNewEvent or
        ''' the load builder.
        ''' </summary>
        Friend Sub New()

        End Sub

        ''' <summary>
        ''' The calendar reference is stored in the JobID column as a uniqueidentifier, which ties
        ''' each event row to its job.
        ''' </summary>
        <BusinessEntityPropertyDescriptor(SqlDbType.UniqueIdentifier, DatabaseColumnName:="JobID")>
        Public Overrides Property Calendar As NonWorkDayCalendar

        Protected Overrides ReadOnly Property DatabaseTableName As String
            Get
                Return JOB_NON_WORK_DAY_EVENT_DATABASE_TABLE
            End Get
        End Property

        Public Overloads Shared Function GetLoadBuilder() As NewSqlLoadBuilder(Of NonWorkDayEvent)
            ' Starts from the base builder and then swaps the constructor and the table, so loaded
            ' rows become NonWorkDayJobEvent read from the job table. Being Shared, this version
            ' is used only when it is called through this type.
            Dim retVal As NewSqlLoadBuilder(Of NonWorkDayEvent) = NonWorkDayEvent.GetLoadBuilder()
            retVal.BusinessEntityConstructorFunction = New Func(Of NonWorkDayEvent)(Function() New NonWorkDayJobEvent)
            retVal.SqlTable = JOB_NON_WORK_DAY_EVENT_DATABASE_TABLE
            Return retVal.GetSelf
        End Function

        Protected Overrides Function GetSaveBuilder() As SqlBuilder
            Dim retVal As SqlBuilder = MyBase.GetSaveBuilder

            ' The state is read when the builder is built, not when the post-save function runs.
            ' New gives an Insert log entry and Changed gives an Update entry. Any other state
            ' adds no entry here.
            If Me.PersistenceState = IPersistenceState.PersistenceStateEnum.[New] Then
                retVal.AddPostSaveFunction(Function(connection, transaction) As Integer
                                               ' Runs after the main save and receives its
                                               ' connection and transaction.
                                               Return OfflineSyncLog.Insert(Me, OfflineSyncLog.ActionEnum.Insert, connection, transaction)
                                           End Function)
            End If

            If Me.PersistenceState = IPersistenceState.PersistenceStateEnum.Changed Then
                retVal.AddPostSaveFunction(Function(connection, transaction) As Integer
                                               Return OfflineSyncLog.Insert(Me, OfflineSyncLog.ActionEnum.Update, connection, transaction)
                                           End Function)
            End If

            Return retVal.GetSelf
        End Function

    End Class

#End Region

    Public Class SubJobCollection
        Inherits BusinessEntityCollection(Of Job)

        Public Overrides Function MoveUp(JobMovingUp As Job) As Job
            ReSort(True)
            ' Sorts first, then gives Nothing unless the list really is ascending by
            ' SubJobSequence.
            If IsSortedBySequenceAscending() = False Then Return Nothing
            ' A sequence of MinValue becomes one past the current maximum. A Nothing sequence
            ' makes the comparison Nothing, which If treats as false, so it is left unchanged.
            If JobMovingUp.SubJobSequence = Integer.MinValue Then JobMovingUp.SubJobSequence = GetNextSequenceNumber()
            Dim JobMovedDown As Job = MyBase.MoveUp(JobMovingUp)
            If JobMovedDown Is Nothing = False Then
                ' Swaps the two jobs' sequences so the stored order follows the move. For example,
                ' A=1 and B=2 with MoveUp(B) give B=1 and A=2.
                Dim temp As Integer? = JobMovingUp.SubJobSequence
                JobMovingUp.SubJobSequence = JobMovedDown.SubJobSequence
                JobMovedDown.SubJobSequence = temp
            End If
            Return JobMovedDown
        End Function

        Public Sub Resequence()
            ' Renumbers from zero in the current sequence order. For example, sequences 5, 2, 9
            ' become 1, 0, 2, and Nothing sorts before any value.
            Dim sequencedLegs As List(Of Job) = Me.OrderBy(Function(s) s.SubJobSequence).ToList
            sequencedLegs.ForEachWithIndex(Sub(s, i) s.SubJobSequence = i)
        End Sub

        Public Overrides Function MoveDown(JobMovingDown As Job) As Job
            ReSort(True)
            If IsSortedBySequenceAscending() = False Then Return Nothing
            Dim JobMovedUp As Job = MyBase.MoveDown(JobMovingDown)
            If JobMovedUp Is Nothing = False Then
                ' Unlike MoveUp, the MinValue check applies to the neighbour that moved up, not to
                ' the job moving down.
                If JobMovedUp.SubJobSequence = Integer.MinValue Then JobMovedUp.SubJobSequence = GetNextSequenceNumber()
                Dim temp As Integer? = JobMovingDown.SubJobSequence
                JobMovingDown.SubJobSequence = JobMovedUp.SubJobSequence
                JobMovedUp.SubJobSequence = temp
            End If
            Return JobMovedUp
        End Function

        Public Function IsSortedBySequenceAscending() As Boolean
            ' An empty collection counts as sorted.
            If Me.Any = False Then Return True
            ' The collection must report an ascending sort on the sequence property before the
            ' items themselves are checked.
            If IsSortedCore And SortDirectionCore = System.ComponentModel.ListSortDirection.Ascending AndAlso String.Equals(SortPropertyCore.Name, SubJobSequenceDescrpitor.Name) Then
                ' Compares each item with the one before it, reading Nothing as 0. For example, 0,
                ' 2, 2, 5 passes and 0, 3, 1 fails at index 2.
                Return Me.Select(Function(s, i) i).All(Function(index) index = 0 OrElse Me(index).SubJobSequence.GetValueOrDefault >= Me(index - 1).SubJobSequence.GetValueOrDefault)
            End If
            Return False
        End Function

        Private Function GetNextSequenceNumber() As Integer
            ' Nothing counts as 0, so sequences 0, 1 and 4 give 5.
            Return Me.Max(Function(s) s.SubJobSequence.GetValueOrDefault) + 1
        End Function

        Protected Overrides Sub InsertItem(index As Integer, item As Job)
            ' Outside loading, the insert index becomes the sequence and the whole list is then
            ' renumbered. For example, inserting at 1 into A=0, B=1 gives A=0, new=1, B=2, because
            ' the stable OrderBy keeps the new job ahead of B. During loading, stored sequences
            ' are kept.
            If item.IsLoading = False Then item.SubJobSequence = index
            MyBase.InsertItem(index, item)
            If item.IsLoading = False Then Resequence()
        End Sub

        Protected Overrides Sub OnItemRemoved(item As Job)
            MyBase.OnItemRemoved(item)
            ' Closes the gap left by the removed job, so 0, 1, 2 with the middle one removed
            ' becomes 0, 1.
            Resequence()
        End Sub

    End Class

End Class

#Region "Activities"

#Region "Distances"


#End Region

#End Region

#Region "Activity Links"


#End Region
