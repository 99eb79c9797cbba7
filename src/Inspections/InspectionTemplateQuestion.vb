' Links an inspection question to an inspection template. Each link is keyed by the pair of their
' primary keys and placed within the template by Sequence. Load reads every inspection question
' and, unless the options already hold them, every inspection template. It then turns each
' database row into an entity whose question and template come from in-memory dictionaries keyed
' by ID. The load options can build a filter table that Load joins against by template ID, and
' saving writes the sequence and both IDs, with the two IDs forming the composite primary key.
Imports System.Linq.Expressions
Imports FenvoRix.Foundation

Namespace Inspections
    Public Class InspectionTemplateQuestion
        Inherits OnSiteBusinessEntityBaseWithSavePattern

#Region "Constants"
        Public Const INSPECTION_TEMPLATE_QUESTION_DATABASE_TABLE As String = "InspectionTemplateQuestion"

        ''' <summary>
        ''' These descriptors tie each property to its column and are shared by key building,
        ''' loading, saving and change notification.
        ''' </summary>
        Public Shared ReadOnly InspectionQuestionDescriptor As BusinessEntityPropertyDescriptor = BusinessEntityPropertyDescriptor.GetPropertyDescriptor(Of InspectionTemplateQuestion, InspectionQuestion)(Function(a) a.InspectionQuestion)

        Public Shared ReadOnly InspectionTemplateDescriptor As BusinessEntityPropertyDescriptor = BusinessEntityPropertyDescriptor.GetPropertyDescriptor(Of InspectionTemplateQuestion, InspectionTemplate)(Function(a) a.InspectionTemplate)

        Public Shared ReadOnly SequenceDescriptor As BusinessEntityPropertyDescriptor = BusinessEntityPropertyDescriptor.GetPropertyDescriptor(Of InspectionTemplateQuestion, Integer)(Function(a) a.Sequence)
#End Region

#Region "Constructors"
        Public Sub New()

        End Sub
#End Region

#Region "Instance Methods"
        ''' <summary>
        ''' Builds the composite key with the question's key as the first element and the template's
        ''' key as the second, the same order GetLoadBuilder fills them in. Both properties must be
        ''' set before this runs, because neither is checked for Nothing.
        ''' </summary>
        Protected Overrides Function GetNewDataKey() As Foundation.DataKey
            Dim dataKey As DataKey(Of Guid, Guid) = New DataKey(Of Guid, Guid)
            dataKey.Element1 = dataKey.GetNewElement(Of Guid)(InspectionQuestionDescriptor, Me.InspectionQuestion.PrimaryKey)
            dataKey.Element2 = dataKey.GetNewElement(Of Guid)(InspectionTemplateDescriptor, Me.InspectionTemplate.PrimaryKey)

            Return dataKey
        End Function
#End Region

#Region "Properties"

        ''' <summary>
        ''' Persisted as the question's Guid in the InspectionQuestionID column. The setter raises a
        ''' change notification even when the same question is assigned again, unlike Sequence.
        ''' </summary>
        <BusinessEntityPropertyDescriptor(SqlDbType.UniqueIdentifier, DatabaseColumnName:="InspectionQuestionID")>
        Public Property InspectionQuestion As InspectionQuestion
            Get
                Return m_InspectionQuestion
            End Get
            Set(value As InspectionQuestion)
                m_InspectionQuestion = value
                OnPropertyChanged(InspectionQuestionDescriptor)
            End Set
        End Property
        Private m_InspectionQuestion As InspectionQuestion

        <BusinessEntityPropertyDescriptor(SqlDbType.UniqueIdentifier, DatabaseColumnName:="InspectionTemplateID")>
        Public Property InspectionTemplate As InspectionTemplate
            Get
                Return m_InspectionTemplate
            End Get
            Set(value As InspectionTemplate)
                m_InspectionTemplate = value
                OnPropertyChanged(InspectionTemplateDescriptor)
            End Set
        End Property
        Private m_InspectionTemplate As InspectionTemplate

        <BusinessEntityPropertyDescriptor(SqlDbType.Int)>
        Public Property Sequence As Integer
            Get
                Return m_Sequence
            End Get
            Set(value As Integer)
                ' Notifies only on a real change, so assigning the current number leaves the
                ' entity unmarked.
                If Not Object.Equals(m_Sequence, value) Then
                    m_Sequence = value
                    OnPropertyChanged(SequenceDescriptor)
                End If
            End Set
        End Property
        Private m_Sequence As Integer

#End Region

#Region "Instance Methods"

        ''' <summary>
        ''' The copy shares the same InspectionQuestion instance rather than cloning it and keeps
        ''' the sequence. Its key comes from that question plus the new template, and nothing is
        ''' saved here.
        ''' </summary>
        Public Function CopyQuestionToTemplate(templateToCopyTo As InspectionTemplate) As InspectionTemplateQuestion

            Return New InspectionTemplateQuestion With {.InspectionQuestion = Me.InspectionQuestion,
                                                                            .InspectionTemplate = templateToCopyTo,
                                                                            .Sequence = Me.Sequence
            }
        End Function

        Public Function ShouldCreateAnswerForLocation(location As Location) As Boolean


            ' A question with no location list (null or empty) wants an answer everywhere;
            ' otherwise only where a LocationID matches. For example, question locations with IDs
            ' 3 and 7 give True for location 7 and False for location 5, while an empty list gives
            ' True for both.
            Return If(Me.InspectionQuestion.Locations.IsNullOrEmpty(), True, Me.InspectionQuestion.Locations.Any(Function(questionLocation) Object.Equals(questionLocation.LocationID, location.LocationID)))

        End Function


#End Region

#Region "Base Class Overrides"

        Protected Overrides ReadOnly Property DatabaseTableName As String
            Get
                Return INSPECTION_TEMPLATE_QUESTION_DATABASE_TABLE
            End Get
        End Property

        Public Shared Function Load(loadOptions As InspectionTemplateQuestionLoadOptions, sqlConn As SqlClient.SqlConnection, Optional sqlTrans As SqlClient.SqlTransaction = Nothing) As List(Of InspectionTemplateQuestion)
            ' All questions are loaded with default options, not only those the links refer to, so
            ' that any InspectionQuestionID read below resolves from the dictionary. ToDictionary
            ' throws if two questions share a key.
            Dim inspectionQuestions As List(Of InspectionQuestion) = InspectionQuestion.Load(New InspectionQuestionLoadOptions, sqlConn, sqlTrans)
            Dim inspectionQuestionDictionary As Dictionary(Of Guid, InspectionQuestion) = inspectionQuestions.ToDictionary(Function(iq) iq.PrimaryKey)

            ' When the options carry no templates, defect categories are loaded first and then all
            ' templates. The templates are stored back on the caller's options, so a later Load
            ' with the same options object reuses them.
            If (loadOptions.CachedInspectionTemplates Is Nothing) Then
                Dim templateLoadOptions As InspectionTemplateLoadOptions = New InspectionTemplateLoadOptions()
                templateLoadOptions.CachedDefectCategories = DefectCategory.Load(sqlConn, sqlTrans, False)
                loadOptions.CachedInspectionTemplates = InspectionTemplate.Load(templateLoadOptions, sqlConn, sqlTrans)
            End If

            Dim inspectionTemplateDictionary As Dictionary(Of Guid, InspectionTemplate) = loadOptions.CachedInspectionTemplates.ToDictionary(Function(it) it.PrimaryKey)

            ' The filter table lives only for this Using block, so the query has to run inside it.
            Using loadOptions.CreateAndPopulateFilterTable(sqlConn, sqlTrans)
                Dim loadBuilder As SqlLoadBuilderWithContext(Of InspectionTemplateQuestion) = GetLoadBuilder(inspectionQuestionDictionary, inspectionTemplateDictionary)

                Dim joinsSql As New Text.StringBuilder(64)

                ' The join is added only when the options actually created a filter table;
                ' otherwise the builder stays empty and the whole link table is read.
                If (loadOptions.WasFilterTableCreated) Then
                    joinsSql.AppendLine("INNER JOIN <FilterTable> ft ON t.<InspectionTemplateQuestionIDColumn> = ft.<InspectionTemplateQuestionIDColumn>")
                End If

                joinsSql.Replace("<FilterTable>", loadOptions.FilterTableName)
                ' The column placeholder becomes the template descriptor's column,
                ' InspectionTemplateID, on both sides of the join, so rows are matched by
                ' template.
                joinsSql.Replace("<InspectionTemplateQuestionIDColumn>", InspectionTemplateDescriptor.DatabaseColumnName)

                loadBuilder.DatabaseTableJoinQuery = joinsSql.ToString()

                Return loadBuilder.Load(sqlConn, sqlTrans)
            End Using
        End Function

        ''' <summary>
        ''' Each Guid column is read both as a key part and as a lookup into the supplied
        ''' dictionaries. Every ID in a row must therefore be present there, or the indexer throws
        ''' KeyNotFoundException.
        ''' </summary>
        Public Shared Function GetLoadBuilder(inspectionQuestionDictionary As IDictionary(Of Guid, InspectionQuestion), InspectionTemplateDictionary As IDictionary(Of Guid, InspectionTemplate)) As SqlLoadBuilderWithContext(Of InspectionTemplateQuestion)
            Dim loadBuilder As SqlLoadBuilderWithContext(Of InspectionTemplateQuestion) = GetLoadBuilder3G(Of InspectionTemplateQuestion)()

            loadBuilder.DatabaseTable = INSPECTION_TEMPLATE_QUESTION_DATABASE_TABLE

            Dim entityFactory As LoadBuilderEntityFactory(Of DataKey(Of Guid, Guid), InspectionTemplateQuestion) = loadBuilder.GetAndSetEntityFactory(Of Guid, Guid)(Function() New InspectionTemplateQuestion, True)
            entityFactory.AddDataKeyElement(Of Guid)(InspectionQuestionDescriptor, Sub(dataKey, valueFromDatabase) dataKey.Element1 = valueFromDatabase)
            entityFactory.AddDataKeyElement(Of Guid)(InspectionTemplateDescriptor, Sub(dataKey, valueFromDatabase) dataKey.Element2 = valueFromDatabase)
            ' Loaded values go straight into backing fields, bypassing the setters so no change
            ' notifications fire while rows are read.
            loadBuilder.AddColumn(Of Integer, InspectionTemplateQuestion)(SequenceDescriptor, Sub(i, ValueFromDatabase) i.m_Sequence = ValueFromDatabase)

            ' Resolving by dictionary gives every link referring to the same ID the same question
            ' or template instance.
            loadBuilder.AddColumn(Of Guid, InspectionTemplateQuestion)(InspectionQuestionDescriptor, Sub(i, ValueFromDatabase) i.m_InspectionQuestion = inspectionQuestionDictionary(ValueFromDatabase))
            loadBuilder.AddColumn(Of Guid, InspectionTemplateQuestion)(InspectionTemplateDescriptor, Sub(i, ValueFromDatabase) i.m_InspectionTemplate = InspectionTemplateDictionary(ValueFromDatabase))

            Return loadBuilder.GetSelf()
        End Function

        Protected Overrides Function GetSaveBuilder() As Foundation.SqlBuilder
            Dim builder As SqlBuilder = MyBase.GetSaveBuilder()

            builder.AddColumn(SequenceDescriptor, Sequence)

            ' Both foreign-key columns are flagged as primary key columns, matching GetNewDataKey.
            ' Their PrimaryKey values are read directly, so both properties must be set before
            ' saving.
            builder.AddColumn(InspectionQuestionDescriptor, Me.InspectionQuestion.PrimaryKey).IsPrimaryKeyColumn = True
            builder.AddColumn(InspectionTemplateDescriptor, Me.InspectionTemplate.PrimaryKey).IsPrimaryKeyColumn = True

            Return builder.GetSelf()
        End Function


#End Region

    End Class

    Public Class InspectionTemplateQuestionLoadOptions
        Inherits OnSiteBusinessEntityLoadOptions

#Region "Properties"
        Public Property InspectionTemplateIDs As IEnumerable(Of Guid)
            Get
                Return _InspectionTemplateIDs
            End Get
            Set(value As IEnumerable(Of Guid))
                _InspectionTemplateIDs = value
            End Set
        End Property
        Private _InspectionTemplateIDs As IEnumerable(Of Guid)
#End Region

#Region "Public Fields"

        'This is used to avoid loading inspectiontemplates for each inspectiontemplate, if they exist
        Public CachedInspectionTemplates As IEnumerable(Of InspectionTemplate)
#End Region


#Region "Base Class Overrides"
        ''' <summary>
        ''' Builds the query that fills the filter table from the link table under alias itq, keyed
        ''' by the template ID column. It is narrowed to InspectionTemplateIDs only when that list
        ''' has entries; a null or empty list adds no ID filter.
        ''' </summary>
        Protected Overrides Function GetPopulatedQueryBuilder() As LoadOptionsQueryBuilder
            Dim loadOptionsQueryBuilder As LoadOptionsQueryBuilder = MyBase.GetPopulatedQueryBuilder

            loadOptionsQueryBuilder.PrimaryTable = New LoadOptionsQueryBuilderTable With {
                .TableName = InspectionTemplateQuestion.INSPECTION_TEMPLATE_QUESTION_DATABASE_TABLE,
                .TableAlias = "itq"
            }

            loadOptionsQueryBuilder.PrimaryKeyColumns.Add(InspectionTemplateQuestion.InspectionTemplateDescriptor)

            If (Not InspectionTemplateIDs.IsNullOrEmpty) Then
                loadOptionsQueryBuilder.AddIDInCollectionFilter(InspectionTemplateQuestion.InspectionTemplateDescriptor, InspectionTemplateIDs, "<PrimaryTableAlias>")
            End If

            Return loadOptionsQueryBuilder
        End Function

#End Region

    End Class

End Namespace
