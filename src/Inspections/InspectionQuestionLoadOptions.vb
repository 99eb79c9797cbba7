' Builds the query that loads inspection questions by extending the base query builder with the
' question table and optional ID filters. Each filter is added only when its list holds values.
Imports System.Text
Imports FenvoRix.Foundation

Namespace Inspections

    Public Class InspectionQuestionLoadOptions


        Inherits OnSiteBusinessEntityLoadOptions

        Public BulkLoadLocationsInitially As Boolean

        Public CachedServiceTypes As IEnumerable(Of ServiceType)

        Public Property InspectionQuestionIDs As IEnumerable(Of Guid)


        Public Property IncludeDocuments As Boolean

        Public ReadOnly Property InspectionIDs As New List(Of Guid)

        Protected Overrides Function GetPopulatedQueryBuilder() As Foundation.BusinessEntityLoadOptions.LoadOptionsQueryBuilder
            Dim builder As Foundation.BusinessEntityLoadOptions.LoadOptionsQueryBuilder = MyBase.GetPopulatedQueryBuilder()

            builder.PrimaryTable = New Foundation.BusinessEntityLoadOptions.LoadOptionsQueryBuilderTable With {.TableName = "InspectionQuestion", .TableAlias = "iq"}
            builder.PrimaryKeyColumns.Add(InspectionQuestion.InspectionQuestionIDDescriptor)

            ' A null or empty ID list adds no restriction on question IDs.
            If Not InspectionQuestionIDs.IsNullOrEmpty Then
                builder.AddIDInCollectionFilter(InspectionQuestion.InspectionQuestionIDDescriptor, InspectionQuestionIDs, "<PrimaryTableAlias>")
            End If

            ' InspectionIDs starts as an empty list, so an empty list adds no filter.
            If InspectionIDs.Any() Then
                Dim filterBuilder As New StringBuilder(64)
                ' Keeps a question only if some answer to it belongs to one of the listed
                ' inspections. The subquery depends on the "iq" alias set for the primary table
                ' above.
                filterBuilder.AppendLine($"EXISTS(SELECT NULL FROM [InspectionAnswer] ia2 WHERE ia2.InspectionQuestionID = iq.InspectionQuestionID AND ia2.InspectionID IN ({String.Join(",", InspectionIDs.Select(Function(id) Foundation.GetSqlValueAsString(id)))}))")
                builder.FilterConditions.Add(filterBuilder.ToString())

            End If


            Return builder

        End Function

    End Class

End Namespace
