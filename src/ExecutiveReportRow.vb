' Represents one persisted row of a summary report, with a title, a sequence, a parent report and
' a main filter that is created on first read. Setters raise changing and changed notifications
' only on a real change. Title and the filter's Name are kept equal in both directions through the
' filter's PropertyChanged event. Saving writes the filter through SaveAntecedences before this
' row's own columns, which store the filter's ID. Loading fills fields directly and resolves the
' parent report and filter IDs against dictionaries the caller has already filled.
Imports System.ComponentModel
Imports System.Data.SqlClient
Imports System.Collections.Concurrent
Imports FenvoRix.Foundation

Public Class ExecutiveReportRow
    Inherits OnSiteBusinessEntityBaseWithSavePattern

#Region "Class-Level Declarations"

    Public Const REPORT_ROW_DATABASE_TABLE As String = "ReportSummaryRow"

    ''' <summary>
    ''' These descriptors name each property for change notifications, validation and the SQL column
    ''' mappings below.
    ''' </summary>
    Public Shared ReadOnly ReportRowIDDescriptor As BusinessEntityPropertyDescriptor = BusinessEntityPropertyDescriptor.GetPropertyDescriptor(Of ExecutiveReportRow, Guid)(Function(x) x.ReportRowID)
    Public Shared ReadOnly ParentReportDescriptor As BusinessEntityPropertyDescriptor = BusinessEntityPropertyDescriptor.GetPropertyDescriptor(Of ExecutiveReportRow, ExecutiveSummaryReport)(Function(x) x.ParentReport)
    Public Shared ReadOnly TitleDescriptor As BusinessEntityPropertyDescriptor = BusinessEntityPropertyDescriptor.GetPropertyDescriptor(Of ExecutiveReportRow, String)(Function(x) x.Title)
    Public Shared ReadOnly SequenceDescriptor As BusinessEntityPropertyDescriptor = BusinessEntityPropertyDescriptor.GetPropertyDescriptor(Of ExecutiveReportRow, Int32)(Function(x) x.Sequence)

    Public Shared ReadOnly MainFilterDescriptor As BusinessEntityPropertyDescriptor = BusinessEntityPropertyDescriptor.GetPropertyDescriptor(Of ExecutiveReportRow, ExecutiveReportFilter)(Function (err) err.MainFilter) 
    Public Shared ReadOnly MainFilterLogicalOpertorDescriptionDescriptor As BusinessEntityPropertyDescriptor = BusinessEntityPropertyDescriptor.GetPropertyDescriptor(Of ExecutiveReportRow, String)(Function(x) x.MainFilterLogicalOpertorDescription)
#Region "Temporary Class that act as the public face for BusinessEntityReferenceCollection"
    ''' <summary>
    ''' Compares filters by their filter ID, not by reference.
    ''' </summary>
    Private Class ExecutiveReportFilterReferenceCollection
        Inherits BusinessEntityReferenceCollection(Of ExecutiveReportFilter)
   
        Public Sub New()
            MyBase.New()
            Me.BusinessEntityEqualityComparer = ExecutiveReportFilter.GetComparerByFilterID
        End Sub
    End Class

#End Region

#End Region

#Region "Constructor"

    Public Sub New()
        MyBase.New()
    End Sub

#End Region

    ''' <summary>
    ''' The key's only element is the row ID. Reading ReportRowID first fixes that ID if it is not
    ''' set yet.
    ''' </summary>
    Protected Overrides Function GetNewDataKey() As Foundation.DataKey
        Dim r As New DataKey( Of Guid)
        r.Element1 = r.GetNewElement(Of Guid)( ReportRowIDDescriptor, ReportRowID )
        Return r
    End Function
    
#Region "Business Properties and Methods"
    ''' <summary>
    ''' Nullable, so the ID is worked out once and then stays the same for the life of the object.
    ''' </summary>
    Private m_ReportRowID As Guid?
	<BusinessEntityPropertyDescriptor(SqlDbType.UniqueIdentifier)> _
	Public ReadOnly Property ReportRowID() As Guid
		<DebuggerStepThrough()> Get
			If Not Me.m_ReportRowID.HasValue Then
            	' An initialised data key supplies the ID. Otherwise a new Guid is created for a
            	' row that has not been saved yet.
            	m_ReportRowID = If( IsDataKeyInitialised, GetDataKey(Of Guid).Element1.Value, System.Guid.NewGuid())
			End If
			Return m_ReportRowID.Value
		End Get
	End Property
	
	Private m_ParentReport As ExecutiveSummaryReport
	<BusinessEntityPropertyDescriptor(SqlDbType.UniqueIdentifier, DatabaseColumnName := "ReportID")> _
	Public Property ParentReport() As ExecutiveSummaryReport
		Get
			Return m_ParentReport
		End Get
		Set(Value As ExecutiveSummaryReport)
			' The parent can change only before the first save. Loading sets m_ParentReport
			' directly, so it does not go through this check.
			If Me.PersistenceState <> IPersistenceState.PersistenceStateEnum.Created Then
				Throw New Exception("Can only set ParentReport when PersistenceState = Created.")
			End If
			If Not Value Is Me.m_ParentReport Then
		    	OnPropertyChanging()
				Me.m_ParentReport = Value
		   		OnPropertyChanged(ParentReportDescriptor)
			End If
		End Set
	End Property
	
	Private m_Title As String
	<BusinessEntityPropertyDescriptor(SqlDbType.VarChar, MaxLength := 100)> _
	Public Property Title() As String
		<DebuggerStepThrough()> Get
			Return Me.m_Title
		End Get
		Set(Value As String)
			' Null stays null. "  Q1  " is stored as "Q1".
			If Not String.IsNullOrEmpty(Value) Then
				Value = Value.Trim
			End If
			' In VB, Nothing and "" compare as equal with <>, so switching between them raises no
			' notification.
			If Value <> Me.m_Title Then
		    	OnPropertyChanging()
				Me.m_Title = Value
				' m_Title is assigned before the filter's name is set. If that raises the filter's
				' PropertyChanged, the handler writes the same value back to Title, and the
				' inequality check above stops it there. The field is tested so that no filter is
				' created just to be renamed.
				If Not Me.m_MainFilter Is Nothing Then MainFilter.Name = Value
				ValidateStringProperty(TitleDescriptor, Title)
				OnPropertyChanged(TitleDescriptor)
			End If
		End Set
	End Property

	Private m_Sequence As Int32
	<BusinessEntityPropertyDescriptor(SqlDbType.Int)> _
	Public Property Sequence() As Int32
		<DebuggerStepThrough()> Get
			Return m_Sequence
		End Get
		Set(Value As Int32)
			If Value <> Me.m_Sequence Then
    			OnPropertyChanging()
    			Me.m_Sequence = Value
    			OnPropertyChanged(SequenceDescriptor)
    		End If
		End Set
	End Property

    Private WithEvents m_MainFilter As ExecutiveReportFilter
    <BusinessEntityPropertyDescriptor(SqlDbType.UniqueIdentifier, DatabaseColumnName:="MainFilterID", IsNullable:=True)>
    Public ReadOnly Property MainFilter As ExecutiveReportFilter
        Get
            ' A filter is created on first read and named after the current Title. For this reason
            ' other members test m_MainFilter instead of reading MainFilter.
            If Me.m_MainFilter Is Nothing Then
                Me.m_MainFilter = New ExecutiveReportFilter With {.Name = Me.Title}
                OnPropertyChanged(MainFilterDescriptor)
                OnPropertyChanged(MainFilterLogicalOpertorDescriptionDescriptor)
            End If
            Return Me.m_MainFilter
        End Get
    End Property
    
    ''' <summary>
    ''' Passes the filter's operator-description changes on to this row's own property, and copies a
    ''' filter name change into Title.
    ''' </summary>
    Private Sub m_MainFilter_PropertyChanged(sender As Object, e As PropertyChangedEventArgs) Handles m_MainFilter.PropertyChanged
        Select Case e.PropertyName
            Case ExecutiveReportFilter.LongLogicalOperatorNormalTextDescriptionDescriptor.Name
                 	OnPropertyChanged(MainFilterLogicalOpertorDescriptionDescriptor)
            Case ExecutiveReportFilter.NameDescriptor.Name
                Me.Title = Me.MainFilter.Name
        End Select
    End Sub
    
    <BusinessEntityPropertyDescriptor>
    Public ReadOnly Property MainFilterLogicalOpertorDescription As String
        Get
            ' Returns Nothing without creating a filter when none exists yet.
            If Me.m_MainFilter IsNot Nothing Then
                Return Me.MainFilter.LongLogicalOperatorNormalTextDescription
            Else
                Return Nothing
            End If
        End Get
    End Property

    Public Function GetFilteredJobs(jobs As IEnumerable(Of Job)) As IEnumerable(Of Job)
        ' Reading MainFilter here creates an empty filter when the row has none.
        Dim filterFunction As Func(Of Workflow, Boolean) = Me.MainFilter.GetFilterFunction(Nothing)
        Return jobs.Where( filterFunction )
    End Function

    ''' <summary>
    ''' The filter's pending save state is cancelled or ended along with this row's, but only if a
    ''' filter exists.
    ''' </summary>
    Protected Overrides Sub CancelSaveEntityInternal()
		If Me.m_MainFilter IsNot Nothing Then 
      		Me.MainFilter.CancelSaveEntity()
		End If
		MyBase.CancelSaveEntityInternal()
	End Sub
	
	Protected Overrides Sub EndSaveEntityInternal()
		If Me.m_MainFilter IsNot Nothing Then 
      		Me.MainFilter.EndSaveEntity()
		End If
		MyBase.EndSaveEntityInternal()
	End Sub
	
	Protected Overrides ReadOnly Property DatabaseTableName As String
		Get
			Return REPORT_ROW_DATABASE_TABLE
		End Get
	End Property
	
	Protected Overrides Function GetSaveBuilder() As SqlBuilder
		With MyBase.GetSaveBuilder
    		.AddColumn(ReportRowIDDescriptor, Me.ReportRowID).IsPrimaryKeyColumn = True
        	' ParentReport must be set before saving, or reading ReportID fails.
        	.AddColumn(ParentReportDescriptor, Me.ParentReport.ReportID)
      		.AddColumn(TitleDescriptor, Me.Title)
        	.AddColumn(SequenceDescriptor, Me.Sequence)
			' A row with no filter writes Guid.Empty, flagged through SaveGuidEmptyAsNull for the
			' nullable MainFilterID column.
			.AddColumn(MainFilterDescriptor, If(Me.m_MainFilter Is Nothing, Guid.Empty, Me.m_MainFilter.ReportFilterID)).SaveGuidEmptyAsNull =True 
		    Return .GetSelf
		End With
	End Function
	
	''' <summary>
	''' Every ReportID and MainFilterID read must already be a key in reportDict or filterDict.
	''' Otherwise the dictionary indexer throws KeyNotFoundException.
	''' </summary>
	Public Shared Overloads Function GetLoadBuilder3g(reportDict As IDictionary(Of Guid, ExecutiveSummaryReport), filterDict As IDictionary(Of Guid, ExecutiveReportFilter)) As SqlLoadBuilderWithContext(Of ExecutiveReportRow)
		Dim reportRowDict As New ConcurrentDictionary(Of Guid, ExecutiveReportRow)
		With GetLoadBuilder3G(Of ExecutiveReportRow)()
			.DatabaseTable = REPORT_ROW_DATABASE_TABLE
		
			.GetAndSetEntityFactory(Of Guid)(Function() New ExecutiveReportRow, False).AddDataKeyElement(Of Guid)( ReportRowIDDescriptor, Sub(dataKey, valueFromDatabsae) dataKey.Element1 = valueFromDatabsae )
			
			.AddColumn(Of Guid, ExecutiveReportRow)(ReportRowIDDescriptor,		Sub(r, ValueFromDatabase) 
																					' Assigning fields directly skips the setters, so
																					' loading raises no notifications. TryAdd keeps the
																					' first row for a repeated ID.
																					r.m_ReportRowID = ValueFromDatabase
																					reportRowDict.TryAdd(ValueFromDatabase, r)
																				End Sub)
			
            .AddColumn(Of Guid, ExecutiveReportRow)(ParentReportDescriptor,      Sub(r, ValueFromDatabase) r.m_ParentReport = reportDict(ValueFromDatabase))
            .AddColumn(Of String, ExecutiveReportRow)(TitleDescriptor,          Sub(r, ValueFromDatabase) r.m_Title = ValueFromDatabase)
            .AddColumn(Of Int32, ExecutiveReportRow)(SequenceDescriptor,        Sub(r, ValueFromDatabase) r.m_Sequence = ValueFromDatabase)
			
 
			' A NULL MainFilterID leaves the field Nothing, so a filter is created only when
			' MainFilter is later read.
			.AddColumn(Of Guid?, ExecutiveReportRow)(MainFilterDescriptor,	Sub(r, valueFromDatabase) If valueFromDatabase.HasValue Then r.m_MainFilter = filterDict(valueFromDatabase.Value) )
			
		    Return .GetSelf
		End With
	End Function
	
	''' <summary>
	''' Saving the filter before the row puts the filter's row in place before this row's
	''' MainFilterID refers to it. The returned count adds both saves.
	''' </summary>
	Protected Overrides Function SaveAntecedences(ByVal sqlConn As SqlConnection, Optional ByVal sqlTrans As SqlTransaction = Nothing) As Integer
		Dim savedCount As Integer = MyBase.SaveAntecedences(sqlConn, sqlTrans)
		If Me.m_MainFilter IsNot Nothing Then savedCount += Me.MainFilter.Save(sqlTrans)
		Return savedCount
	End Function
	
	Public Overrides Sub Validate()
		MyBase.Validate
		ValidateStringProperty(TitleDescriptor, Title)
	    
	End Sub
	
	Protected Overrides Function IsBusinessRuleCompliant(ByVal permissionAssister As PermissionAssister) As Boolean
		If Not MyBase.IsBusinessRuleCompliant(permissionAssister) Then
			Return False
		End If
		
		' While offline, every permission request is refused, whatever the base allows.
		If Not OnSiteBusinessEntityBase.Connectivity.IsOnline Then Return False
		
		Return True
	End Function
#End Region

End Class
