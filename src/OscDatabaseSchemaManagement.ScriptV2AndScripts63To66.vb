' Holds the upgrade steps that raise the database schema to versions 63 through 66, plus the
' version bookkeeping they share. OscSqlScriptV2 keeps the current version, audit text and a
' semaphore GUID in one row of the Code table, picked out by DomainNumber 0 and CodeNumber 2, and
' each numbered script inherits from it. Each script reports its number through SqlScriptVersion
' and does its work in ExecuteSQLScriptStub, which calls its change steps in a fixed order and
' then ResetControlStates. The nested UtcDateConverter reads a table's date columns, shifts them
' to UTC in memory and writes them back row by row inside the shared transaction.
Imports FenvoRix.Foundation
Imports System.Data.SqlClient

Partial Public NotInheritable Class OscDatabaseSchemaManagement
  Inherits FenvoRix.Foundation.DatabaseSchemaManagement

  Partial Private NotInheritable Class OscSqlScript62
    Inherits OscSqlScript

    Partial Private Class UtcDateConverter

      ''' <summary>
      ''' One primary key value of a loaded row. It is kept as Object so that keys of any SQL type
      ''' can be passed back unchanged as the WHERE parameter that finds the same row again.
      ''' </summary>
      Private Class LoadedKeyColumn
        Public Property ColumnName As String
        Public Property DatabaseValue As Object
      End Class

      ''' <summary>
      ''' One date value of a loaded row. A Nullable Date lets a database NULL be told apart from a
      ''' real date, so NULL is skipped during conversion and written back as DBNull.
      ''' </summary>
      Private Class LoadedDateColumn
        Public Property ColumnName As String
        Public Property DatabaseValue As Date?
      End Class

      ''' <summary>
      ''' Works in three passes: read every row into memory, convert the dates, then issue one
      ''' UPDATE per row. All rows are buffered first so that the reader is closed before any UPDATE
      ''' runs on the same connection and transaction.
      ''' </summary>
      Public Sub ConvertToUtcTime()
        ' Union drops duplicates, so a column that is both a key and a UTC date column is selected
        ' only once. GetOrdinal still finds it for both lists.
        Dim columnNames = PrimaryKeyColumns.Union(UtcDateColumns).ToList
        Dim builder As New Text.StringBuilder(64)
        builder.Append("SELECT ").AppendLine(columnNames.ToCommaSeperatedString(Function(s) s))
        builder.Append("FROM ").AppendLine(Me.DatabaseTableName)
        Dim recordsToUpdate = New List(Of Tuple(Of List(Of UtcDateConverter.LoadedKeyColumn), List(Of UtcDateConverter.LoadedDateColumn)))
        ' Every command here is bound to s_SqlTransaction, so the reads and all the UPDATEs commit
        ' or roll back together with the rest of the script.
        Using command As New SqlClient.SqlCommand With {.Connection = s_SqlTransaction.Connection, .Transaction = s_SqlTransaction, .CommandText = builder.ToString}
          Using reader = command.ExecuteReader
            Do While reader.Read
              Dim keyColumns As New List(Of UtcDateConverter.LoadedKeyColumn)
              For Each columnName In Me.PrimaryKeyColumns
                ' Key values are stored raw, DBNull included, and are not interpreted.
                keyColumns.Add(New UtcDateConverter.LoadedKeyColumn() With {.ColumnName = columnName, .DatabaseValue = reader.GetValue(reader.GetOrdinal(columnName))})
              Next
              Dim dateColumns As New List(Of UtcDateConverter.LoadedDateColumn)
              For Each columnName In Me.UtcDateColumns
                Dim databaseValue As Date? = Nothing
                Dim ordinal = reader.GetOrdinal(columnName)
                If Not reader.IsDBNull(ordinal) Then
                  ' GetDateTime gives a Date with Kind Unspecified. ToUniversalTime treats that
                  ' kind as local time on the machine running the script.
                  databaseValue = reader.GetDateTime(ordinal)
                End If
                dateColumns.Add(New UtcDateConverter.LoadedDateColumn() With {.ColumnName = columnName, .DatabaseValue = databaseValue})
              Next
              recordsToUpdate.Add(New Tuple(Of List(Of UtcDateConverter.LoadedKeyColumn), List(Of UtcDateConverter.LoadedDateColumn))(keyColumns, dateColumns))
            Loop
          End Using
        End Using
        For Each item In recordsToUpdate
          For Each dateColumn In item.Item2
            If dateColumn.DatabaseValue.HasValue Then
              ' The shift depends on the running machine's time zone. For example, on a machine at
              ' UTC+10, a stored 10:00 becomes 00:00 on the same day.
              dateColumn.DatabaseValue = dateColumn.DatabaseValue.Value.ToUniversalTime
            End If
          Next
        Next
        ' Each row gets its own command with its own parameters, so parameter names such as @d0
        ' and @k0 can repeat across rows without clashing.
        For Each item In recordsToUpdate
          Using command As New SqlClient.SqlCommand With {.Connection = s_SqlTransaction.Connection, .Transaction = s_SqlTransaction}
            Dim commandBuilder As New System.Text.StringBuilder(64)
            commandBuilder.Append("UPDATE ").AppendLine(Me.DatabaseTableName)
            commandBuilder.Append("SET ")
            For Each dateColumn In item.Item2
              ' IndexOf finds the column's position by reference, since LoadedDateColumn does not
              ' override Equals. Three date columns therefore get the parameters @d0, @d1 and @d2
              ' in list order.
              command.Parameters.Add(New SqlClient.SqlParameter("@d" & item.Item2.IndexOf(dateColumn), IIf(dateColumn.DatabaseValue.HasValue, dateColumn.DatabaseValue, DBNull.Value)))
              commandBuilder.Append(dateColumn.ColumnName).Append(" = @d").Append(item.Item2.IndexOf(dateColumn))
              ' The comma is placed between assignments only, which gives for example "SET A =
              ' @d0, B = @d1" with no trailing comma.
              If dateColumn IsNot item.Item2.Last Then
                commandBuilder.Append(", ")
              End If
            Next
            commandBuilder.AppendLine().Append("WHERE ")
            For Each keyColumn In item.Item1
              ' Key parameters use the @k prefix so they cannot collide with the @d date
              ' parameters of the same statement.
              command.Parameters.Add(New SqlClient.SqlParameter("@k" & item.Item1.IndexOf(keyColumn), keyColumn.DatabaseValue))
              commandBuilder.Append(keyColumn.ColumnName).Append(" = @k").Append(item.Item1.IndexOf(keyColumn))
              ' All key columns are joined with AND, so a composite key must match in full. With
              ' keys X and Y the clause becomes "WHERE X = @k0 AND Y = @k1".
              If keyColumn IsNot item.Item1.Last Then
                commandBuilder.Append(" AND ")
              End If
            Next
            command.CommandText = commandBuilder.ToString
            command.ExecuteNonQuery()
          End Using
        Next
      End Sub

    End Class

    ''' <summary>
    ''' The Description texts match the Name values that script 64 uses to pick the default defect
    ''' categories.
    ''' </summary>
    Public Enum DefectCategoryEnum
      <System.ComponentModel.Description("Post-Handover")>
      PostHandover = 0
      <System.ComponentModel.Description("Pre-Handover")>
      PreHandover = 1
      <System.ComponentModel.Description("Non-Reportable")>
      NonReportable = 2
    End Enum

  End Class

  ''' <summary>
  ''' Base for the numbered scripts. It reads and writes the database version and semaphore in the
  ''' Code row selected by m_DatabaseVersionDomainNumber and m_DatabaseVersionCodeNumber.
  ''' </summary>
  Private MustInherit Class OscSqlScriptV2
    Inherits CsSqlScriptV2

    ''' <summary>
    ''' These are kept as strings because they are pasted straight into WHERE clauses, which gives
    ''' "DomainNumber = 0 AND CodeNumber = 2".
    ''' </summary>
    Private m_DatabaseVersionDomainNumber As String = (0).ToString
    Private m_DatabaseVersionCodeNumber As String = (2).ToString
    ''' <summary>
    ''' When this holds a value, GetDatabaseSemaphore returns it without querying the Code table.
    ''' </summary>
    Private _Semaphore As Guid? = Nothing

    Protected Overrides ReadOnly Property DefaultSchema As String
      Get
        Return "dbo"
      End Get
    End Property

    ''' <summary>
    ''' Returns Nothing while the Code table does not exist yet, so a database without that table is
    ''' reported as having no semaphore.
    ''' </summary>
    Protected Overrides Function GetDatabaseSemaphore() As Guid?
      If _Semaphore.HasValue Then
        Return _Semaphore
      End If
      With Me.ReferenceTable("Code")
        If .Exists() Then
          Return Me.Select(Of Guid?)("GUID1", "FROM " & .SchemaTableWithBrackets & " WHERE DomainNumber = " & m_DatabaseVersionDomainNumber & " AND CodeNumber = " & m_DatabaseVersionCodeNumber)
        End If
      End With
      Return Nothing
    End Function

    ''' <summary>
    ''' A missing Code table gives version 0, so every numbered script counts as pending. Field1
    ''' holds the version as text. Convert.ToInt32 turns a null string into 0 and throws on text
    ''' that is not numeric.
    ''' </summary>
    Protected Overrides Function GetDatabaseVersion() As Integer
      With Me.ReferenceTable("Code")
        If .Exists() Then
          Return Convert.ToInt32(Me.Select(Of String)("Field1", "FROM " & .SchemaTableWithBrackets & " WHERE DomainNumber = " & m_DatabaseVersionDomainNumber & " AND CodeNumber = " & m_DatabaseVersionCodeNumber))
        End If
      End With
      Return 0
    End Function

    ''' <summary>
    ''' An empty semaphoreID leaves semaphoreValue as Nothing, so GUID1 is set to Nothing rather
    ''' than to a boxed empty Nullable. Nothing is written when the Code table is absent.
    ''' </summary>
    Protected Overrides Sub SetDatabaseSemaphore(semaphoreID As Guid?)
      Dim semaphoreValue As Object = Nothing
      If semaphoreID.HasValue Then
        semaphoreValue = semaphoreID.Value
      End If
      With Me.ReferenceTable("Code")
        If .Exists() Then
          .UpdateRecords("t").
            Set("GUID1", semaphoreValue).
            Where("DomainNumber = " & m_DatabaseVersionDomainNumber & " AND CodeNumber = " & m_DatabaseVersionCodeNumber).
            Commit("Database Version Semaphore")
        End If
      End With
    End Sub

    ''' <summary>
    ''' Unlike the other members, this method does not check that the Code table exists before it
    ''' updates the version row.
    ''' </summary>
    Protected Overrides Sub SetDatabaseVersion()
      Dim auditInformation As New Text.StringBuilder()
      With auditInformation
        ' When AuthenticationName is Nothing, the text begins with " WindowsUser:" and keeps its
        ' leading space, for example " WindowsUser: u Machine: m Domain: d".
        If Me.AuthenticationName IsNot Nothing Then
          .Append("AuthenticationName: ").Append(Me.AuthenticationName)
        End If
        .Append(" WindowsUser: ").Append(Environment.UserName)
        .Append(" Machine: ").Append(Environment.MachineName)
        .Append(" Domain: ").Append(Environment.UserDomainName)
      End With
      ' Name and Description are rewritten on every update as well as the version, the audit text
      ' and the UTC timestamp in Date1.
      Me.ReferenceTable("Code").
          UpdateRecords("t").
          Set("Name", "DatabaseVersion").
          Set("Description", "Used by update scripts. DO NOT CHANGE. Field 1 contains the current Database Version. Field 2 contains Audit Information for the last Database Version Update. Date 1 is the Time that the Database Version was updated last in UTC Time.").
          Set("Field1", Me.SqlScriptVersion.ToString).
          Set("Field2", auditInformation.ToString).
          Set("Date1", Date.UtcNow).
          Where("DomainNumber = " & m_DatabaseVersionDomainNumber & " AND CodeNumber = " & m_DatabaseVersionCodeNumber).
          Commit("Database Version")
    End Sub

  End Class

#Region "SQL Script to Update Database on this Version"

  ''' <summary>
  ''' Scripts are numbered sequentially.
  ''' </summary>
  ''' <remarks>
  ''' If the sql script version is lower than database version then instantiate a new instance of OscSqlScript##, where ## is current database version, and override SqlScriptVersion to return the ## value.
  ''' Override ExecuteSQLScriptStub() function adding all changes to database by calling all functions necessary to update the database.
  ''' Functions will generally be DefineTableX() and DefineColumnX().
  ''' </remarks>
  Private NotInheritable Class OscSqlScript63
    Inherits OscSqlScriptV2

    ''' <summary>
    ''' Script number 63. The scripts are numbered in sequence, and each number should match the
    ''' version this script brings the database to.
    ''' </summary>
    Public Overrides ReadOnly Property SqlScriptVersion As Integer
      Get
        Return 63
      End Get
    End Property

    ''' <summary>
    ''' The steps run in the order written, and ResetControlStates is called last.
    ''' </summary>
    Protected Overrides Sub ExecuteSQLScriptStub()

      AddCodeSendWorkReleasesToNonCompliantServiceProviders_OSC_5245()
      AddViewAllDocumentTypesPermissionToSystemBasic_OSC_5259()

      ResetControlStates()
    End Sub

    Private Sub ResetControlStates()
    End Sub

    ''' <summary>
    ''' Adds the Code row with DomainNumber 8 and CodeNumber 23, with Boolean1 set to True. The
    ''' third Set argument is True only on the two columns that identify the row.
    ''' </summary>
    Private Sub AddCodeSendWorkReleasesToNonCompliantServiceProviders_OSC_5245()
      Me.ReferenceTable("Code").
           InsertRecord().
           Set("DomainNumber", 8, True).
           Set("CodeNumber", 23, True).
           Set("Name", "AllowNonCompliantServiceProviders", False).
           Set("Description", "Boolean 1 contains the flag indicating if Work Releases can be sent to Non-Compliant Service Providers", False).
           Set("Boolean1", True, False).
           Commit("Allow Sending Work Releases to Non-Compliant Service Providers")
    End Sub

    Private Sub AddViewAllDocumentTypesPermissionToSystemBasic_OSC_5259()
      ' Passing Nothing as the alias makes AddPermissionToSystemGroup build its default
      ' description.
      AddPermissionToSystemGroup("Basic", "Documents_ViewAllDocumentTypes", True, Nothing)
    End Sub

    ''' <summary>
    ''' Looks up the permission group by SystemCode, then inserts one PermissionGroupPermission row
    ''' for it. With ("Basic", "Documents_ViewAllDocumentTypes", True) the default alias is "Adding
    ''' Allow 'Documents_ViewAllDocumentTypes' to System Permission Group 'Basic'".
    ''' </summary>
    Private Sub AddPermissionToSystemGroup(permissionGroupSystemCode As String,
                                           permissionToAdd As String,
                                           Optional canAccess As Boolean = True,
                                           Optional alterationAlias As String = Nothing)

      If String.IsNullOrWhiteSpace(alterationAlias) Then alterationAlias = "Adding " & If(canAccess, "Allow ", "Deny ") & "'" & permissionToAdd & "' to System Permission Group '" & permissionGroupSystemCode & "'"

      ' Single quotes are doubled so that the system code stays one well-formed SQL string
      ' literal. Select(Of Guid) returns a non-nullable Guid.
      Dim permissionGroupID = Me.Select(Of Guid)("PermissionGroupID", "FROM PermissionGroup WHERE SystemCode = '" & Replace(permissionGroupSystemCode, "'", "''") & "'")

      Me.ReferenceTable("PermissionGroupPermission").
          InsertRecord().
          Set("PermissionGroupID", permissionGroupID, True).
          Set("PermissionID", permissionToAdd, True).
          Set("CanAccess", canAccess, False).
          Commit(alterationAlias)
    End Sub

  End Class

  Private NotInheritable Class OscSqlScript64
    Inherits OscSqlScriptV2

    Public Overrides ReadOnly Property SqlScriptVersion As Integer
      Get
        Return 64
      End Get
    End Property

    Protected Overrides Sub ExecuteSQLScriptStub()
      SetDefectCategoryDefaults_OSC_5282()

      ResetControlStates()
    End Sub

    Private Sub ResetControlStates()
    End Sub

    Private Sub SetDefectCategoryDefaults_OSC_5282()
      ' A default is set only when no category is already marked IsDefaultNew, so a default that
      ' is already in place is left alone.
      If Not Me.Exists("SELECT * FROM [DBO].[DefectCategory] WHERE IsDefaultNew = 1") Then
        Me.ReferenceTable("DefectCategory").
            UpdateRecords("t").
            Set("IsDefaultNew", True).
            Where("Name = 'Post-Handover'").
            Commit("Adding Default to Post-Handover DefectCategory.")
      Else
        ' The skipped change is logged and still counted through IncrementPossibleChanges.
        Me.OnPrint("Skipping adding IsDefaultNew, a default is already set.")
        Me.IncrementPossibleChanges()
      End If

      ' This check is separate from the IsDefaultNew one, so each flag is handled independently of
      ' the other.
      If Not Me.Exists("SELECT * FROM [DBO].[DefectCategory] WHERE IsDefaultFromActivity = 1") Then
        Me.ReferenceTable("DefectCategory").
            UpdateRecords("t").
            Set("IsDefaultFromActivity", True).
            Where("Name = 'Non-Reportable'").
            Commit("Adding Default to Non-Reportable DefectCategory.")
      Else
        Me.OnPrint("Skipping adding IsDefaultFromActivity, a default is already set.")
        Me.IncrementPossibleChanges()
      End If
    End Sub

    Private Sub AddPermissionToSystemGroup(permissionGroupSystemCode As String,
                                           permissionToAdd As String,
                                           Optional canAccess As Boolean = True,
                                           Optional alterationAlias As String = Nothing)

      If String.IsNullOrWhiteSpace(alterationAlias) Then alterationAlias = "Adding " & If(canAccess, "Allow ", "Deny ") & "'" & permissionToAdd & "' to System Permission Group '" & permissionGroupSystemCode & "'"

      Dim permissionGroupID = Me.Select(Of Guid)("PermissionGroupID", "FROM PermissionGroup WHERE SystemCode = '" & Replace(permissionGroupSystemCode, "'", "''") & "'")

      Me.ReferenceTable("PermissionGroupPermission").
          InsertRecord().
          Set("PermissionGroupID", permissionGroupID, True).
          Set("PermissionID", permissionToAdd, True).
          Set("CanAccess", canAccess, False).
          Commit(alterationAlias)
    End Sub

  End Class

  Private NotInheritable Class OscSqlScript65
    Inherits OscSqlScriptV2

    Public Overrides ReadOnly Property SqlScriptVersion As Integer
      Get
        Return 65
      End Get
    End Property

    Protected Overrides Sub ExecuteSQLScriptStub()
      UpdateStoredFilterControlNames_OSC_5316()

      ResetControlStates()
    End Sub

    Private Sub UpdateStoredFilterControlNames_OSC_5316()
      ' Each pair maps an old control name (Item1) to its new name (Item2) for the
      ' frmMessageSearch form.
      Dim controlNamesToPatch = {
        Tuple.Create("rdbnJobActivityType", "ckbxJobActivityType"),
        Tuple.Create("rdbnDefectActivityType", "ckbxDefectActivityType"),
        Tuple.Create("rdbnJobVariationActivityType", "ckbxJobVariationActivityType")}

      For Each controlNameToPatch In controlNamesToPatch
        ' A new command is created for each pair, and each statement runs as its own
        ' ExecuteCommand call.
        Dim command = New SqlCustomCommand(Me)
        Dim stringBuilder As New Text.StringBuilder(128)
        stringBuilder.AppendLine("UPDATE StoredFilterControl")
        stringBuilder.AppendLine("SET ControlName='<NewControlName>'")
        stringBuilder.AppendLine("FROM StoredFilterControl sfc INNER JOIN StoredFilter sf ON sfc.StoredFilterID = sf.StoredFilterID")
        stringBuilder.AppendLine("WHERE sf.Formname ='frmMessageSearch' AND sfc.ControlName='<OldControlName>'")

        ' The placeholders are filled from the fixed pairs above, none of which contains a quote.
        stringBuilder.Replace("<OldControlName>", controlNameToPatch.Item1)
        stringBuilder.Replace("<NewControlName>", controlNameToPatch.Item2)

        command.ExecuteCommand(stringBuilder.ToString)
      Next
    End Sub

    Private Sub ResetControlStates()
      ' Clears the saved control states of frmMessageSearchResults. This runs after the stored
      ' filters have been renamed.
      Me.DeleteControlStates("frmMessageSearchResults", Nothing)
    End Sub


    Private Sub AddPermissionToSystemGroup(permissionGroupSystemCode As String,
                                           permissionToAdd As String,
                                           Optional canAccess As Boolean = True,
                                           Optional alterationAlias As String = Nothing)

      If String.IsNullOrWhiteSpace(alterationAlias) Then alterationAlias = "Adding " & If(canAccess, "Allow ", "Deny ") & "'" & permissionToAdd & "' to System Permission Group '" & permissionGroupSystemCode & "'"

      Dim permissionGroupID = Me.Select(Of Guid)("PermissionGroupID", "FROM PermissionGroup WHERE SystemCode = '" & Replace(permissionGroupSystemCode, "'", "''") & "'")

      Me.ReferenceTable("PermissionGroupPermission").
          InsertRecord().
          Set("PermissionGroupID", permissionGroupID, True).
          Set("PermissionID", permissionToAdd, True).
          Set("CanAccess", canAccess, False).
          Commit(alterationAlias)
    End Sub

    ''' <summary>
    ''' Deletes the ControlState rows of one form whose ControlName ends with controlName, because
    ''' LIKE '%name' matches any prefix. For example, 'ckbxA' also matches 'pnl.ckbxA'.
    ''' </summary>
    Private Sub DeleteControlStates(formName As String, Optional controlName As String = Nothing)

      Me.ReferenceTable("ControlState").
          DeleteRecords("t").
          Where("FormName = '" & Replace(formName, "'", "''") & "' AND ControlName LIKE '%" & Replace(controlName, "'", "''") & "'").
          Commit("Deleting ControlState for Form: '" & formName & "' Control: '" & controlName & "' ")
    End Sub

  End Class

  Private NotInheritable Class OscSqlScript66
    Inherits OscSqlScriptV2

    Public Overrides ReadOnly Property SqlScriptVersion As Integer
      Get
        Return 66
      End Get
    End Property

    ''' <summary>
    ''' AddExecutiveWorkflowRevenueServiceTable runs first, and it also changes ReportWorkflowColumn
    ''' before AddNumberOutputFormatColumn adds its own column to that table.
    ''' </summary>
    Protected Overrides Sub ExecuteSQLScriptStub()
      AddExecutiveWorkflowRevenueServiceTable_OSC_5354()
      AddNumberOutputFormatColumn_OSC_5364()
      AddRegionsToServiceProviderContacts_OSC_5367()
      AddSynchronisedByGatewayFlagToPersonJobRelationship_OSC_5384()
      AddSupportForFractionalNumbersForReportFilters_OSC_5413()

      ResetControlStates()
    End Sub

    Private Sub AddRegionsToServiceProviderContacts_OSC_5367()
      Dim table = Me.ReferenceTable("PersonServiceProviderRelationship")
      ' The new region reference is nullable, so existing contacts need no value. NoAction stops
      ' the deletion of a Region that is still referenced.
      table.
        DefineUniqueIdentifierColumn("WorkReleaseRegionID").
        SetNullable(True).
        SetForeignKey(Me.ReferenceTableColumn("Region", "RegionID"), CsSqlScriptV2.SqlForeignKey.ForeignKeyDeleteRuleEnum.NoAction, Nothing)
      table.AddColumns()
    End Sub

    Private Sub AddNumberOutputFormatColumn_OSC_5364()
      Dim table = Me.ReferenceTable("ReportWorkflowColumn")
      table.
        DefineIntColumn("NumberOutputFormat").
        SetDefaultConstraintValue("0")
      table.AddColumns()
    End Sub

    Private Sub AddExecutiveWorkflowRevenueServiceTable_OSC_5354()
      ' Creates ReportWorkflowRevenueService with an ascending primary key and references to
      ' ReportWorkflow and Service, which block the deletion of either parent while rows point to
      ' it.
      Dim table = Me.DefineTable("ReportWorkflowRevenueService")
      table.DefineUniqueIdentifierColumn("ExecutiveWorkflowRevenueServiceID").SetPrimaryKey(Nothing, SortOrder.Ascending)
      table.DefineUniqueIdentifierColumn("ParentWorkflowRenveueReportID").SetForeignKey(Me.ReferenceTableColumn("ReportWorkflow", "ReportID"), CsSqlScriptV2.SqlForeignKey.ForeignKeyDeleteRuleEnum.NoAction, Nothing)
      table.DefineUniqueIdentifierColumn("ReferencedServiceID").SetForeignKey(Me.ReferenceTableColumn("Service", "ServiceID"), CsSqlScriptV2.SqlForeignKey.ForeignKeyDeleteRuleEnum.NoAction, Nothing)
      table.DefineIntColumn("Sequence")
      ' A precision of 5 with a scale of 4 leaves one digit before the point, so values run from
      ' -9.9999 to 9.9999, for example 0.2500.
      table.DefineDecimalColumn("RevenuePercentage", 5, 4)
      table.CreateTable()

      Dim columnTable = Me.ReferenceTable("ReportWorkflowColumn")
      columnTable.DefineIntColumn("SystemColumnDomain").SetNullable(True)
      columnTable.DefineIntColumn("SystemColumnCode").SetNullable(True)
      ' Two nullable columns are added here. FunctionID is defined only after AddColumns and is
      ' then applied through AlterColumns, so it is treated as a change to an existing column.
      columnTable.AddColumns()
      columnTable.DefineVariantColumn("FunctionID").SetNullable(True)
      columnTable.AlterColumns()

      Dim reportTable = Me.ReferenceTable("ReportWorkflow")
      ' New bit column with a default of 0.
      reportTable.DefineBitColumn("IsRevenueReportEnabled").SetDefaultConstraintValue("0")
      reportTable.AddColumns()
    End Sub

    Private Sub AddSynchronisedByGatewayFlagToPersonJobRelationship_OSC_5384()
      Dim table = Me.ReferenceTable("PersonJobRelationship")
      table.
        DefineIntColumn("SynchronisedByGateway").
        SetDefaultConstraintValue("0")
      table.AddColumns()
    End Sub

    Private Sub AddSupportForFractionalNumbersForReportFilters_OSC_5413()
      Dim table = Me.ReferenceTable("ReportWorkflowColumnFormatter")
      ' Precision 18 with scale 4 allows up to 14 digits before the point and 4 after it, for
      ' example 12345.6789.
      table.DefineDecimalColumn("DecimalValue1", 18, 4).SetNullable(True)
      table.DefineDecimalColumn("DecimalValue2", 18, 4).SetNullable(True)
      table.AlterColumns()
    End Sub

    Private Sub ResetControlStates()
    End Sub

    Private Sub AddPermissionToSystemGroup(permissionGroupSystemCode As String,
                                           permissionToAdd As String,
                                           Optional canAccess As Boolean = True,
                                           Optional alterationAlias As String = Nothing)

      If String.IsNullOrWhiteSpace(alterationAlias) Then alterationAlias = "Adding " & If(canAccess, "Allow ", "Deny ") & "'" & permissionToAdd & "' to System Permission Group '" & permissionGroupSystemCode & "'"

      Dim permissionGroupID = Me.Select(Of Guid)("PermissionGroupID", "FROM PermissionGroup WHERE SystemCode = '" & Replace(permissionGroupSystemCode, "'", "''") & "'")

      Me.ReferenceTable("PermissionGroupPermission").
          InsertRecord().
          Set("PermissionGroupID", permissionGroupID, True).
          Set("PermissionID", permissionToAdd, True).
          Set("CanAccess", canAccess, False).
          Commit(alterationAlias)
    End Sub

    ''' <summary>
    ''' Same filter as the method of this name in script 65: the form must match exactly and
    ''' ControlName must end with the given text.
    ''' </summary>
    Private Sub DeleteControlStates(formName As String, Optional controlName As String = Nothing)

      Me.ReferenceTable("ControlState").
          DeleteRecords("t").
          Where("FormName = '" & Replace(formName, "'", "''") & "' AND ControlName LIKE '%" & Replace(controlName, "'", "''") & "'").
          Commit("Deleting ControlState for Form: '" & formName & "' Control: '" & controlName & "' ")
    End Sub

  End Class

  Partial Private NotInheritable Class OscSqlScript67
    Inherits OscSqlScriptV2

  End Class

#End Region

End Class
