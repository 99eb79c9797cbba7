' Builds the query used to load inspections by extending the base builder with the Inspection
' table under alias "i", its ID as primary key, and one filter for each option that is set.
' Options left unset add no filter, so a default instance adds no restriction beyond what the base
' builder applies.
Imports FenvoRix.Foundation
Imports FenvoRix.Foundation.BusinessEntityDescriptors
Imports FenvoRix.OnSiteBusinessEntities.Inspections
Imports FenvoRix.OnSiteBusinessEntities.Inventories
Imports FenvoRix.OnSiteBusinessEntities.OnSiteUsers
Imports FenvoRix.OnSiteBusinessEntities.Projects.Jobs

Namespace Inspections
Public Class InspectionLoadOptions
    Inherits OnSiteBusinessEntityLoadOptions

#Region "Cached Collections of Related Entities"

    ''' <summary>
    ''' These cached collections are not read while building the query.
    ''' </summary>
    Public Property CachedUsers As IEnumerable(Of User)
    Public Property CachedDefectCategories As IEnumerable(Of DefectCategory)
    Public Property CachedJobs As IEnumerable(Of Job)

#End Region

#Region "Filter Options"

    Public Property Name As String

    Public Property CompleteOnly As Boolean

    Public Property InspectionIDs As IEnumerable(Of Guid)

    Public Property JobIDs As IEnumerable(Of Guid)

#End Region

#Region " New Query Builder "

    Protected Overrides Function GetPopulatedQueryBuilder() As LoadOptionsQueryBuilder
        Dim qb = MyBase.GetPopulatedQueryBuilder()

        ' specify the primary table for this data
        qb.PrimaryTable = New LoadOptionsQueryBuilderTable() With {.TableName = "Inspection", .TableAlias = "i"}

        ' add filters if appropriate
        qb.PrimaryKeyColumns.Add(Inspection.InspectionIDDescriptor)
        ' A null or empty name adds no filter; otherwise the name must match exactly.
        If Not Me.Name.IsNullOrEmpty Then
            qb.AddEqualityFilter(Of String)(Inspection.NameDescriptor, Me.Name)
        End If
        ' False means no completion filter, not incomplete only; only True restricts results to
        ' complete inspections.
        If Me.CompleteOnly Then
            qb.AddEqualityFilter(Of Boolean)(Inspection.CompleteDescriptor, Me.CompleteOnly)
        End If
        ' A null or empty ID list skips the filter rather than matching nothing.
        If Not Me.InspectionIDs.IsNullOrEmpty Then
            qb.AddIDInCollectionFilter(Of Guid)(Inspection.InspectionIDDescriptor, Me.InspectionIDs, "<PrimaryTableAlias>")
        End If
        If Not Me.JobIDs.IsNullOrEmpty Then
            qb.AddIDInCollectionFilter(Of Guid)(Inspection.JobDescriptor, Me.JobIDs, "<PrimaryTableAlias>")
        End If

        Return qb
    End Function

#End Region

End Class
End Namespace
