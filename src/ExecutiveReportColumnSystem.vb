' Defines a report column whose name, value, return type and number format are all supplied by the
' parent report, based on this column's domain and code. Besides the base columns, the column
' saves its domain, its code and a serialised date range state. Its business rules refuse every
' edit request and hide the number format from read-only requests.
Imports FenvoRix.Foundation

Public Class ExecutiveReportColumnSystem
  Inherits ExecutiveReportColumn

#Region "Constructors"
  ''' <summary>
  ''' With this overload the code keeps its default of zero until it is set.
  ''' </summary>
  Public Sub New(ByVal systemColumnDomain As SystemColumnDomainEnum)
    m_SystemColumnDomain = systemColumnDomain
  End Sub
  Public Sub New(ByVal systemColumnDomain As SystemColumnDomainEnum, ByVal code As Integer)
    m_SystemColumnDomain = systemColumnDomain
    m_SystemColumnCode = code
  End Sub
#End Region

  Public Enum SystemColumnDomainEnum
    RevenueReport = 0
  End Enum

#Region "Properties"

  Private m_SystemColumnDomain As SystemColumnDomainEnum
  Public Shared ReadOnly SystemColumnDomainDescriptor As BusinessEntityPropertyDescriptor = BusinessEntityPropertyDescriptor.GetPropertyDescriptor(Of ExecutiveReportColumnSystem, SystemColumnDomainEnum)(Function(x) x.SystemColumnDomain)

  <BusinessEntityPropertyDescriptor(SqlDbType.Int, IsNullable:=True)>
  Public ReadOnly Property SystemColumnDomain As SystemColumnDomainEnum
    Get
      Return m_SystemColumnDomain
    End Get
  End Property

  Private m_SystemColumnCode As Integer
  Public Shared ReadOnly SystemColumnCodeDescriptor As BusinessEntityPropertyDescriptor = BusinessEntityPropertyDescriptor.GetPropertyDescriptor(Of ExecutiveReportColumnSystem, Integer)(Function(x) x.SystemColumnCode)

  <BusinessEntityPropertyDescriptor(SqlDbType.Int, IsNullable:=True)>
  Public Property SystemColumnCode As Integer
    Get
      Return m_SystemColumnCode
    End Get
    Set(ByVal value As Integer)
      ' The change event is raised only when the value actually differs.
      If Not Object.Equals(value, m_SystemColumnCode) Then
        m_SystemColumnCode = value
        OnPropertyChanged(SystemColumnCodeDescriptor)
      End If
    End Set
  End Property

  Public Overrides Property NumberOutputFormat As IFunctionOutputFormat.NumberOutputFormatEnum
    Get
      ' The format is always read from the parent report, and the empty setter discards any value
      ' assigned here.
      Return ParentReport.GetSystemColumnNumberOutputFormat(Me)
    End Get
    Set(value As IFunctionOutputFormat.NumberOutputFormatEnum)
    End Set
  End Property

  Public Overrides ReadOnly Property FunctionName As String
    Get
      ' The name is resolved by the parent report for this domain and code.
      Return ParentReport.GetSystemColumnName(Me)
    End Get
  End Property

  Public Shared DateRangePickerStateDescriptor As BusinessEntityPropertyDescriptor = BusinessEntityPropertyDescriptor.GetPropertyDescriptor(Of ExecutiveReportColumnSystem, DateRangePickerState)(Function(x) x.DateRangePickerState)
  <BusinessEntityPropertyDescriptor(SqlDbType.NVarChar, MaxLength:=1024, IsNullable:=True)>
  Public Property DateRangePickerState As DateRangePickerState
    Get
      Return m_DateRangePickerState
    End Get
    Set(value As DateRangePickerState)
      ' Unlike SystemColumnCode, this setter has no equality check, so every assignment raises
      ' both the changing and changed notifications.
      MyBase.OnPropertyChanging()
      m_DateRangePickerState = value
      Me.OnPropertyChanged(ExecutiveReportColumnSystem.DateRangePickerStateDescriptor)
    End Set
  End Property

  ''' <summary>
  ''' The field starts as a new instance, so the state is not Nothing unless it is assigned as
  ''' Nothing.
  ''' </summary>
  Public WithEvents m_DateRangePickerState As New DateRangePickerState
  <BusinessEntityPropertyDescriptor()>
  Public ReadOnly Property DateRangePickerStateFriendlyDescription As String
    Get
      ' The null-conditional returns Nothing instead of throwing when the state has been set to
      ' Nothing.
      Return m_DateRangePickerState?.FriendlyDescription
    End Get
  End Property

#End Region

#Region "Methods"
  Public Overrides Function GetValue(ByVal workflow As Workflow) As Object
    ' The parent report computes each workflow's value from this column's domain and code.
    Return ParentReport.GetSystemColumnValue(workflow, Me)
  End Function

  Public Overrides Function ReturnType() As Type
    ' ReturnType and GetReturnType give the same answer, both taken from the parent report.
    Return ParentReport.GetSystemColumnReturnType(Me)
  End Function

  Public Overrides Function GetNumberPrecisionError() As String
    Throw New NotImplementedException
  End Function

  Public Overrides Function GetReturnType() As Type
    Return ParentReport.GetSystemColumnReturnType(Me)
  End Function

  Protected Overrides Function CloneInternal() As ExecutiveReportColumn
    ' The clone gets the domain and code, and its date range state is the fresh instance from the
    ' field initializer.
    Return New ExecutiveReportColumnSystem(Me.SystemColumnDomain) With {.m_SystemColumnCode = Me.SystemColumnCode}
  End Function

  Protected Overrides Function GetSaveBuilder() As SqlBuilder
    Dim builder = MyBase.GetSaveBuilder

    builder.AddColumn(SystemColumnDomainDescriptor, SystemColumnDomain)
    builder.AddColumn(SystemColumnCodeDescriptor, SystemColumnCode)
    ' The date range state is stored as a string through its Serialise method, which matches the
    ' NVarChar column declared on the property.
    builder.AddColumn(DateRangePickerStateDescriptor, DateRangePickerState.Serialise(DateRangePickerState))

    Return builder.GetSelf
  End Function

  Protected Overrides Function IsBusinessRuleCompliant(ByVal permissionAssister As Foundation.PermissionAssister) As Boolean
    Dim parentRuleCheck = MyBase.IsBusinessRuleCompliant(permissionAssister)
    ' The base rules run first, and a refusal there is final.
    If Not parentRuleCheck Then Return False

    'EVC-1108 - Number formats for system columns no longer supported
    If (permissionAssister.PermissionRequest = Foundation.PermissionRequestEnum.Edit) Then Return False
    ' Together with the check above, every Edit request is refused, while a ReadOnly request is
    ' refused only when it names the NumberOutputFormat property.
    If (permissionAssister.PermissionRequest = PermissionRequestEnum.ReadOnly) AndAlso String.Equals(permissionAssister.Name, ExecutiveReportColumn.NumberOutputFormatDescriptor.Name) Then Return False

    Return True
  End Function

#End Region

End Class
