' Represents one money line with an estimated and an actual amount, an optional activity link and
' a Sequence position, and its ObjectState tells DollarValueDAL what to write. Each constructor
' fixes a starting state, either Added or UnChanged. The Description, EstimatedAmount,
' ActualAmount and Sequence setters move UnChanged to Modified. The job save then inserts, updates
' or deletes each item by that state and afterwards resets it to UnChanged. The key is exposed as
' PrimaryKey, and the JobDollarValue table name is supplied to OfflineSyncLog.
Imports FenvoRix.Foundation

Public Class DollarValue
  Implements IPrimaryKey(Of Guid), OfflineSyncLog.IOfflineSynchronisable

    ''' <summary>
    ''' Set only by constructors, since no property exposes it; DollarValueDAL stores the category
    ''' from which collection holds the item, not from this field.
    ''' </summary>
    Private m_ValueCategory As e_ValueCategory
    Private m_Description As String
    Private m_EstimatedAmount As Decimal
    Private m_ActualAmount As Decimal
    ''' <summary>
    ''' Guid.Empty when no activity is supplied, which is also the case for loaded rows whose
    ''' ActivityID column is NULL.
    ''' </summary>
    Private m_ActivityID As Guid
    Private m_WorkflowID As Guid
    ''' <summary>
    ''' DollarValueCollection.Resequence rewrites this as 1..n in list order after moves and
    ''' removals.
    ''' </summary>
    Private m_Sequence As Integer
    ''' <summary>
    ''' The parameterless constructor and the next two overloads never set the state, so they keep
    ''' this Added default and SaveAllJobDollarValues inserts them.
    ''' </summary>
    Private m_ObjectState As ObjectStateEnum = ObjectStateEnum.Added

     ''' <summary>
     ''' These numbers are the ValueCategory codes the DAL writes with CInt and reads with GetInt32;
     ''' any other stored code makes both loaders throw.
     ''' </summary>
     Public Enum e_ValueCategory As Short
        Expense = 0
        Income
    End Enum

    Public Enum ObjectStateEnum As Short
        Added = 0
        ToBeRemoved = 1
        Modified = 2
        Disconnected = 4
        UnChanged = 8
    End Enum

    Public Sub New()
        MyBase.New()
    End Sub

    Public Sub New(ByVal __ValueCategory As e_ValueCategory, ByVal __EstimatedAmount As Decimal, ByVal __ActualAmount As Decimal, ByVal __JobID As Guid, ByVal __Sequence As Integer, ByVal __Description As String)
        MyBase.New()
        m_ValueCategory = __ValueCategory
        m_EstimatedAmount = __EstimatedAmount
        m_ActualAmount = __ActualAmount
        m_Description = __Description
        m_WorkflowID = __JobID
        m_Sequence = __Sequence
    End Sub

    ''' <summary>
    ''' Copies the activity's PrimaryKey and its Description into the new value, so the line's text
    ''' matches the activity's text; a Nothing activity throws at the PrimaryKey read.
    ''' </summary>
    Public Sub New(ByVal __ValueCategory As e_ValueCategory, ByVal __EstimatedAmount As Decimal, ByVal __ActualAmount As Decimal, ByVal __JobID As Guid, ByVal __Sequence As Integer, ByVal __Description As String, ByVal __Activity As Activity)
        MyBase.New()
        m_ValueCategory = __ValueCategory
        m_EstimatedAmount = __EstimatedAmount
        m_ActualAmount = __ActualAmount
        m_ActivityID = __Activity.PrimaryKey
        m_Description = __Activity.Description
        m_WorkflowID = __JobID
        m_Sequence = __Sequence
    End Sub


    ''' <summary>
    ''' Unlike the two overloads above, this one starts as UnChanged; the integer category is
    ''' narrowed to e_ValueCategory on assignment.
    ''' </summary>
    Public Sub New(ByVal __ValueCategory As Integer, ByVal __EstimatedAmount As Decimal, ByVal __ActualAmount As Decimal, _
              ByVal __JobID As Guid, ByVal __Sequence As Integer, ByVal __Description As String, ByVal __ActivityID As Guid)
        MyBase.New()
        m_ValueCategory = __ValueCategory
        m_EstimatedAmount = __EstimatedAmount
        m_ActualAmount = __ActualAmount
        m_Description = __Description
        m_ActivityID = __ActivityID
        m_WorkflowID = __JobID
        m_Sequence = __Sequence
        m_ObjectState = ObjectStateEnum.UnChanged
    End Sub

    Public Sub New(ByVal __ValueCategory As Integer, ByVal __ValueType As Integer, ByVal __EstimatedAmount As Decimal, ByVal __ActualAmount As Decimal, ByVal __JobID As Guid, _
                   ByVal __Sequence As Integer, ByVal __DollarValueID As Guid, ByVal __Description As String)

        MyBase.New()
        m_DollarValueID = __DollarValueID
        m_ValueCategory = __ValueCategory
        m_EstimatedAmount = __EstimatedAmount
        m_ActualAmount = __ActualAmount
        m_Description = __Description
        m_WorkflowID = __JobID
        m_Sequence = __Sequence
        m_ObjectState = ObjectStateEnum.UnChanged
    End Sub


    ''' <summary>
    ''' GetAllJobDollarValues uses this overload for rows with a NULL ActivityID. It keeps the
    ''' stored key and starts UnChanged, so only later edits cause a write.
    ''' </summary>
    Public Sub New(ByVal __Sequence As Integer, ByVal __EstimatedAmount As Decimal, ByVal __ActualAmount As Decimal, ByVal __DollarValueID As Guid, ByVal __Description As String)
        MyBase.New()
        m_EstimatedAmount = __EstimatedAmount
        m_ActualAmount = __ActualAmount
        m_Description = __Description
        m_Sequence = __Sequence
        m_DollarValueID = __DollarValueID
        m_ObjectState = ObjectStateEnum.UnChanged

    End Sub


    Public Sub New(ByVal __Sequence As Integer, ByVal __EstimatedAmount As Decimal, ByVal __ActualAmount As Decimal, ByVal __Description As String, ByVal __DollarValueID As Guid, ByVal __ActivityID As Guid)
        MyBase.New()
        m_EstimatedAmount = __EstimatedAmount
        m_ActualAmount = __ActualAmount
        m_Description = __Description
        m_Sequence = __Sequence
        m_ActivityID = __ActivityID
        m_DollarValueID = __DollarValueID
        m_ObjectState = ObjectStateEnum.UnChanged
    End Sub

    ''' <summary>
    ''' Generates a fresh DollarValueID and starts as Added. GetAllWorkflowTemplateDollarValues uses
    ''' this overload and the next, so each template load yields new keys, and
    ''' SaveAllJobDollarValues would insert those items as new rows.
    ''' </summary>
    Public Sub New(ByVal __Sequence As Integer, ByVal __EstimatedAmount As Decimal, ByVal __ActualAmount As Decimal, ByVal __Description As String)
        MyBase.New()
        m_DollarValueID = Guid.NewGuid()
        m_EstimatedAmount = __EstimatedAmount
        m_ActualAmount = __ActualAmount
        m_Description = __Description
        m_Sequence = __Sequence
        m_ObjectState = ObjectStateEnum.Added
    End Sub

    Public Sub New(ByVal __Sequence As Integer, ByVal __EstimatedAmount As Decimal, ByVal __ActualAmount As Decimal, ByVal __Description As String, ByVal __ActivityID As Guid)
        MyBase.New()
        m_DollarValueID = Guid.NewGuid()
        m_EstimatedAmount = __EstimatedAmount
        m_ActualAmount = __ActualAmount
        m_Description = __Description
        m_Sequence = __Sequence
        m_ActivityID = __ActivityID
        m_ObjectState = ObjectStateEnum.Added
    End Sub

    Public Property Description() As String
        Get
            Return m_Description
        End Get
        Set(ByVal Value As String)
            m_Description = Value
            ' Only UnChanged is promoted. An Added object stays Added so it is still inserted, and
            ' a ToBeRemoved one stays marked for deletion. Example: a loaded value (UnChanged)
            ' given a new amount becomes Modified and is written by the UPDATE in
            ' SaveAllJobDollarValues.
            If (m_ObjectState = ObjectStateEnum.UnChanged) Then
                m_ObjectState = ObjectStateEnum.Modified
            End If
        End Set
    End Property

    Public Property EstimatedAmount() As Decimal
        Get
            Return m_EstimatedAmount
        End Get
        Set(ByVal Value As Decimal)
            m_EstimatedAmount = Value
            If (m_ObjectState = ObjectStateEnum.UnChanged) Then
                m_ObjectState = ObjectStateEnum.Modified
            End If
        End Set
    End Property

    Public Property ActualAmount() As Decimal
        Get
            Return m_ActualAmount
        End Get
        Set(ByVal Value As Decimal)
            m_ActualAmount = Value
            If (m_ObjectState = ObjectStateEnum.UnChanged) Then
                m_ObjectState = ObjectStateEnum.Modified
            End If
        End Set
    End Property

    Public Property Sequence() As Integer
        Get
            Return m_Sequence
        End Get
        Set(ByVal Value As Integer)
            m_Sequence = Value
            ' Resequence assigns through this setter without comparing values, so reordering a
            ' collection marks every loaded item Modified, even one whose number stayed the same.
            If (m_ObjectState = ObjectStateEnum.UnChanged) Then
                m_ObjectState = ObjectStateEnum.Modified
            End If
        End Set
    End Property

    Public Property ObjectState() As ObjectStateEnum
        Get
            Return m_ObjectState
        End Get
        Set(ByVal Value As ObjectStateEnum)
            ' Plain assignment with no transition checks; the job save uses it to reset items to
            ' UnChanged afterwards.
            m_ObjectState = Value
        End Set
    End Property

    ''' <summary>
    ''' Changing this leaves ObjectState alone, and the job UPDATE statement has no ActivityID
    ''' column, so a new activity reaches the job table only when the line is inserted.
    ''' </summary>
    Friend Property ActivityID() As Guid
        Get
            Return m_ActivityID
        End Get
        Set(ByVal Value As Guid)
            m_ActivityID = Value
        End Set
    End Property

    Dim m_DollarValueID As Guid
    Public Property DollarValueID() As Guid
        Get
            Return m_DollarValueID
        End Get
        Set(ByVal Value As Guid)
            m_DollarValueID = Value
        End Set
    End Property

    Public ReadOnly Property PrimaryKey() As Guid Implements IPrimaryKey(Of Guid).PrimaryKey
        Get
            Return DollarValueID
        End Get
    End Property

    ''' <summary>
    ''' Gives OfflineSyncLog the table name for this object; it matches the table that the job load
    ''' and save statements use.
    ''' </summary>
    Private ReadOnly Property OfflineSyncTableName As String Implements OfflineSyncLog.IOfflineSynchronisable.OfflineSyncTableName
        Get
            Return "JobDollarValue"
        End Get
    End Property
End Class
