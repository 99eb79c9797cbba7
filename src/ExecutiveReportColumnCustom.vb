' Defines an executive report column whose value is computed by a user-chosen Function over a
' workflow, using an ordered list of service references. Changing the Function resets those
' references outside loading and re-announces the name properties. The display name puts each
' referenced service into its "[ActivityN]" placeholder. Saving writes the function ID and message
' subject alongside the base columns, then saves the reference list to the
' ReportWorkflowColumnService table. Delete, cancel, end-save and end-load are each forwarded to
' that list after the base class, and validation combines the base checks, the function check and
' the list's own validation.
Imports FenvoRix.Foundation

Public Class ExecutiveReportColumnCustom
    Inherits ExecutiveReportColumn
    Implements IServiceFunction

#Region " Destructor"
#End Region

#Region " Data Members: Primary Keys"
#End Region

#Region " Data Members: Foreign Keys"
#End Region

#Region " Data Members: Composite Properties"
#End Region

#Region " Data Members: User Properties"
#End Region

#Region " Properties: Primary Keys"
#End Region

#Region " Properties: Foreign Keys"
#End Region

#Region " Properties: User Properties"

    Public Shared ReadOnly FunctionDescriptor As FenvoRix.Foundation.BusinessEntityPropertyDescriptor

    ''' <summary>
    ''' Backing field for Function. The setter compares it by reference, so assigning the same
    ''' instance raises no events.
    ''' </summary>
    Private m_Function As [Function]
    <FenvoRix.Foundation.BusinessEntityPropertyDescriptor()> _
    Public Property [Function] As [Function] Implements IServiceFunction.Function
        Get
            Return Me.m_Function
        End Get
        Set(ByVal value As [Function])
            ' Only a different instance counts as a change, and OnPropertyChanging runs before the
            ' field is replaced.
            If Not value Is Me.m_Function Then
                Me.OnPropertyChanging()
                Me.m_Function = value

                ' While loading, the references read from storage are kept. ResetServices runs
                ' only for function changes made after loading.
                If Not Me.IsLoading Then
                    Me.ResetServices()
                End If

                ' FunctionName and FunctionDisplayName are both derived from Function, so all
                ' three descriptors are notified together.
                Me.OnPropertyChanged(FunctionDescriptor)
                Me.OnPropertyChanged(FunctionNameDescriptor)
                Me.OnPropertyChanged(FunctionDisplayNameDescriptor)
            End If
        End Set
    End Property

    Public Shared ReadOnly FunctionNameDescriptor As FenvoRix.Foundation.BusinessEntityPropertyDescriptor

    <FenvoRix.Foundation.BusinessEntityPropertyDescriptor()>
    Public Overrides ReadOnly Property FunctionName() As String
        Get
            ' The null-conditional operator yields Nothing when no function is set.
            Return Me.[Function]?.DisplayName
        End Get
    End Property

    Public Shared ReadOnly FunctionDisplayNameDescriptor As FenvoRix.Foundation.BusinessEntityPropertyDescriptor

    <FenvoRix.Foundation.BusinessEntityPropertyDescriptor()>
    Public ReadOnly Property FunctionDisplayName() As String
        Get
            ' Starts from the function's Name rather than its DisplayName, and stays Nothing when
            ' there is no function.
            Dim displayName As String = Nothing
            If Not Me.[Function] Is Nothing Then
                displayName = Me.[Function].Name

                Me.ServiceReferenceCollection.ToList.ForEach(
                    Sub(sr)
                        ' Each reference replaces the token numbered one above its Sequence. For
                        ' example, the name "Time from [Activity1] to [Activity2]" with references
                        ' at Sequence 0 and 1 gets those services' descriptions in the two places.
                        ' Tokens with no matching reference stay as written.
                        displayName = displayName.Replace("[Activity" & sr.Sequence + 1 & "]", sr.ReferencedService.Description)
                    End Sub)

            End If
            Return displayName
        End Get
    End Property

#End Region

#Region " Constants"
#End Region

#Region " Loaded (Calculated) Properties"

    Public ReadOnly Property IServiceFunctionID As Guid Implements IServiceFunction.IServiceFunctionID
        Get
            ' The column's own ReportColumnID doubles as the function identity, so the two values
            ' cannot diverge.
            Return Me.ReportColumnID
        End Get
    End Property

#End Region

#Region " Loaded (Calculated) Lists"
#End Region

#Region " SQL: Parent Properties"
#End Region

#Region " SQL: Primary Keys"
#End Region

    Public Const REPORT_COLUMN_SERVICE_DATABASE_TABLE As String = "ReportWorkflowColumnService"

#Region " SQL: Properties and Lists Initialization"
#End Region

#Region " Persisted Properties Save or Cancel Pattern"

    Private m_NumberOutputFormat As IFunctionOutputFormat.NumberOutputFormatEnum

    Public Overrides Property NumberOutputFormat As IFunctionOutputFormat.NumberOutputFormatEnum
        Get
            Return Me.m_NumberOutputFormat
        End Get
        Set(value As IFunctionOutputFormat.NumberOutputFormatEnum)
            ' Object.Equals compares the two enum values, and a notification is raised only when
            ' they differ.
            If Not Object.Equals(Me.m_NumberOutputFormat, value) Then
                Me.m_NumberOutputFormat = value
                OnPropertyChanged(NumberOutputFormatDescriptor)
            End If
        End Set
    End Property
    Public Shared ReadOnly MessageSubjectDescriptor As FenvoRix.Foundation.BusinessEntityPropertyDescriptor

    Public Overrides Property MessageSubject() As String Implements IServiceFunction.MessageSubject
        Get
            Return Me.m_MessageSubject
        End Get
        Set(ByVal value As String)
            ' Non-empty text is trimmed before the comparison, so "  Total " is stored as "Total"
            ' and entering it again raises nothing. Whitespace-only input becomes an empty string,
            ' while Nothing is kept as Nothing.
            If Not String.IsNullOrEmpty(value) Then
                value = value.Trim
            End If
            If Not String.Equals(Me.m_MessageSubject, value) Then
                Me.m_MessageSubject = value
                Me.OnPropertyChanged(MessageSubjectDescriptor)
            End If
        End Set
    End Property

    ''' <summary>
    ''' Holds the ordered list of referenced services. The attribute maps it to the ServiceID column
    ''' of the reference table.
    ''' </summary>
    Private _Services As New FenvoRix.Foundation.PersistedSequencedList(Of FunctionServiceReference)
    <FenvoRix.Foundation.BusinessEntityPropertyDescriptor(SqlDbType.UniqueIdentifier, DatabaseColumnName:="ServiceID")>
    Public ReadOnly Property ServiceReferenceCollection() As FenvoRix.Foundation.PersistedSequencedList(Of FunctionServiceReference) Implements IServiceFunction.ServiceReferenceCollection
        Get
            Return Me._Services
        End Get
    End Property
    Public Shared ReadOnly ServicesDescriptor As FenvoRix.Foundation.BusinessEntityPropertyDescriptor
    Public Shared ReadOnly ServiceReferenceDatabaseTableParentObjectIdDescriptor As FenvoRix.Foundation.BusinessEntityPropertyDescriptor
    Public Shared ReadOnly ServiceReferenceTablePrimaryKeyColumnDescriptor As FenvoRix.Foundation.BusinessEntityPropertyDescriptor

#End Region

#Region " Constraints and pseudo constraints"

    Public Function GetValidFunctionInputTypes() As IEnumerable(Of Type) Implements IServiceFunction.GetValidFunctionInputTypes
        ' Valid inputs depend on the parent report's type. Contact reports accept the combined
        ' person and client workflow types, and any other report type throws.
        Select Case Me.ParentReport.WorkflowReportType
            Case ExecutiveWorkflowReport.ExecutiveWorkflowReportType.Job
                Return Job.GetValidFunctionInputTypes()
            Case ExecutiveWorkflowReport.ExecutiveWorkflowReportType.Contact
                Return PersonWorkflow.GetValidFunctionInputTypes().Union(ClientWorkflow.GetValidFunctionInputTypes()).Distinct()
            Case ExecutiveWorkflowReport.ExecutiveWorkflowReportType.Variation
                Return JobVariation.GetValidFunctionInputTypes()
            Case Else
                Throw New NotImplementedException("Workflow Report Type of " & Me.ParentReport.WorkflowReportType.ToString & " has not been implemented.")
        End Select
    End Function

    Public Function GetValidMultipleUseFunctionInputTypes() As IEnumerable(Of Type) Implements IServiceFunction.GetValidMultipleUseFunctionInputTypes
        ' Uses the same report-type dispatch as GetValidFunctionInputTypes, here for inputs that
        ' may be used more than once.
        Select Case Me.ParentReport.WorkflowReportType
            Case ExecutiveWorkflowReport.ExecutiveWorkflowReportType.Job
                Return Job.GetValidMultipleUseFunctionInputTypes()
            Case ExecutiveWorkflowReport.ExecutiveWorkflowReportType.Contact
                Return PersonWorkflow.GetValidMultipleUseFunctionInputTypes().Union(ClientWorkflow.GetValidMultipleUseFunctionInputTypes()).Distinct()
            Case ExecutiveWorkflowReport.ExecutiveWorkflowReportType.Variation
                Return JobVariation.GetValidMultipleUseFunctionInputTypes()
            Case Else
                Throw New NotImplementedException("Workflow Report Type of " & Me.ParentReport.WorkflowReportType.ToString & " has not been implemented.")
        End Select
    End Function


    ''' <summary>
    ''' Some report column functions cannot be changed because of the way the user interface is currently designed
    ''' </summary>
    Public Function CanChangeFunction() As Boolean Implements IServiceFunction.CanChangeFunction
        ' This column type always allows the function to be changed.
        Return True
    End Function

    Public Function GetServiceReferenceDatabaseTableParentObjectIdBepd() As BusinessEntityPropertyDescriptor Implements IServiceFunction.GetServiceReferenceDatabaseTableParentObjectIdBepd
        ' This and the following three members supply the IServiceFunction logic with the table
        ' name and descriptors it uses for this column's reference rows.
        Return Me.ServiceReferenceDatabaseTableParentObjectIdDescriptor
    End Function
    Public Function GetServiceReferenceDatabaseTableServiceIdBepd() As BusinessEntityPropertyDescriptor Implements IServiceFunction.GetServiceReferenceDatabaseTableServiceIdBepd
        Return Me.ServicesDescriptor
    End Function
    Public Function GetServiceReferenceDatabaseTableName() As String Implements IServiceFunction.GetServiceReferenceDatabaseTableName
        Return REPORT_COLUMN_SERVICE_DATABASE_TABLE
    End Function
    Public Function GetServiceReferenceDatabaseTablePrimaryKeyBepd() As BusinessEntityPropertyDescriptor Implements IServiceFunction.GetServiceReferenceDatabaseTablePrimaryKeyBepd
        Return Me.ServiceReferenceTablePrimaryKeyColumnDescriptor
    End Function

    Public Overrides Function GetNumberPrecisionError() As String
        Throw New NotImplementedException
    End Function

    Public Function GetMessageSubjectError() As String Implements IServiceFunction.GetMessageSubjectError
        ' Reads the entity's indexer with the MessageSubject property name to obtain that
        ' property's error text.
        Return Me(MessageSubjectDescriptor.Name)
    End Function

    Public Overrides Function ReturnType() As Type
        ' When the function has an error, the column reports Object instead of the function's
        ' return type.
        If Not String.IsNullOrEmpty(Me.GetFunctionError()) Then
            Return GetType(Object)
        Else
            Return GetReturnType()
        End If
    End Function

    Public Overrides Function GetValue(ByVal workflow As Workflow) As Object
        ' Delegates evaluation to the shared IServiceFunction helper, passing this column as the
        ' function.
        Return IServiceFunctionExtensions.GetFunctionValue(Me, workflow)
    End Function

    Public Overrides Function GetReturnType() As Type
        ' Reads Function directly, so a function must be set before this is called.
        Return [Function].ReturnType
    End Function

#End Region

#Region " Methods: ICloneable"

    Protected Overrides Function CloneInternal() As ExecutiveReportColumn
        Dim clone As New ExecutiveReportColumnCustom           'Create new instance of properties
        clone.Function = Me.Function
        ' The clone's Function is assigned first, so the copied references are added after any
        ' reset that the setter triggers.
        FunctionServiceReference.CopyColumnServiceReferences(ServiceReferenceCollection, clone)
        Return clone

    End Function

#End Region

#Region " Methods: Serialization"
#End Region

#Region " Methods: Persistence"

    Protected Overrides Function GetSaveBuilder() As FenvoRix.Foundation.SqlBuilder
        Dim builder As FenvoRix.Foundation.SqlBuilder = MyBase.GetSaveBuilder
        ' Function must be set when saving, because its FunctionID is read without a check.
        builder.AddColumn(FunctionDescriptor, Me.[Function].FunctionID)
        builder.AddColumn(MessageSubjectDescriptor, Me.MessageSubject)
        Return builder.GetSelf
    End Function

    Protected Overrides Function SaveDeleted(ByVal sqlConn As SqlClient.SqlConnection, Optional sqlTrans As SqlClient.SqlTransaction = Nothing) As Integer
        Dim ret As Integer = 0
        Me.ServiceReferenceCollection.Clear()                 'this is a dependent object ... Save it, so it will be deleted in the database
        ' The emptied list is saved before the base deletion runs, and the returned count adds
        ' both results.
        ret += OnSiteBusinessEntityBaseWithSavePattern.Save(Me.ServiceReferenceCollection, sqlConn, sqlTrans)

        Return ret + MyBase.SaveDeleted(sqlConn, sqlTrans)
    End Function

    Protected Overrides Function SaveDependencies(ByVal sqlConn As SqlClient.SqlConnection, Optional transaction As SqlClient.SqlTransaction = Nothing) As Integer
        Dim ret As Integer = 0
        ret += MyBase.SaveDependencies(sqlConn, transaction)
        ' The base entity is saved before the reference list, and the returned count sums both.
        ret += OnSiteBusinessEntityBaseWithSavePattern.Save(Me.ServiceReferenceCollection, sqlConn, transaction)
        Return ret
    End Function

    Protected Overrides Function IsBusinessRuleCompliant(ByVal permissionAssister As FenvoRix.Foundation.PermissionAssister) As Boolean
        'Function Level Business Rules Implemented here
        If Not MyBase.IsBusinessRuleCompliant(permissionAssister) Then Return False

        ' Setting the message subject is refused when the function call does not need string
        ' input.
        If permissionAssister.PermissionRequest = FenvoRix.Foundation.PermissionRequestEnum.SetValue AndAlso
            String.Equals(permissionAssister.Name, MessageSubjectDescriptor.Name) AndAlso
            Not Me.DoesFunctionCallNeedsStringInput Then
            Return False
        End If


        ' For request codes 128 and 256 on the Services property, refusal depends on
        ' CanAddOrRemoveServiceReferences. And evaluates both operands.
        If permissionAssister.PermissionRequest = 128 AndAlso
        (String.Equals(permissionAssister.Name, ServicesDescriptor.Name) And Not Me.CanAddOrRemoveServiceReferences) Then Return False
        If permissionAssister.PermissionRequest = 256 AndAlso
        (String.Equals(permissionAssister.Name, ServicesDescriptor.Name) And Not Me.CanAddOrRemoveServiceReferences) Then Return False

        Return True
    End Function

    Protected Overrides Sub CancelSaveEntityInternal()
        ' Cancel and end-save are forwarded to the reference list after the base class, so the
        ' list follows the column's own save state.
        MyBase.CancelSaveEntityInternal()
        Me.ServiceReferenceCollection.CancelSaveEntities()
    End Sub

    Protected Overrides Sub EndSaveEntityInternal()
        MyBase.EndSaveEntityInternal()
        Me.ServiceReferenceCollection.EndSaveEntities()
    End Sub

    Protected Overrides Sub EndLoadEntityInternal()
        MyBase.EndLoadEntityInternal()
        Me.ServiceReferenceCollection.EndLoadEntities()
        ' Validation runs only after the list has also finished loading, so the errors reflect the
        ' loaded function and references.
        Me.Validate()
    End Sub

#End Region

#Region " Methods: Validation"

    Public Overrides ReadOnly Property HasErrors() As Boolean
        Get
            ' An error in any reference makes the whole column report errors.
            Return MyBase.HasErrors Or
            Me.ServiceReferenceCollection.HasErrors
        End Get
    End Property

    Public Overrides Sub Validate()
        MyBase.Validate()

        Me.ValidateFunctionProperty()

        Me.ServiceReferenceCollection.Validate()
    End Sub

    Private Sub ValidateFunctionProperty()
        Dim message As String
        ' EmptyFunction is detected by reference identity. Otherwise the message is whatever
        ' GetFunctionError returns, possibly empty.
        If Me.Function Is SystemFunction.EmptyFunction Then
            message = "Must Select a Function"
        Else
            message = Me.GetFunctionError
        End If
        ' The same message is set on both Function and FunctionName, and both are then announced
        ' with the SkipDatabindingBuffer behaviour.
        Me.SetError(FunctionDescriptor, message)
        Me.SetError(FunctionNameDescriptor, message)
        Me.OnPropertyChanged(FunctionDescriptor, BusinessEntityBase.PropertyChangeBehaviourEnum.SkipDatabindingBuffer)
        Me.OnPropertyChanged(FunctionNameDescriptor, BusinessEntityBase.PropertyChangeBehaviourEnum.SkipDatabindingBuffer)
    End Sub

#End Region

End Class
