' Provides shared persistence and validation for an entity that links a referenced Service to a
' revenue percentage and a sequence number. Setters store a new value only when it differs,
' validate where needed, and then raise a change notification through a shared descriptor.
' GetSaveBuilder writes the three values as columns, while GetLoadBuilder fills the backing fields
' straight from database rows and resolves service keys against a caller-supplied list. A lazily
' cached sorting supporter orders instances by Sequence ascending.
Option Explicit On
Option Infer Off
Option Strict On

Imports System.Runtime.CompilerServices
Imports System.Threading
Imports FenvoRix.Foundation

Public Class ExecutiveWorkflowRevenueServiceBase
    Inherits OnSiteBusinessEntityBaseWithSavePattern

#Region "Definitions"

    ''' <summary>
    ''' Descriptors are resolved once from property lambdas and are reused by the setters, the save
    ''' builder and the load builder, so each column is named in one place.
    ''' </summary>
    Public Shared ReadOnly ReferencedServiceDescriptor As BusinessEntityPropertyDescriptor = BusinessEntityPropertyDescriptor.GetPropertyDescriptor(Of ExecutiveWorkflowRevenueService, Service)(Function(x As ExecutiveWorkflowRevenueService) x.ReferencedService)
    Public Shared ReadOnly RevenuePercentageDescriptor As BusinessEntityPropertyDescriptor = BusinessEntityPropertyDescriptor.GetPropertyDescriptor(Of ExecutiveWorkflowRevenueService, Decimal)(Function(x) x.RevenuePercentage)
    Public Shared ReadOnly SequenceDescriptor As BusinessEntityPropertyDescriptor = BusinessEntityPropertyDescriptor.GetPropertyDescriptor(Of ExecutiveWorkflowRevenueServiceBase, Integer)(Function(x) x.Sequence)

#End Region

    ''' <summary>
    ''' Protected so instances come only from derived types, which the load builder's type parameter
    ''' also requires.
    ''' </summary>
    Protected Sub New()
    End Sub

#Region "Property Descriptors"

    ''' <summary>
    ''' Gets or sets the Service for the referenced service in ExecutiveWorkflowRenevueService.
    ''' </summary>
    <BusinessEntityPropertyDescriptor(SqlDbType.UniqueIdentifier, DatabaseColumnName:="ReferencedServiceID", IsForeignKey:=True)>
    Public Property ReferencedService() As Service
        Get
            Return m_ReferencedService
        End Get
        Set(value As Service)
            ' Comparison goes through IDataKeySupport.Equivalent rather than reference equality,
            ' and an equivalent value leaves the field, errors and listeners untouched.
            If Not IDataKeySupport.Equivalent(m_ReferencedService, value) Then
                m_ReferencedService = value
                ' Validation runs before notification so listeners see the error state that
                ' matches the new service.
                Me.ValidateService()
                Me.OnPropertyChanged(ReferencedServiceDescriptor)
            End If
        End Set
    End Property
    Private m_ReferencedService As Service

    ''' <summary>
    ''' Gets or sets the Revenue Percentage for the referenced service in ExecutiveWorkflowRevenueService.
    ''' </summary>
    <BusinessEntityPropertyDescriptor(SqlDbType.Decimal, Precision:=5, Scale:=4, MaxDecimalValue:=9.9999, MinDecimalValue:=-9.9999)>
    Public Property RevenuePercentage As Decimal
        Get
            Return m_RevenuePercentage
        End Get
        Set(value As Decimal)
            If m_RevenuePercentage <> value Then
                m_RevenuePercentage = value
                ' The value is checked against the descriptor's range, which the attribute above
                ' sets to -9.9999 through 9.9999 with four decimal places.
                Me.ValidateDecimalProperty(ExecutiveWorkflowRevenueService.RevenuePercentageDescriptor, Me.RevenuePercentage, True)
                Me.OnPropertyChanged(RevenuePercentageDescriptor)
            End If
        End Set
    End Property
    Private m_RevenuePercentage As Decimal

    ''' <summary>
    ''' Gets or sets the Sequence for the referenced service in ExecutiveWorkflowRevenueService.
    ''' </summary>
    <BusinessEntityPropertyDescriptor(SqlDbType.Int)>
    Public Property Sequence() As Integer
        Get
            Return Me.m_Sequence
        End Get
        Set(value As Integer)
            If Me.m_Sequence <> value Then
                Me.m_Sequence = value
                Me.OnPropertyChanged(ExecutiveWorkflowRevenueServiceBase.SequenceDescriptor)
            End If
        End Set
    End Property
    Private m_Sequence As Integer

#End Region

#Region "Methods"
    Protected Overrides Function GetSaveBuilder() As SqlBuilder
        Dim q As SqlBuilder = MyBase.GetSaveBuilder

        q.AddColumn(SequenceDescriptor, Me.Sequence)
        q.AddColumn(RevenuePercentageDescriptor, Me.RevenuePercentage)
        ' The foreign key is written as the service's PrimaryKey, so ReferencedService has to be
        ' set before saving.
        q.AddColumn(ReferencedServiceDescriptor, Me.ReferencedService.PrimaryKey)

        Return q.GetSelf
    End Function

    Protected Shared Function GetLoadBuilder(Of TExecutiveWorkflowRevenueServiceBase As ExecutiveWorkflowRevenueServiceBase)(services As IEnumerable(Of Service)) As SqlLoadBuilderWithContext(Of TExecutiveWorkflowRevenueServiceBase)
        Dim q As SqlLoadBuilderWithContext(Of TExecutiveWorkflowRevenueServiceBase) = GetLoadBuilder3G(Of TExecutiveWorkflowRevenueServiceBase)()

        ' These setters assign the backing fields directly, so loaded values skip validation and
        ' raise no change notification.
        q.AddColumn(Of Integer, TExecutiveWorkflowRevenueServiceBase)(SequenceDescriptor, Sub(x, valueFromDatabase) x.m_Sequence = valueFromDatabase)
        q.AddColumn(Of Decimal, TExecutiveWorkflowRevenueServiceBase)(RevenuePercentageDescriptor, Sub(x, valueFromDatabase) x.m_RevenuePercentage = valueFromDatabase)

        ' ToDictionary fails if two services share a key, and the lookup below fails for a row
        ' whose service is not in services, so the list must hold every referenced service once.
        Dim dicServices As Dictionary(Of Guid, Service) = services.ToDictionary(Function(x As Service) x.PrimaryKey)
        q.AddColumn(Of Guid, TExecutiveWorkflowRevenueServiceBase)(ReferencedServiceDescriptor, Sub(x, valueFromDatabase) x.m_ReferencedService = dicServices(valueFromDatabase))

        Return q
    End Function

#End Region

#Region "Validation"
    Protected Sub ValidateService()
        Dim errorMessage As String = Nothing
        ' Nothing and the shared EmptyService both count as missing; for any other service
        ' errorMessage stays Nothing, and that is what SetError receives.
        If Me.ReferencedService Is Nothing Or Me.ReferencedService Is Service.EmptyService Then
            errorMessage = "Must have a Service"
        End If
        Me.SetError(ExecutiveWorkflowRevenueServiceBase.ReferencedServiceDescriptor, errorMessage)
    End Sub
#End Region

#Region "Sorting"
    Public Shared Function GetSequenceSortingSupporter() As SortingSupporter(Of ExecutiveWorkflowRevenueService)
        ' CompareExchange lets only the first racing thread install the holder; the others keep
        ' the one already stored.
        If _SequenceSortingSupporterWeakReference Is Nothing Then
            Interlocked.CompareExchange(_SequenceSortingSupporterWeakReference, New WeakReference(Nothing), Nothing)
        End If

        Dim s As SortingSupporter(Of ExecutiveWorkflowRevenueService) = DirectCast(_SequenceSortingSupporterWeakReference.Target, SortingSupporter(Of ExecutiveWorkflowRevenueService))

        ' The holder is weak, so its target can be collected and is then rebuilt on the next call.
        If s Is Nothing Then
            'Create this so we can only do it once.
            s = SortingSupporter(Of ExecutiveWorkflowRevenueService).Create(SequenceDescriptor.Name, System.ComponentModel.ListSortDirection.Ascending)

            ' If a supporter was already stored, that one is held and returned instead.
            s = StoreUnlessCached(_SequenceSortingSupporterWeakReference, s)
        End If
        Return s
    End Function
    Private Shared _SequenceSortingSupporterWeakReference As WeakReference

#End Region

End Class
