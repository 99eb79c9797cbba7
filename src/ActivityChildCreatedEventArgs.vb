''' <summary>
''' Event data describing an activity created as a child of another, and whether it came from a
''' carbon copy or a defect activity. The constructor sets every value once, and read-only
''' properties expose them.
''' </summary>
Public Class ActivityChildCreatedEventArgs
  Inherits EventArgs

  Public Sub New(createdActivity As Activity,
                 childCreationType As ChildCreationTypeEnum)
    MyBase.New
    m_SourceActivity = SourceActivity
    m_CreatedActivity = createdActivity
    m_ChildCreationType = childCreationType
  End Sub

  Private m_SourceActivity As Activity
  Public ReadOnly Property SourceActivity As Activity
    Get
      Return m_SourceActivity
    End Get
  End Property

  Private m_CreatedActivity As Activity
  Public ReadOnly Property CreatedActivity As Activity
    Get
      Return m_CreatedActivity
    End Get
  End Property

  Private m_ChildCreationType As ChildCreationTypeEnum
  Public ReadOnly Property ChildCreationType As ChildCreationTypeEnum
    Get
      Return m_ChildCreationType
    End Get
  End Property

  ''' <summary>
  ''' Tells handlers which of the two child-creation routes produced CreatedActivity.
  ''' </summary>
  Public Enum ChildCreationTypeEnum
    CarbonCopy
    DefectActivity
  End Enum

End Class
