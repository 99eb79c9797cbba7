' Holds the database table names, schema names and column descriptors that data-access code uses
' for chart and dashboard storage, so each name is defined once as a constant or shared read-only
' field. All three tables are placed in the same schema, and both column descriptors pair a column
' name with SqlDbType.UniqueIdentifier.
Option Explicit On
Option Infer Off
Option Strict On

Imports FenvoRix.Foundation

Public Module DashboardSchemaInformation

#Region " Schema Name "

    '===============
    ' Chart
    '

    Public Const CHART_DATABASE_TABLE_NAME As String = "Chart"

    Public Const CHART_SCHEMA_NAME As String = "oscdash"

    ''' <summary>
    ''' Database table name for ChartMultipleValueColumns.
    ''' </summary>
    Public Const CHART_MULTIPLE_VALUE_COLUMNS_DATABASE_TABLE_NAME As String = "ChartMultipleValueColumns"

    ''' <summary>
    ''' Database Schema for ChartMultipleValueColumns.
    ''' </summary>
    Public Const CHART_MULTIPLE_VALUE_COLUMNS_SCHEMA_NAME As String = "oscdash"

    '===============
    ' Dashboard 
    '
    Public Const DASHBOARD_DATABASE_TABLE_NAME As String = "Dashboard"
    Public Const DASHBOARD_SCHEMA_NAME As String = "oscdash"

#End Region

#Region " Columns "

    '===============
    ' Chart
    '
    Public ReadOnly Chart_WorkflowReportContextColumnIDColumn As New BusinessEntityPropertyDescriptor("WorkflowReportContextColumnID", SqlDbType.UniqueIdentifier)

    ''' <summary>
    ''' Built like the descriptor above: a GUID-typed column named after the field.
    ''' </summary>
    Public ReadOnly Chart_WorkflowReportSecondaryColumnID As New BusinessEntityPropertyDescriptor("WorkflowReportSecondaryColumnID", SqlDbType.UniqueIdentifier)


#End Region

End Module
