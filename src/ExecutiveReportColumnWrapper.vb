' Wraps one ExecutiveReportColumn for display, grid binding and Excel export through EPPlus. Most
' properties read straight through to the wrapped column, and the two alignment properties turn
' its enums into EPPlus values. Formatters are copied once into an editable
' ColumnFormatterCollection. Edits are made on that copy, and PushColumnFormatterChanges writes
' new, changed and deleted formatters back to the column. ConvertToExcelColumn_Epp links the
' export column to the grid data by the name that GetPropertyDescriptor produces.
Imports FenvoRix.Foundation

Public Class ExecutiveReportColumnWrapper
    Inherits BusinessEntityBaseWithSavePattern

    Private m_ColumnBeingRepresented As ExecutiveReportColumn
    ''' <summary>
    ''' Stays Nothing until the ColumnFormatters getter first runs, and later reads return the same
    ''' instance. RemoveColumnFormatter, PushColumnFormatterChanges and the move methods use this
    ''' field directly, so ColumnFormatters has to be read before any of them is called.
    ''' </summary>
    Private m_ColumnFormatters As ColumnFormatterCollection

    ''' <summary>
    ''' Shared descriptor for ColumnSequence, typed Int32 and built from the property lambda, so it
    ''' can name that property without a hard-coded string.
    ''' </summary>
    Public Shared ReadOnly ColumnSequenceDescriptor As BusinessEntityPropertyDescriptor = BusinessEntityPropertyDescriptor.GetPropertyDescriptor(Of ExecutiveReportColumnWrapper, Int32)(Function(er) er.ColumnSequence)


    Public Sub New(ByVal columnBeingRepresented As ExecutiveReportColumn)
        Me.m_ColumnBeingRepresented = columnBeingRepresented
    End Sub

    Public ReadOnly Property ColumnFormatters As ColumnFormatterCollection
        Get
            ' On first access each formatter of the column is wrapped in a new ColumnFormatter.
            ' Each is added between BeginLoadEntity and EndLoadEntity so the add counts as loading
            ' from the database, and the list is then sorted by Sequence in ascending order.
            If m_ColumnFormatters Is Nothing Then
                m_ColumnFormatters = New ColumnFormatterCollection
                m_ColumnBeingRepresented _
                    .ColumnFormatters _
                    .Select(Function(cf) New ColumnFormatter(cf)) _
                    .ToList _
                    .ForEach(Sub(ei)
                                 ei.BeginLoadEntity()
                                 m_ColumnFormatters.AddFromDataBase(ei)
                                 ei.EndLoadEntity()
                             End Sub)

                m_ColumnFormatters.ApplySort(ColumnFormatter.SequenceDescriptor.Name, System.ComponentModel.ListSortDirection.Ascending)
            End If
            Return m_ColumnFormatters
        End Get
    End Property

    Public ReadOnly Property ColumnDefaultSort As System.ComponentModel.ListSortDirection?
        Get
            ' Ascending and Descending map to the matching ListSortDirection, None gives Nothing
            ' to mean no default sort, and any other value throws.
            Select Case m_ColumnBeingRepresented.DefaultSort
                Case OnSiteBusinessEntities.ExecutiveReportColumn.DefaultSortEnum.Ascending
                    Return System.ComponentModel.ListSortDirection.Ascending
                Case OnSiteBusinessEntities.ExecutiveReportColumn.DefaultSortEnum.Descending
                    Return System.ComponentModel.ListSortDirection.Descending
                Case OnSiteBusinessEntities.ExecutiveReportColumn.DefaultSortEnum.None
                    Return Nothing
                Case Else
                    Throw New NotImplementedException("Default sort """ & m_ColumnBeingRepresented.DefaultSort.ToString & """ not implemented.")
            End Select
        End Get
    End Property

    Public ReadOnly Property ColumnFilters As IEnumerable(Of WorkflowColumnFilter)
        Get
            ' The Select is lazy, so each enumeration creates new WorkflowColumnFilter wrappers
            ' rather than reusing earlier ones.
            Return m_ColumnBeingRepresented.ColumnFilters.Select(Function(cf) New WorkflowColumnFilter(cf))
        End Get
    End Property

    Public ReadOnly Property ColumnIdentifier As Guid
        Get
            Return m_ColumnBeingRepresented.ReportColumnID
        End Get
    End Property

    Public ReadOnly Property ColumnTitle As String
        Get
            Return m_ColumnBeingRepresented.Title
        End Get
    End Property

    Public ReadOnly Property ReturnType As Type
        Get
            Return m_ColumnBeingRepresented.ReturnType
        End Get
    End Property

    <BusinessEntityPropertyDescriptor()>
    Public ReadOnly Property ColumnSequence As Integer
        Get
            Return m_ColumnBeingRepresented.Sequence
        End Get
    End Property

    Public ReadOnly Property ColumnWidth As Integer
        Get
            Return m_ColumnBeingRepresented.DefaultWidth
        End Get
    End Property

    Public ReadOnly Property ShowMedian As Boolean
        Get
            Return m_ColumnBeingRepresented.ShowMedian
        End Get
    End Property

    Public ReadOnly Property ShowSubTotal As Boolean
        Get
            Return m_ColumnBeingRepresented.ShowSubTotal
        End Get
    End Property

    Public ReadOnly Property ShowAverage As Boolean
        Get
            Return m_ColumnBeingRepresented.ShowAverage
        End Get
    End Property

    Public ReadOnly Property ShowStandardDeviation As Boolean
        Get
            Return m_ColumnBeingRepresented.ShowStandardDeviation
        End Get
    End Property

    Public ReadOnly Property DoesColumnShowStatisticalInformation As Boolean
        Get
            ' And and Or do not short-circuit, so every flag is read. The result is True only for
            ' a numeric column with at least one statistic turned on, and a non-numeric column
            ' gives False even with all four flags set.
            Return m_ColumnBeingRepresented.ReturnsAsNumber _
            And (ShowAverage _
            Or ShowMedian _
            Or ShowStandardDeviation _
            Or ShowSubTotal)
        End Get
    End Property

    <CLSCompliant(False)>
    Public ReadOnly Property ExcelVerticleAlignment As OfficeOpenXml.Style.ExcelVerticalAlignment
        Get
            ' Every column is centred vertically, whatever its settings.
            Return OfficeOpenXml.Style.ExcelVerticalAlignment.Center
        End Get
    End Property

    <CLSCompliant(False)>
    Public ReadOnly Property ExcelHorizontalAlignment As OfficeOpenXml.Style.ExcelHorizontalAlignment
        Get
            ' Only Center, Left and Right are mapped, and any other CellAlignment value throws
            ' NotSupportedException.
            Select Case m_ColumnBeingRepresented.CellAlignment
                Case OnSiteBusinessEntities.ExecutiveReportColumn.CellAlignmentEnum.Center
                    Return OfficeOpenXml.Style.ExcelHorizontalAlignment.Center
                Case OnSiteBusinessEntities.ExecutiveReportColumn.CellAlignmentEnum.Left
                    Return OfficeOpenXml.Style.ExcelHorizontalAlignment.Left
                Case OnSiteBusinessEntities.ExecutiveReportColumn.CellAlignmentEnum.Right
                    Return OfficeOpenXml.Style.ExcelHorizontalAlignment.Right
                Case Else
                    Throw New NotSupportedException("CellAlignment value of """ & m_ColumnBeingRepresented.CellAlignment.ToString & """ not supported")
            End Select
        End Get
    End Property


    Public Function GetFunctionValue(workflow As WorkflowReportDataRow) As Object
        ' The value is computed from the row's ReferencedWorkflow, not from the row object itself.
        Return m_ColumnBeingRepresented.GetValue(workflow.ReferencedWorkflow)
    End Function

    Public Function GetPropertyDescriptor() As System.ComponentModel.PropertyDescriptor
        ' The property is named by the column ID string and typed by ReturnType. Its getter casts
        ' the bound object to WorkflowReportRow, so binding any other object type throws
        ' InvalidCastException on read.
        Return New Foundation.DynamicEntity.DynamicPropertyDescriptor(ColumnIdentifier.ToString, ReturnType) With {
            .GetValueFunction = Function(o) CType(o, WorkflowReportRow).GetColumnValue(Me)
        }
    End Function

    <CLSCompliant(False)>
    Public Function GetExcelColumnFormatting_Epp() As DataGridViewRowsExporterEPPlus.ExcelColumnFormattingEPPlus
        Return New DataGridViewRowsExporterEPPlus.ExcelColumnFormattingEPPlus(
            GetColumnStringFormatting,
            ReturnType,
            ExcelHorizontalAlignment,
            ExcelVerticleAlignment)
    End Function

    <CLSCompliant(False)>
    Public Function ConvertToExcelColumn_Epp() As DataGridViewRowsExporterEPPlus.ExcelColumnEPPlus

        ' The third argument gets plain String formatting with no format or alignment. The
        ' column's own format string, type and alignments come from GetExcelColumnFormatting_Epp
        ' and go in the fourth argument.
        Dim dataColumnFormatting As New DataGridViewRowsExporterEPPlus.ExcelColumnFormattingEPPlus(Nothing, GetType(String), Nothing, Nothing)
        Dim headerColumnFormatting As DataGridViewRowsExporterEPPlus.ExcelColumnFormattingEPPlus = GetExcelColumnFormatting_Epp()

        Return New DataGridViewRowsExporterEPPlus.DataPropertyNameExcelColumnEPPlus(
            ColumnTitle,
            ReturnType,
            dataColumnFormatting,
            headerColumnFormatting,
            ColumnSequence,
            GetPropertyDescriptor.Name,
            m_ColumnBeingRepresented.DefaultWidth,
            False)
    End Function

    Public Sub ClearCachedColumnFormatterInformation()
        ' Reads through the ColumnFormatters property, so it also builds the formatter copy if
        ' that has not happened yet.
        ColumnFormatters.ToList.ForEach(Sub(cf) cf.ClearAllCachedValues())
    End Sub

    Public Function GetColumnStringFormatting() As String
        Return m_ColumnBeingRepresented.GetColumnFormatting
    End Function

    Public Function CreateNewColumnFormatter() As ColumnFormatter
        ' The new formatter is bound to the wrapped column but is not added to m_ColumnFormatters
        ' here.
        Return New ColumnFormatter(m_ColumnBeingRepresented)
    End Function

    Public Sub RemoveColumnFormatter(formatterToRemove As ColumnFormatter)
        m_ColumnFormatters.Remove(formatterToRemove)
    End Sub


    Public Sub PushColumnFormatterChanges()
        ' New formatters are attached to the column first so that their persisted objects exist in
        ' its list before changes are pushed. Next, every formatter pushes its edits. Deleted ones
        ' then start saving, are taken out of the column's list, and EndSaveDeletedEntities runs
        ' last, once those removals are done.
        m_ColumnFormatters _
            .Where(Function(cf) cf.PersistenceState = IPersistenceState.PersistenceStateEnum.NewNotSaved) _
            .ToList _
            .ForEach(Sub(cf) _
                         m_ColumnBeingRepresented _
                         .ColumnFormatters _
                         .Add(cf.PersistedObject))
        m_ColumnFormatters.ToList.ForEach(Sub(cf) cf.PushChangesToPersistedObject)
        m_ColumnFormatters.DeleteBucket.ForEach(Sub(cf) cf.BeginSaveEntity)
        m_ColumnFormatters _
        .DeleteBucket _
        .ForEach(Sub(cf) m_ColumnBeingRepresented _
                 .ColumnFormatters _
                 .Remove(cf.PersistedObject))
        m_ColumnFormatters.EndSaveDeletedEntities()
    End Sub

    Public Sub MoveColumnFormatterUp(columnFormatterToMove As ColumnFormatter)
        ' The collection does the reordering, and the new order is written to the column only by
        ' PushColumnFormatterChanges.
        m_ColumnFormatters.MoveUp(columnFormatterToMove)
    End Sub

    Public Sub MoveColumnFormatterDown(columnFormatterToMove As ColumnFormatter)
        m_ColumnFormatters.MoveDown(columnFormatterToMove)
    End Sub
End Class
