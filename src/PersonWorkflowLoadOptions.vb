' Load options for person workflows, built on the contact workflow options. Optional person load
' options can narrow the workflows to persons already in that options' filter table. They also add
' those options to the linked set, and this class supplies the person-specific descriptors and
' table names that the base query needs.
Imports FenvoRix.Foundation

Public Class PersonWorkflowLoadOptions
	Inherits ContactLoadOptions.ContactWorkflowLoadOptions

	Property PersonLoadOptions As PersonLoadOptions

	Protected Overrides Function GetPopulatedQueryBuilder() As BusinessEntityLoadOptions.LoadOptionsQueryBuilder
		Dim LoadOptionsQuery As BusinessEntityLoadOptions.LoadOptionsQueryBuilder = MyBase.GetPopulatedQueryBuilder()
		' The person filter is applied only when PersonLoadOptions exists and has already created
		' its filter table. Otherwise the base query is used as it is.
		If PersonLoadOptions IsNot Nothing AndAlso PersonLoadOptions.WasFilterTableCreated Then
			LoadOptionsQuery.AddExistsInTableFilter(PersonLoadOptions.FilterTableName, Person.PersonIDDescriptor, PersonWorkflow.PersonDescriptor)
		End If
		Return LoadOptionsQuery
	End Function

	Protected Overrides Function GetLinkedLoadOptions() As IEnumerable(Of BusinessEntityLoadOptions)
		Dim LinkedLoadOptions As IEnumerable(Of BusinessEntityLoadOptions) = MyBase.GetLinkedLoadOptions()
		If PersonLoadOptions IsNot Nothing Then
			' Union drops duplicates, so the person options appear once even if the base already
			' links them.
			LinkedLoadOptions = LinkedLoadOptions.Union(New BusinessEntityLoadOptions() {PersonLoadOptions})
		End If
		Return LinkedLoadOptions
	End Function


	Public Overrides Function GetActivityWorkflowDescriptor() As BusinessEntityPropertyDescriptor
		Return PersonActivity.PersonWorkflowDescriptor
	End Function

	Protected Overrides Function GetAddressDescriptor() As BusinessEntityPropertyDescriptor
		' The address descriptor comes from the shared ProductionWorkflow(Of ContactActivity)
		' definition.
		Return ProductionWorkflow(Of ContactActivity).AddressDescriptor
	End Function

	Protected Overrides Function GetNewActivityLoadOptions() As ActivityLoadOptions
		Return New PersonActivityLoadOptions()
	End Function

	Protected Overrides Function GetWorkflowTableName() As String
		Return "PersonWorkflow"
	End Function

	Protected Overrides Function OwningContactDescriptor() As BusinessEntityPropertyDescriptor
		Return PersonWorkflow.PersonDescriptor
	End Function
End Class
