' Defines two persisted document-template entities: an Excel sheet that belongs to an Excel
' template and owns a lazily loaded collection of cells, and an Outlook bookmark reference that
' belongs to an Outlook template and is either a subject or a body bookmark. Each class exposes
' property descriptors that link its properties to database columns, and the same descriptors are
' reused by the save builder, the load builder's filter and validation. Loading always filters by
' the owning template's primary key. When a sheet is deleted, its cells are loaded if needed,
' removed and saved before the sheet row itself. The nested bookmark collection stamps its own
' bookmark type onto every item inserted into it.
Imports FenvoRix.Foundation

''' <summary>
''' An internal representation of a Sheet in an Excel spreadsheet
''' </summary>
Public Class DocumentTemplateExcelSheet
    Inherits OnSiteBusinessEntityBaseWithSavePattern

#Region "Constructor"

    ''' <summary>
    ''' The template may be Nothing, as it is for the placeholder sheet, but GetSaveBuilder reads
    ''' its PrimaryKey, so a sheet that will be saved needs a real template.
    ''' </summary>
    Public Sub New(ByVal template As ExcelDocumentTemplate)
        MyBase.New()

        m_ExcelDocumentTemplate = template
    End Sub

#End Region

#Region "DataKey"
    ''' <summary>
    ''' The data key has a single Guid element taken from ExcelSheetID, so reading it here fixes the
    ''' sheet's ID if it has not been assigned yet.
    ''' </summary>
    Protected Overrides Function GetNewDataKey() As DataKey
        Dim newDataKey As New DataKey(Of Guid)
        With newDataKey
            .Element1 = .GetNewElement(ExcelSheetIDDescriptor, Me.ExcelSheetID)
        End With

        Return newDataKey
    End Function

#End Region

#Region "Table Structure"
    Public Const DOCUMENT_TEMPLATE_EXCEL_SHEET_DATABASE_TABLE = "DocumentTemplateExcelSheet"

    ''' <summary>
    ''' These descriptors are the column identities used by GetSaveBuilder, Load, the template
    ''' filter, validation and property-change notification.
    ''' </summary>
    Public Shared ReadOnly ExcelSheetIDDescriptor As BusinessEntityPropertyDescriptor = BusinessEntityPropertyDescriptor.GetPropertyDescriptor(Of DocumentTemplateExcelSheet, Guid)(Function(s) s.ExcelSheetID)
    Public Shared ReadOnly ExcelSheetNameDescriptor As BusinessEntityPropertyDescriptor = BusinessEntityPropertyDescriptor.GetPropertyDescriptor(Of DocumentTemplateExcelSheet, String)(Function(s) s.ExcelSheetName)
    Public Shared ReadOnly ExcelDocumentTemplateDescriptor As BusinessEntityPropertyDescriptor = BusinessEntityPropertyDescriptor.GetPropertyDescriptor(Of DocumentTemplateExcelSheet, ExcelDocumentTemplate)(Function(s) s.ExcelDocumentTemplate)
    Public Shared ReadOnly ExcelCellsDescriptor As BusinessEntityPropertyDescriptor = BusinessEntityPropertyDescriptor.GetPropertyDescriptor(Of DocumentTemplateExcelSheet, BusinessEntityCollection(Of DocumentTemplateExcelCell))(Function(s) s.ExcelCells)

    ''' <summary>
    ''' The ID is nullable so that it can be assigned lazily on first read and then stay fixed.
    ''' </summary>
    Private m_ExcelSheetID As Guid?
    <BusinessEntityPropertyDescriptor(SqlDbType.UniqueIdentifier)>
    Public ReadOnly Property ExcelSheetID As Guid
        <DebuggerStepThrough()>
        Get
            ' A loaded sheet takes its ID from the data key set by Load, while a new sheet gets a
            ' fresh Guid; once assigned, the ID never changes.
            If m_ExcelSheetID Is Nothing Then m_ExcelSheetID = If(IsDataKeyInitialised(), GetDataKey(Of Guid).Element1.Value(), Guid.NewGuid)
            Return m_ExcelSheetID.Value
        End Get

    End Property

    ''' <summary>
    ''' A shared placeholder sheet with no template, whose name makes it recognisable as an empty
    ''' selection.
    ''' </summary>
    Public Shared ReadOnly Property NoDocumentTemplateExcelSheet As DocumentTemplateExcelSheet
        Get

            ' The weak reference lets the placeholder be garbage collected when unused; it is then
            ' rebuilt on demand, so two reads are not guaranteed to return the same instance.
            Static instance As New WeakReference(Nothing)
            Dim _NoDocumentTemplateExcelSheet As DocumentTemplateExcelSheet = DirectCast(instance.Target, DocumentTemplateExcelSheet)

            If _NoDocumentTemplateExcelSheet Is Nothing Then
                _NoDocumentTemplateExcelSheet = New DocumentTemplateExcelSheet(Nothing)
                _NoDocumentTemplateExcelSheet.ExcelSheetName = " - - - No Sheet Selected - - - "
                instance.Target = _NoDocumentTemplateExcelSheet
            End If

            Return _NoDocumentTemplateExcelSheet

        End Get
    End Property

    ''' <summary>
    ''' The name starts as an empty string rather than Nothing.
    ''' </summary>
    Private m_ExcelSheetName As String = String.Empty

    <BusinessEntityPropertyDescriptor(SqlDbType.VarChar, MaxLength:=100, DatabaseColumnName:="Name")>
    Public Property ExcelSheetName As String
        <DebuggerStepThrough()>
        Get
            Return m_ExcelSheetName
        End Get

        Set(ByVal value As String)
            ' Non-empty values are trimmed before the comparison, so setting " Sheet1 " on a sheet
            ' already named "Sheet1" raises no change events; Nothing is compared untrimmed.
            If Not String.IsNullOrEmpty(value) Then value = value.Trim
            If Not String.Equals(value, m_ExcelSheetName) Then
                ' Changing is raised before the field is assigned, and Changed only after the new
                ' value has been validated.
                OnPropertyChanging()

                m_ExcelSheetName = value
                ' The value is checked against the descriptor's limit of 100 characters for the
                ' Name column.
                ValidateStringProperty(ExcelSheetNameDescriptor, Me.ExcelSheetName)

                OnPropertyChanged(ExcelSheetNameDescriptor)
            End If
        End Set

    End Property

    Private m_ExcelDocumentTemplate As ExcelDocumentTemplate
    <BusinessEntityPropertyDescriptor(SqlDbType.UniqueIdentifier, DatabaseColumnName:="DocumentTemplateID")>
    Public ReadOnly Property ExcelDocumentTemplate As ExcelDocumentTemplate
        <DebuggerStepThrough()>
        Get
            Return m_ExcelDocumentTemplate
        End Get
    End Property

    ''' <summary>
    ''' Nothing means the cells have not been loaded yet; the save, cancel and validate methods test
    ''' this field rather than the property so they do not trigger a database load.
    ''' </summary>
    Private m_ExcelCells As BusinessEntityCollection(Of DocumentTemplateExcelCell)
    <BusinessEntityPropertyDescriptor()>
    Public ReadOnly Property ExcelCells As BusinessEntityCollection(Of DocumentTemplateExcelCell)
        Get
            ' The first access loads the cells through the default connection.
            If m_ExcelCells Is Nothing Then EnsureExcelCellsAreLateLoaded()
            Return m_ExcelCells

        End Get
    End Property

    ''' <summary>
    ''' Pending cell saves are cancelled before the sheet's own, while EndSaveEntityInternal
    ''' completes the sheet first and then the cells.
    ''' </summary>
    Protected Overrides Sub CancelSaveEntityInternal()
        If m_ExcelCells IsNot Nothing Then ExcelCells.CancelSaveEntities()
        MyBase.CancelSaveEntityInternal()
    End Sub

    Protected Overrides Sub EndSaveEntityInternal()
        MyBase.EndSaveEntityInternal()
        If m_ExcelCells IsNot Nothing Then ExcelCells.EndSaveEntities()
    End Sub

    Protected Overrides ReadOnly Property DatabaseTableName As String
        Get
            Return DOCUMENT_TEMPLATE_EXCEL_SHEET_DATABASE_TABLE
        End Get
    End Property

    ''' <summary>
    ''' Cells are loaded with DocumentTemplateExcelCell.Load for this sheet. When a connection and
    ''' transaction are passed in, as SaveDeleted does, the load runs inside them; otherwise
    ''' Connectivity.GetConnection is supplied as the connection source.
    ''' </summary>
    Public Sub EnsureExcelCellsAreLateLoaded(
        Optional ByVal sqlConn As SqlClient.SqlConnection = Nothing,
        Optional ByVal sqlTrans As SqlClient.SqlTransaction = Nothing
    )
        LateLoadHelper.EnsureCollectionIsLateLoaded(Of DocumentTemplateExcelCell, BusinessEntityCollection(Of DocumentTemplateExcelCell))(
            Me,
            Function(conn, trans, token) DocumentTemplateExcelCell.Load(Me, conn, trans),
            m_ExcelCells,
            ExcelCellsDescriptor,
            Connectivity.GetConnection,
            sqlConn, sqlTrans,
            Nothing, Nothing
        )
    End Sub

    Protected Overrides Function GetSaveBuilder() As SqlBuilder
        Dim builder As SqlBuilder = MyBase.GetSaveBuilder
        ' The sheet ID is written as the primary key of the row.
        builder.AddColumn(ExcelSheetIDDescriptor, Me.ExcelSheetID).IsPrimaryKeyColumn = True


        ' The owning template's key is stored in the DocumentTemplateID column.
        builder.AddColumn(ExcelDocumentTemplateDescriptor, Me.ExcelDocumentTemplate.PrimaryKey)
        builder.AddColumn(ExcelSheetNameDescriptor, Me.ExcelSheetName)


        Return builder.GetSelf
    End Function

    ''' <summary>
    ''' Each row becomes a sheet bound to the given template. Its data key is filled from the ID
    ''' column, so ExcelSheetID later returns the stored value rather than a new Guid. The name goes
    ''' through the property setter, so it is trimmed and validated. Cells are not loaded here; they
    ''' load on first access.
    ''' </summary>
    Public Shared Function Load(
        ByVal template As ExcelDocumentTemplate,
        ByVal sqlConn As SqlClient.SqlConnection,
        Optional ByVal sqlTrans As SqlClient.SqlTransaction = Nothing
        ) As List(Of DocumentTemplateExcelSheet)

        ' Create the Load builder
        With OnSiteBusinessEntityBaseWithSavePattern.GetLoadBuilder3G(Of DocumentTemplateExcelSheet)
            .DatabaseTable = DOCUMENT_TEMPLATE_EXCEL_SHEET_DATABASE_TABLE

            ' Set the Entity Factory and the Datakey
            .GetAndSetEntityFactory(Of Guid)(Function() New DocumentTemplateExcelSheet(template), False).AddDataKeyElement(ExcelSheetIDDescriptor, Sub(dk, value) dk.Element1 = value)


            ' Set the sheet name
            .AddColumn(ExcelSheetNameDescriptor, Sub(es As DocumentTemplateExcelSheet, value As String) es.ExcelSheetName = value)

            ' We always want to return the sheets for a given document template
            .WhereBuilder.Where(ExcelDocumentTemplateDescriptor, Op.Equals, template.PrimaryKey)

            ' Do the Load
            Return .Load(sqlConn, sqlTrans)
        End With

    End Function

    ''' <summary>
    ''' Cells are saved after the base dependencies, and only if they were loaded, because cells
    ''' that were never loaded cannot have changed.
    ''' </summary>
    Protected Overrides Function SaveDependencies(ByVal sqlConn As SqlClient.SqlConnection, Optional ByVal sqlTrans As SqlClient.SqlTransaction = Nothing) As Integer
        Dim count = MyBase.SaveDependencies(sqlConn, sqlTrans)

        If m_ExcelCells IsNot Nothing Then
            count += Save(ExcelCells, sqlConn, sqlTrans)
        End If

        Return count
    End Function

    ''' <summary>
    ''' Deleting a sheet first deletes all of its cells, then the sheet row, and returns the total
    ''' count from both saves.
    ''' </summary>
    Protected Overrides Function SaveDeleted(ByVal sqlConn As SqlClient.SqlConnection, Optional ByVal sqlTrans As SqlClient.SqlTransaction = Nothing) As Integer

        Dim count As Integer = 0

        ' The cells are loaded inside the caller's connection and transaction so that rows which
        ' were never loaded are still deleted.
        If m_ExcelCells Is Nothing Then EnsureExcelCellsAreLateLoaded(sqlConn, sqlTrans)

        ' Mark all the Excel Cells as deleted
        ExcelCells.RemoveAll()

        ' Save the Excel Cells to be deleted
        count += Save(ExcelCells, sqlConn, sqlTrans)

        ' Save the Parent object which we want to delete
        count += MyBase.SaveDeleted(sqlConn, sqlTrans)

        Return count
    End Function

    ''' <summary>
    ''' Cells are validated only if they were loaded.
    ''' </summary>
    Public Overrides Sub Validate()
        MyBase.Validate()
        ValidateStringProperty(ExcelSheetNameDescriptor, Me.ExcelSheetName)
        If m_ExcelCells IsNot Nothing Then ExcelCells.Validate()
    End Sub

#End Region

End Class

''' <summary>
''' An internal representation of an Outlook bookmark
''' </summary>
Public Class DocumentTemplateOutlookBookmark
    Inherits DocumentTemplateReference

#Region "Table Structure"
    Public Const DOCUMENT_TEMPLATE_OUTLOOK_BOOKMARK_DATABASE_TABLE = "DocumentTemplateOutlookBookmark"
    Public Shared ReadOnly OutlookDocumentTemplateDescriptor As BusinessEntityPropertyDescriptor = BusinessEntityPropertyDescriptor.GetPropertyDescriptor(Of DocumentTemplateOutlookBookmark, OutlookDocumentTemplate)(Function(dtob) dtob.OutlookDocumentTemplate)
    ''' <summary>
    ''' The template can be set only while the bookmark is in the Created state, so the owner is
    ''' fixed once the bookmark has been persisted.
    ''' </summary>
    Private m_OutlookDocumentTemplate As OutlookDocumentTemplate

    <BusinessEntityPropertyDescriptor(SqlDbType.UniqueIdentifier, DatabaseColumnName:="DocumentTemplateID")>
    Public Property OutlookDocumentTemplate As OutlookDocumentTemplate
        <DebuggerStepThrough()>
        Get
            Return m_OutlookDocumentTemplate
        End Get
        Set(ByVal value As OutlookDocumentTemplate)
            If PersistenceState <> IPersistenceState.PersistenceStateEnum.Created Then Throw New Exception("Cannot set OutlookDocumentTemplate when PersistenceState <> Created")
            m_OutlookDocumentTemplate = value
        End Set
    End Property

    ''' <summary>
    ''' Stored in an int column, so subject bookmarks are saved as 0 and body bookmarks as 1.
    ''' </summary>
    Public Enum OutlookBookmarkTypeEnum
        SubjectBookmark = 0
        BodyBookmark = 1
    End Enum

    Public Shared ReadOnly OutlookBookmarkTypeDescriptor As BusinessEntityPropertyDescriptor = BusinessEntityPropertyDescriptor.GetPropertyDescriptor(Of DocumentTemplateOutlookBookmark, OutlookBookmarkTypeEnum)(Function(dtob) dtob.OutlookBookmarkType)

    ' Make Private so it can't be modified once constructed.
    <BusinessEntityPropertyDescriptor(SqlDbType.Int)>
    Private Property OutlookBookmarkType As OutlookBookmarkTypeEnum
        Get
            ' Because the property is Private, the type can be set only within this class, such as
            ' from the object initializer in Load or from the nested collection.
            Return _OutlookBookmarkType
        End Get
        Set(ByVal value As OutlookBookmarkTypeEnum)
            _OutlookBookmarkType = value
        End Set
    End Property
    Private _OutlookBookmarkType As OutlookBookmarkTypeEnum
    Protected Overrides ReadOnly Property DatabaseTableName As String
        Get
            Return DOCUMENT_TEMPLATE_OUTLOOK_BOOKMARK_DATABASE_TABLE
        End Get
    End Property

    ''' <summary>
    ''' The template and type columns are written only when the row is first inserted; updates leave
    ''' them alone because neither value can change after creation.
    ''' </summary>
    Protected Overrides Function GetSaveBuilder() As SqlBuilder
        Dim builder As SqlBuilder = MyBase.GetSaveBuilder
        If Me.PersistenceState = IPersistenceState.PersistenceStateEnum.Created Then
            builder.AddColumn(OutlookDocumentTemplateDescriptor, OutlookDocumentTemplate.PrimaryKey)
            builder.AddColumn(OutlookBookmarkTypeDescriptor, OutlookBookmarkType)
        End If
        Return builder.GetSelf
    End Function

    ''' <summary>
    ''' The template must not be Nothing. All services are loaded and keyed by primary key for the
    ''' base reference load builder. The factory sets the template and type through an object
    ''' initializer, which depends on a new instance still being in the Created state so that the
    ''' template setter does not throw.
    ''' </summary>
    Public Shared Function Load(
        ByVal template As OutlookDocumentTemplate,
        ByVal outlookBookmarkType As DocumentTemplateOutlookBookmark.OutlookBookmarkTypeEnum,
        ByVal sqlConn As SqlClient.SqlConnection,
        Optional ByVal sqlTrans As SqlClient.SqlTransaction = Nothing
        ) As List(Of DocumentTemplateOutlookBookmark)

        If template Is Nothing Then
            Throw New ArgumentNullException("template", "Cannot load Outlook Bookmarks with no Template.")
        End If

        Dim allServices As List(Of Service) = Service.Load(sqlConn, sqlTrans)

        ' Create the Load builder
        With DocumentTemplateReference.GetLoadBuilder(Of DocumentTemplateOutlookBookmark)(
            allServices.ToDictionary(Of Guid)(Function(s) s.PrimaryKey),
            Function() New DocumentTemplateOutlookBookmark With {.OutlookDocumentTemplate = template, .OutlookBookmarkType = outlookBookmarkType}
            )

            .DatabaseTable = DOCUMENT_TEMPLATE_OUTLOOK_BOOKMARK_DATABASE_TABLE

            ' We always want to return the bookmarks for a given document template
            .WhereBuilder.Where(OutlookDocumentTemplateDescriptor, Op.Equals, template.PrimaryKey)
            ' The filter also matches the type, so for example loading with BodyBookmark returns
            ' only rows whose type column is 1.
            .WhereBuilder.AndWhere(OutlookBookmarkTypeDescriptor, Op.Equals, outlookBookmarkType)

            ' Do the Load
            Return .Load(sqlConn, sqlTrans)
        End With

    End Function

    ''' <summary>
    ''' A reference that already has an error keeps it. Otherwise the reference must appear in the
    ''' template's body or subject bookmark list, matching this bookmark's type, and an empty
    ''' message clears the error.
    ''' </summary>
    Public Overrides Sub Validate()
        MyBase.Validate()

        ' If the Reference is blank, we've already set the error
        If Not Me.HasError(ReferenceDescriptor) Then
            ' We check our Parent Template's list of Outlook bookmarks
            Dim bookmarks = If(Me.OutlookBookmarkType = OutlookBookmarkTypeEnum.BodyBookmark,
                OutlookDocumentTemplate.GetOutlookBodyBookmarks,
                OutlookDocumentTemplate.GetOutlookSubjectBookmarks)
            SetError(ReferenceDescriptor, If(bookmarks.Contains(Me.Reference), String.Empty, "No matching Outlook bookmark"))
        End If
    End Sub
#End Region

    ''' <summary>
    ''' Each collection holds bookmarks of a single type. Inserting an item overwrites its type with
    ''' that type, so a subject bookmark added to a body collection is saved as a body bookmark.
    ''' </summary>
    Friend Class DocumentTemplateOutlookBookmarkCollection
        Inherits BusinessEntityCollection(Of DocumentTemplateOutlookBookmark)
        Private m_BookmarkType As DocumentTemplateOutlookBookmark.OutlookBookmarkTypeEnum

        Public Sub New(ByVal bookmarkType As DocumentTemplateOutlookBookmark.OutlookBookmarkTypeEnum)
            MyBase.New()
            m_BookmarkType = bookmarkType
        End Sub

        Protected Overrides Sub OnItemInserted(ByVal item As DocumentTemplateOutlookBookmark)
            item.OutlookBookmarkType = m_BookmarkType
            MyBase.OnItemInserted(item)
        End Sub

    End Class

End Class
