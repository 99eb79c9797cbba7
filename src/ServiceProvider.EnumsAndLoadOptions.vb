' Builds database load options for service providers and declares two enums nested in the
' ServiceProvider partial class. GetPopulatedQueryBuilder starts from the inherited contact query
' and then points it at the ServiceProvider table, keyed on the service provider ID. It adds an
' optional filter on the active flag.
Imports FenvoRix.Foundation
Imports DocumentFormat.OpenXml.Bibliography
Imports FenvoRix.OnSiteBusinessEntities.Job
Imports FenvoRix.OnSiteBusinessEntities.JobActivity
Imports FenvoRix.OnSiteBusinessEntities.Invoice
Imports DocumentFormat.OpenXml.Wordprocessing
Imports DocumentFormat.OpenXml.Drawing.Diagrams
Imports FenvoRix.OnSiteBusinessEntities.ServiceProvider.ProjectTeamRole
Imports System.Collections.Concurrent

Partial Public Class ServiceProvider
    Inherits Organisation
    Implements IEmailRecipientContainer
    Implements IRootDocumentContainer

    ''' <summary>
    ''' Explicit values keep each member's number fixed even if the members are reordered.
    ''' </summary>
    Public Enum PeriodEnum
        Days = 0
        Weeks = 1
        Months = 2
    End Enum

    ''' <summary>
    ''' Only Compliant has an explicit value, so the rest follow in declaration order:
    ''' CompliantLeadUp 1, ComplianceLeeway 2, NonCompliant 3, InRetrospect 4. Inserting a member
    ''' shifts every value after it.
    ''' </summary>
    Public Enum ComplianceStateEnum
        <ComponentModel.Description("Compliant - All")>Compliant = 0
        <ComponentModel.Description("Compliant - Lead Up Only")>CompliantLeadUp
        [ComplianceLeeway]
        NonCompliant
        InRetrospect
    End Enum


End Class

Public Class ServiceProviderLoadOptions
    Inherits ContactLoadOptions

    ''' <summary>
    ''' Nothing applies no active filter, while True or False keeps only rows whose active column
    ''' equals that value.
    ''' </summary>
    Public Property ActiveState As Boolean?

    Protected Overrides Function GetPopulatedQueryBuilder() As LoadOptionsQueryBuilder
        ' Starting from the base builder keeps the inherited contact-level query setup before this
        ' class sets its own table and key.
        Dim Builder As LoadOptionsQueryBuilder = MyBase.GetPopulatedQueryBuilder

        ' Assigning PrimaryTable overwrites whatever the base builder set, with the alias sp.
        Builder.PrimaryTable = New LoadOptionsQueryBuilderTable With {.TableName = "ServiceProvider", .TableAlias = "sp"}

        Builder.PrimaryKeyColumns.Add(ServiceProvider.ServiceProviderIDDescriptor)

        ' For example, ActiveState = False adds an equality filter on the active column with value
        ' False.
        If Me.ActiveState.HasValue Then Builder.AddEqualityFilter(Of Boolean)(ServiceProvider.ActiveDescriptor, Me.ActiveState.Value)

        Return Builder
    End Function

    Protected Overrides Function GetJobEnquiryTableName() As String
        Throw New NotImplementedException
    End Function

    Protected Overrides Function GetJobEnquiryContactIDDescriptor() As BusinessEntityPropertyDescriptor
        Throw New NotImplementedException
    End Function

    Protected Overrides Function GetSubscriptionTableName() As String
        Throw New NotImplementedException
    End Function

    Protected Overrides Function GetSubscriptionContactIDDescriptor() As BusinessEntityPropertyDescriptor
        Throw New NotImplementedException
    End Function

    Protected Overrides Function GetWorkflowContactDescriptor() As BusinessEntityPropertyDescriptor
        Throw New NotImplementedException
    End Function

    Protected Overrides Function ContactCategoryTable() As String
        Throw New NotImplementedException
    End Function

    Protected Overrides Function ContactCategoryIDDescriptor() As BusinessEntityPropertyDescriptor
        Throw New NotImplementedException
    End Function

    Protected Overrides Function GetContactIDDescriptor() As BusinessEntityPropertyDescriptor
        ' The contact ID is the service provider ID, the same descriptor used as the primary key
        ' above.
        Return ServiceProvider.ServiceProviderIDDescriptor
    End Function

    Protected Overrides Function GetCustomControlValueTableName() As String
        Return "ServiceProviderCustomControlValue"
    End Function

    Protected Overrides Function GetNewWorkflowLoadOptions() As ContactWorkflowLoadOptions
        Throw New NotImplementedException
    End Function

End Class
