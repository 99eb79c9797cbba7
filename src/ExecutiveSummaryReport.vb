' Builds a summary report that runs live Job data through an ordered list of row filters and
' produces a table of job counts and contract-value totals per row, without storing any generated
' results. Rows is the single piece of state: GetReportData, Copy, validation and the save, cancel
' and load hooks all pass through to it. Loading goes through GetLoadBuilder, which registers each
' report by ID so that row records read in the same load can be attached to their parent report.
' Deleting a report deletes its rows first.
Imports System.Data.SqlClient

Imports FenvoRix.Foundation

''' <summary>
''' Differs from Executive Work Volume Report because saved data is not used (no ReportData saved),
''' only filtered and grouped to generate the report
''' </summary>
Partial Public Class ExecutiveSummaryReport
  Inherits ExecutiveReport
  Implements OfflineSyncLog.IOfflineSynchronisable

  ''' <summary>
  ''' Each row supplies a Sequence used for ordering, a Title shown in the output and a filter that
  ''' picks which jobs it counts.
  ''' </summary>
  Private m_Rows As New ExecutiveReportRowCollection

#Region "Properties"
  Public ReadOnly Property Rows As ExecutiveReportRowCollection
    Get
      Return m_Rows
    End Get
  End Property

  Public Const SUMMARY_REPORT_DATABASE_TABLE As String = "ReportSummary"

  Public Overrides ReadOnly Property ReportType As ExecutiveReport.ReportTypeEnum
    Get
      Return ExecutiveReport.ReportTypeEnum.SummaryReport
    End Get
  End Property

#Region "IOfflineSynchronisable"

  Public ReadOnly Property OfflineSyncTableName As String Implements OfflineSyncLog.IOfflineSynchronisable.OfflineSyncTableName
    Get
      Return SUMMARY_REPORT_DATABASE_TABLE
    End Get
  End Property

  Public ReadOnly Property PrimaryKey As Guid Implements OfflineSyncLog.IOfflineSynchronisable.PrimaryKey
    Get
      Return Me.ReportID
    End Get
  End Property

#End Region

#End Region

#Region "Public Methods"
  ''' <summary>
  ''' Builds three columns (Row, Job Count, Total Contract Value) and adds one DataRow per report
  ''' row in Sequence order, also recording which jobs produced each DataRow.
  ''' </summary>
  Public Overrides Function GetReportData(reportDataSource As IEnumerable) As ExecutiveReportGeneratedData
    Dim reportData = New ExecutiveSummaryReportGeneratedData
    'Create table
    reportData.DataTable = New DataTable("Summary Report")
    'Create dictionary to hold data and DataRows
    reportData.RowDictionary = New Dictionary(Of DataRow, IEnumerable(Of Job))

    ' A null source returns a table with no columns and an empty dictionary, so callers must cope
    ' with a column-less table.
    If reportDataSource Is Nothing Then Return reportData

    ' Any item in the source that is not a Job is dropped here and never reaches a row filter.
    Dim jobs = reportDataSource.OfType(Of Job).ToList

    Dim rowColumn = New DataColumn
    rowColumn.DataType = GetType(String)
    rowColumn.Caption = "Row"
    rowColumn.ColumnName = "Row"
    rowColumn.AllowDBNull = True
    reportData.DataTable.Columns.Add(rowColumn)

    'Add Job Count Column
    Dim jobCountColumn = New DataColumn
    jobCountColumn.DataType = GetType(Integer)
    jobCountColumn.Caption = "Job Count"
    jobCountColumn.ColumnName = "Job Count"
    reportData.DataTable.Columns.Add(jobCountColumn)

    'Add Total Contract Value column
    Dim totalContractValueColumn = New DataColumn
    totalContractValueColumn.DataType = GetType(Decimal)
    totalContractValueColumn.Caption = "Total Contract Value"
    totalContractValueColumn.ColumnName = "Total Contract Value"
    reportData.DataTable.Columns.Add(totalContractValueColumn)


    'Enumerate over rows and populate data
    For Each row In From r In Rows Order By r.Sequence
      Dim newRow = reportData.DataTable.NewRow
      ' The filter result is materialised once so that the count, the sum and the dictionary entry
      ' all use the same set; for example, matched jobs worth 100, 250 and 50 give a Job Count of
      ' 3 and a total of 400.
      Dim summaryJobs = row.GetFilteredJobs(jobs).ToList

      newRow(rowColumn) = row.Title
      newRow(jobCountColumn) = summaryJobs.Count
      newRow(totalContractValueColumn) = summaryJobs.Sum(Function(j) j.ContractValueIncGST)

      reportData.DataTable.Rows.Add(newRow)
      ' The dictionary keeps the exact jobs behind each DataRow so that a caller can drill down
      ' from a table row to its jobs.
      reportData.RowDictionary.Add(newRow, summaryJobs)

      ' This is the count of every Job in the source, not just the jobs this row matched.
      reportData.TotalJobCount = jobs.Count
    Next


    Return reportData
  End Function

  ''' <summary>
  ''' The copy gets a "Copy of" name and new row objects whose filter items are copied over, so
  ''' editing the copy's rows leaves the original's rows unchanged.
  ''' </summary>
  Public Overrides Function Copy() As ExecutiveReport
    With Me
      Dim reportCopy = New ExecutiveSummaryReport
      reportCopy.Name = "Copy of " & .Name
      reportCopy.ReportCategory = .ReportCategory
      reportCopy.Description = .Description

      reportCopy.Rows.AddRange((From r In .Rows Order By r.Sequence).Select(Function(r)
                                                                              Dim newRow = New ExecutiveReportRow()
                                                                              ' Each copied row is pointed at the new report
                                                                              ' rather than at the report it came from.
                                                                              newRow.ParentReport = reportCopy
                                                                              newRow.Sequence = r.Sequence
                                                                              newRow.Title = r.Title
                                                                              ExecutiveReportFilter.CopyFilterItems(r.MainFilter, newRow.MainFilter)
                                                                              Return newRow
                                                                            End Function))

      ' Renumbers the copied rows after they have been added in their original Sequence order.
      reportCopy.Rows.Resequence()

      Return reportCopy
    End With
  End Function

  ''' <summary>
  ''' A report counts as invalid if either the base report or any of its rows reports errors.
  ''' </summary>
  Public Overrides ReadOnly Property HasErrors As Boolean
    Get
      If MyBase.HasErrors Then
        Return True
      ElseIf Me.Rows.HasErrors Then
        Return True
      Else
        Return False
      End If
    End Get
  End Property

  Protected Overrides ReadOnly Property DatabaseTableName As String
    Get
      Return SUMMARY_REPORT_DATABASE_TABLE
    End Get
  End Property

  ''' <summary>
  ''' Two callbacks share summaryReportDictionary: the report ID column registers each loaded
  ''' report, and the row loader's report ID column looks up that parent and attaches the row. The
  ''' report must be registered before its rows are read, because the dictionary indexer throws for
  ''' a report ID that is not present.
  ''' </summary>
  Public Shared Shadows Function GetLoadBuilder(functionDictionary As IDictionary(Of Object, [Function]), _
                                               serviceDictionary As IDictionary(Of Guid, Service), _
                                               filterDictionary As IDictionary(Of Guid, ExecutiveReportFilter), _
                                               reportCategoryDictionary As IDictionary(Of Guid, ReportCategory) _
                                               ) As NewOnSiteSqlLoadBuilder(Of ExecutiveSummaryReport)

    Dim summaryReportDictionary = New Concurrent.ConcurrentDictionary(Of Guid, ExecutiveSummaryReport)
    Dim loadBuilder = ExecutiveReport.GetLoadBuilder(Of ExecutiveSummaryReport)(reportCategoryDictionary)
    loadBuilder.AddLoadBuilder(Of Foundation.SqlLoadBuilderWithContext(Of ExecutiveReportRow))(ExecutiveReportRow.GetLoadBuilder3g(summaryReportDictionary, filterDictionary)) _
                      .AddColumn(Of Guid, ExecutiveReportRow)(ExecutiveReport.ReportIDDescriptor, Sub(r, ValueFromDatabase)
                                                                                                    summaryReportDictionary(ValueFromDatabase).Rows.AddFromDataBase(r)
                                                                                                  End Sub)
    loadBuilder.SqlTable = ExecutiveSummaryReport.SUMMARY_REPORT_DATABASE_TABLE
    loadBuilder.BusinessEntityConstructorFunction = Function() New ExecutiveSummaryReport
    loadBuilder.AddColumn(Of ExecutiveSummaryReport, Guid)(ExecutiveReport.ReportIDDescriptor, Sub(r, ValueFromDatabase)
                                                                                                 summaryReportDictionary.TryAdd(ValueFromDatabase, r)
                                                                                               End Sub)
    Return loadBuilder.GetSelf
  End Function


#End Region

#Region "Overrides"
  ''' <summary>
  ''' Marks every row as removed and saves those deletions before the report's own delete, so that
  ''' row records are gone before the parent record.
  ''' </summary>
  Protected Overrides Function SaveDeleted(sqlConn As System.Data.SqlClient.SqlConnection, _
                                           Optional transaction As SqlTransaction = Nothing) As Integer
    Dim savedCount As Integer = 0

    Me.m_Rows.RemoveAll()
    savedCount += OnSiteBusinessEntityBaseWithSavePattern.Save(Of ExecutiveReportRow)(Me.m_Rows, sqlConn, transaction)

    Return savedCount + MyBase.SaveDeleted(sqlConn, transaction)
  End Function

  ''' <summary>
  ''' Rows are saved before the base dependencies.
  ''' </summary>
  Protected Overrides Function SaveDependencies(sqlConn As System.Data.SqlClient.SqlConnection, _
                                                Optional transaction As SqlTransaction = Nothing) As Integer
    Dim savedCount As Integer = 0

    savedCount += OnSiteBusinessEntityBaseWithSavePattern.Save(Of ExecutiveReportRow)(Me.m_Rows, sqlConn, transaction)

    Return savedCount + MyBase.SaveDependencies(sqlConn, transaction)
  End Function

  Protected Overrides Sub CancelSaveEntityInternal()
    Me.Rows.CancelSaveEntities()
    MyBase.CancelSaveEntityInternal()
  End Sub

  Protected Overrides Sub EndSaveEntityInternal()
    MyBase.EndSaveEntityInternal()
    Me.Rows.EndSaveEntities()
  End Sub

  Protected Overrides Sub EndLoadEntityInternal()
    MyBase.EndLoadEntityInternal()
    Me.Rows.EndLoadEntities()
  End Sub

  Public Overrides Sub Validate()
    MyBase.Validate()
    Me.Rows.Validate()
  End Sub
#End Region

End Class

''' <summary>
''' Holds the output of GetReportData: each RowDictionary key is a DataRow in DataTable, and
''' TotalJobCount is the number of Job items in the source.
''' </summary>
Public Class ExecutiveSummaryReportGeneratedData
  Inherits ExecutiveReportGeneratedData
  Public Property TotalJobCount As Integer
  Public Property RowDictionary As Dictionary(Of DataRow, IEnumerable(Of Job))
End Class
