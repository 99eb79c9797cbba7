''' <summary>
''' Extends the executive report data with a lookup from each generated DataRow to its Workflow.
''' </summary>
Public Class ExecutiveWorkflowReportGeneratedData
	Inherits ExecutiveReportGeneratedData

	Public Sub New()

	End Sub
	''' <summary>
	''' Stays Nothing until a caller assigns a dictionary.
	''' </summary>
	Private _RowDictionary As Dictionary(Of DataRow, Workflow)
	Public Property RowDictionary As Dictionary(Of DataRow, Workflow)
		Get
			' Assigning to the property name sets the getter's return value.
			RowDictionary = _RowDictionary
		End Get
		Set(value As Dictionary(Of DataRow, Workflow))
			_RowDictionary = value
		End Set
	End Property
End Class
