' Stand-in for ADODB (ActiveX Data Objects, reached through COM interop): a disconnected in-memory Recordset with appended fields and rows.
Namespace ADODB

    Public Enum DataTypeEnum
        adVarWChar = 202
    End Enum

    <Flags>
    Public Enum FieldAttributeEnum
        adFldUnspecified = -1
        adFldUpdatable = 4
        adFldIsNullable = &H20
        adFldMayBeNull = &H40
    End Enum

    ''' <summary>Rows are object arrays in field order; Position is the current record (-1 before the first).</summary>
    Public Class Recordset
        Public ReadOnly Property Fields As New Fields(Me)
        Friend ReadOnly Rows As New List(Of Object())
        Friend Position As Integer = -1
        Private m_Open As Boolean

        Public Sub Open(Optional Source As Object = Nothing, Optional ActiveConnection As Object = Nothing, Optional CursorType As Object = Nothing, Optional LockType As Object = Nothing, Optional Options As Integer = -1)
            m_Open = True
        End Sub

        ''' <summary>
        ''' FieldList and Values are ignored, so the new record starts with every field Nothing.
        ''' Real ADO assigns the given values to the given fields as part of AddNew.
        ''' </summary>
        Public Sub AddNew(Optional FieldList As Object = Nothing, Optional Values As Object = Nothing)
            If Not m_Open Then Throw New InvalidOperationException("Operation is not allowed when the object is closed.")
            Rows.Add(New Object(Fields.Count - 1) {})
            Position = Rows.Count - 1
        End Sub

        Public ReadOnly Property BOF As Boolean
            Get
                Return Rows.Count = 0 OrElse Position < 0
            End Get
        End Property

        Public ReadOnly Property EOF As Boolean
            Get
                Return Rows.Count = 0 OrElse Position >= Rows.Count
            End Get
        End Property

        Public Sub MoveFirst()
            Position = 0
        End Sub

        ''' <summary>
        ''' Moving past the last record only raises Position further and never fails. ADO raises an
        ''' error when MoveNext is called while EOF is already True.
        ''' </summary>
        Public Sub MoveNext()
            Position += 1
        End Sub

    End Class

    Public Class Fields
        Implements IEnumerable

        Private ReadOnly m_Recordset As Recordset
        Private ReadOnly m_Fields As New List(Of Field)

        Friend Sub New(recordset As Recordset)
            m_Recordset = recordset
        End Sub

        Public Sub Append(Name As String, Type As DataTypeEnum, Optional DefinedSize As Integer = 0, Optional Attrib As FieldAttributeEnum = FieldAttributeEnum.adFldUnspecified, Optional FieldValue As Object = Nothing)
            m_Fields.Add(New Field(m_Recordset, m_Fields.Count) With {.Name = Name, .Type = Type, .DefinedSize = DefinedSize, .Attributes = Attrib})
        End Sub

        Public ReadOnly Property Count As Integer
            Get
                Return m_Fields.Count
            End Get
        End Property

        ''' <summary>By position (0-based) or by name.</summary>
        Default Public ReadOnly Property Item(Index As Object) As Field
            Get
                If TypeOf Index Is String Then Return m_Fields.First(Function(f) String.Equals(f.Name, CStr(Index), StringComparison.OrdinalIgnoreCase))
                Return m_Fields(CInt(Index))
            End Get
        End Property

        Public Function GetEnumerator() As IEnumerator Implements IEnumerable.GetEnumerator
            Return m_Fields.GetEnumerator()
        End Function
    End Class

    Public Class Field
        Private ReadOnly m_Recordset As Recordset
        Private ReadOnly m_Ordinal As Integer

        Friend Sub New(recordset As Recordset, ordinal As Integer)
            m_Recordset = recordset
            m_Ordinal = ordinal
        End Sub

        Public Property Name As String
        Public Property Type As DataTypeEnum
        Public Property DefinedSize As Integer
        Public Property Attributes As FieldAttributeEnum

        ''' <summary>The value of this field in the current record; text longer than DefinedSize is refused, as ADO does.</summary>
        Public Property Value As Object
            Get
                Return m_Recordset.Rows(m_Recordset.Position)(m_Ordinal)
            End Get
            Set(value As Object)
                If TypeOf value Is String AndAlso DefinedSize > 0 AndAlso CStr(value).Length > DefinedSize Then
                    Throw New ArgumentException($"The value is longer than the field's defined size {DefinedSize}.")
                End If
                m_Recordset.Rows(m_Recordset.Position)(m_Ordinal) = value
            End Set
        End Property
    End Class

End Namespace
