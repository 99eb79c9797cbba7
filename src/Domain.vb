' Holds one domain's Code entries and offers lookup, creation and renumbering over them. Lookups
' by number or name scan the entries linearly and return the first match. AddCode binds each new
' code to this domain before appending it. GetNextCodeNumber and the resequencing methods derive
' numbers from the codes' current enumeration order.
Imports System.Data.SqlClient
Imports FenvoRix.Foundation
Imports System.Diagnostics
#Region "Domain"
<DebuggerDisplay("{GetDebuggerDisplay,nq}")>
Public Class Domain
	Inherits BusinessEntityCollection(Of Code)
#Region "Domain"

#Region "Class Data"
	''' <summary>
	''' Private, so outside code must go through the Friend constructor that sets all four fields.
	''' </summary>
	Private Sub New()
	End Sub
	Friend Sub New(ByVal domainNumber As Integer, ByVal name As String, ByVal description As String, ByVal active As Boolean)
		Me.New()
		Me._DomainNumber = domainNumber
		Me._Name = name
		Me._Description = description
		Me._Active = active
	End Sub
#End Region

#End Region

#Region "Properties"
	Public Const DOMAIN_DATABASE_TABLE As String = "Domain"
	Private _DomainNumber As Integer
	Private _Name As String = String.Empty
	Private _Description As String = String.Empty
	Private _Active As Boolean = True
	Public ReadOnly Property Active As Boolean
		<System.Diagnostics.DebuggerStepThrough()>
		Get
			Return _Active
		End Get
	End Property
	Public ReadOnly Property Description As String
		<System.Diagnostics.DebuggerStepThrough()>
		Get
			Return _Description
		End Get
	End Property
	Public ReadOnly Property DomainNumber As Integer
		<System.Diagnostics.DebuggerStepThrough()>
		Get
			Return _DomainNumber
		End Get
	End Property
	Default Public ReadOnly Property Item(ByVal codeNumber As Integer) As Code
		<System.Diagnostics.DebuggerStepThrough()>
		Get
			' Returns Nothing when no code matches; if numbers repeat, the earliest entry wins.
			Return Me.Where(Function(d) d.CodeNumber = codeNumber).FirstOrDefault
		End Get
	End Property
	Default Public ReadOnly Property Item(ByVal name As String) As Code
		<System.Diagnostics.DebuggerStepThrough()>
		Get
			Return Me.Where(Function(d) d.Name = name).FirstOrDefault
		End Get
	End Property
	Public ReadOnly Property Name As String
		<System.Diagnostics.DebuggerStepThrough()>
		Get
			Return _Name
		End Get
	End Property
#End Region

#Region "Methods"
	Public Function AddCode() As Code
		Dim newCode As New Code(Me)
		Me.Add(newCode)

		Return newCode
	End Function

	Public Function GetActiveCodes() As List(Of Code)
		Return Me.Where(Function(c) c.Active).ToList
	End Function

	Public Function GetNextCodeNumber() As Integer
		' Starting at -1 makes an empty domain yield 0; codes numbered 3 and 7 yield 8.
		Dim nextNumber As Integer = -1

		For Each c As Code In Me
			If c.CodeNumber > nextNumber Then
				nextNumber = c.CodeNumber
			End If
		Next

		nextNumber += 1

		Return nextNumber
	End Function

	''' <summary>
	''' Assigns consecutive values in list order; start 5 over three codes gives 5, 6, 7.
	''' </summary>
	Public Sub ResequenceUsingInteger1(Optional ByVal sequenceStart As Integer = 0)
		For Each c As Code In Me
			c.Integer1 = sequenceStart
			sequenceStart += 1
		Next
	End Sub

	Public Sub ResequenceUsingSequence(Optional ByVal sequenceStart As Integer = 0)
		For Each c As Code In Me
			c.Sequence = sequenceStart
			sequenceStart += 1
		Next
	End Sub

	Public Sub ResequenceCodes()
		' Pairs each item with its list index, so sequences always run from 0 to count minus 1,
		' unlike ResequenceUsingSequence's adjustable start.
		For Each x In MyBase.Items.Select(Function(c, i) New With {.Code = c, .Index = i})
			x.Code.Sequence = x.Index
		Next
	End Sub
#End Region

#Region "IPersistent Implementation"
	''' <summary>
	''' Feeds the DebuggerDisplay attribute; N0 adds group separators to the domain number.
	''' </summary>
	Private Function GetDebuggerDisplay() As String
		Return String.Format("Domain={0:N0}, Name={1}, Description={2}",
												 Me.DomainNumber,
												 Me.Name,
												 Me.Description)
	End Function
#End Region

End Class
#End Region
