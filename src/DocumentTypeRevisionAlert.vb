' Stores an alert notification condition for document type revisions and persists it as an integer
' column. The condition is held in one enum field and exposed as four boolean views, at most one
' of which is true at a time. The abstract base adds that column to the save and load builders.
' The staff-group subclass keys each row by staff group ID and document type ID: it reads them
' from the linked objects until a data key exists, and from the key afterwards. Load queries the
' staff-group table and attaches StaffGroup and DocumentType objects from dictionaries the caller
' supplies.
Imports FenvoRix.Foundation

Public MustInherit Class DocumentTypeRevisionAlert
    Inherits OnSiteBusinessEntityBaseWithSavePattern


#Region "Properties"
    ''' <summary>
    ''' Values are written to the database as integers and cast back on load, so renumbering them
    ''' changes the meaning of stored rows.
    ''' </summary>
    Public Enum AlertNotificationConditionEnum
        None = 0
        Mandatory = 1
        Conditional = 2
        ConditionalActive = 3
    End Enum

    Private m_AlertNotificationCondition As AlertNotificationConditionEnum
    <BusinessEntityPropertyDescriptor(SqlDbType.Int)>
    Public Property AlertNotificationCondition() As AlertNotificationConditionEnum
        Get
            Return m_AlertNotificationCondition
        End Get
        Set(value As AlertNotificationConditionEnum)
            ' Assigning the current value raises no events. On a real change, every boolean view
            ' is notified as well as the enum, because a single change flips two views; for
            ' example, going from Mandatory to Conditional turns NotificationMandatory off and
            ' NotificationConditionalInJob on.
            If Not value.Equals(m_AlertNotificationCondition) Then
                OnPropertyChanging()
                m_AlertNotificationCondition = value
                OnPropertyChanged(NotificationMandatoryDescriptor)
                OnPropertyChanged(NotificationConditionalInJobDescriptor)
                OnPropertyChanged(NotificationConditionalActiveDescriptor)
                OnPropertyChanged(NotificationNoneDescriptor)
                OnPropertyChanged(AlertNotificationConditionDescriptor)
            End If
        End Set
    End Property
    ''' <summary>
    ''' Shared descriptor that the save and load builders use to map the enum to its column.
    ''' </summary>
    Public ReadOnly Shared AlertNotificationConditionDescriptor As BusinessEntityPropertyDescriptor = BusinessEntityPropertyDescriptor.GetPropertyDescriptor(Of DocumentTypeRevisionAlert, AlertNotificationConditionEnum)(Function(a) a.AlertNotificationCondition)

    <BusinessEntityPropertyDescriptor>
    Public Property NotificationMandatory As Boolean
        Get
            Return (Me.AlertNotificationCondition = AlertNotificationConditionEnum.Mandatory)
        End Get
        Set(value As Boolean)
            ' Setting True selects Mandatory. Setting False resets to None only while Mandatory is
            ' current; if the condition is Conditional, assigning False matches the getter, so
            ' nothing changes.
            If Not value.Equals(Me.NotificationMandatory) Then
                If value Then
                    Me.AlertNotificationCondition = AlertNotificationConditionEnum.Mandatory
                Else
                    Me.AlertNotificationCondition = AlertNotificationConditionEnum.None
                End If
            End If
        End Set
    End Property
    Public ReadOnly Shared NotificationMandatoryDescriptor As BusinessEntityPropertyDescriptor = BusinessEntityPropertyDescriptor.GetPropertyDescriptor(Of DocumentTypeRevisionAlert, Boolean)(Function(a) a.NotificationMandatory)

    <BusinessEntityPropertyDescriptor>
    Public Property NotificationConditionalInJob As Boolean
        Get
            Return (Me.AlertNotificationCondition = AlertNotificationConditionEnum.Conditional)
        End Get
        Set(value As Boolean)
            ' Follows the same rule as NotificationMandatory, but for Conditional: True selects
            ' it, and False clears to None only when Conditional is current.
            If Not value.Equals(Me.NotificationConditionalInJob) Then
                If value Then
                    Me.AlertNotificationCondition = AlertNotificationConditionEnum.Conditional
                Else
                    Me.AlertNotificationCondition = AlertNotificationConditionEnum.None
                End If

            End If
        End Set
    End Property
    Public ReadOnly Shared NotificationConditionalInJobDescriptor As BusinessEntityPropertyDescriptor = BusinessEntityPropertyDescriptor.GetPropertyDescriptor(Of DocumentTypeRevisionAlert, Boolean)(Function(a) a.NotificationConditionalInJob)

    <BusinessEntityPropertyDescriptor>
    Public Property NotificationConditionalActive As Boolean
        Get
            Return (Me.AlertNotificationCondition = AlertNotificationConditionEnum.ConditionalActive)
        End Get
        Set(value As Boolean)
            ' Follows the same rule for ConditionalActive: True selects it, and False reverts to
            ' None only when ConditionalActive is current.
            If Not value.Equals(Me.NotificationConditionalActive) Then
                If value Then
                    Me.AlertNotificationCondition = AlertNotificationConditionEnum.ConditionalActive
                Else
                    Me.AlertNotificationCondition = AlertNotificationConditionEnum.None
                End If
            End If
        End Set
    End Property
    Public ReadOnly Shared NotificationConditionalActiveDescriptor As BusinessEntityPropertyDescriptor = BusinessEntityPropertyDescriptor.GetPropertyDescriptor(Of DocumentTypeRevisionAlert, Boolean)(Function(a) a.NotificationConditionalActive)

    <BusinessEntityPropertyDescriptor>
    Public Property NotificationNone As Boolean
        Get
            Return (Me.AlertNotificationCondition = AlertNotificationConditionEnum.None)
        End Get
        Set(value As Boolean)
            ' Acts only when the value is True and the condition is not already None, which
            ' switches it to None. Assigning False never changes anything, since it gives no
            ' single other value to choose.
            If Not value.Equals(Me.NotificationNone) And Not Me.NotificationNone Then
                Me.AlertNotificationCondition = AlertNotificationConditionEnum.None
            End If
        End Set
    End Property
    Public ReadOnly Shared NotificationNoneDescriptor As BusinessEntityPropertyDescriptor = BusinessEntityPropertyDescriptor.GetPropertyDescriptor(Of DocumentTypeRevisionAlert, Boolean)(Function(a) a.NotificationNone)

#End Region

#Region "Save Value Management"

    ''' <summary>
    ''' Builds on the base class columns. Subclasses call this through MyBase and then add their own
    ''' key columns.
    ''' </summary>
    Protected Overrides Function GetSaveBuilder() As SqlBuilder
        Dim sb = MyBase.GetSaveBuilder()
        sb.AddColumn(AlertNotificationConditionDescriptor, Me.AlertNotificationCondition)

        Return sb.GetSelf()
    End Function

    ''' <summary>
    ''' Generic so each subclass gets a typed load builder. The database integer is cast straight to
    ''' the enum and assigned through the property setter, so a loaded non-zero value raises change
    ''' events. An integer outside 0 to 3 is kept as-is, and then no boolean view reports True.
    ''' </summary>
    Protected Shared Function GetLoadBuilder3G(Of TDocumentTypeRevisionAlert As DocumentTypeRevisionAlert)() As SqlLoadBuilderWithContext(Of TDocumentTypeRevisionAlert)
        Dim lb = OnSiteBusinessEntityBaseWithSavePattern.GetLoadBuilder3G(Of TDocumentTypeRevisionAlert)()

        lb.AddColumn(AlertNotificationConditionDescriptor, Sub(dtra As TDocumentTypeRevisionAlert, valueFromDatabase As Integer)
                                                               dtra.AlertNotificationCondition = CType(valueFromDatabase, DocumentTypeRevisionAlert.AlertNotificationConditionEnum)
                                                           End Sub)

        Return lb.GetSelf()
    End Function
#End Region
End Class


Public Class DocumentTypeRevisionAlertStaffGroup
    Inherits DocumentTypeRevisionAlert

    ''' <summary>
    ''' Used both as DatabaseTableName for saves and as the table that Load reads from.
    ''' </summary>
    Public Const DOCUMENTTYPE_REVISIONALERT_STAFFGROUP_TABLE As String = "DocumentTypeRevisionAlertStaffGroup"

#Region "Data Key Management"
    'This is required to support the BusinessEntityPropertyDescriptor. 
    Public Shared DocumentTypeIDDescriptor As BusinessEntityPropertyDescriptor = BusinessEntityPropertyDescriptor.GetPropertyDescriptor(Of DocumentTypeRevisionAlertStaffGroup, Guid)(Function(a) a.DocumentTypeID)
    ''' <summary>
    ''' These descriptors are shared by the data key, the save builder and the load key factory, so
    ''' they must name the same columns in all three.
    ''' </summary>
    Public Shared StaffGroupIDDescriptor As BusinessEntityPropertyDescriptor = BusinessEntityPropertyDescriptor.GetPropertyDescriptor(Of DocumentTypeRevisionAlertStaffGroup, Guid)(Function(a) a.StaffGroupID)

    ''' <summary>
    ''' Element1 is the staff group and Element2 is the document type. The ID properties and Load's
    ''' key factory both rely on this order.
    ''' </summary>
    Protected Overrides Function GetNewDataKey() As DataKey
        Dim dk As New DataKey(Of Guid, Guid)
        dk.Element1 = dk.GetNewElement(Of Guid)(StaffGroupIDDescriptor, Me.StaffGroupID)
        dk.Element2 = dk.GetNewElement(Of Guid)(DocumentTypeIDDescriptor, Me.DocumentTypeID)
        Return dk
    End Function

    <BusinessEntityPropertyDescriptor(SqlDbType.UniqueIdentifier)>
    Public ReadOnly Property DocumentTypeID As Guid
        Get
            ' Before a data key exists, DocumentType must be set, or reading TypeID throws a
            ' NullReferenceException. Once the key is initialised, the stored Element2 wins even
            ' if DocumentType changes later.
            If Not IsDataKeyInitialised() Then
                Return Me.DocumentType.TypeID
            Else
                Return GetDataKey(Of Guid, Guid).Element2.Value
            End If
        End Get
    End Property

    <BusinessEntityPropertyDescriptor(SqlDbType.UniqueIdentifier)>
    Public ReadOnly Property StaffGroupID As Guid
        Get
            ' Mirrors DocumentTypeID: the value comes from the linked StaffGroup until the key is
            ' initialised, and from Element1 afterwards.
            If Not Me.IsDataKeyInitialised Then
                Return Me.StaffGroup.StaffGroupID
            Else
                Return GetDataKey(Of Guid, Guid).Element1.Value
            End If
        End Get
    End Property

    Public Property StaffGroup As StaffGroup

    Public Property DocumentType As DocumentType

#End Region

    <BusinessEntityPropertyDescriptor>
    Public ReadOnly Property StaffGroupName As String
        Get
            ' Returns Nothing when no staff group is linked, for example when Load found no
            ' matching entry in the dictionary.
            Return Me.StaffGroup?.Name
        End Get
    End Property


#Region "Load Value Management"
    Public Shared ReadOnly StaffGroupNameDescriptor As BusinessEntityPropertyDescriptor = BusinessEntityPropertyDescriptor.GetPropertyDescriptor(Of DocumentTypeRevisionAlertStaffGroup, String)(Function(dt) dt.StaffGroupName)
#End Region

#Region "Save Value Management"
    Protected Overrides ReadOnly Property DatabaseTableName As String
        Get
            Return DOCUMENTTYPE_REVISIONALERT_STAFFGROUP_TABLE
        End Get
    End Property

    Protected Overrides Function GetSaveBuilder() As SqlBuilder
        Dim sb = MyBase.GetSaveBuilder()

        ' Both IDs are flagged as primary key columns, so the saved row is identified by the same
        ' composite pair as the data key.
        sb.AddColumn(StaffGroupIDDescriptor, Me.StaffGroupID).IsPrimaryKeyColumn = True
        sb.AddColumn(DocumentTypeIDDescriptor, Me.DocumentTypeID).IsPrimaryKeyColumn = True
        Return sb.GetSelf()
    End Function

#End Region

    ''' <summary>
    ''' Builds the entity factory, data key readers and column readers on one load builder, then
    ''' runs a single query that returns one entity per row.
    ''' </summary>
    Public Overloads Shared Function Load(staffGroupDictionary As IDictionary(Of Guid, StaffGroup), documentTypeDictionary As IDictionary(Of Guid, DocumentType), sqlConn As SqlClient.SqlConnection, Optional sqlTrans As SqlClient.SqlTransaction = Nothing) As List(Of DocumentTypeRevisionAlertStaffGroup)
        Dim lb = GetLoadBuilder3G(Of DocumentTypeRevisionAlertStaffGroup)()
        lb.DatabaseTable = DOCUMENTTYPE_REVISIONALERT_STAFFGROUP_TABLE

        ' Restricts rows to the dictionary's document type keys, quoting each GUID into an IN
        ' list; keys A and B produce IN ('A','B'). Without a filter, every row in the table is
        ' read.
        If Not documentTypeDictionary.IsNullOrEmpty Then
            lb.WhereBuilder.Where(lb.DatabaseTableAlias & "." & DocumentTypeIDDescriptor.DatabaseColumnName & " IN ('" & String.Join("','", documentTypeDictionary.Keys) & "')")
        End If

        ' Each row creates a fresh entity, and its two-GUID key is filled by the element setters
        ' below in the order Element1 then Element2.
        Dim dataKeyFactory = lb.GetAndSetEntityFactory(Of Guid, Guid)(Function() New DocumentTypeRevisionAlertStaffGroup(), False)
        dataKeyFactory.AddDataKeyElement(Of Guid)(StaffGroupIDDescriptor, Sub(dataKey, valueFromDatabase)
                                                                              dataKey.Element1 = valueFromDatabase
                                                                          End Sub)
        dataKeyFactory.AddDataKeyElement(Of Guid)(DocumentTypeIDDescriptor, Sub(dataKey, valueFromDatabase)
                                                                                dataKey.Element2 = valueFromDatabase
                                                                            End Sub)
        lb.AddColumn(StaffGroupIDDescriptor, Sub(sgu As DocumentTypeRevisionAlertStaffGroup, valueFromDatabase As Guid)
                                                 ' VB passes the property ByRef through a temporary
                                                 ' and writes it back. A missing ID therefore leaves
                                                 ' StaffGroup as Nothing, while StaffGroupID still
                                                 ' comes from the data key.
                                                 staffGroupDictionary.TryGetValue(valueFromDatabase, sgu.StaffGroup)
                                             End Sub)
        lb.AddColumn(DocumentTypeIDDescriptor, Sub(sgu As DocumentTypeRevisionAlertStaffGroup, valueFromDatabase As Guid)
                                                   ' When no dictionary is given, DocumentType stays
                                                   ' unset. This is harmless after load because
                                                   ' DocumentTypeID then reads from the data key.
                                                   If documentTypeDictionary IsNot Nothing Then documentTypeDictionary.TryGetValue(valueFromDatabase, sgu.DocumentType)
                                               End Sub)
        Return lb.Load(sqlConn, sqlTrans)
    End Function

End Class
