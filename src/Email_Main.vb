Imports FenvoRix.Foundation
Imports Microsoft.Office.Interop

Partial Public Class Email
    ''' <summary>Raised whenever an Email is first queued.</summary>
    Public Shared Event EmailQueued As EventHandler
    ''' <summary>Raised whenever an Email is sent or fails.</summary>
    Public Shared Event EmailProcessed As EventHandler
    ''' <summary>Raised when the Email has been fully processed.</summary>
    Public Shared Event EmailProcessingComplete As EventHandler
    ''' <summary>Raised when the Email has changed it's state.</summary>
    Public Shared Event EmailStateChanged As EventHandler

    ''' <summary>Represents the current status of the Email.  For editing, it is pending, editing, sending, sent or cancelled</summary>
    Public Enum EmailStateEnum
        ''' <summary>An Email to be edited which is waiting to be processed for editing.</summary>
        Pending
        ''' <summary>An Email to be edited which is currently being processed.</summary>
        Editing
        ''' <summary>An Email to be sent which is currently send.</summary>
        Sending
        ''' <summary>An Email which has been sent OK.</summary>
        Sent
        ''' <summary>An Email which has been sent BUT failed to save documents.</summary>
        SentFailedSave
        ''' <summary>An Email which was cancelled edit.</summary>
        Cancelled
        ''' <summary>An Email which has been failed.</summary>
        Failed
    End Enum

    ''' <summary>The current status of the Email.</summary>
    Private m_EmailState As EmailStateEnum

    ''' <summary>
    ''' Null containers are filtered out. Calling with no arguments gives an empty sequence, so
    ''' nothing is saved to any container.
    ''' </summary>
    Public Sub New(ParamArray documentContainersToSaveTo() As IDocumentContainer)
        m_DocumentContainersToSaveTo = documentContainersToSaveTo.Where(Function(dc) dc IsNot Nothing)
    End Sub

    Private m_AcknowledgedAsFailed As Boolean
    Private m_HasBeenSent As Boolean
    Private m_DocumentContainersToSaveTo As IEnumerable(Of IDocumentContainer)

    ''' <summary>An integer used to ensure the Email Processing Complete event is raised once at a time.</summary>
    Private Shared EmailProcessingCompleteLock As Integer

    ''' <summary>The unique identifier for the specific email.</summary>
    Private m_Identifier As String
    Public Property Identifier As String
        Get
            ' Return the Identifier, creating it if necessary.
            If m_Identifier.IsNullOrEmpty Then
                ' The Guid is made on first read and then kept until the setter replaces it.
                m_Identifier = Guid.NewGuid.ToString
            End If
            Return m_Identifier
        End Get
        Set(value As String)
            If String.Equals(m_Identifier, value) = False Then
                m_Identifier = value
            End If
        End Set
    End Property


    ''' <summary>The status of the Email.</summary>
    Public Property EmailState As EmailStateEnum
        Get
            EmailState = m_EmailState
        End Get
        Set(value As EmailStateEnum)
            ' Assigning the current state again raises no EmailStateChanged.
            If value <> m_EmailState Then
                m_EmailState = value
                OnEmailStateChanged()
            End If
        End Set
    End Property

    Public ReadOnly Property Attachments As New List(Of String)

    Public ReadOnly Property AttachmentsToClean As CsBindingList(Of Document.AttachingDocument)
        Get
            Static cleanList As CsBindingList(Of Document.AttachingDocument)
            ' A Static local in an instance property is kept per Email. CompareExchange lets only
            ' one thread install the list, and only that thread attaches the handler, so each
            ' inserted item is counted exactly once.
            If cleanList Is Nothing AndAlso Threading.Interlocked.CompareExchange(cleanList, New CsBindingList(Of Document.AttachingDocument), Nothing) Is Nothing Then
                ' Every inserted attachment bumps its temporary-file deletion counter.
                ' TryCleanAttachmentsToClean makes the matching decrement.
                AddHandler cleanList.ItemInserted, Sub(ad) ad.IncrementTemporaryFileDeletionCounter()
            End If
            Return cleanList
        End Get
    End Property

    ''' <summary>The recipients the Email is To</summary>
    Public ReadOnly Property ToRecipients As New List(Of String)
    ''' <summary>The recipients the Email is CC</summary>
    Public ReadOnly Property CCRecipients As New List(Of String)
    ''' <summary>The recipients the Email is BCC</summary>
    Public ReadOnly Property BCCRecipients As New List(Of String)

    Public ReadOnly Property RecipientsDisplay() As String
        Get
            ' Union removes addresses repeated across To, CC and BCC, so each one is shown once.
            Return (ToRecipients.Union(CCRecipients).Union(BCCRecipients)).ToCommaSeperatedString(Function(r) r)
        End Get
    End Property

    ''' <summary>All the Emails currently in the Queue/s.</summary>
    ''' <remarks>As items can only be added once, Queues cannot be used.</remarks>
    Public Shared ReadOnly Property AllQueuedEmails As New Concurrent.ConcurrentBag(Of Email)

    Private _EmailSubject As String
    Public Property EmailSubject() As String
        Get
            Return _EmailSubject
        End Get
        Set(ByVal value As String)
            _EmailSubject = value
        End Set
    End Property

    Public ReadOnly Property LogFileStringOutput() As String
        Get
            Dim sb As New Text.StringBuilder
            ' The subject part shows Description, not EmailSubject.
            sb.Append("[Subject - " & Description & "][Recipients - " & RecipientsDisplay & "]")
            Return sb.ToString()
        End Get
    End Property

    ''' <summary>
    ''' Used when sending an email to see if the email was created based on a non-existant template i.e. blank
    ''' </summary>
    Private _CreatedUsingBlankTemplate As Boolean
    Public Property CreatedUsingBlankTemplate() As Boolean
        Get
            Return _CreatedUsingBlankTemplate
        End Get
        Set(ByVal value As Boolean)
            _CreatedUsingBlankTemplate = value
        End Set
    End Property

    Private _OutlookItemType As Outlook.OlItemType
    Public Property OutlookItemType() As Outlook.OlItemType
        Get
            Return _OutlookItemType
        End Get
        Set(ByVal value As Outlook.OlItemType)
            _OutlookItemType = value
        End Set
    End Property

    Private _GenerationOptions As OutlookDocumentTemplateGenerationOptions
    Public Property GenerationOptions() As OutlookDocumentTemplateGenerationOptions
        Get
            Return _GenerationOptions
        End Get
        Set(ByVal value As OutlookDocumentTemplateGenerationOptions)
            _GenerationOptions = value
        End Set
    End Property


    ''' <summary>Provides General housekeeping activities such as deleting the Email SourceFullPath files from the OnSiteTemp directory</summary>
    ''' <remarks>The traditional method of quitting OnSite worked ok, but if The user was quick offer invoking save, the save was becoming locked.
    ''' Instead, the main form will now accept being closed. Once close has concluded, the system will ensure all saving and sending has completed.
    ''' If not, it will create the main form and then try to close again. This repeats until all Queues are complete i.e. both Editing
    ''' and Quick Send are complete.</remarks>
    Public Shared Sub CleanUpTemporaryFiles()
        ' Remove the Temporary Files of all queued Emails.
        For Each email As Email In AllQueuedEmails
            ' The path is read before the attachments are cleaned.
            Dim emailSourceFullPath As String = email.SourceFullPath
            email.TryCleanAttachmentsToClean()

            ' A failed delete is logged as a warning and the loop moves on to the next email.
            Try
                ' Try to delete the Email's Source file.
                If Not String.IsNullOrEmpty(emailSourceFullPath) Then
                    If IO.File.Exists(emailSourceFullPath) Then
                        IO.File.Delete(emailSourceFullPath)
                    Else
                        LogFile.EnterInformation("Email.CleanUpTemporaryFiles", _
                                                 String.Format("Temporary Message File '{0}' cannot be found.", emailSourceFullPath))
                    End If
                End If
            Catch ex As Exception
                LogFile.EnterWarning("Email.CleanUpTemporaryFiles", ex.Message)
            End Try
        Next

    End Sub

#Region " Background Process and Abandon "

    ''' <summary>Peforms the requested abandon action for the Queue (retry max, etc)</summary>
    Public Shared Sub AbortEmailProcessingQueues()

        If QuickSendEmailQueue IsNot Nothing Then QuickSendEmailQueue.AbortProcessing()
        If EditEmailQueue IsNot Nothing Then EditEmailQueue.AbortProcessing()

    End Sub

#End Region

    ''' <summary>Only writes a new Guid if SourcePath is Nothing or empty</summary>
    Public Sub GenerateFullSourcePath()
        ' Only write a new Guid path if the current is Nothing or Empty
        If String.IsNullOrEmpty(SourceFullPath) Then SourceFullPath = IO.Path.Combine(Document.GetDocImportTemporaryDirectory.FullName, _
                                                                                      (Guid.NewGuid.ToString.Replace("-", String.Empty) & ".msg"))
    End Sub

#Region " Event Raisers "

    Private Sub OnEmailQueued()
        ' Raise the event that the Email is queued.
        If EmailQueuedEvent IsNot Nothing Then
            RaiseEvent EmailQueued(Me, EventArgs.Empty)
        End If
    End Sub

    Private Sub OnEmailProcessed()
        ' Raise the event that the Email is processed.
        If EmailProcessedEvent IsNot Nothing Then
            RaiseEvent EmailProcessed(Me, EventArgs.Empty)
        End If
    End Sub

    Private Sub OnEmailStateChanged()
        ' Raise the event that the Email state has changed.
        If EmailStateChangedEvent IsNot Nothing Then
            RaiseEvent EmailStateChanged(Me, EventArgs.Empty)
        End If
    End Sub

    Private Shared Sub OnEmailProcessingComplete()
        ' Raise the event that the Email has been processed if changes are actually saved.
        If EmailProcessingCompleteEvent IsNot Nothing Then
            ' The sender is Nothing because this shared event covers all queued emails, not one
            ' email.
            RaiseEvent EmailProcessingComplete(Nothing, EventArgs.Empty)
        End If
    End Sub

#End Region

    Private Sub TryCleanAttachmentsToClean()

        ' The ToList snapshot is decremented item by item before the clear, pairing each increment
        ' made on insert. Because the list is then empty, a second call decrements nothing.
        CType(AttachmentsToClean, Collections.Generic.ICollection(Of Document.AttachingDocument)) _
            .ToList.ForEach(Sub(ac) ac.DecrementTemporaryFileDeletionCounter())
        CType(AttachmentsToClean, Collections.Generic.ICollection(Of Document.AttachingDocument)).Clear()
    End Sub

#Region " Add Recipients And Attachments And Update UI Properties From Mail Item"

    Private Function GenerateNewMailItemForEmail(ByVal outlookApp As Outlook.Application) As OutlookObjectWrapper

        Dim mailItem As OutlookObjectWrapper = Nothing

        If CreatedUsingBlankTemplate = True Then
            mailItem = OutlookObjectWrapper.GetNewOutlookDocumentTemplateGenerationHelper( _
                       outlookApp.CreateItem(OutlookItemType))

            mailItem.SetSendAccountToDefault(outlookApp)

            Using outlookInspector As ComWrapper.ComWrapper(Of Outlook.Inspector) = ComWrapper.Wrap(mailItem.GetInspector, Nothing)
                ' FinalizeDocument is applied while the inspector is open, and the Close with
                ' olSave stores the result on the item.
                mailItem.FinalizeDocument(GenerationOptions)
                outlookInspector.WrappedObject.Close(Outlook.OlInspectorClose.olSave)
            End Using
        Else
            ' OnSite used to create a Message Template for each Document Container and Document Type. 
            ' Now we know if the Container has a specific template, we instead store the path to said template and 
            ' use that, else use the default Message Template generated for each Outlook Item Type.

            Dim hasSourceFullPath As Boolean = Not String.IsNullOrEmpty(SourceFullPath)
            ' With no blank template and no existing template file, mailItem stays Nothing and is
            ' returned as such. When a path was set but the file is missing,
            ' EmailTemporaryFileNotFound is raised first.
            If hasSourceFullPath AndAlso IO.File.Exists(SourceFullPath) Then
                ' Note: The source path is blank, then OnSite uses the default OntSite template for creating a new item.
                mailItem = OutlookObjectWrapper.GetNewOutlookDocumentTemplateGenerationHelper( _
                    outlookApp.CreateItemFromTemplate(SourceFullPath))

                mailItem.SetSendAccountToDefault(outlookApp)

                ' CreateItemFromTemplate loses any Special Formatting stored in Outlook Categories. 
                ' The custom properties fo Outlook are though (Used for display and populating of dropdown formatting list).
                ' Special Formatting needs to be set from the saved Categories.

                Dim spf As String = mailItem.SpecialFormattingText
                Using outlookInspector As ComWrapper.ComWrapper(Of Outlook.Inspector) = ComWrapper.Wrap(mailItem.GetInspector, Nothing)
                    mailItem.SpecialFormattingText = spf
                    outlookInspector.WrappedObject.Close(Outlook.OlInspectorClose.olSave)
                End Using
            ElseIf hasSourceFullPath Then
                OnEmailTemporaryFileNotFound()
            End If
        End If
        Return mailItem
    End Function

    Private Sub AddRecipientsAndAttachmentsToMailItem(ByVal mailItem As OutlookObjectWrapper)

        ' Attach Recipients.
        mailItem.ToRecipients = String.Join(";", ToRecipients.Union({If(String.IsNullOrEmpty(mailItem.ToRecipients), Nothing, mailItem.ToRecipients)}) _
                                                             .Where(Function(s) Not String.IsNullOrWhiteSpace(s)))
        mailItem.CcRecipients = String.Join(";", CCRecipients.Union({If(String.IsNullOrEmpty(mailItem.CcRecipients), Nothing, mailItem.CcRecipients)}) _
                                                             .Where(Function(s) Not String.IsNullOrWhiteSpace(s)))
        mailItem.BccRecipients = String.Join(";", BCCRecipients.Union({If(String.IsNullOrEmpty(mailItem.BccRecipients), Nothing, mailItem.BccRecipients)}) _
                                                               .Where(Function(s) Not String.IsNullOrWhiteSpace(s)))

        ' Attach Attachments.
        Using mailItemAttachments As ComWrapper.ComWrapper(Of Outlook.Attachments) = ComWrapper.Wrap(mailItem.AttachmentCollection, Nothing)
            ' Null paths are skipped. Each Attachment returned by Add is wrapped only so it is
            ' released straight away.
            For Each attachmentPath As String In Me.Attachments.Where(Function(a) a IsNot Nothing)
                ' Attach the Attachment on the mailItem.
                Using attachmentItem As ComWrapper.ComWrapper(Of Outlook.Attachment) _
                    = ComWrapper.Wrap(mailItemAttachments.WrappedObject.Add(attachmentPath,
                                                                            Type.Missing,
                                                                            Type.Missing,
                                                                            Type.Missing), Nothing)
                End Using
            Next
        End Using

    End Sub

    Private Sub UpdateUIPropertiesFromMailItem(ByVal mailItemToCopy As OutlookObjectWrapper)
        ' Update the UI Properties from the Mail Item for the Object created by the GenerateEmailForwardWithDocuments() call.
        Description = mailItemToCopy.Subject

        ' The lists are rebuilt from the mail item, so any recipients added earlier are replaced.
        ToRecipients.Clear()
        CCRecipients.Clear()
        BCCRecipients.Clear()

        Using mailItemToCopyRecipients As ComWrapper.ComWrapper(Of Outlook.Recipients) _
            = ComWrapper.Wrap(mailItemToCopy.GetRecipients, Nothing)
            ' Outlook collections are indexed from 1, so the loop runs from 1 to Count inclusive.
            For i As Integer = 1 To mailItemToCopyRecipients.WrappedObject.Count
                Using mailItemToCopyRecipient As ComWrapper.ComWrapper(Of Outlook.Recipient) _
                    = ComWrapper.Wrap(mailItemToCopyRecipients.WrappedObject(i), Nothing)

                    ' Recipient types other than To, CC and BCC are not copied.
                    Select Case mailItemToCopyRecipient.WrappedObject.Type

                        Case Outlook.OlMailRecipientType.olTo
                            ToRecipients.Add(mailItemToCopyRecipient.WrappedObject.Address)

                        Case Outlook.OlMailRecipientType.olCC
                            CCRecipients.Add(mailItemToCopyRecipient.WrappedObject.Address)

                        Case Outlook.OlMailRecipientType.olBCC
                            BCCRecipients.Add(mailItemToCopyRecipient.WrappedObject.Address)

                    End Select
                End Using
            Next
        End Using

    End Sub

#End Region

#Region " Generate "

    ''' <summary>Makes the Outlook item for the Email and sends it straight away (quick send) or shows it for editing. A sent Email is then saved to its Document Containers.</summary>
    Private Sub GenerateEmail(ByVal quickSend As Boolean)
        Try
            Using outlookApp = MsOffice.GetOutlookApplicationInstance.Wrap
                Using mailItem As OutlookObjectWrapper = GenerateNewMailItemForEmail(outlookApp.WrappedObject)
                    ' No item could be made, e.g. its temporary file is missing.
                    If mailItem Is Nothing Then
                        EmailState = EmailStateEnum.Failed
                        Return
                    End If
                    AddRecipientsAndAttachmentsToMailItem(mailItem)
                    If quickSend Then
                        SaveMailItemBeforeSend(mailItem)
                        mailItem.Send()
                        m_HasBeenSent = True
                    Else
                        ' The item stays open until the user sends or closes it; the send event keeps a copy first.
                        Dim sendHandler As EventHandler(Of ComponentModel.CancelEventArgs) = Sub(sender, e)
                                                                                                  SaveMailItemBeforeSend(mailItem)
                                                                                                  m_HasBeenSent = True
                                                                                              End Sub
                        AddHandler mailItem.OutlookDocumentSend, sendHandler
                        mailItem.Display(True)
                        RemoveHandler mailItem.OutlookDocumentSend, sendHandler
                    End If
                End Using
            End Using
        Finally
            TryCleanAttachmentsToClean()
        End Try

        If m_HasBeenSent Then
            If quickSend Then EmailState = EmailStateEnum.Sent
            TrySaveEmailToDocumentContainers(m_DocumentContainersToSaveTo)
        End If
    End Sub

    ''' <summary>Takes the subject and recipients back from the item, marks it with the Identifier and saves it as the Email's .msg file.</summary>
    Private Sub SaveMailItemBeforeSend(ByVal mailItem As OutlookObjectWrapper)
        UpdateUIPropertiesFromMailItem(mailItem)
        mailItem.InsertIdentifier(Identifier)
        mailItem.FinalizeItemSentEvent(GenerationOptions)
        GenerateFullSourcePath()
        mailItem.SaveAs(SourceFullPath, Outlook.OlSaveAsType.olMSG)
    End Sub

#End Region

#Region " Quick Send "

    Public Sub QueueForQuickSend()
        ' Add the Email to all Queued Emails if not there already.
        If Not (AllQueuedEmails.Contains(Me)) Then AllQueuedEmails.Add(Me)

        ' Mark the Email as not acknowledged.
        Me.m_AcknowledgedAsFailed = False

        ' Queue the Email so that it's processed.
        QuickSendEmailQueueInitialiser.Value.Enqueue(Me)

    End Sub

    Private Shared Sub QuickSendEmailProcess(ByVal email As Email)

        ' Pending is set on queuing, and processing moves the email to Sending before generation
        ' starts.
        email.EmailState = EmailStateEnum.Sending
        email.GenerateEmail(True)

    End Sub

#End Region

#Region " Edit "

    ''' <summary>Raised when the Email's temporary file cannot be found.</summary>
    Public Shared Event EmailTemporaryFileNotFound As EventHandler

    Private Sub OnEmailTemporaryFileNotFound()

        If EmailTemporaryFileNotFoundEvent IsNot Nothing Then
            RaiseEvent EmailTemporaryFileNotFound(Me, EventArgs.Empty)
        End If

    End Sub

    Public Sub QueueForEditing()
        ' Add the Email to all Queued Emails if not there already.
        If Not (AllQueuedEmails.Contains(Me)) Then AllQueuedEmails.Add(Me)

        ' Mark the Email as not acknowledged.
        Me.m_AcknowledgedAsFailed = False

        ' Queue the Email so that it's processed.
        EditEmailQueueInitialiser.Value.Enqueue(Me)

    End Sub

    Private Shared Sub EditEmailProcess(ByVal email As Email)

        email.EmailState = EmailStateEnum.Editing
        email.GenerateEmail(False)

        ' This only runs if GenerateEmail left the state at Editing. A state it set itself, such
        ' as Failed or SentFailedSave, is kept.
        If email.EmailState = EmailStateEnum.Editing Then
            ' Note: if Edit Mail closes without saving the item then need to delete the 
            '       temp file created by CreateItemFromTemplate.

            If email.m_HasBeenSent Then
                email.EmailState = EmailStateEnum.Sent
            Else
                ' Cancelled the save.
                email.EmailState = EmailStateEnum.Cancelled
            End If
        End If

    End Sub

#End Region

#Region " Process Created Email "

    Private Shared ReadOnly Property UnsavedEmailDocuments As CsThreadBatchProcessor(Of Tuple(Of Email, IDocumentContainer))
        Get
            Static processor As CsThreadBatchProcessor(Of Tuple(Of Email, IDocumentContainer)) = Nothing
            ' Same single-creation pattern as AttachmentsToClean: only the thread that installs
            ' the processor attaches the failure handler.
            If processor Is Nothing AndAlso Threading.Interlocked.CompareExchange(processor, New CsThreadBatchProcessor(Of Tuple(Of Email, IDocumentContainer))(AddressOf CreatedEmailProcessAction), Nothing) Is Nothing Then
                AddHandler processor.QueuedItemFailedRemoved, AddressOf UnsavedEmailDocument_ItemFailedRemovedHandler
            End If
            Return processor
        End Get
    End Property

    ''' <summary>Peforms the requested abandon action for the Queue (retry max, etc)</summary>
    Public Shared Sub AbortUnsavedEmailDocuments(ByVal tryProcessingRemainingItems As Boolean)

        UnsavedEmailDocuments.AbortProcessing(tryProcessingRemainingItems)

    End Sub

    ''' <summary>Saves the Email to it's specified Container</summary>
    ''' <remarks>Including this function in the Email Class as the Document Queue Class is a lower level Object than the Email and can not contain such functionality</remarks>
    Private Shared Function CreatedEmailProcessAction(ByVal emailAndDocumentContainer As Tuple(Of Email, IDocumentContainer)) As Boolean

        ' A container qualifies only if it is a BusinessEntityBase with a non-zero
        ' PersistenceState. Returning False performs no save for this item.
        If Not emailAndDocumentContainer.Item1.DocumentContainerCanBeSavedTo(emailAndDocumentContainer.Item2) Then
            ' Delay trying to Save the Email until the EditDocument_DocumentContainerSaved event has been called for each Document Container.
            Return False
        Else
            Using sqlConn As SqlClient.SqlConnection = Connectivity.GetSqlConnection()
                sqlConn.Open()
                ' Each email/container pair is saved in its own transaction. Disposing the
                ' transaction without Commit rolls the save back.
                Using sqlTrans As SqlClient.SqlTransaction = sqlConn.BeginTransaction
                    ' Save the Email to the specified saved Document Container specified.
                    emailAndDocumentContainer.Item1.SaveEmailToDocumentContainer(emailAndDocumentContainer.Item2, sqlConn, sqlTrans)
                    ' Commit the changes.
                    sqlTrans.Commit()
                End Using
            End Using
            Return True
        End If

    End Function

    Private Sub SaveEmailToDocumentContainer(ByVal documentContainerToSaveTo As IDocumentContainer, ByVal sqlConn As SqlClient.SqlConnection, Optional ByVal sqlTrans As SqlClient.SqlTransaction = Nothing)
        ' Save the Document to the Database for the documentContainerToSaveTo Object.
        Me.SaveDocument(documentContainerToSaveTo, sqlConn, sqlTrans)
    End Sub

    Private Function DocumentContainerCanBeSavedTo(ByVal documentContainerToSaveTo As IDocumentContainer) As Boolean
        Dim documentContainerBusinessEntity As BusinessEntityBase = TryCast(documentContainerToSaveTo, BusinessEntityBase)
        ' Containers that are not BusinessEntityBase never qualify, so they are always deferred to
        ' the batch processor.
        Return documentContainerBusinessEntity IsNot Nothing AndAlso documentContainerBusinessEntity.PersistenceState <> 0
    End Function

    Private Sub TrySaveEmailToDocumentContainers(ByVal documentContainersToSaveTo As IEnumerable(Of IDocumentContainer))
        ' Save the Email to each Document Container (Order, Person, PersonOrder, Organisation or OnSiteLogEntry) if possible. Otherwise add it to the Unsaved Email Documents Processor
        ' to be processed once the Document Container has been saved. The way the OnSiteLogEntry, and now also the PersonOrder are handled is unique in that there isn't an
        ' 'Edit Order Info for SIO Screen' which opens when an Order is created... So the OnSiteLogEntry ReadOnly Property in OnSiteLogCollection Class jumps in and saves any
        ' transactions as required. Also there is an outside chance the PersonOrder has never had EndSaveEntity() called... Once all the above have OnSiteLogEntry_DocumentContainerSaved
        ' Raised, it will have HadPreviousLogEntryAccessed set to True, and can then check for and save the Email Documents if there are any.

        If documentContainersToSaveTo IsNot Nothing AndAlso documentContainersToSaveTo.Any Then
            Try
                ' This code makes sure these properties are set before being used.
                ' Re-calculate the documents path.
                Path = CalculatePath(Me, m_DocumentContainersToSaveTo.First, Nothing)
                CalculateFileLastWriteTimeUtcCache()

                Dim unsavedDocumentContainers As New List(Of IDocumentContainer)
                Using sqlConn As SqlClient.SqlConnection = Connectivity.GetSqlConnection()
                    sqlConn.Open()
                    Dim beginEndLoggingForEachSave As Boolean = False
                    Using sqlTrans As SqlClient.SqlTransaction = sqlConn.BeginTransaction
                        ' Distinct stops a container passed twice from getting the email saved to
                        ' it twice. Null containers are skipped.
                        For Each documentContainer As IDocumentContainer In documentContainersToSaveTo.Distinct.Where(Function(dc) dc IsNot Nothing)
                            documentContainer.EnsureDocumentsAreLateLoaded(sqlConn, sqlTrans)
                            SafeInvoke(Sub()
                                           ' Note: If the current screen that handles the document containers is not loaded i.e. up the stack then add the document.
                                           '       If the current screen is loaded, then it'll manage loading the Attachment (eg. Order Edit Header Attachment datagrid).
                                           documentContainer.Documents.AddFromDataBase(Me)
                                       End Sub, False)

                            ' Containers that cannot be saved to yet are collected rather than
                            ' saved. They are handed to the batch processor only after this
                            ' transaction commits.
                            If DocumentContainerCanBeSavedTo(documentContainer) Then
                                SaveEmailToDocumentContainer(documentContainer, sqlConn, sqlTrans)
                                beginEndLoggingForEachSave = True
                            Else
                                unsavedDocumentContainers.Add(documentContainer)
                            End If
                        Next
                        ' Commit the changes.
                        sqlTrans.Commit()

                        ' EndSaveEntity is called only when at least one container was saved, and
                        ' only after the commit.
                        If beginEndLoggingForEachSave Then EndSaveEntity()
                    End Using
                End Using

                For Each unsavedDocumentContainer As IDocumentContainer In unsavedDocumentContainers
                    ' Remember to add the Email to the Email Waiting to Add Email into Database Processing Queue which should fire when the Document Collection of each
                    ' the current documentContainer, is it's DocumentContainer_SaveChanged event.
                    UnsavedEmailDocuments.AddItemToProcess(New Tuple(Of Email, IDocumentContainer)(Me, unsavedDocumentContainer))
                Next
                ' The containers are cleared only when every step above succeeded. On an exception
                ' they stay set.
                m_DocumentContainersToSaveTo = Nothing
            Catch ex As Exception
                LogFile.EnterException("Email.TrySaveEmailToDocumentContainers", ex, "Failed to send Email: " & LogFileStringOutput)
                ' Any exception in the block, including from Commit, leaves the email Sent but
                ' unsaved. No deferred containers are queued in that case, because queuing happens
                ' after the commit.
                EmailState = EmailStateEnum.SentFailedSave
            End Try
        End If
    End Sub

    Private Shared Sub UnsavedEmailDocument_ItemFailedRemovedHandler(sender As Object, e As QueueItemFailedRemoved(Of Tuple(Of Email, IDocumentContainer)))
        ' An item the processor drops as failed marks its email Sent but not saved.
        e.Item.Item1.EmailState = EmailStateEnum.SentFailedSave
    End Sub

    Private Overloads Function SaveDocument(ByVal documentContainer As IDocumentContainer, ByVal sqlConn As SqlClient.SqlConnection, Optional ByVal sqlTrans As SqlClient.SqlTransaction = Nothing) As Integer
        ' The result adds the counts returned by the document save and by the reference save.
        Return Me.SaveDocument(sqlConn, sqlTrans) + Me.SaveCreatedReference(documentContainer, sqlConn, sqlTrans)
    End Function

#End Region

#Region " Email Queues "

#Region " Event Handlers "

    Private Shared Sub EmailQueue_ItemQueued(ByVal sender As Object, e As QueuedItemEventArgs(Of Email)) Handles QuickSendEmailQueue.ItemQueued, EditEmailQueue.ItemQueued
        ' Every enqueue resets the email to Pending, including an email re-queued after failing.
        e.Item.EmailState = EmailStateEnum.Pending

        If sender Is EditEmailQueue Then
            Threading.Interlocked.Exchange(EditEmailIsProcessing, 1)
        ElseIf sender Is QuickSendEmailQueue Then
            Threading.Interlocked.Exchange(QuickSendEmailIsProcessing, 1)
        End If

        e.Item.OnEmailQueued()
    End Sub

    Private Shared Sub EmailQueue_QueuedItemFailed(ByVal sender As Object, e As QueuedItemFailedEventArgs(Of Email)) Handles QuickSendEmailQueue.QueuedItemFailed, EditEmailQueue.QueuedItemFailed
        ' The state is set before EmailProcessed is raised, so EmailProcessed fires for failures
        ' as well as successes.
        e.Item.EmailState = EmailStateEnum.Failed
        e.Item.OnEmailProcessed()
    End Sub

    ''' <summary>Fired when the Item has been processed.</summary>
    ''' <remarks>The event is raised on the UI thread which was originally specified. Therefore, cannot also access underlying values on different threads.</remarks>
    Private Shared Sub EmailQueue_QueuedItemProcessed(ByVal sender As Object, e As QueuedItemEventArgs(Of Email)) Handles QuickSendEmailQueue.QueuedItemProcessed, EditEmailQueue.QueuedItemProcessed
        e.Item.OnEmailProcessed()
    End Sub

    Private Shared Sub EmailQueue_ProcessingComplete(ByVal sender As Object, e As ProcessingCompleteEventArgs) Handles QuickSendEmailQueue.ProcessingComplete, EditEmailQueue.ProcessingComplete

        ' The event is raised on the UI thread which was originally specified.
        ' Therefore, cannot also access underlying values on different threads.

        If sender Is EditEmailQueue Then
            ' Each queue clears only its own flag. The flag was set back to 1 by every ItemQueued
            ' on that queue.
            Threading.Interlocked.Exchange(EditEmailIsProcessing, 0)
        ElseIf sender Is QuickSendEmailQueue Then
            Threading.Interlocked.Exchange(QuickSendEmailIsProcessing, 0)
        End If

        ' The completion event fires only when both queues have cleared their flags. One queue
        ' finishing while the other still runs raises nothing.
        If (EditEmailIsProcessing = 0) And (QuickSendEmailIsProcessing = 0) Then
            ' Only the caller that swaps the lock from 0 to 1 raises the event. A concurrent
            ' caller skips raising rather than waiting, and the lock is released once the handlers
            ' return.
            If Threading.Interlocked.CompareExchange(EmailProcessingCompleteLock, 1, 0) = 0 Then
                OnEmailProcessingComplete()
                Threading.Interlocked.Exchange(EmailProcessingCompleteLock, 0)
            End If
        End If

    End Sub

#End Region

#End Region
End Class
