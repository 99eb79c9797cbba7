Imports FenvoRix.Foundation
Imports Microsoft.Office.Interop

<CLSCompliant(False)>
Partial Public Class Email
    Inherits Document
    ''' <summary>The processing queue is for any Email processing. It's expected that the default processing will run on a Background Worker. This queue requires processing on a STA thread to access Outlook.</summary>
    Private Shared QuickSendEmailQueueInitialiser As New Lazy(Of CsSingleProcessingQueue(Of Email)) _
        (Function() New CsSingleProcessingQueue(Of Email) With {.ProcessAction = AddressOf QuickSendEmailProcess, .IterationDelay = 500})
    ''' <summary>Processes Emails which have been queued to be sent</summary>
    Private Shared WithEvents QuickSendEmailQueue As CsSingleProcessingQueue(Of Email) = QuickSendEmailQueueInitialiser.Value
    ''' <summary>An integer used to indicate whether the Quick Send Email Queue is processing (1) or not (0)</summary>
    Private Shared QuickSendEmailIsProcessing As Integer

    ''' <summary>Processes Emails which have been queued to be Edited</summary>
    Private Shared EditEmailQueueInitialiser As New Lazy(Of CsSingleProcessingQueue(Of Email)) _
        (Function() New CsSingleProcessingQueue(Of Email) With {.ProcessAction = AddressOf EditEmailProcess})
    ''' <summary>Processes Emails which have been queued to be edited</summary>
    Private Shared WithEvents EditEmailQueue As CsSingleProcessingQueue(Of Email) = EditEmailQueueInitialiser.Value
    ''' <summary>An integer used to indicate whether the Edit Email Queue is processing (1) or not (0)</summary>
    Private Shared EditEmailIsProcessing As Integer

End Class
