' Builds the query that selects contacts, turning each filter property that is set into a
' condition on the primary contact table. Subclasses supply the concrete table names and column
' descriptors through the abstract members, so the same filter logic serves each contact kind.
' Workflow filtering goes through a nested ContactWorkflowLoadOptions object that is created
' lazily, linked in as a related load option and joined to the contact query by an EXISTS
' condition once its filter table exists.
Imports System.Text
Imports FenvoRix.Foundation

Public MustInherit Class ContactLoadOptions
    Inherits OnSiteBusinessEntityLoadOptions

    Public Property EmailingList As EmailingList

    Public Property InquirersForJob As Job

    ''' <summary>
    ''' Salespeople and ContactIDs start empty and are passed to AddIDInCollectionFilter on every
    ''' query build.
    ''' </summary>
    Public Property Salespeople As New List(Of User)

    Public Property ContactIDs As New List(Of Guid)

    Public Property CustomFieldValues As New List(Of CustomControlValueDatabaseFilter)

    ''' <summary>
    ''' Contact Workflow Load options.
    ''' </summary>
    Public Property WorkflowLoadOptions As ContactWorkflowLoadOptions
        Get
            ' The first read creates the options from the subclass, so merely reading the property
            ' switches workflow filtering on; the methods below check the backing field directly
            ' so they never trigger that creation.
            If Me.m_WorkflowLoadOptions Is Nothing Then
                Me.m_WorkflowLoadOptions = Me.GetNewWorkflowLoadOptions()
            End If
            Return Me.m_WorkflowLoadOptions
        End Get
        Set(value As ContactWorkflowLoadOptions)
            Me.m_WorkflowLoadOptions = value
        End Set
    End Property
    Private m_WorkflowLoadOptions As ContactWorkflowLoadOptions

    ''' <summary>
    ''' Gets the contact categories to summarise under.
    ''' </summary>
    ReadOnly Property ContactCategories As New List(Of ContactCategory)

    Public Property LoadWorkflows As Boolean

    Protected Overrides Function GetLinkedLoadOptions() As IEnumerable(Of BusinessEntityLoadOptions)

        Dim result As IEnumerable(Of BusinessEntityLoadOptions) = MyBase.GetLinkedLoadOptions()
        If Me.m_WorkflowLoadOptions IsNot Nothing Then
            ' Union also drops duplicates, so options the base already returned are not linked
            ' twice.
            result = result.Union({Me.m_WorkflowLoadOptions})
        End If

        Return result

    End Function

    Protected MustOverride Function GetContactIDDescriptor() As BusinessEntityPropertyDescriptor
    Protected MustOverride Function GetSubscriptionContactIDDescriptor() As BusinessEntityPropertyDescriptor
    Protected MustOverride Function GetSubscriptionTableName() As String
    Protected MustOverride Function GetJobEnquiryContactIDDescriptor() As BusinessEntityPropertyDescriptor
    Protected MustOverride Function GetJobEnquiryTableName() As String
    Protected MustOverride Function GetWorkflowContactDescriptor() As BusinessEntityPropertyDescriptor
    Protected MustOverride Function GetNewWorkflowLoadOptions() As ContactWorkflowLoadOptions
    Protected MustOverride Function GetCustomControlValueTableName() As String
    Protected MustOverride Function ContactCategoryTable() As String
    Protected MustOverride Function ContactCategoryIDDescriptor() As BusinessEntityPropertyDescriptor

    Protected Overrides Function GetPopulatedQueryBuilder() As LoadOptionsQueryBuilder

        Dim result As LoadOptionsQueryBuilder
        result = MyBase.GetPopulatedQueryBuilder()

        If Me.EmailingList IsNot Nothing Then

            ' Keeps contacts that have a subscription row whose contact column matches and whose
            ' emailing-list column equals the given list's ID.
            result.AddExistsInTableFilter(GetSubscriptionTableName(), GetContactIDDescriptor(), GetSubscriptionContactIDDescriptor(), Subscription(Of Contact).EmailingListIDDescriptor, Me.EmailingList.EmailingListID)

        End If

        If Me.InquirersForJob IsNot Nothing Then

            ' Same EXISTS pattern against the job-enquiry table, keyed on the job's ID.
            result.AddExistsInTableFilter(GetJobEnquiryTableName(), GetContactIDDescriptor(), GetJobEnquiryContactIDDescriptor(), JobEnquiry(Of Client).JobIDDescriptor, Me.InquirersForJob.JobID)

        End If

        result.AddIDInCollectionFilter(Of Guid)(Contact.SalespersonDescriptor, Salespeople.Select(Function(u) u.UserID), "<PrimaryTableAlias>")
        result.AddIDInCollectionFilter(Of Guid)(Me.GetContactIDDescriptor(), Me.ContactIDs, "<PrimaryTableAlias>")

        AddCustomFieldsFilter(result, Me.CustomFieldValues, "<PrimaryTableAlias>", GetContactIDDescriptor().DatabaseColumnName, GetCustomControlValueTableName())

        ' The condition is added only once the workflow options report their filter table as
        ' created; options never created add nothing.
        If Me.m_WorkflowLoadOptions IsNot Nothing AndAlso Me.m_WorkflowLoadOptions.WasFilterTableCreated Then
            result.FilterConditions.Add(Me.m_WorkflowLoadOptions.GetExistsCondition(GetWorkflowContactDescriptor(), Me.GetContactIDDescriptor()))
        End If

        If Me.ContactCategories.Any Then
            ' The placeholders are replaced with the subclass's table and column names, while
            ' <PrimaryTableAlias> and <WITH NOLOCK> stay in the text passed to AddFilter.
            Const QueryString As String = "EXISTS (SELECT NULL FROM <ContactCategoryTable> cc <WITH NOLOCK> WHERE cc.<ContactCategoryContactID> = <PrimaryTableAlias>.<ContactID> AND cc.<ContactCategoryID> IN (<ContactCategoryIDs>))"
            Dim SB As New System.Text.StringBuilder(128)
            SB.AppendLine(QueryString)

            SB.Replace("<ContactCategoryTable>", ContactCategoryTable())
            SB.Replace("<ContactID>", GetContactIDDescriptor().DatabaseColumnName)
            ' The column compared with the contact ID comes from the subclass's
            ' ContactCategoryIDDescriptor; the category column comes from ContactCategory's shared
            ' descriptor.
            SB.Replace("<ContactCategoryContactID>", ContactCategoryIDDescriptor().DatabaseColumnName)
            SB.Replace("<ContactCategoryID>", ContactCategory.ContactCategoryIDDescriptor.DatabaseColumnName)
            ' Each category key is registered as a SQL parameter and only its name enters the
            ' text, so two categories give two parameter names joined by a comma.
            SB.Replace("<ContactCategoryIDs>", String.Join(",", Me.ContactCategories.Select(Function(cc) result.AddSqlParameter(cc.PrimaryKey).ParameterName)))

            result.AddFilter(SB.ToString)
        End If

        Return result

    End Function

    ''' <summary>
    ''' LoadWorkflows decides whether the base forces this query's filter table to be built.
    ''' </summary>
    Protected Overrides Function ForceFilterTableCreation() As Boolean
        Return Me.LoadWorkflows
    End Function

    ''' <summary>
    ''' A contact (whether Client or Supplier) can have one or more workflows to manage the development of that party through ther lifecycle.
    ''' </summary>
    Public MustInherit Class ContactWorkflowLoadOptions
        Inherits ProductionWorkflowLoadOptions

        ''' <summary>
        ''' The Contacts to load Workflows/Activities/Messages for.
        ''' </summary>
        Public ReadOnly Property Contacts As List(Of Contact)
            Get
                ' A Static local in an instance property is kept per instance, so each options
                ' object returns the same list on every read and callers fill it directly.
                Static Value As New List(Of Contact)
                Return Value
            End Get
        End Property

        ''' <summary>
        ''' Whether this sub-BO should load Activities.
        ''' </summary>
        Public Property LoadActivities As Boolean = True

        Protected Overrides Function GetPopulatedQueryBuilder() As LoadOptionsQueryBuilder
            Dim result As LoadOptionsQueryBuilder = MyBase.GetPopulatedQueryBuilder

            ' With no contacts listed, workflows are not narrowed by owning contact.
            If Not Me.Contacts.IsNullOrEmpty Then
                result.AddIDInCollectionFilter(Of Guid)(Me.OwningContactDescriptor(), Me.Contacts.Select(Function(c) c.PrimaryKey), "<PrimaryTableAlias>")
            End If

            Return result
        End Function

        Protected MustOverride Function OwningContactDescriptor() As BusinessEntityPropertyDescriptor

        ''' <summary>
        ''' The workflow ID, status table and name all point the base at the contact workflow; the
        ''' name descriptor is NotOverridable, so subclasses cannot change it.
        ''' </summary>
        Protected Overrides Function GetWorkflowIDDescriptor() As BusinessEntityPropertyDescriptor

            Return ContactWorkflow.WorkflowIDDescriptor

        End Function

        Protected Overrides Function GetWorkflowStatusTableName() As String

            Return "ContactWorkflowStatus"

        End Function

        Protected NotOverridable Overrides Function WorkflowNameDescriptor() As BusinessEntityPropertyDescriptor
            Return ContactWorkflow.NameDescriptor
        End Function

    End Class

End Class
