''' <summary>
''' Wraps a Code record as an editable report column. The constructor copies the name, the shown
''' flag from Boolean1, the order from Sequence and the width from Integer1, with missing values
''' becoming False or 0, and throws if no Code is given. Edits stay in this object's fields until
''' PushChangesToObject writes them back. That method assigns only the Code fields that are unset or
''' hold a different value, so unchanged values are not reassigned.
''' </summary>
Public Class DefectReportColumn
  Public Const NA_COMPLETION_COLUMN_NAME As String = "N/A or Completion Date"
  Private m_Code As Code
  Private _Name As String
  Private _IsShown As Boolean
  Private _Sequence As Integer
  Private _Width As Integer
  Public Sub New(ByVal column As Code)
    If column Is Nothing Then
      Throw New Exception("Column code cannot be nothing. Please ensure this class is instantiated with a Code.")
    End If
    m_Code = column
    _Name = column.Name
    IsShown = column.Boolean1.GetValueOrDefault()
    Sequence = column.Sequence.GetValueOrDefault()
    Width = column.Integer1.GetValueOrDefault()
  End Sub

  Public ReadOnly Property Name As String
    Get
      Return _Name
    End Get
  End Property

  Public Property IsShown As Boolean
    Get
      Return _IsShown
    End Get
    Set(value As Boolean)
      _IsShown = value
    End Set
  End Property

  Public Property Sequence As Integer
    Get
      Return _Sequence
    End Get
    Set(value As Integer)
      _Sequence = value
    End Set
  End Property

  Public Property Width As Integer
    Get
      Return _Width
    End Get
    Set(value As Integer)
      _Width = value
    End Set
  End Property

  Public Sub PushChangesToObject()
    If Not m_Code.Boolean1.HasValue OrElse m_Code.Boolean1.Value <> IsShown Then
      m_Code.Boolean1 = IsShown
    End If
    If Not m_Code.Sequence.HasValue OrElse m_Code.Sequence.Value <> Sequence Then
      m_Code.Sequence = Sequence
    End If
    If Not m_Code.Integer1.HasValue OrElse m_Code.Integer1.Value <> Width Then
      m_Code.Integer1 = Width
    End If
  End Sub

End Class
