' Builds the query that loads Location rows, narrowing them by whichever related items the caller
' has set on the options. GetPopulatedQueryBuilder starts from the base builder, makes Location
' (alias rn) the primary table keyed by LocationID, and then adds one filter per option that is
' set. Each relation filter is an EXISTS test against a link table joining the location to the
' chosen defect activities, job, inspection question, inspection defect or workflow template; the
' active-only flag adds an equality test on IsActive.
Option Explicit On
Option Infer Off
Option Strict On

Imports System.Data.SqlClient
Imports System.Linq.Expressions
Imports System.Text
Imports FenvoRix.Foundation
Imports FenvoRix.OnSiteBusinessEntities.Inspections

Public Class LocationLoadOptions
    Inherits OnSiteBusinessEntityLoadOptions

#Region "Properties"
    ''' <summary>
    ''' The list is created once and exposed read-only, so callers fill it in place rather than
    ''' replacing it.
    ''' </summary>
    Private ReadOnly m_DefectActivitiesToLoadFor As New List(Of DefectActivity)
    Public ReadOnly Property DefectActivitiesToLoadFor As List(Of DefectActivity)
        Get
            Return Me.m_DefectActivitiesToLoadFor
        End Get
    End Property

    ''' <summary>
    ''' Each related-item option below adds its filter only when it is not Nothing.
    ''' </summary>
    Public Property InspectionQuestionToLoadFor As InspectionQuestion

    Public Property JobToLoadFor As Job
    Public Property InspectionDefectToLoadFor As InspectionDefect
    Public Property WorkflowTemplateToLoadFor As WorkflowTemplate

    'DRM-1013
    Public Property RetrieveActiveItemsOnly As Boolean

#End Region

    Protected Overrides Function GetPopulatedQueryBuilder() As BusinessEntityLoadOptions.LoadOptionsQueryBuilder
        Dim queryBuilder As BusinessEntityLoadOptions.LoadOptionsQueryBuilder = MyBase.GetPopulatedQueryBuilder()

        ' The base builder's primary table is replaced with a fresh one for Location.
        queryBuilder.PrimaryTable = New BusinessEntityLoadOptions.LoadOptionsQueryBuilderTable
        queryBuilder.PrimaryTable.TableName = "Location"
        queryBuilder.PrimaryTable.TableAlias = "rn"

        queryBuilder.PrimaryKeyColumns.Add(Location.LocationIDDescriptor)

        ' An empty list adds no filter, so it means no restriction rather than no rows.
        If Me.DefectActivitiesToLoadFor.Any Then
            ' Only the link table, key columns and parameter list are replaced here; the Schema,
            ' WITH NOLOCK and PrimaryTableAlias tokens pass into the filter text unresolved.
            Dim sbFilterStatement As New StringBuilder(128)
            sbFilterStatement.Append("EXISTS (SELECT NULL ")
            sbFilterStatement.Append("FROM <Schema>.<ForeignTable> <WITH NOLOCK> ")
            sbFilterStatement.Append("WHERE <PrimaryTableAlias>.<PrimaryTableID> = <ForeignTable>.<ForeignTableID>")
            sbFilterStatement.Append(" AND <ForeignTable>.<Column> IN (<ColumnParameters>)")
            sbFilterStatement.AppendLine(")")

            sbFilterStatement.Replace("<ForeignTable>", "DefectActivityLocation")
            sbFilterStatement.Replace("<PrimaryTableID>", Location.LocationIDDescriptor.DatabaseColumnName)
            sbFilterStatement.Replace("<ForeignTableID>", DefectActivity.DefectActivityLocationLocationIDColumn.DatabaseColumnName)
            sbFilterStatement.Replace("<Column>", DefectActivity.DefectActivityLocationActivityIDColumn.DatabaseColumnName)

            ' One SQL parameter is added per activity key; with two activities the IN list becomes
            ' their two parameter names joined by a comma, so no key value is written into the SQL
            ' text.
            Dim lstParams As List(Of SqlParameter) = (From da In Me.DefectActivitiesToLoadFor Select queryBuilder.AddSqlParameter(da.PrimaryKey)).ToList
            sbFilterStatement.Replace("<ColumnParameters>", String.Join(",", (From p In lstParams Select p.ParameterName)))

            queryBuilder.AddFilter(sbFilterStatement.ToString)
        End If

        If Me.JobToLoadFor IsNot Nothing Then
            Dim sbFilterStatement As New StringBuilder(128)
            sbFilterStatement.Append("EXISTS (SELECT NULL ")
            sbFilterStatement.Append("FROM <Schema>.<ForeignTable> <WITH NOLOCK> ")
            sbFilterStatement.Append("WHERE <PrimaryTableAlias>.<PrimaryTableID> = <ForeignTable>.<ForeignTableID>")
            sbFilterStatement.Append(" AND <ForeignTable>.<Column> = <ColumnParameter>")
            sbFilterStatement.AppendLine(")")

            sbFilterStatement.Replace("<ForeignTable>", "JobLocation")
            sbFilterStatement.Replace("<PrimaryTableID>", Location.LocationIDDescriptor.DatabaseColumnName)
            sbFilterStatement.Replace("<ForeignTableID>", Job.JobLocationLocationIDColumn.DatabaseColumnName)
            sbFilterStatement.Replace("<Column>", Job.JobLocationJobIDColumn.DatabaseColumnName)

            ' The job is matched on JobID, while the other options pass PrimaryKey.
            Dim param As SqlParameter = queryBuilder.AddSqlParameter(Me.JobToLoadFor.JobID)
            sbFilterStatement.Replace("<ColumnParameter>", param.ParameterName)

            queryBuilder.AddFilter(sbFilterStatement.ToString)
        End If

        ' Same EXISTS pattern as the job filter, with a single parameter compared by equality.
        If Me.InspectionQuestionToLoadFor IsNot Nothing Then
            Dim sbFilterStatement As New StringBuilder(128)
            sbFilterStatement.Append("EXISTS (SELECT NULL ")
            sbFilterStatement.Append("FROM <Schema>.<ForeignTable> <WITH NOLOCK> ")
            sbFilterStatement.Append("WHERE <PrimaryTableAlias>.<PrimaryTableID> = <ForeignTable>.<ForeignTableID>")
            sbFilterStatement.Append(" AND <ForeignTable>.<Column> = <ColumnParameter>")
            sbFilterStatement.AppendLine(")")

            sbFilterStatement.Replace("<ForeignTable>", "InspectionQuestionLocation")
            sbFilterStatement.Replace("<PrimaryTableID>", Location.LocationIDDescriptor.DatabaseColumnName)
            sbFilterStatement.Replace("<ForeignTableID>", InspectionQuestion.InspectionQuestionLocationLocationIDColumn.DatabaseColumnName)
            sbFilterStatement.Replace("<Column>", InspectionQuestion.InspectionQuestionIDDescriptor.DatabaseColumnName)

            Dim param As SqlParameter = queryBuilder.AddSqlParameter(Me.InspectionQuestionToLoadFor.PrimaryKey)
            sbFilterStatement.Replace("<ColumnParameter>", param.ParameterName)

            queryBuilder.AddFilter(sbFilterStatement.ToString)
        End If

        If Me.InspectionDefectToLoadFor IsNot Nothing Then
            ' AddExistsInTableFilter receives the same pieces the hand-built filters assemble:
            ' link table, Location key, the link table's location column, its related-item column
            ' and the key value.
            queryBuilder.AddExistsInTableFilter("InspectionDefectLocation", Location.LocationIDDescriptor, InspectionDefect.InspectionDefectLocation_LocationIDColumn, InspectionDefect.InspectionDefectLocation_InspectionDefectIDColumn, Me.InspectionDefectToLoadFor.PrimaryKey)
        End If

        If Me.WorkflowTemplateToLoadFor IsNot Nothing Then
            queryBuilder.AddExistsInTableFilter("WorkflowTemplateLocation", Location.LocationIDDescriptor, WorkflowTemplate.WorkflowTemplateLocationLocationIDColumn, WorkflowTemplate.WorkflowTemplateLocationWorkflowTemplateIDColumn, Me.WorkflowTemplateToLoadFor.PrimaryKey)
        End If

        'DRM-1013
        If Me.RetrieveActiveItemsOnly Then
            ' Adds an equality test so only rows whose IsActive column is true are loaded.
            queryBuilder.AddEqualityFilter(Of Boolean)(Location.IsActiveDescriptor, True)
        End If

        Return queryBuilder
    End Function

End Class
