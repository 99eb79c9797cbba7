Imports FenvoRix.Foundation

Partial Public MustInherit Class DocumentTemplateReference
    Inherits OnSiteBusinessEntityBaseWithSavePattern
    Implements IPrimaryKey(Of System.Guid)

#Region "PUBLIC METHODS"

#End Region

#Region "SHARED PRIVATE METHODS"

#Region "PRIVATE METHODS"

    ''' <summary>
    ''' Returns one row per child custom field. A nameTemplate without "<Label>" gives every row
    ''' the same Name.
    ''' </summary>
    Private Shared Function ReportableCustomControls(ByVal rootCustomControl As CustomControl, ByVal reportablePropertyID As ReportablePropertyEnum, Optional ByVal nameTemplate As String = "<Label>") As List(Of ReportablePropertyClass)
        'Note that the "table text description" in the Table ReportableProperty for these rows should be a template, with || replacing the name of the custom control.
        Dim matchingCustomControls = rootCustomControl.GetAllChildCustomFields.Select(Function(childCustomControl) New ReportablePropertyClass(reportablePropertyID, nameTemplate.Replace("<Label>", childCustomControl.Label), childCustomControl))
        Return matchingCustomControls.ToList()


    End Function

    ''' <summary>
    ''' Activity and non-activity ranges build identical rows apart from ReportablePropertyId. Each
    ''' row's id is the passed range start plus the requirement's code number, which GetValue
    ''' subtracts again to find the requirement (e.g. 6000 + 5 = 6005 for requirement 5).
    ''' </summary>
    Private Shared Function ReportableStatutoryRequirements(ByVal statutoryRequirementStartRange As ReportablePropertyEnum) As List(Of ReportablePropertyClass)
        'determine what type of statutory requirement we must iterate over.
        Dim statutoryRequirementsCodes = DomainCollection.Instance.Item(DomainEnum.ServiceProviderStatutoryRequirements).GetActiveCodes
        Select Case statutoryRequirementStartRange
            Case ReportablePropertyEnum.ActivityServiceProviderStatutoryRequirementStartRange_Expiry, ReportablePropertyEnum.ServiceProviderStatutoryRequirementStartRange_Expiry,
                 ReportablePropertyEnum.ActivityServiceProviderStatutoryRequirementStartRange_Comment, ReportablePropertyEnum.ServiceProviderStatutoryRequirementStartRange_Comment,
                 ReportablePropertyEnum.ActivityServiceProviderStatutoryRequirementStartRange_Company, ReportablePropertyEnum.ServiceProviderStatutoryRequirementStartRange_Company,
                 ReportablePropertyEnum.ActivityServiceProviderStatutoryRequirementStartRange_PolicyNumber, ReportablePropertyEnum.ServiceProviderStatutoryRequirementStartRange_PolicyNumber
                'Expiry, Comment, Company or Policy Number
                Return statutoryRequirementsCodes.Select(Function(src) New ReportablePropertyClass(CType(statutoryRequirementStartRange + src.CodeNumber, ReportablePropertyEnum), src.Name)).ToList()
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
        ' Each row's key is (id Mod 1000) * 100 + id \ 1000, so rows sort first by their last
        ' three digits (the requirement's code number) and then by the thousands part (the range).
        ' For example, an id of 6012 gives 12 * 100 + 6 = 1206. This holds only while id \ 1000
        ' stays below 100.
        Return returnList.OrderBy(Function(rpc) (CInt(rpc.ReportablePropertyId) Mod 1000) * 100 + CInt(rpc.ReportablePropertyId) \ 1000).ToList()
    End Function

#End Region


#Region "SPECIALIZED PROPERTY DESCRIPTION (FOR PROPERTY LISTS)"



#End Region




#End Region

#Region "IDENTITY"
#End Region
End Class
