' Pairs a job order with a document and exposes read-only values drawn from both: the job's
' contract number, the document description and the service type description. The constructor sets
' both references. Each derived getter follows them again on every call, so a null job order, job,
' service type or document makes that getter throw.
Imports FenvoRix.Foundation

Public Class JobOrderDocument
    Inherits OnSiteBusinessEntityBase

    ''' <summary>
    ''' Descriptor built from a lambda over ServiceTypeDescription, the only property here marked
    ''' with the descriptor attribute.
    ''' </summary>
    Public Shared ServiceTypeDescriptionDescriptor As BusinessEntityPropertyDescriptor =
        BusinessEntityPropertyDescriptor.GetPropertyDescriptor(Of JobOrderDocument, String)(Function(x) x.ServiceTypeDescription)

    Public Sub New(jobOrder As JobOrder, document As Document)
        Me.JobOrder = jobOrder
        Me.Document = document
    End Sub

    Public ReadOnly Property JobContractNumber() As String
        Get
            Return JobOrder.Job.ContractNo
        End Get
    End Property

    Private m_JobOrder As JobOrder

    Public Property JobOrder() As JobOrder
        Get
            Return m_JobOrder
        End Get
        Set(value As JobOrder)
            m_JobOrder = value
        End Set
    End Property

    Private m_Document As Document

    Public Property Document() As Document
        Get
            Return m_Document
        End Get
        Set(value As Document)
            m_Document = value
        End Set
    End Property

    Public ReadOnly Property DocumentDescription As String
        Get
            Return Document.Description
        End Get
    End Property

    <BusinessEntityPropertyDescriptor>
    Public ReadOnly Property ServiceTypeDescription As String
        Get
            Return JobOrder.ServiceType.Description
        End Get
    End Property
End Class
