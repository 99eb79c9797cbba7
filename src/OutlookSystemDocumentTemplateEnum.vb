' Holds the system-code strings that choose which stored Outlook correspondence template is
' loaded, plus the cached support-email template field. It also defines a shared options object
' whose two flags read work-release settings from the domain code table. The template getters in
' this class pass these codes to LoadSystemOutlookTemplate. Options hands out one shared options
' instance.
Partial Public Class OutlookSystemDocumentTemplate
    Inherits OutlookDocumentTemplate

    Private Const CLIENT_CORRESPONDENCE_SYSTEM_CODE = "ClientCorrespondence"
    Private Const JOB_CONTACT_CORRESPONDENCE_SYSTEM_CODE = "JobContactCorrespondence"
    Private Const PRE_HANDOVER_DEFECT_WORK_RELEASE_CORRESPONDENCE_SYSTEM_CODE = "PreHandoverDefectWorkReleaseCorrespondence"
    Private Const POST_HANDOVER_DEFECT_WORK_RELEASE_CORRESPONDENCE_SYSTEM_CODE = "PostHandoverDefectWorkReleaseCorrespondence"
    ''' <summary>
    ''' Holds the same string as the pre-handover code, so anything using this constant loads the
    ''' pre-handover template.
    ''' </summary>
    Private Const NON_REPORTABLE_DEFECT_WORK_RELEASE_CORRESPONDENCE_SYSTEM_CODE = "PreHandoverDefectWorkReleaseCorrespondence"
    Private Const PRE_HANDOVER_BULK_DEFECT_WORK_RELEASE_CORRESPONDENCE_SYSTEM_CODE = "PreHandoverBulkDefectWorkReleaseCorrespondence"
    Private Const POST_HANDOVER_BULK_DEFECT_WORK_CORRESPONDENCE_RELEASE_SYSTEM_CODE = "PostHandoverBulkDefectWorkReleaseCorrespondence"
    ''' <summary>
    ''' Same string as the pre-handover bulk code, so this constant and that one select one and the
    ''' same template.
    ''' </summary>
    Private Const NON_REPORTABLE_BULK_DEFECT_WORK_CORRESPONDENCE_RELEASE_SYSTEM_CODE = "PreHandoverBulkDefectWorkReleaseCorrespondence"
    Private Const JOB_WORK_RELEASE_CORRESPONDENCE_SYSTEM_CODE = "JobWorkReleaseCorrespondence"
    ''' <summary>
    ''' Public, as are the non-reportable delay and message codes below, so code outside the class
    ''' can use these three values directly; the rest stay private to the template getters.
    ''' </summary>
    Public Const SERVICE_PROVIDER_WORK_RELEASE_CORRESPONDENCE_SYSTEM_CODE = "ServiceProviderWorkReleaseCorrespondence"
    Private Const WORK_RECHEDULE_RELEASE_CORRESPONDENCE_SYSTEM_CODE = "WorkRecheduleCorrespondence"
    Private Const SERVICE_PROVIDER_CORRESPONDENCE_SYSTEM_CODE = "ServiceProviderCorrespondence"
    Private Const SERVICE_PROVIDER_COMPLIANCE_CORRESPONDENCE_SYSTEM_CODE = "ServiceProviderComplianceCorrespondence"
    Private Const STOPPAGE_CORRESPONDENCE_SYSTEM_CODE = "StoppageCorrespondence"
    Public Const NON_REPORTABLE_DELAY_CORRESPONDENCE_SYSTEM_CODE = "NonClaimableDelayCorrespondence"
    Public Const MESSAGE_CORRESPONDENCE_SYSTEM_CODE = "MessageCorrespondence"
    ''' <summary>
    ''' Set on the first GetOscSupportEmailTemplate call and returned unchanged on every later call.
    ''' </summary>
    Private Shared s_OscSupportEmailTemplate As OutlookDocumentTemplate

    Public Class OutlookSystemDocumentTemplateOptions
        Inherits OnSiteBusinessEntityBaseOptions

        ''' <summary>
        ''' Protected Friend, so outside this assembly only derived types can construct it; Options
        ''' supplies the shared instance.
        ''' </summary>
        Protected Friend Sub New()

        End Sub

        Public ReadOnly Property AttachWorkRelease() As Boolean
            Get
                ' Reads Boolean1 of the work-release domain code; an unset value counts as False,
                ' so attaching stays off unless the code enables it.
                Return GetCode(DomainEnum.WorkRelease, WorkReleaseDomainCodesEnum.EmailAttachWorkRelease).Boolean1.GetValueOrDefault(False)
            End Get
        End Property

        Public ReadOnly Property AttachDefectWorkRelease() As Boolean
            Get
                ' Same rule as above for the defect work-release code: unset means False.
                Return GetCode(DomainEnum.WorkRelease, WorkReleaseDomainCodesEnum.EmailAttachDefectWorkRelease).Boolean1.GetValueOrDefault(False)
            End Get
        End Property

    End Class

    Public Shared Function Options() As OutlookSystemDocumentTemplateOptions
        ' A Static local is initialised once, so every call returns the same object; its
        ' properties call GetCode on each read rather than holding values.
        Static instance As New OutlookSystemDocumentTemplateOptions()
        Return instance
    End Function

End Class
