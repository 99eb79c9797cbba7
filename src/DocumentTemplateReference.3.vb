Imports FenvoRix.Foundation

Partial Public MustInherit Class DocumentTemplateReference
    Inherits OnSiteBusinessEntityBaseWithSavePattern
    Implements IPrimaryKey(Of System.Guid)

#Region "PUBLIC METHODS"

#End Region

#Region "SHARED PRIVATE METHODS"

#Region "PRIVATE METHODS"

    ''' <summary>
    ''' Returns one row per child custom field. A nameTemplate without ControlPlaceholder gives
    ''' every row the same FieldName.
    ''' </summary>
    Private Shared Function ReportableCustomControls(ByVal rootCustomControl As CustomControl, ByVal reportablePropertyID As ReportablePropertyEnum, Optional ByVal nameTemplate As String = "<Label>") As List(Of ReportablePropertyClass)
        'Note that the "table text description" in the Table ReportableProperty for these rows should be a template, with || replacing the name of the custom control.
        Dim matchingCustomControls = rootCustomControl.GetAllChildCustomFields.Select(Function(childCustomControl) New ReportablePropertyClass() With {.ReportablePropertyId = reportablePropertyID,
            .FieldName = nameTemplate.Replace(ControlPlaceholder, childCustomControl.Name),
            .VariableName = childCustomControl.VariableName,
            .ReportTextDisplay = ReportPropertyValues.CustomFieldValue})
        Return matchingCustomControls.ToList()


    End Function

    ''' <summary>
    ''' Activity and non-activity ranges build identical rows apart from ReportablePropertyId. Every
    ''' row carries the passed range as its id, while the requirement's own Id goes into
    ''' ReportPropertyEmbeddedEnumId.
    ''' </summary>
    Private Shared Function ReportableStatutoryRequirements(ByVal statutoryRequirementStartRange As ReportablePropertyEnum) As List(Of ReportablePropertyClass)
        'determine what type of statutory requirement we must iterate over.
        Dim statutoryRequirementsCodes = DomainCollection.Instance.Item(DomainEnum.ServiceProviderStatutoryRequirements).GetActiveCodes
        Select Case statutoryRequirementStartRange
            Case ReportablePropertyEnum.ActivityServiceProviderStatutoryRequirementStartRange_Expiry, ReportablePropertyEnum.ServiceProviderStatutoryRequirementStartRange_Expiry
                'Expiry
                Return statutoryRequirementsCodes.Select(Function(src) New ReportablePropertyClass() With {.ReportablePropertyId = statutoryRequirementStartRange,
            .FieldName = src.TextChecked(60),
            .VariableName = src.ExternalId,
            .ReportPropertyEmbeddedEnumId = src.Id,
            .ReportTextDisplay = ReportPropertyValues.SpRequirementExpiry}).ToList()
            Case ReportablePropertyEnum.ActivityServiceProviderStatutoryRequirementStartRange_Comment, ReportablePropertyEnum.ServiceProviderStatutoryRequirementStartRange_Comment
                'Comment
                Return statutoryRequirementsCodes.Select(Function(src) New ReportablePropertyClass() With {.ReportablePropertyId = statutoryRequirementStartRange,
            .FieldName = src.TextChecked(60),
            .VariableName = src.ExternalId,
            .ReportPropertyEmbeddedEnumId = src.Id,
            .ReportTextDisplay = ReportPropertyValues.SpRequirementComment}).ToList()
            Case ReportablePropertyEnum.ActivityServiceProviderStatutoryRequirementStartRange_Company, ReportablePropertyEnum.ServiceProviderStatutoryRequirementStartRange_Company
                'Company
                Return statutoryRequirementsCodes.Select(Function(src) New ReportablePropertyClass() With {.ReportablePropertyId = statutoryRequirementStartRange,
            .FieldName = src.TextChecked(60),
            .VariableName = src.ExternalId,
            .ReportPropertyEmbeddedEnumId = src.Id,
            .ReportTextDisplay = ReportPropertyValues.SpRequirementCompany}).ToList()
            Case ReportablePropertyEnum.ActivityServiceProviderStatutoryRequirementStartRange_PolicyNumber, ReportablePropertyEnum.ServiceProviderStatutoryRequirementStartRange_PolicyNumber
                'Policy Number
                Return statutoryRequirementsCodes.Select(Function(src) New ReportablePropertyClass() With {.ReportablePropertyId = statutoryRequirementStartRange,
            .FieldName = src.TextChecked(60),
            .VariableName = src.ExternalId,
            .ReportPropertyEmbeddedEnumId = src.Id,
            .ReportTextDisplay = ReportPropertyValues.SpRequirementPolicyNumber}).ToList()
            ' Any range other than the eight listed is rejected.
            Case Else
                Throw New ArgumentException("Invalid Statutory Requirement Start Range.")
        End Select
    End Function

    ''' <summary>
    ''' An empty list returns an empty list. A range listed twice adds its rows twice. One invalid
    ''' range throws and discards the rows already collected.
    ''' </summary>
    Private Shared Function ReportableStatutoryRequirements(ByVal statutoryRequirementStartRanges As List(Of ReportablePropertyEnum)) As List(Of ReportablePropertyClass)
        Dim returnList As New List(Of ReportablePropertyClass)
        For Each statutoryRequirementStartRange In statutoryRequirementStartRanges
            returnList.AddRange(ReportableStatutoryRequirements(statutoryRequirementStartRange))
        Next
        ' Each row's key is (id Mod 1000) * 100 + id \ 1000, so ranges sort first by their last
        ' three digits and then by the thousands part. For example, an id of 3012 gives 12 * 100 +
        ' 3 = 1203. This holds only while id \ 1000 stays below 100. All rows from one range share
        ' one key, and OrderBy keeps their existing order, which is the order the active codes
        ' were returned in.
        Return returnList.OrderBy(Function(rpc) (CInt(rpc.ReportablePropertyId) Mod 1000) * 100 + CInt(rpc.ReportablePropertyId) \ 1000).ToList()
    End Function

#End Region


#Region "SPECIALIZED PROPERTY DESCRIPTION (FOR PROPERTY LISTS)"



#End Region




#End Region

#Region "IDENTITY"
#End Region
End Class
