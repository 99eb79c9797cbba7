Imports FenvoRix.Foundation

''' <summary>
''' Editable working copy of one saved report column filter. Column, type and state are edited
''' here and reach the ExecutiveReportColumnFilter only when PushChangesToPersistenceObject runs.
''' WorkflowMeetsFilter already uses the working state, so unsaved edits affect which workflows
''' pass.
''' </summary>
Public Class WorkflowColumnFilter
  Inherits OnSiteBusinessEntityBase


  ''' <summary>
  ''' Raised whenever the value Active returns may have changed. This includes the state object
  ''' being swapped or dropped.
  ''' </summary>
  Public Shared ReadOnly ActiveDescriptor As BusinessEntityPropertyDescriptor = BusinessEntityPropertyDescriptor.GetPropertyDescriptor(Of WorkflowColumnFilter, Boolean)(Function(cf) cf.Active)
  Public Shared ReadOnly ColumnFilterDescriptor As BusinessEntityPropertyDescriptor = BusinessEntityPropertyDescriptor.GetPropertyDescriptor(Of WorkflowColumnFilter, [ExecutiveReportColumnFilter])(Function(cf) cf.ColumnFilter)

  ''' <summary>
  ''' Private because the description is read-only. It is raised after any change to the column,
  ''' the type, the state object or the state's FilterDescription.
  ''' </summary>
  Private Shared ColumnFilterStateDescriptionDescriptor As BusinessEntityPropertyDescriptor = BusinessEntityPropertyDescriptor.GetPropertyDescriptor(Of WorkflowColumnFilter, String)(Function(x) x.ColumnFilterStateDescription)


#Region " CONSTRUCTION AND DESTRUCTION "
  '***********************************************************************
  ' Constructor()
  '
  ' This constructor is used to create a new instance of the 
  ' WorkflowColumnFilter entity. The following steps are
  ' performed during construction.
  '
  '   STEP 1:                 WorkflowColumnFilter entities are always
  '                           Active - Unless they are inside a
  '                           WorkflowColumnFilterSet - This value is
  '                           tracked entirely from the
  '                           WorkflowColumnFilter class
  '***********************************************************************
  Public Sub New()
    ' Default for a filter built from scratch; the restoring constructor overwrites it with the
    ' saved state's value.
    m_CachedActiveState = True '1. See comments above
  End Sub

  '***********************************************************************
  ' Constructor()
  '
  ' This constructor is used to create a new instance of the 
  ' WorkflowColumnFilter entity. The following steps are
  ' performed during construction.
  '
  '   STEP 1:                 Use Me.New() to complete first step of 
  '                           construction
  '   STEP 2:                 Create a column filter using as much
  '                           information
  '                           from the restored entity as possible
  '***********************************************************************
  Public Sub New(ByVal restoredColumnFilter As ExecutiveReportColumnFilter)
    ' The fields below are set directly, not through the properties, between BeginLoadEntity and
    ' EndLoadEntity. The ExecutiveReportColumn setter would call the ColumnFilterType setter,
    ' which replaces the state with a new empty one and discards the cloned criteria. The
    ' restored filter must carry a FilterState, since it is cloned and read here. Both columns
    ' start as the same object, so a push without a column change does not move the filter.
    Me.New() ' 1.

    ' 2. Next, Use the available information from the restored column filter to create the column filter
    ' Load the entity into the system
    BeginLoadEntity()

    ' Set the Initial Executive Report Column to the restored report column
    m_InitialExecutiveReportColumn = restoredColumnFilter.ReportColumn
    ' Initially set the Executive Report Column to the restored report column
    m_ExecutiveReportColumn = restoredColumnFilter.ReportColumn

    'The ColumnFilterState should have a value equal to a copy of the parent ExecutiveReportColumnFilter's
    'FilterState value. They should not reference the same object, as changing the value settings of one
    'should NOT change the value settings of the other.
    m_ColumnFilterState = restoredColumnFilter.FilterState.Clone(Me)

    ' Initially set the Executive Report Column Filter to the restored column filter
    m_ColumnFilter = restoredColumnFilter
    ' Initially set the Column Filter Type to the type of the filter state
    m_ColumnFilterType = restoredColumnFilter.FilterType
    'Cache the active state
    m_CachedActiveState = restoredColumnFilter.FilterState.Active

    'End entity load
    EndLoadEntity()
  End Sub


#End Region

#Region "  Public Properties  "
  '***********************************************************************
  ' Active
  '
  ' This property stores the solution that is currently active If 
  ' the ColumnFilterType is NOT NoFilter - this value may be ignored 
  ' right now.
  '***********************************************************************
  <BusinessEntityPropertyDescriptor()>
  Public Property Active As Boolean
    Get
      'The returned Active value is determined by the ColumnFilterType.  When
      'there is no ColumnFilterState Object (i.e. "NoFilter" type), then the
      'cachedActiveState determines the value of the Active property.  When
      'there is a ColumnFilterState (i.e. NOT a "NoFilter" type), then the
      'Active value is retrieved from the ColumnFilterState.  This design
      'choice allows the retrieval of an active and disabled filter of
      'any type (including no filter. The m_CachedActiveState variable is
      'the ONLY place that this value is stored when the type allows for
      'No Filter State Object
      If ColumnFilterState Is Nothing Then Return m_CachedActiveState
      ' While a state object exists, its Active is the only stored value and m_CachedActiveState
      ' is not read.
      Return ColumnFilterState.Active
    End Get
    Set(ByVal value As Boolean)
      ' Compared through the getter, so the test reads whichever store currently holds the
      ' value. No notification fires for an unchanged value.
      If Not Object.Equals(Active, value) Then
        'The set Active value is determined by the ColumnFilterType.  When
        'there is no ColumnFilterState Object (i.e. "NoFilter" type), then the
        'Set value is set to m_CachedActiveState.  When there is a
        'ColumnFilterState (i.e. NOT a "NoFilter" type), then the Active
        'value is set to the ColumnFilterState.Active value. This design
        'choice allows the setting of an active and disabled filter of
        'any type (including no filter. The m_CachedActiveState variable is
        'the ONLY place that this value is stored when the type allows for
        'No Filter State Object
        If ColumnFilterState Is Nothing Then
          m_CachedActiveState = value
        Else
          ColumnFilterState.Active = value
        End If
        OnPropertyChanged(ActiveDescriptor, PropertyChangeBehaviourEnum.Default)
      End If
    End Set
  End Property
  '***********************************************************************
  ' InitialExecutiveReportColumn
  '
  ' This property Tracks the value of the ExecutiveReportColumn that was 
  ' instantiated on entity creation or on entity Load. It need not be
  ' the same as the current ExecutiveReportColumn.
  '***********************************************************************
  Public ReadOnly Property InitialExecutiveReportColumn As ExecutiveReportColumn
    Get
      Return m_InitialExecutiveReportColumn
    End Get
  End Property 'InitialExecutiveReportColumn

  '***********************************************************************
  ' ExecutiveReportColumn
  '
  ' This property stores the Column that is currently the active 
  ' ExecutiveReportColumn.  The use of the NoColumnColumn is avoided
  ' here because all 'No Column's are represented by the Nothing value.
  ' When someone attempts to set the ExecutiveReportColumn to the
  ' 'NoColumnColumn', then ExecutiveReportColumn is set to Nothing. This
  ' creates less complexities for the WorkflowColumnFilter in all the utility
  ' methods.
  '
  ' This property is not bindable - thus it has no BusinessEntityPropertyDescriptor
  '
  ' When the column changes and no ColumnFilterType has been chosen yet,
  ' the ColumnFilterType changes to the type appropriate to the new
  ' column (Text, Number, Date, True/False).
  '***********************************************************************
  Public Property ExecutiveReportColumn As ExecutiveReportColumn
    Get
      Return m_ExecutiveReportColumn
    End Get
    Set(ByVal value As ExecutiveReportColumn)
      'Overwrite any "NoWorkflowColumnFilter" with Nothing value to avoid
      'Nothingness
      If value Is ExecutiveReportColumn.NoColumnColumn Then value = Nothing
      'Only Set the ExecutiveReportColumn if the value changed
      If Not Object.Equals(m_ExecutiveReportColumn, value) Then
        'Set the ExecutiveReportColumn
        m_ExecutiveReportColumn = value
        'If it was NOT initialized before, ensure that we set the default
        'ColumnFilterType
        If ColumnFilterType = ExecutiveReportColumnFilter.ColumnFilterTypeEnum.NoFilter Then
          ' Only an unset type follows the column; an explicitly chosen type is kept when the
          ' column changes. m_ExecutiveReportColumn is assigned first so the new state is built
          ' for the new column. Example: with NoFilter, choosing a column gives that column's
          ' default type and a fresh empty state of that type.
          ColumnFilterType = ExecutiveReportColumnFilter.GetDefaultColumnFilterType(m_ExecutiveReportColumn)
        End If
        'Property changed that affects the ColumnFilterStateDescription
        OnPropertyChanged(ColumnFilterStateDescriptionDescriptor, PropertyChangeBehaviourEnum.Default)
      End If
    End Set
  End Property 'ExecutiveReportColumn
  '***********************************************************************
  ' ColumnFilterType
  '
  ' This property Tracks the value of the ColumnFilterType that is
  ' <SHOWN TO USER>. It must also be persisted. Each time the 
  ' ColumnFilterType is changed, a NEW ColumnFilterState is created
  ' of the new type.
  '***********************************************************************
  Public Property ColumnFilterType As ExecutiveReportColumnFilter.ColumnFilterTypeEnum
    Get
      Return m_ColumnFilterType
    End Get
    Set(ByVal value As ExecutiveReportColumnFilter.ColumnFilterTypeEnum)
      If Not Object.Equals(m_ColumnFilterType, value) Then
        ' Assigned before the state is rebuilt. SetColumnFilterStateToType assigns
        ' ColumnFilterType back to itself, and the equality check above stops that re-entry only
        ' because the field already holds the new value.
        m_ColumnFilterType = value
        'Next, set ColumnFilterState to a New State based on the new type
        'Also set active to the cachedActiveState (when there is a state)
        SetColumnFilterStateToType(Me.ExecutiveReportColumn, ColumnFilterType)
        ' A fresh state takes its Active value from m_CachedActiveState, not from the state it
        ' replaces.
        If ColumnFilterState IsNot Nothing Then ColumnFilterState.Active = m_CachedActiveState
      End If
    End Set
  End Property 'ColumnFilterType

  '***********************************************************************
  ' ColumnFilter
  '
  ' This property stores the ExecutiveReportColumnFilter that persists
  ' this Workflow Column Filter.
  '***********************************************************************
  <BusinessEntityPropertyDescriptor()>
  Public Property ColumnFilter As ExecutiveReportColumnFilter
    Get
      Return m_ColumnFilter
    End Get
    Set(ByVal value As ExecutiveReportColumnFilter)
      'Only update if the Section Column Filter is changed
      If Not Object.Equals(m_ColumnFilter, value) Then
        'Set The new ColumnFilter
        m_ColumnFilter = value
      End If
    End Set
  End Property 'ColumnFilter
  '***********************************************************************
  ' m_ColumnFilter
  '
  ' This private member variable holds the value of the ColumnFilter
  ' property.
  '***********************************************************************
  Private WithEvents m_ColumnFilter As ExecutiveReportColumnFilter


  '***********************************************************************
  ' ColumnFilterState
  '
  ' This property stores the solution that is currently active If 
  ' the ColumnFilterType is NOT NoFilter - this value may be ignored 
  ' right now. ColumnFilterState is a mirror value of the Column Filter
  ' property and the ColumnFilterType property.  However it is available
  ' during filter editing, whether or not the column filter is
  ' populated or empty.
  '***********************************************************************
  Public Property ColumnFilterState As ExecutiveReportColumnFilterState
    Get
      Return m_ColumnFilterState
    End Get
    Set(ByVal value As ExecutiveReportColumnFilterState)
      'Only update if the Section Column Filter is changed
      If Not Object.Equals(m_ColumnFilterState, value) Then
        'Set The new ColumnFilter
        m_ColumnFilterState = value
      End If
    End Set
  End Property 'ColumnFilterState
  '***********************************************************************
  ' m_ColumnFilterState
  '
  ' This private member variable holds the value of the ColumnFilterState
  ' property.
  '***********************************************************************
  Private WithEvents m_ColumnFilterState As ExecutiveReportColumnFilterState


  '***********************************************************************
  ' ColumnFilterStateDescription
  '
  ' This string value represents the filtering being done by this
  ' Workflow Column Filter object
  ' - This string value is data bound to a Label on the screen (non editable) so we still need to support property changed notifications.
  '***********************************************************************
  <BusinessEntityPropertyDescriptor()>
  Public ReadOnly Property ColumnFilterStateDescription As String
    Get
      ' Example wording: a column titled "Cost" with no state gives "All Contents of Cost". With
      ' a state it gives "Where Cost's contents " followed by the state's FilterDescription.
      If Me.ExecutiveReportColumn Is Nothing Then
        Return "No Column selected"
      ElseIf ColumnFilterState Is Nothing Then
        Return "All Contents of " & Me.ExecutiveReportColumn.Title
      Else
        Return "Where " & Me.ExecutiveReportColumn.Title & "'s contents " & ColumnFilterState.FilterDescription
      End If
    End Get
  End Property 'ColumnFilterStateDescription
#End Region '"Public Properties"

#Region " Public Methods "
  '***********************************************************************
  ' Method: PushChangesToPersistenceObject()
  '
  ' This method pushes any changes made to the Column Filter to the
  ' underlying ExecutiveReportColumnFilter - this is used to bind to
  ' the temporary objects (data transfer objects)
  '***********************************************************************
  Public Function PushChangesToPersistenceObject(ByVal isColumnDeleted As Boolean) As Boolean
    'If a column filter is not selected - or a work task column or column filter does not yet exist - do nothing
    If Me.ExecutiveReportColumn Is Nothing Or m_ColumnFilter Is Nothing Then
      ' False means nothing was written, because there is no column or no
      ' ExecutiveReportColumnFilter yet.
      Return False
    End If

    ' A deleted column removes the filter from the column it was last pushed to, not the current
    ' one. Type and state are not written back in this case, yet the result is still True.
    If isColumnDeleted Then
      'If the column was deleted, we need to remove the column filter from the ORIGINAL column
      '(each new filter would always use a new delete bucket)
      If InitialExecutiveReportColumn IsNot Nothing Then InitialExecutiveReportColumn.ColumnFilters.Remove(m_ColumnFilter)
    Else
      'Add the Column Filter to the column if necessary
      If PersistenceState = IPersistenceState.PersistenceStateEnum.New Then
        'Currently on Workflow Tasks - do not allow adding a nullColumn
        Me.ExecutiveReportColumn.ColumnFilters.Add(m_ColumnFilter)
      Else
        'Has changed as the InitialExecutiveReportColumn IS NOT the ExecutiveReportColumn
        If InitialExecutiveReportColumn IsNot Me.ExecutiveReportColumn Then
          'If its not a brand new filter, then move the filter rather than add (one add, one remove)
          'We should remove the filter on the ORIGINAL ReportColumn, but NOT add it to the delete bucket as
          'the filter will be re-added to the NEW ReportColumn inside this block
          InitialExecutiveReportColumn.ColumnFilters.Remove(m_ColumnFilter)
          'Before we can move the filter (i.e. remove then add), we must purge the delete bucket of the filter to
          'ensure we do not replace the state back to virtually deleted.
          InitialExecutiveReportColumn.ColumnFilters.DeleteBucket.Remove(m_ColumnFilter)
          'Finally we need to add the filter to the NEW ReportColumn
          Me.ExecutiveReportColumn.ColumnFilters.Add(m_ColumnFilter)
          'The previous filter remove/add process is complete.
          'NOTE: any changes to the filter column (moving from one column to another) must update the filters existing ReportColumn Property
          m_ColumnFilter.ReportColumn = Me.ExecutiveReportColumn
        End If
      End If

      'Set the data objects filter type and filter state with the visual componenets
      m_ColumnFilter.FilterType = Me.ColumnFilterType
      ' Cloned again so the saved filter and this working copy never share a state object; a
      ' NoFilter type saves Nothing. The initial column is then set to the current one, so the
      ' next push treats the filter as already in place and does not move it twice.
      m_ColumnFilter.FilterState = If(m_ColumnFilterState Is Nothing, Nothing, ColumnFilterState.Clone(Me))
      'Mark the Initial Column as the new Column
      m_InitialExecutiveReportColumn = Me.ExecutiveReportColumn
    End If

    'Complete the filter save
    Return True
  End Function

  '***********************************************************************
  ' Method: WorkflowMeetsFilter
  '
  ' This method determines whether the supplied Workflow
  ' meets the filter represented by the column filter object.
  '***********************************************************************
  Public Function WorkflowMeetsFilter(workflow As Workflow) As Boolean
    'If the Parent WorkflowColumn of the associated WorkflowColumnFilter is undefined,
    'then there is no filter and ALL work tasks meet the filter so return true.
    'Also, if the column filter is not defined to a state, there is no filter and 
    'ALL work tasks meet the filter so return true.
    If Me.ExecutiveReportColumn Is Nothing _
    Or Me.ColumnFilterState Is Nothing Then _
    Return True

    'Return The result of applying the column filter state criteria to the parent column value of the provided workflow
    Return Me.ColumnFilterState.MeetsFilter(Me.ExecutiveReportColumn.GetValue(workflow))
  End Function

  '***********************************************************************
  ' Method: GetNumberFormat
  '
  ' This method returns the NumberFormat string used to format the
  ' value of the ActivityColumn's assignedValue for the workTask parameter.
  ' if this method returns Nothing, then no formatting is required.
  '***********************************************************************
  Public Function GetNumberFormat() As String
    'If the ExecutiveReportColumn is not an Integer or Double, then there
    'is no Number Format for the column.
    If Not Me.ExecutiveReportColumn.ReturnsAsNumber() Then Return Nothing

    'Return the Column Formatting
    Return Me.ExecutiveReportColumn.GetColumnFormatting
  End Function

#End Region '"Public Methods"
#Region " Private Methods "
  '***********************************************************************
  ' Method: SetColumnFilterStateToType()
  '
  ' This method updates the ColumnFilterState to a new instance of a
  ' ColumnFilterState of the type passed in as a parameter.  If no type
  ' is passed in (NoFilter), then the ColumnFilterState is set to NOTHING.
  ' This is done only if the new type is different from the current type.
  '***********************************************************************
  Private Sub SetColumnFilterStateToType(executiveReportColumn As ExecutiveReportColumn, type As ExecutiveReportColumnFilter.ColumnFilterTypeEnum)

    'If columnFilterType or the state is new, then create a new ColumnFilterState
    'Set a new state based on the new type
    Select Case type
      ' Each type change starts from a new empty state of the matching kind. Criteria from the
      ' previous state are not carried over.
      Case ExecutiveReportColumnFilter.ColumnFilterTypeEnum.Boolean
        m_ColumnFilterState = New ExecutiveReportColumnBooleanFilterState()
      Case ExecutiveReportColumnFilter.ColumnFilterTypeEnum.Date
        m_ColumnFilterState = New ExecutiveReportColumnDateFilterState()
      Case ExecutiveReportColumnFilter.ColumnFilterTypeEnum.Number
        m_ColumnFilterState = New ExecutiveReportColumnNumberFilterState()
      Case ExecutiveReportColumnFilter.ColumnFilterTypeEnum.Text
        m_ColumnFilterState = New ExecutiveReportColumnStringFilterState()
      Case Else
        'NoFilter Case
        'Cache the Active State before making the COlumnFilterState
        'Nothing for the NoFilter
        m_CachedActiveState = Active
        ' Active is copied out first so that the getter keeps returning the same value,
        ' because it falls back to m_CachedActiveState once the state is Nothing. When no
        ' state exists, the getter already returns m_CachedActiveState.
        m_ColumnFilterState = Nothing
    End Select

    'Set the ParentColumnFilter on the new State Object
    If m_ColumnFilterState IsNot Nothing Then m_ColumnFilterState.ParentColumnFilter = Me

    'After Updating the ColumnFilterState (for all cases)
    '1. Create a Column Filter if it does not exist and set the ExecutiveReportColumn
    If executiveReportColumn IsNot Nothing Then
      ' Created on first need so a brand-new filter has an object for
      ' PushChangesToPersistenceObject to add to the column. Its ReportColumn follows the
      ' column the state was built for.
      If m_ColumnFilter Is Nothing Then m_ColumnFilter = New ExecutiveReportColumnFilter()
      m_ColumnFilter.ReportColumn = executiveReportColumn
      'This must be done to update the temporary value in the Column Filter
      'when the Column Changes before the type changes
      Me.ColumnFilterType = Me.ColumnFilterType
      'This must be done to update the temporary value in the Column Filter
      'when the Type Changes before the Column Changes
      Me.ColumnFilterState = Me.ColumnFilterState
    End If

    'Finally - while not always necessary, property changed notification for binding to the ColumnFilterDescription must be done
    OnPropertyChanged(ColumnFilterStateDescriptionDescriptor, PropertyChangeBehaviourEnum.Default)
    ' Raised even when nothing was rebuilt, because swapping or dropping the state changes which
    ' store Active reads.
    OnPropertyChanged(ActiveDescriptor, PropertyChangeBehaviourEnum.Default)
  End Sub 'SetColumnFilterStateToType

#End Region 'methods
#Region " Event Handlers "
  '***********************************************************************
  ' Event Handler: m_ColumnFilterState_PropertyChanged
  '
  ' This event handles any property changed events triggered within the
  ' column filter state object
  '***********************************************************************
  Private Sub m_ColumnFilterState_PropertyChanged(sender As Object, e As System.ComponentModel.PropertyChangedEventArgs) Handles m_ColumnFilterState.PropertyChanged
    ' Only FilterDescription changes refresh the label. The name match is exact and
    ' case-sensitive, so the state must raise that exact name.
    If String.Equals(e.PropertyName, "FilterDescription") Then
      OnPropertyChanged(ColumnFilterStateDescriptionDescriptor, PropertyChangeBehaviourEnum.Default)
    End If
  End Sub
#End Region 'event handlers
#Region " Member Variables "

  ''' <summary>
  ''' Holds Active only while no state object exists. Once a state exists, that state's Active is
  ''' the value that counts.
  ''' </summary>
  Private m_CachedActiveState As Boolean

  ''' <summary>
  ''' Column the saved filter is attached to. Pushes remove the filter from this column or move it
  ''' away, and a successful non-delete push sets this to the current column.
  ''' </summary>
  Private m_InitialExecutiveReportColumn As ExecutiveReportColumn
  ''' <summary>
  ''' Nothing means no column; NoColumnColumn is never stored here.
  ''' </summary>
  Private m_ExecutiveReportColumn As ExecutiveReportColumn

  ''' <summary>
  ''' NoFilter marks the type as not yet chosen, which lets the first column assignment pick the
  ''' column's default type.
  ''' </summary>
  Private m_ColumnFilterType As ExecutiveReportColumnFilter.ColumnFilterTypeEnum = ExecutiveReportColumnFilter.ColumnFilterTypeEnum.NoFilter

#End Region '"Member Variables"
End Class 'WorkflowColumnFilter
