#Region " Imports "

Imports FenvoRix.Foundation

#End Region

Partial Public Class Email
    ''' <summary>Queues all Emails, whether with Status = Failed, or just the ones not yet processed.</summary>
    Public Shared Sub LogAllEmails()
        Dim sentOkEmails As List(Of Email) = AllQueuedEmails.Where(Function(e) e.EmailState = EmailStateEnum.Sent).ToList
        Dim sentFailedSave As List(Of Email) = AllQueuedEmails.Where(Function(e) e.EmailState = EmailStateEnum.SentFailedSave).ToList
        Dim failedEmails As List(Of Email) = AllQueuedEmails.Where(Function(e) e.EmailState = EmailStateEnum.Failed).ToList
        ' Everything not Sent, SentFailedSave or Failed counts as unsent, so Pending, Editing,
        ' Sending and Cancelled emails all log under "Unsent Emails". Except also drops duplicate
        ' entries.
        Dim unsentEmails As List(Of Email) = AllQueuedEmails.Except(sentOkEmails).Except(failedEmails).Except(sentFailedSave).ToList

        Dim LogAnEmailList As Action(Of String, List(Of Email)) = _
            Sub(emailType As String,
                listOfEmails As List(Of Email))

                ' An empty list writes nothing, not even the count line or the blank line.
                If listOfEmails.Any Then
                    LogFile.EnterTrace("Email.LogAllEmails", _
                                       listOfEmails.Count.ToString & " " & emailType)
                    For Each Email As Email In listOfEmails
                        LogFile.EnterTrace("Email.LogAllEmails", Email.LogFileStringOutput)
                    Next
                    LogFile.EnterBlankLine()
                End If
            End Sub
        LogAnEmailList("Sent Emails", sentOkEmails)
        LogAnEmailList("Sent Emails failed to save in OnSite", sentFailedSave)
        LogAnEmailList("Failed Emails", failedEmails)
        LogAnEmailList("Unsent Emails", unsentEmails)
    End Sub

    ''' <summary>Returns True if the Email Queues are still processing</summary>
    Public Shared Function AreEmailQueuesStillProcessing() As Boolean

        ' Returns True if the Quick Send or Email Queues are still processing.

        AreEmailQueuesStillProcessing = (EditEmailIsProcessing = 1) Or (QuickSendEmailIsProcessing = 1)

    End Function

    ''' <summary>Returns the Failed Emails which have not yet been acknowledged, and marks them as acknowledged.</summary>
    Public Shared Function GetNewFailedEmails() As List(Of Email)
        Dim newFailedEmails As List(Of Email) = AllQueuedEmails.Where(Function(e) e.EmailState = EmailStateEnum.Failed And Not e.m_AcknowledgedAsFailed).ToList
        Dim emailsToAcknowledge As List(Of Email) = newFailedEmails
        ' Marking them here means a later call skips them. Re-queuing resets the flag, so an email
        ' that is queued again and fails again is returned once more.
        emailsToAcknowledge.ForEach(Sub(e) e.m_AcknowledgedAsFailed = True)
        Return newFailedEmails
    End Function
End Class
