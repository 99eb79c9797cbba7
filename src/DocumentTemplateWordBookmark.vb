' Ties a template reference to a bookmark in a Word document template and stores it in its own
' table, keyed by the template's id. Load reads every row for one template and builds each entity
' with a factory that assigns that template up front. The property setter permits the assignment
' only in the Created state. Saving writes the template id only for Created entities, and Validate
' checks the inherited Reference against the template's bookmark names.
Imports FenvoRix.Foundation

Public Class DocumentTemplateWordBookmark
	Inherits DocumentTemplateReference

	Private m_WordDocumentTemplate As WordDocumentTemplate

#Region "Property Descriptors (Auto-generated)"

	Public Const DOCUMENT_TEMPLATE_WORD_BOOKMARK_DATABASE_TABLE As String = "DocumentTemplateWordBookmark"

	Public Shared ReadOnly WordDocumentTemplateDescriptor As BusinessEntityPropertyDescriptor = BusinessEntityPropertyDescriptor.GetPropertyDescriptor(Of DocumentTemplateWordBookmark, WordDocumentTemplate)(Function(dtwb) dtwb.WordDocumentTemplate)

#End Region

	<BusinessEntityPropertyDescriptor(SqlDbType.UniqueIdentifier, DatabaseColumnName:="DocumentTemplateID")>
	Public Property WordDocumentTemplate As WordDocumentTemplate
		<DebuggerStepThrough()>
		Get
			Return m_WordDocumentTemplate
		End Get
		Set(value As WordDocumentTemplate)
			' Once the entity has left the Created state, the template link is fixed, so it cannot
			' be reassigned after it has been persisted.
			If PersistenceState <> IPersistenceState.PersistenceStateEnum.Created Then Throw New Exception("Cannot set WordDocumentTemplate when PersistenceState <> Created")
			m_WordDocumentTemplate = value
		End Set
	End Property


	Protected Overrides ReadOnly Property DatabaseTableName As String
		Get
			Return DOCUMENT_TEMPLATE_WORD_BOOKMARK_DATABASE_TABLE
		End Get
	End Property

	Protected Overrides Function GetSaveBuilder() As SqlBuilder
		' The template id column is added only for Created entities, and it needs a non-null
		' WordDocumentTemplate there; other states leave the stored id untouched.
		Dim sb As SqlBuilder = MyBase.GetSaveBuilder()

		'Add the template id
		If PersistenceState = IPersistenceState.PersistenceStateEnum.Created Then sb.AddColumn(WordDocumentTemplateDescriptor, WordDocumentTemplate.PrimaryKey)


		Return sb.GetSelf(Of SqlBuilder)()
	End Function

	''' <summary>
	''' Services are loaded first and keyed by primary key for the base load builder; duplicate keys
	''' would make ToDictionary throw.
	''' </summary>
	Public Shared Function Load(template As WordDocumentTemplate, sqlConn As SqlClient.SqlConnection, Optional sqlTrans As SqlClient.SqlTransaction = Nothing) As List(Of DocumentTemplateWordBookmark)
		If template Is Nothing Then Throw New ArgumentNullException(NameOf(template), "Cannot load Word Bookmarks with no Template.")

		'Load up our services
		Dim services As List(Of Service) = Service.Load(sqlConn, sqlTrans)

		'Get our load builder
		Dim lb As SqlLoadBuilderWithContext(Of DocumentTemplateWordBookmark) = DocumentTemplateReference.GetLoadBuilder(Of DocumentTemplateWordBookmark)(services.ToDictionary(Function(s) s.PrimaryKey), Function() New DocumentTemplateWordBookmark With {.WordDocumentTemplate = template})

		'Set our table
		lb.DatabaseTable = DOCUMENT_TEMPLATE_WORD_BOOKMARK_DATABASE_TABLE

		'Load where id's match
		lb.WhereBuilder.Where(WordDocumentTemplateDescriptor, Op.Equals, template.PrimaryKey)

		'Load and return
		Return lb.Load(sqlConn, sqlTrans)
	End Function

	''' <summary>
	''' Base validation runs first, and an existing Reference error is kept rather than overwritten;
	''' the bookmark match uses exact, case-sensitive string comparison.
	''' </summary>
	Public Overrides Sub Validate()
		MyBase.Validate()

		'Make sure that we aren't already in an error state
		If HasError(ReferenceDescriptor) Then Return

		'Get our list of current bookmarks
		Dim bookmarks As List(Of String) = WordDocumentTemplate.GetWordBookmarks()

		'Check for a matching bookmark
		SetError(ReferenceDescriptor, If(bookmarks.Contains(Reference), String.Empty, "No matching Word bookmark"))
	End Sub

End Class
