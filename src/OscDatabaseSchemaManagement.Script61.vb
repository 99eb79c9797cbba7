' Adds the CustomControlService table for schema version 61; ExecuteSQLScriptStub creates the
' table and then calls ResetControlStates.
Imports FenvoRix.Foundation.CsSqlScript

Partial Public NotInheritable Class OscDatabaseSchemaManagement

	Private NotInheritable Class OscSqlScript61
		Inherits OscSqlScript

		Public Overrides ReadOnly Property SqlScriptVersion As Integer
			Get
				Return 61
			End Get
		End Property

		Protected Overrides Sub ExecuteSQLScriptStub()
			Me.CustomControlServiceReferenceCollection_OSC_4908()
			ResetControlStates()

		End Sub

#Region "Setup Modules Integration - Set State"

		Private Sub ResetControlStates()

		End Sub

#End Region

#Region "2018_OSC_4908 CustomControlServiceReferenceCollection"

		''' <summary>
		''' CustomControlServiceReferenceCollection standard
		''' </summary>
		Private Sub CustomControlServiceReferenceCollection_OSC_4908()
			Dim sqlScript As New SqlTable With {.TableName = "CustomControlService"}
			With sqlScript

				' CustomControlServiceID defaults to NEWID(), so inserts that omit it still get a
				' key.
				.DefinePrimaryKeyColumn(.DefineColumn("CustomControlServiceID", SqlDbType.UniqueIdentifier, NullableEnum.No).SetDefaultConstraintValue("NEWID()"))
				.DefineColumn("CustomControlID", SqlDbType.UniqueIdentifier, NullableEnum.No)
				.DefineColumn("ServiceID", SqlDbType.UniqueIdentifier, NullableEnum.No)
				.DefineColumn("Sequence", SqlDbType.Int, NullableEnum.No)
				.CreateTable()

				' Foreign keys are added after CreateTable, once each referencing column exists,
				' tying rows to CustomControl and Service.
				.DefineColumn("CustomControlID")
				.DefineForeignKeyReferencedTable("CustomControl")
				.DefineForeignKeyReferencedColumn("CustomControlID")
				.AddForeignKey()

				.DefineColumn("ServiceID")
				.DefineForeignKeyReferencedTable("Service")
				.DefineForeignKeyReferencedColumn("ServiceID")
				.AddForeignKey()
			End With
		End Sub
#End Region


	End Class

End Class
