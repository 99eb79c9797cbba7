' Serves as the base for report rows. Each row belongs to an ExecutiveWorkflowReportRows
' collection, and that collection decides which columns the row shows. Subclasses supply the cell
' values, the colours and an optional description label. From these the row exposes one dynamic
' property per displayed column and builds Excel cells for two exporters, using black text on
' white where no colour is set.
Imports System.ComponentModel
Imports System.Drawing
Imports FenvoRix.Foundation

Public MustInherit Class WorkflowReportRow
    Inherits DynamicEntity
    ''' <summary>
    ''' Shared with subclasses; it supplies the displayed columns, row indexes, column lookup and
    ''' aggregate values.
    ''' </summary>
    Protected m_OwningCollection As ExecutiveWorkflowReportRows
    Private m_PDs As List(Of PropertyDescriptor)

    Public MustOverride Function GetColumnValue(ByVal column As ExecutiveReportColumnWrapper) As Object

    Public Shared ReadOnly ColumnDescriptionDescriptor As New BusinessEntityPropertyDescriptor("ColumnDescription") With {.FriendlyName = "Description"}

    Public Sub New(ByVal owningCollection As ExecutiveWorkflowReportRows)
        m_OwningCollection = owningCollection
    End Sub


    ''' <summary>
    ''' The list is read live from the owning collection on each access, except where m_PDs has
    ''' already cached it.
    ''' </summary>
    Private ReadOnly Property ReferencedColumns As IEnumerable(Of ExecutiveReportColumnWrapper)
        Get
            Return m_OwningCollection.ColumnsToDisplay
        End Get
    End Property

    ''' <summary>
    ''' For use in labels
    ''' </summary>
    Public ReadOnly Property ColumnDescription As String
        Get
            Return GetColumnDescription()
        End Get
    End Property

    <CLSCompliant(False)>
    Public Function GetExcelCells() As IEnumerable(Of DataGridViewRowsExporter.ExcelCell(Of Object))
        ' Cells are never italic or bold; a missing foreground or background falls back to black
        ' or white.
        Dim getRowFormatting As Func(Of ExecutiveReportColumnWrapper, DataGridViewRowsExporter.ExcelRowFormatting) =
            Function(column)
                Dim isRowItalic = False
                Dim isRowBold = False
                Dim colourInformation = GetColourInformation(column, GetColumnValue(column))
                ' Item2 is the foreground colour and Item1 the background, matching the order of
                ' the named tuple.
                Return New DataGridViewRowsExporter.ExcelRowFormatting(isRowItalic, isRowBold, colourInformation.Item2.GetValueOrDefault(Color.Black), colourInformation.Item1.GetValueOrDefault(Color.White))
            End Function
        ' The row index is looked up once for every cell, and each cell takes its column sequence
        ' from the column.
        Return ReferencedColumns.Select(Function(rc) New DataGridViewRowsExporter.ExcelCell(Of Object)(Me, New DataGridViewRowsExporter.ExcelColumnFormatting(rc.GetColumnStringFormatting(), rc.ReturnType, Nothing, Nothing), getRowFormatting(rc), Me.m_OwningCollection.IndexOf(Me), rc.ColumnSequence)).ToList
    End Function

    <CLSCompliant(False)>
    Public Function GetExcelCells_Epp() As IEnumerable(Of DataGridViewRowsExporterEPPlus.ExcelCellEPPlus(Of Object))
        Dim getRowFormatting As Func(Of ExecutiveReportColumnWrapper, DataGridViewRowsExporterEPPlus.ExcelRowFormattingEPPlus) =
            Function(column)
                Dim isRowItalic = False
                Dim isRowBold = False
                Dim colourInformation = GetColourInformation(column, GetColumnValue(column))
                Return New DataGridViewRowsExporterEPPlus.ExcelRowFormattingEPPlus(isRowItalic, isRowBold, colourInformation.Item2.GetValueOrDefault(Color.Black), colourInformation.Item1.GetValueOrDefault(Color.White))
            End Function
        ' Looked up once here and reused for every cell, unlike in GetExcelCells.
        Dim rowIndex = Me.m_OwningCollection.IndexOf(Me)
        Return ReferencedColumns.Select(Function(rc) Tuple.Create(rc.ColumnSequence, rc.GetExcelColumnFormatting_Epp(), getRowFormatting(rc))).
            Select(Function(t) New DataGridViewRowsExporterEPPlus.ExcelCellEPPlus(Of Object)(Me, t.Item2, t.Item3, rowIndex, t.Item1)).ToList()
    End Function
    Public Function GetColourInformation(ByVal databoundPropertyName As String, value As Object) As (Color?, Color?)
        ' An unknown property name returns two empty colours instead of throwing.
        Dim columnToUse = Me.m_OwningCollection.GetColumnByPropertyName(databoundPropertyName)
        If columnToUse Is Nothing Then
            Return (Nothing, Nothing)
        End If
        Return GetColourInformation(columnToUse, value)
    End Function

    Protected NotOverridable Overrides Function GetDynamicPropertyDescriptors() As IEnumerable(Of PropertyDescriptor)
        ' Built on the first call and never refreshed, so columns added to the collection later do
        ' not appear as properties of this row.
        If m_PDs Is Nothing Then
            m_PDs = ReferencedColumns.Select(Function(rc) rc.GetPropertyDescriptor()).ToList
        End If
        ' Union drops any descriptor that is present in both the base set and the column set.
        Return MyBase.GetDynamicPropertyDescriptors.Union(m_PDs)
    End Function

    Protected Overridable Function GetColourInformation(ByVal column As ExecutiveReportColumnWrapper, value As Object) As (BackgroundColour As Color?, ForegroundColour As Color?)
        ' The default gives no colours, which the exporters show as black on white.
        Return Nothing
    End Function

    Protected Overridable Function GetColumnDescription() As String
        Return Nothing
    End Function

End Class
