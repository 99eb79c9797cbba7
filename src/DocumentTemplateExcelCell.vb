' Defines an Excel cell reference in a document template, persisted in its own table and tied to a
' single sheet. A cell belongs to its sheet through the ExcelSheetID column, which is written only
' while the entity is in the Created state. Changing sheets therefore does not edit the cell:
' MoveToSheet builds a new cell on the target sheet and drops the old one from its sheet. Load
' fetches every cell of one sheet. IsBusinessRuleCompliant guards MoveToSheet, and Validate checks
' the address format.
Imports System.Text.RegularExpressions
Imports FenvoRix.Foundation

Public Class DocumentTemplateExcelCell
  Inherits DocumentTemplateReference

  Public Const DOCUMENT_TEMPLATE_EXCEL_CELL_DATABASE_TABLE As String = "DocumentTemplateExcelCell"

  ''' <summary>
  ''' Maps the DocumentTemplateExcelSheet property to the ExcelSheetID column, for use by both the
  ''' save builder and the load filter.
  ''' </summary>
  Public Shared Shadows ReadOnly DocumentTemplateExcelSheetDescriptor As BusinessEntityPropertyDescriptor = BusinessEntityPropertyDescriptor.GetPropertyDescriptor(Of DocumentTemplateExcelCell, DocumentTemplateExcelSheet)(Function(dtec) dtec.DocumentTemplateExcelSheet)
  ''' <summary>
  ''' Accepts one or more letters followed by one or more digits, such as "B12" or "AA3". It rejects
  ''' "12B", "$B$12" and ranges like "A1:B2".
  ''' </summary>
  Private Shared s_ExcelCellAddressRegularExpression As Regex = New Regex("^[a-zA-Z]+[0-9]+$")

  <BusinessEntityPropertyDescriptor(SqlDbType.UniqueIdentifier, DatabaseColumnName:="ExcelSheetID")>
  Public Property DocumentTemplateExcelSheet() As DocumentTemplateExcelSheet
    <DebuggerStepThrough()>
    Get
      Return m_DocumentTemplateExcelSheet
    End Get
    Set(value As DocumentTemplateExcelSheet)
      ' The sheet can be assigned only while PersistenceState is Created, so a stored cell never
      ' changes sheet in place.
      If Me.PersistenceState <> IPersistenceState.PersistenceStateEnum.Created Then
        Throw New Exception("Cannot set DocumentTemplateExcelSheet when PersistenceState <> Created")
      End If
      m_DocumentTemplateExcelSheet = value
    End Set
  End Property
  Private m_DocumentTemplateExcelSheet As DocumentTemplateExcelSheet
  ''' <summary>
  ''' Its Name is what IsBusinessRuleCompliant matches to spot a MoveToSheet permission check.
  ''' </summary>
  Private MoveToSheetDescriptor As New BusinessEntityMethodDescriptor("MoveToSheet")

  Public Function MoveToSheet(excelSheet As DocumentTemplateExcelSheet) As DocumentTemplateExcelCell
    ' The sheet is fixed once a cell is stored, so the move produces a fresh cell that copies the
    ' reference data and points at the target sheet.
    Dim dteCell As New DocumentTemplateExcelCell With {
      .Reference = Me.Reference,
      .ReferenceService = Me.ReferenceService,
      .ReportableProperty = Me.ReportableProperty,
      .DocumentTemplateExcelSheet = excelSheet
    }

    ' The old cell is removed from its own sheet's collection before the copy joins the target
    ' collection.
    Me.DocumentTemplateExcelSheet.ExcelCells.Remove(Me)
    excelSheet.ExcelCells.Add(dteCell)
    Return dteCell
  End Function
  Protected Overrides ReadOnly Property DatabaseTableName As String
    Get
      Return DOCUMENT_TEMPLATE_EXCEL_CELL_DATABASE_TABLE
    End Get
  End Property
  Protected Overrides Function GetSaveBuilder() As SqlBuilder
    Dim saveBuilder As SqlBuilder = MyBase.GetSaveBuilder()

    ' The sheet column is written only for new rows, matching the setter rule that the sheet
    ' cannot change later. DocumentTemplateExcelSheet must be set by this point.
    If Me.PersistenceState = IPersistenceState.PersistenceStateEnum.Created Then
      saveBuilder.AddColumn(DocumentTemplateExcelSheetDescriptor, Me.DocumentTemplateExcelSheet.ExcelSheetID)
    End If

    Return saveBuilder.GetSelf()
  End Function
  Public Shared Shadows Function Load(
                                     excelSheet As DocumentTemplateExcelSheet,
                                     sqlConn As SqlClient.SqlConnection,
                                     Optional sqlTrans As SqlClient.SqlTransaction = Nothing
                                     ) As List(Of DocumentTemplateExcelCell)
    If excelSheet Is Nothing Then
      Throw New ArgumentNullException("excelSheet", "Cannot load Excel Cells with no Excel Sheet.")
    End If
    ' All services are loaded and keyed by primary key so the load builder can resolve each cell's
    ' ReferenceService. Duplicate keys would make ToDictionary throw.
    Dim servicesKeyedByGuid As Dictionary(Of Guid, Service) = Service.Load(sqlConn, sqlTrans).ToDictionary(Function(s) s.PrimaryKey)
    ' The factory sets each loaded cell's sheet to the caller's instance, so every result shares
    ' that object.
    Dim sqlLoadBuilder As SqlLoadBuilderWithContext(Of DocumentTemplateExcelCell) = GetLoadBuilder(Of DocumentTemplateExcelCell)(servicesKeyedByGuid, Function() New DocumentTemplateExcelCell With {.DocumentTemplateExcelSheet = excelSheet})
    sqlLoadBuilder.DatabaseTable = DOCUMENT_TEMPLATE_EXCEL_CELL_DATABASE_TABLE

    sqlLoadBuilder.WhereBuilder.Where(DocumentTemplateExcelSheetDescriptor, Op.Equals, excelSheet.ExcelSheetID)

    Return sqlLoadBuilder.Load(sqlConn, sqlTrans)
  End Function
  Protected Overrides Function IsBusinessRuleCompliant(permissionAssister As PermissionAssister) As Boolean
    If Not MyBase.IsBusinessRuleCompliant(permissionAssister) Then
      Return False
    End If

    ' Only MoveToSheet requests that ask for business rules receive extra checks. All other
    ' requests pass once the base check passes.
    If permissionAssister.PermissionRequest.HasFlag(PermissionRequestEnum.HasBusinessRules) AndAlso permissionAssister.Name = Me.MoveToSheetDescriptor.Name Then
      Dim methodPermissionAssister As MethodPermissionAssister = DirectCast(permissionAssister, MethodPermissionAssister)
      ' The target must be a real sheet that differs by reference from the current one. Nothing
      ' and the NoDocumentTemplateExcelSheet placeholder are refused.
      Return methodPermissionAssister.Arguments.First() IsNot Nothing AndAlso methodPermissionAssister.Arguments.First() IsNot Me.DocumentTemplateExcelSheet AndAlso methodPermissionAssister.Arguments.First() IsNot DocumentTemplateExcelSheet.NoDocumentTemplateExcelSheet
    End If

    Return True
  End Function

  Public Overrides Sub Validate()
    MyBase.Validate()
    ' The format check is skipped when base validation has already flagged Reference, so a field
    ' carries only one error.
    If Not HasError(ReferenceDescriptor) Then
      If Not s_ExcelCellAddressRegularExpression.IsMatch(Reference) Then
        SetError(ReferenceDescriptor, "Invalid Cell Address.")
      End If
    End If
  End Sub
End Class
