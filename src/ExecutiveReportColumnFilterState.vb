' Base class for the state of one column filter: whether it is active, what it matches, and how it
' is copied and rebuilt from XML. Subclasses supply the filter type, the description, the match
' test and a copy of their own data. The base adds the Active switch, the single-assignment owner
' and property change events on top of these. MeetsFilter lets every value through while the state
' is inactive.
Imports System.ComponentModel
Imports System.IO
Imports System.Xml.Serialization

Public MustInherit Class ExecutiveReportColumnFilterState
	Implements INotifyPropertyChanged

	''' <summary>
	''' New states start active, so they filter as soon as they are attached.
	''' </summary>
	Public Sub New()
		m_Active = True
	End Sub

#Region "Properties"

	Public Property Active As Boolean
		Get
			Return m_Active
		End Get
		Set(value As Boolean)
			If Not m_Active = value Then
				m_Active = value
				OnPropertyChanged(NameOf(Active))
			End If
		End Set
	End Property
	Private m_Active As Boolean

	''' <summary>
	''' XmlIgnore keeps the owner out of the serialised string, so a deserialised state has no owner
	''' until one is assigned.
	''' </summary>
	<XmlIgnore()>
	Public Property ParentColumnFilter As WorkflowColumnFilter
		Get
			If m_ParentColumnFilter Is Nothing Then
				' Reading the owner before it is assigned throws instead of returning Nothing.
				Throw New NullReferenceException("Owning Column has not been set.")
			End If
			Return m_ParentColumnFilter
		End Get
		Set(value As WorkflowColumnFilter)
			' The owner may be assigned once, or assigned again with an equal value. A different
			' owner after the first throws.
			If m_ParentColumnFilter IsNot Nothing And Not Object.Equals(m_ParentColumnFilter, value) Then
				Throw New Exception("Owning Column shouldn't be set twice")
			End If
			m_ParentColumnFilter = value
		End Set
	End Property
	Private m_ParentColumnFilter As WorkflowColumnFilter

#End Region 'Properties

#Region "Events"

	''' <summary>
	''' A single shared instance with an empty property name, used to signal that the whole object
	''' changed.
	''' </summary>
	Private Shared s_EntityChangedEventArgs As New ComponentModel.PropertyChangedEventArgs(String.Empty)

	Public Event PropertyChanged As PropertyChangedEventHandler Implements INotifyPropertyChanged.PropertyChanged
	Protected Overridable Sub OnPropertyChanged()
		If PropertyChangedEvent IsNot Nothing Then
			RaiseEvent PropertyChanged(Me, s_EntityChangedEventArgs)
		End If
	End Sub
	Protected Sub OnPropertyChanged(propertyName As String)
		If PropertyChangedEvent IsNot Nothing Then
			RaiseEvent PropertyChanged(Me, New PropertyChangedEventArgs(propertyName))
		End If
	End Sub

#End Region 'Events

#Region "MustOverride"

	Public MustOverride ReadOnly Property FilterType As ExecutiveReportColumnFilter.ColumnFilterTypeEnum

	Public MustOverride ReadOnly Property FilterDescription As String

	Protected MustOverride Function MeetsFitler_Internal(valueToCheck As Object) As Boolean

	Protected MustOverride Function CloneColumnFilterState() As ExecutiveReportColumnFilterState

#End Region 'MustOverride

#Region "Methods"
	''' <summary>
	''' The subclass copies its own data in CloneColumnFilterState. The base then assigns the new
	''' owner and carries Active across, so the clone matches the original apart from its owner.
	''' </summary>
	Public Function Clone(parentColumnFilter As WorkflowColumnFilter) As ExecutiveReportColumnFilterState
		Dim ClonedOption As ExecutiveReportColumnFilterState = CloneColumnFilterState()

		ClonedOption.ParentColumnFilter = parentColumnFilter
		ClonedOption.Active = Active

		Return ClonedOption
	End Function

	''' <summary>
	''' Rebuilds a state of the requested concrete type from its XML string. A null, empty or
	''' whitespace-only string throws ArgumentNullException before any parsing happens.
	''' </summary>
	Public Shared Function Deserialise(Of TReportColumnFilterState As ExecutiveReportColumnFilterState)(serialisedFilterState As String) As TReportColumnFilterState
		If String.IsNullOrWhiteSpace(serialisedFilterState) Then
			Throw New ArgumentNullException(NameOf(serialisedFilterState), "The filter state string cannot be NULL or empty.")
		End If
		Dim Serialiser As New XmlSerializer(GetType(TReportColumnFilterState))
		Dim DeserialisedObject As TReportColumnFilterState = Nothing
		Using reader As New StringReader(serialisedFilterState)
			DeserialisedObject = CType(Serialiser.Deserialize(reader), TReportColumnFilterState)
		End Using

		Return DeserialisedObject
	End Function

	''' <summary>
	''' An inactive state passes every value. Only active states apply the subclass test.
	''' </summary>
	Public Function MeetsFilter(valueToCheck As Object) As Boolean
		If Not Active Then
			Return True
		End If

		Return MeetsFitler_Internal(valueToCheck)
	End Function
#End Region 'Methods

End Class
