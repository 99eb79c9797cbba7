' Builds the catalogue of reportable properties and resolves one for a document template
' reference. Each ReportablePropertyGroupClass owns its properties and also registers each one in
' the shared AllReportableProperties list. A reference is saved as its reportable property id plus
' an optional custom control ID. On load, that pair is mapped back to a catalogue entry.
' GetHyperlink uses the property's group to pick the person, job, activity, client, contact,
' workflow or service provider from the generation options. It then returns that entity's map URL
' for the matching address property.
Imports System.Collections.Concurrent
Imports FenvoRix.Foundation

Partial Public MustInherit Class DocumentTemplateReference
  Inherits OnSiteBusinessEntityBaseWithSavePattern
  Implements IPrimaryKey(Of Guid)

#Region "Reportable Properties, Groups, and ReportableProperty"

  ''' <summary>
  ''' Named container whose properties are grouped under one heading; GetTestData uses group and
  ''' property names in the form &lt;Group.Property&gt;.
  ''' </summary>
  Public Class ReportablePropertyGroupClass

    Public Sub New(ByVal groupName As String)
      m_Name = groupName
      m_ReportableProperties = New List(Of ReportablePropertyClass)
    End Sub

    Private m_Name As String
    ''' <summary>
    ''' The name of the ReportablePropertyGroupClass
    ''' </summary>
    Public ReadOnly Property Name As String
      Get
        Return m_Name
      End Get
    End Property

    Private m_ReportableProperties As List(Of ReportablePropertyClass)

    Public ReadOnly Property ReportableProperties As List(Of ReportablePropertyClass)
      Get
        Return m_ReportableProperties
      End Get
    End Property

    Public ReadOnly Property ActiveReportableProperties As List(Of ReportablePropertyClass)
      Get
        ' Builds a new filtered list on each call, so changes to it do not affect the group's own
        ' list.
        Return ReportableProperties.Where(Function(rp) rp.IsActive).ToList
      End Get
    End Property

    ''' <summary>
    ''' Registration goes three ways: it sets the back-reference, appends to this group, and appends
    ''' to the shared AllReportableProperties list that the load builder searches. Adding the same
    ''' property twice puts it in both lists twice.
    ''' </summary>
    Public Sub Add(ByVal reportableProperty As ReportablePropertyClass)
      reportableProperty.Group = Me
      Me.ReportableProperties.Add(reportableProperty)
      DocumentTemplateReference.AllReportableProperties.Add(reportableProperty)
    End Sub
  End Class

  ''' <summary>
  ''' One selectable field. The enum id alone is not unique, because properties backed by different
  ''' custom controls can share one id; the control tells them apart.
  ''' </summary>
  Public Class ReportablePropertyClass

    ' Date Properties (custom controls on Claim form) and Codes Properties
    Public Sub New(ByVal id As ReportablePropertyEnum, ByVal propertyName As String)
      m_Name = propertyName
      m_ReportablePropertyId = id
    End Sub
    ''' <summary>
    ''' Used for properties backed by a custom control, whose active state and value formatting then
    ''' come from that control.
    ''' </summary>
    Public Sub New(ByVal id As ReportablePropertyEnum, ByVal propertyName As String, ByVal control As CustomControl)
      m_Name = propertyName
      m_ReportablePropertyId = id
      m_CustomControl = control
    End Sub

    Private _Group As ReportablePropertyGroupClass

    Public Property Group As ReportablePropertyGroupClass
      Get
        Return _Group
      End Get
      Set(ByVal value As ReportablePropertyGroupClass)
        _Group = value
      End Set
    End Property

    Private m_Name As String
    ''' <summary>
    ''' The user-defined name of the ReportablePropertyClass
    ''' </summary>
    Public ReadOnly Property Name As String
      Get
        ' For example, a property named "Start Date" whose control is inactive reports "Start Date
        ' (Inactive)"; the stored name itself is unchanged.
        If Not IsActive Then Return m_Name & " (Inactive)"
        Return m_Name
      End Get
    End Property

    Private m_ReportablePropertyId As ReportablePropertyEnum

    Public ReadOnly Property ReportablePropertyId As ReportablePropertyEnum
      Get
        Return m_ReportablePropertyId
      End Get
    End Property

    Private m_CustomControl As CustomControl

    Public ReadOnly Property CustomControl As CustomControl
      Get
        Return m_CustomControl
      End Get
    End Property

    Public ReadOnly Property IsActive As Boolean
      Get
        ' A property with no custom control counts as active; otherwise the control's recursive
        ' active check decides.
        Return m_CustomControl Is Nothing OrElse m_CustomControl.IsActiveRecurisvely
      End Get
    End Property

  End Class
#End Region

#Region "IDs, Descriptors, Table Definitions, etc."

#End Region

#Region "Save & Refresh Code"

  ''' <summary>
  ''' Adds this reference's columns to the base save builder: the primary key, the reference text,
  ''' the enum id, the optional custom control ID and the optional service.
  ''' </summary>
  Protected Overrides Function GetSaveBuilder() As SqlBuilder
    Dim sb = MyBase.GetSaveBuilder
    sb.AddColumn(ReferenceIDDescriptor, PrimaryKey).IsPrimaryKeyColumn = True
    sb.AddColumn(ReferenceDescriptor, Reference)
    ' Only the enum id is stored, not the property object; the load builder maps it back to a
    ' catalogue entry.
    sb.AddColumn(ReportablePropertyDescriptor, ReportableProperty.ReportablePropertyId)
    ' primitives can be saved directly to the database.
    sb.AddColumn(ReportablePropertyCustomControlIDDescriptor, ReportablePropertyCustomControlID)
    ' The service is optional, so it goes through DBNullForeignKey rather than being written
    ' directly.
    sb.AddColumn(ReferenceServiceDescriptor, DBNullForeignKey(ReferenceService))
    Return sb.GetSelf
  End Function

  Public Overrides Sub Validate()
    MyBase.Validate()
    ' Runs the base checks first, then the string rules for the reference text.
    MyBase.ValidateStringProperty(ReferenceDescriptor, m_Reference)
  End Sub

#End Region

#Region "Properties"

  Public Function GetTestData() As String
    Return $"<{Me.ReportablePropertyGroupName}.{Me.ReportablePropertyName}>"
  End Function

  ''' <summary>
  ''' Chooses the source entity by testing the property's group by reference identity, then the
  ''' specific id. Any group or id without a branch, or a missing entity, ends in Nothing.
  ''' </summary>
  Public Function GetHyperlink(ByVal options As DocumentTemplateGenerationOptions) As String

    If ReportableProperty.Group Is PersonReportablePropertyGroup Then
      Dim targetPerson = options.Person
      ' This branch tests GetSelf on the person rather than the person itself.
      If targetPerson.GetSelf IsNot Nothing Then
        Select Case Me.ReportableProperty.ReportablePropertyId
          Case ReportablePropertyEnum.PersonPersonalHyperlinkedSingleLineAddress
            Return targetPerson.PersonalAddress.GetGoogleMapsUrl
          Case ReportablePropertyEnum.PersonWorkAddressHyperlinkedSingleLineAddress
            Return targetPerson.WorkAddress.GetGoogleMapsUrl
          Case ReportablePropertyEnum.PersonPostalAddressHyperlinkedSingleLineAddress
            Return targetPerson.PostalAddress.GetGoogleMapsUrl
        End Select
      End If
    ElseIf ReportableProperty.Group Is JobReportablePropertyGroup Then
      Dim targetJob As Job
      targetJob = options.Job
      If targetJob Is Nothing Then Return Nothing
      Select Case Me.ReportableProperty.ReportablePropertyId
        Case ReportablePropertyEnum.JobHyperlinkedSingleLineAddress
          Return targetJob.Address.GetGoogleMapsUrl
      End Select
    ElseIf ReportableProperty.Group Is ActivityReportablePropertyGroup Then

      Dim activityToGetHyperlink As JobActivity = Nothing
      ' With a job and a reference service, the first job activity for that service is used. If
      ' none matches, the result is Nothing; there is no fallback to options.Activity here.
      If options.Job IsNot Nothing AndAlso ReferenceService IsNot Nothing Then
        activityToGetHyperlink = options.Job.Activities.Where(Function(a) a.Service.PrimaryKey = ReferenceService.PrimaryKey).FirstOrDefault
      Else
        ' TryCast gives Nothing for an activity that is not a JobActivity, which then returns
        ' Nothing below.
        activityToGetHyperlink = TryCast(options.Activity, JobActivity)
      End If

      If activityToGetHyperlink Is Nothing Then Return Nothing
      Select Case Me.ReportableProperty.ReportablePropertyId
        Case ReportablePropertyEnum.ActivityServiceProviderHyperlinkedSingleLineAddress
          If activityToGetHyperlink.ServiceProvider Is Nothing Then Return Nothing
          Return activityToGetHyperlink.ServiceProvider.WorkAddress.GetGoogleMapsUrl
      End Select
    ElseIf ReportableProperty.Group Is ClientReportablePropertyGroup Then
      Dim targetClient = options.Client
      If targetClient Is Nothing Then Return Nothing
      Select Case Me.ReportableProperty.ReportablePropertyId
        Case ReportablePropertyEnum.ClientHyperlinkedSingleLineAddress
          Return targetClient.WorkAddress.GetGoogleMapsUrl
        Case ReportablePropertyEnum.ClientPostalHyperlinkedSingleLineAddress
          Return targetClient.PostalAddress.GetGoogleMapsUrl
      End Select
    ElseIf ReportableProperty.Group Is ClientPrimaryContactAddressReportablePropertyGroup Then
      ' The null-conditional covers both a missing client and a missing primary contact in one
      ' test.
      If options.Client?.PrimaryContact Is Nothing Then Return Nothing
      Dim contactPerson = options.Client.PrimaryContact.Person
      Select Case Me.ReportableProperty.ReportablePropertyId
        Case ReportablePropertyEnum.ClientPrimaryContactPostalHyperlinkedSingleLineAddress
          Return contactPerson.PostalAddress.GetGoogleMapsUrl
        Case ReportablePropertyEnum.ClientPrimaryContactWorkHyperlinkedSingleLineAddress
          Return contactPerson.WorkAddress.GetGoogleMapsUrl
        Case ReportablePropertyEnum.ClientPrimaryContactPersonalHyperlinkedSingleLineAddress
          Return contactPerson.PersonalAddress.GetGoogleMapsUrl
      End Select
    ElseIf ReportableProperty.Group Is ClientSecondaryContactAddressReportablePropertyGroup Then
      If options.Client?.SecondaryContact Is Nothing Then Return Nothing
      Dim contactPerson = options.Client.SecondaryContact.Person
      Select Case Me.ReportableProperty.ReportablePropertyId
        Case ReportablePropertyEnum.ClientSecondaryContactPostalHyperlinkedSingleLineAddress
          Return contactPerson.PostalAddress.GetGoogleMapsUrl
        Case ReportablePropertyEnum.ClientSecondaryContactWorkHyperlinkedSingleLineAddress
          Return contactPerson.WorkAddress.GetGoogleMapsUrl
        Case ReportablePropertyEnum.ClientSecondaryContactPersonalHyperlinkedSingleLineAddress
          Return contactPerson.PersonalAddress.GetGoogleMapsUrl
      End Select
    ElseIf ReportableProperty.Group Is ClientWorkflowReportablePropertyGroup And options.ClientWorkflow IsNot Nothing Then
      Dim workflow As ClientWorkflow
      workflow = options.ClientWorkflow
      Select Case Me.ReportableProperty.ReportablePropertyId
        Case ReportablePropertyEnum.ClientWorkflowHyperlinkedSingleLineAddress
          Return workflow.Address.GetGoogleMapsUrl
      End Select
    ElseIf ReportableProperty.Group Is ServiceProviderReportablePropertyGroup Then
      Dim provider As ServiceProvider = options.ServiceProvider
      ' Provider lookup order: an explicit provider in the options, then the job activity matching
      ' the reference service, then options.Activity.
      If provider Is Nothing Then
        Dim sourceActivity As Activity = Nothing
        If options.Job IsNot Nothing AndAlso ReferenceService IsNot Nothing Then
          sourceActivity = options.Job.Activities.Where(Function(a) a.Service.PrimaryKey = ReferenceService.PrimaryKey).FirstOrDefault
        End If
        If sourceActivity Is Nothing Then
          sourceActivity = options.Activity
        End If
        If sourceActivity IsNot Nothing Then
          provider = sourceActivity.ServiceProvider
        End If
      End If
      If provider Is Nothing Then Return Nothing
      Select Case Me.ReportableProperty.ReportablePropertyId
        Case ReportablePropertyEnum.ServiceProviderHyperlinkedSingleLineAddress
          Return provider.WorkAddress.GetGoogleMapsUrl
      End Select
    ElseIf ReportableProperty.Group Is PersonWorkflowReportablePropertyGroup And options.PersonWorkflow IsNot Nothing Then
      Dim workflow As PersonWorkflow
      workflow = options.PersonWorkflow
      Select Case Me.ReportableProperty.ReportablePropertyId
        Case ReportablePropertyEnum.PersonWorkflowHyperlinkedSingleLineAddress
          Return workflow.Address.GetGoogleMapsUrl
      End Select
    End If

    Return Nothing

  End Function

  ''' <summary>
  '''   Gets a formatted value from the provided CustomControlValues for this ReportableProperty's
  '''   CustomControl.
  ''' </summary>
  ''' <returns>A string with the value of the CustomControl, or nothing if it hasn't been populated</returns>
  Private Function GetCustomControlFormattedValue(ByVal customControlValues As IEnumerable(Of CustomControlValue)) As String

    ' Matches the value by object identity with this property's control, not by ID. No match or an
    ' empty value gives Nothing.
    Dim ccv = customControlValues.FirstOrDefault(Function(x) x.CustomControl Is ReportableProperty.CustomControl)
    If ccv Is Nothing Then Return Nothing
    If ccv.Value Is Nothing Then
      Return Nothing
    Else
      If ReportableProperty.CustomControl.ValueType = CustomControl.CustomControlValueTypeEnum.Currency Then
        ' Currency uses the "C" format of the current culture, so 1234.5 becomes "$1,234.50" under
        ' en-US.
        Return ccv.Currency.Value.ToString("C")
      ElseIf ReportableProperty.CustomControl.ValueType = CustomControl.CustomControlValueTypeEnum.Date Then
        Return ccv.Date.Value.ToShortDateString
      Else
        Return ccv.Value.ToString
      End If
    End If

  End Function

  Private Function GetPersonsName(contactPerson As Person, limitToFirstName As Boolean) As String
    If Not limitToFirstName Then Return contactPerson.FullName
    Return contactPerson.FirstName
  End Function

  Private Function GetPrimaryAndSecondaryContactNames(targetClient As Client, limitToFirstName As Boolean) As String

    ' A missing contact becomes Nothing, and that entry is dropped by the whitespace filter below.
    Dim primContact = If(targetClient.GetPrimaryContact Is Nothing, Nothing, GetPersonsName(targetClient.GetPrimaryContact(), limitToFirstName))
    Dim secContact = If(targetClient.GetSecondaryContact Is Nothing, Nothing, GetPersonsName(targetClient.GetSecondaryContact(), limitToFirstName))

    ' For example, "Ann Lee" and "Bo Kim" give "Ann Lee and Bo Kim". With only one contact, the
    ' result is just that name. With neither, the result is an empty string.
    Return String.Join(" and ", {primContact, secContact}.Where(Function(name) Not String.IsNullOrWhiteSpace(name)))

  End Function

  Private Function GetNamesOfAllContacts(targetClient As Client, limitToFirstName As Boolean) As String

    ' No relationships gives Nothing rather than an empty string.
    If targetClient.PersonRelationships.IsNullOrEmpty Then Return Nothing

    ' Descending on the booleans puts True first, so the primary contact comes first, then the
    ' secondary, then the rest by first name.
    Dim namesList As List(Of String) = targetClient.PersonRelationships _
                    .OrderByDescending(Function(pr) pr.IsPrimaryContact) _
                    .ThenByDescending(Function(pr) pr.IsSecondaryContact) _
                    .ThenBy(Function(pr) pr.Person.FirstName) _
                    .Select(Function(pr) GetPersonsName(pr.Person, limitToFirstName)).ToList

    ' Splits off the final name so that only it is joined with "and". [A, B, C] becomes "A, B"
    ' plus "C", which gives "A, B and C". With [A], the first part is empty and is filtered out,
    ' which gives "A".
    Dim lastPart = namesList.Last
    namesList.RemoveAt(namesList.LastIndexOf(lastPart))
    Dim firstPart = String.Join(", ", namesList)

    Return String.Join(" and ", {firstPart, lastPart}.Where(Function(name) Not String.IsNullOrWhiteSpace(name)))

  End Function

#End Region

#Region "Load"

  ''' <summary>
  ''' Builds the loader for a concrete reference type. Services come from the given dictionary, and
  ''' the reportable property is resolved from the enum id, using the custom control ID when needed.
  ''' </summary>
  Protected Shared Function GetLoadBuilder(Of TReference As {DocumentTemplateReference})(serviceDict As IDictionary(Of Guid, Service),
                                                                                         referenceConstructorFunction As Func(Of TReference)) As SqlLoadBuilderWithContext(Of TReference)

    ' Computed once per builder. It maps each enum id to every catalogue entry that shares it.
    Dim rpGroupLookupDict = AllReportableProperties.GroupBy(Function(rp) rp.ReportablePropertyId).ToDictionary(Function(grp) grp.Key, Function(grp) grp.ToList)

    ' Holds each loading reference's custom control ID until the reportable property column is
    ' resolved.
    Dim rpWithCustomControlDict As New ConcurrentDictionary(Of TReference, Guid?)

    Dim lb = GetLoadBuilder3G(Of TReference)()
    Dim factory = lb.GetAndSetEntityFactory(referenceConstructorFunction, False)
    factory.AddDataKeyElement(ReferenceIDDescriptor, Sub(dataKey, valueFromDatabase) dataKey.Element1 = valueFromDatabase)
    lb.AddColumn(ReferenceDescriptor, Sub(r, valueFromDatabase) r.Reference = valueFromDatabase)
    lb.AddColumn(Of Guid?, TReference)(ReferenceServiceDescriptor, Sub(r As TReference, valueFromDatabase As Guid?) r.ReferenceService = serviceDict.GetValueOrNothing(valueFromDatabase))
    lb.AddColumn(Of Guid?, TReference)(ReportablePropertyCustomControlIDDescriptor, Sub(r As TReference, valueFromDatabase As Guid?)
                                                                                      rpWithCustomControlDict.AddOrReplace(r, valueFromDatabase)
                                                                                    End Sub)
    lb.AddColumn(Of ReportablePropertyEnum, TReference)(ReportablePropertyDescriptor,
                                            Sub(r As TReference, valueFromDatabase As ReportablePropertyEnum)
                                              Dim rpList As List(Of ReportablePropertyClass) = Nothing
                                              ' An unknown id or an empty list leaves the
                                              ' reference with no reportable property.
                                              If Not rpGroupLookupDict.TryGetValue(valueFromDatabase, rpList) OrElse rpList Is Nothing OrElse rpList.Count = 0 Then
                                                r.ReportableProperty = Nothing
                                              ElseIf rpList.Count = 1 Then
                                                r.ReportableProperty = rpList(0)
                                              Else
                                                ' The indexer throws KeyNotFoundException if the
                                                ' custom control column has not yet been recorded
                                                ' for this reference. So this path depends on that
                                                ' column being read first.
                                                Dim customControlPrimaryKey As Guid? = rpWithCustomControlDict(r)
                                                ' A stored null ID, or an entry without a control,
                                                ' produces a null comparison that counts as false.
                                                ' If nothing matches, Find returns Nothing.
                                                r.ReportableProperty = rpList.Find(Function(dtc) dtc.CustomControl?.CustomControlID = customControlPrimaryKey)
                                              End If
                                            End Sub)
    Return lb.GetSelf

  End Function

#End Region

End Class
