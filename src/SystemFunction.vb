' Defines a system-provided function whose identity is a string system code: FunctionID returns
' that code, and GetNewDataKey wraps it in a one-element string key through FunctionIDDescriptor.
' DisplayName turns placeholder tokens in the stored name into readable text. EmptyFunction
' supplies one shared placeholder instance carrying the code "System_InvalidFunction".
Imports FenvoRix.Foundation
Imports System.Text.RegularExpressions
Partial Public Class SystemFunction
    Inherits [Function]

    ''' <summary>
    ''' Each custom-field code template below embeds this exact token after a fixed entity prefix.
    ''' </summary>
    Public Const CUSTOM_CONTROL_TEMPLATE_RELACEMENT_TEXT As String = "<CustomControlID>"
    Public Const CONTACT_WORKFLOW_CUSTOM_FIELD_CODE_TEMPLATE As String = "ContactWorkflow_CustomField_<CustomControlID>"
    Public Const PERSON_CUSTOM_FIELD_CODE_TEMPLATE As String = "Person_CustomField_<CustomControlID>"
    Public Const CLIENT_CUSTOM_FIELD_CODE_TEMPLATE As String = "Client_CustomField_<CustomControlID>"
    Public Const CLIENT_PRIMARY_CONTACT_CUSTOM_FIELD_CODE_TEMPLATE As String = "Client_PrimaryContact_CustomField_<CustomControlID>"
    Public Const CLIENT_SECONDARY_CONTACT_FIELD_CODE_TEMPLATE As String = "Client_SecondaryContact_CustomField_<CustomControlID>"
    Public Const SERVICE_PROVIDER_FIELD_CODE_TEMPLATE As String = "ServiceProvider_CustomField_<CustomControlID>"
    Public Const SERVICE_PROVIDER_PRIMARY_CONTACT_CUSTOM_FIELD_CODE_TEMPLATE As String = "ServiceProvider_PrimaryContact_CustomField_<CustomControlID>"
    Public Const JOB_CUSTOM_FIELD_CODE_TEMPLATE As String = "Job_CustomField_<CustomControlID>"

    ''' <summary>
    ''' Read when the catalogue is built (Load), not in the type initializer, so that touching
    ''' SystemFunction (e.g. EmptyFunction) does not load the domains from the database.
    ''' </summary>
    Private Shared ReadOnly Property s_StatutoryRequirementsDomain As Domain
        Get
            Return DomainCollection.Instance(DomainEnum.ServiceProviderStatutoryRequirements)
        End Get
    End Property
    ''' <summary>
    ''' Anchored only at the start, so any code beginning "Calculation_WorkDaysBetween" or
    ''' "Calculation_CalendarDaysBetween" matches, whatever follows.
    ''' </summary>
    Private Shared ReadOnly s_CalculationDaysBetweenDatesRegex As Regex = New Regex("^Calculation_(Work|Calendar)DaysBetween")
    ''' <summary>
    ''' Built from a lambda over FunctionID, so the key element created in GetNewDataKey is tied to
    ''' that property.
    ''' </summary>
    Public Shared ReadOnly FunctionIDDescriptor As BusinessEntityPropertyDescriptor = Foundation.BusinessEntityPropertyDescriptor.GetPropertyDescriptor(Of SystemFunction, Object)(Function(sf) sf.FunctionID)

    ''' <summary>
    ''' Backs FunctionID; EmptyFunction sets it through its object initializer.
    ''' </summary>
    Private m_SystemCode As String
    ''' <summary>
    ''' Both flags default to True and are only read by the overriding properties below.
    ''' </summary>
    Private m_CanBeReferencedByCustomFunctions As Boolean = True
    Private m_IsActivitySearchMethodRelevent As Boolean = True


    Protected Overrides Function GetNewDataKey() As Foundation.DataKey
        Dim key As New Foundation.DataKey(Of String)()

        ' Requires the system code to be set, since Nothing has no ToString to call.
        key.Element1 = key.GetNewElement(Of String)(FunctionIDDescriptor, Me.FunctionID.ToString())

        Return key
    End Function


    <Foundation.BusinessEntityPropertyDescriptor()> _
    Public Overrides ReadOnly Property FunctionID() As Object
        <System.Diagnostics.DebuggerStepThrough()> _
        Get
            Return m_SystemCode
        End Get
    End Property


    Public Overrides ReadOnly Property DisplayName As String
        Get
            ' A Nothing name skips every substitution and is returned as Nothing.
            Dim funcName As String = Name
            If funcName IsNot Nothing Then
                ' Both activity placeholders become the same word, so "Days from [Activity1] to
                ' [Activity2]" displays as "Days from Activity to Activity".
                If funcName.Contains("[Activity1]") Then funcName = funcName.Replace("[Activity1]", "Activity")
                If funcName.Contains("[Activity2]") Then funcName = funcName.Replace("[Activity2]", "Activity")

                If funcName.Contains("[ClassAlias]") Then funcName = funcName.Replace("[ClassAlias]", VocabularyCustomisation.Entity.Term)
            End If
            Return funcName
        End Get
    End Property

    Public Overrides ReadOnly Property AreNothingInputsValid As Boolean
        Get
            ' Reports that Nothing is never accepted as an input value.
            Return False
        End Get
    End Property

    Public Overrides ReadOnly Property CanBeReferencedByCustomFunctions As Boolean
        Get
            Return m_CanBeReferencedByCustomFunctions
        End Get
    End Property

    Public Overrides ReadOnly Property IsActivitySearchMethodRelevent As Boolean
        Get
            Return m_IsActivitySearchMethodRelevent
        End Get
    End Property

    Public Shared ReadOnly Property EmptyFunction As SystemFunction
        Get
            ' The Static local is created on the first read only, and every later read returns
            ' that same instance.
            Static invalidFunction As New SystemFunction With {.Name = " - - - No Function - - - ",
                .m_SystemCode = "System_InvalidFunction"}

            Return invalidFunction
        End Get
    End Property

End Class
