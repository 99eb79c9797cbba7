' Supplies the built-in function categories, each identified by a fixed string system code used as
' its CategoryID. Load builds a fresh list of the fixed categories on each call and ends it with
' the shared Custom Functions category. Two further shared instances, named for all categories and
' for none, carry no ID.
Imports FenvoRix.Foundation

Public Class SystemFunctionCategory
  Inherits FunctionCategory

  Public Const JOB_CATEGORY_SYSTEM_CODE As String = "System_Job"
  Public Const WORKFLOW_CATEGORY_SYSTEM_CODE As String = "System_Workflow"
  Public Const CONTACT_WORKFLOW_CATEGORY_SYSTEM_CODE As String = "System_ContactWorkflow"
  Public Const PERSON_CATEGORY_SYSTEM_CODE As String = "System_Person"
  Public Const CONTACT_CATEGORY_SYSTEM_CODE As String = "System_Contact"
  Public Const CLIENT_CATEGORY_SYSTEM_CODE As String = "System_Client"
  Public Const ACTIVITY_CATEGORY_SYSTEM_CODE As String = "System_Activity"
  Public Const BASELINE_ACTIVITY_CATEGORY_SYSTEM_CODE As String = "System_BaselineActivity"
  Public Const CALCULATION_CATEGORY_SYSTEM_CODE As String = "System_Calculation"
  Public Const MISCELLANEOUS_CATEGORY_SYSTEM_CODE As String = "System_Miscellaneous"
  Public Const JOB_VARIATION_CATEGORY_SYSTEM_CODE As String = "System_JobVariation"
  Public Const SERVICE_PROVIDER_CATEGORY_SYSTEM_CODE As String = "System_ServiceProvider"
  Public Const USER_CATEGORY_SYSTEM_CODE As String = "System_User"
  Public Const CUSTOM_FUNCTION_CATEGORY_SYSTEM_CODE As String = "System_CustomFunction"
  Public Const BOOLEAN_FUNCTION_CATEGORY_SYSTEM_CODE As String = "System_Boolean"

  Public Sub New()
    ' No actions to perform.
  End Sub

  ''' <summary>
  ''' This stays Nothing unless an object initializer in this class sets it. AllCategoriesCategory
  ''' and UncategorisedCategory never set it, so their CategoryID is Nothing.
  ''' </summary>
  Private m_CategoryID As String

  <BusinessEntityPropertyDescriptor(SqlDbType.Variant)>
  Public Overrides ReadOnly Property CategoryID As Object
    Get
      Return m_CategoryID
    End Get
  End Property

  Public Shared ReadOnly Property AllCategoriesCategory As SystemFunctionCategory
    Get
      ' A Static local is initialized once, so every call returns the same instance, and any
      ' change to it is seen by all callers.
      Static category As SystemFunctionCategory = New SystemFunctionCategory() With {.Name = " - - - All Categories - - - "}
      Return category
    End Get
  End Property

  Public Shared ReadOnly Property CustomFunctionCategory As SystemFunctionCategory
    Get
      ' Load appends this same single instance to every list it returns, so all those lists share
      ' one object.
      Static category As SystemFunctionCategory = New SystemFunctionCategory() With {.Name = "Custom Functions", .m_CategoryID = CUSTOM_FUNCTION_CATEGORY_SYSTEM_CODE}
      Return category
    End Get
  End Property

  Public Shared ReadOnly Property UncategorisedCategory As SystemFunctionCategory
    Get
      Static category As SystemFunctionCategory = New SystemFunctionCategory() With {.Name = " - - - Uncategorised - - - "}
      Return category
    End Get
  End Property

  Public Overloads Shared Function Load(sqlConn As SqlClient.SqlConnection) As List(Of SystemFunctionCategory)
    Dim categories As New List(Of SystemFunctionCategory)
    ' Each entry goes through the Name setter, so names are trimmed and change events are raised
    ' on the new object. The system code is written to the field directly.
    Dim createCategory = Sub(name As String, systemCode As String) categories.Add(New SystemFunctionCategory() With {.Name = name, .m_CategoryID = systemCode})
    createCategory("Job", JOB_CATEGORY_SYSTEM_CODE)
    ' Two entries are named Contact. This one carries the contact workflow code and the later one
    ' the contact code, so only CategoryID tells them apart.
    createCategory("Contact", CONTACT_WORKFLOW_CATEGORY_SYSTEM_CODE)
    createCategory("Client", CLIENT_CATEGORY_SYSTEM_CODE)
    createCategory("Workflow", WORKFLOW_CATEGORY_SYSTEM_CODE)
    createCategory("Person", PERSON_CATEGORY_SYSTEM_CODE)
    createCategory("Activity", ACTIVITY_CATEGORY_SYSTEM_CODE)
    createCategory("Baseline Activity", BASELINE_ACTIVITY_CATEGORY_SYSTEM_CODE)
    createCategory("Calculation", CALCULATION_CATEGORY_SYSTEM_CODE)
    createCategory("Miscellaneous", MISCELLANEOUS_CATEGORY_SYSTEM_CODE)
    createCategory("Job Variation", JOB_VARIATION_CATEGORY_SYSTEM_CODE)
    createCategory("Service Provider", SERVICE_PROVIDER_CATEGORY_SYSTEM_CODE)
    createCategory("User", USER_CATEGORY_SYSTEM_CODE)
    createCategory("Boolean", BOOLEAN_FUNCTION_CATEGORY_SYSTEM_CODE)
    createCategory("Contact", CONTACT_CATEGORY_SYSTEM_CODE)
    categories.Add(CustomFunctionCategory)
    Return categories
  End Function

End Class
