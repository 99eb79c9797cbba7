' Loads, saves and deletes the statutory requirement rows that belong to service providers, and
' exposes shared ordered lists of requirement codes. Load splits the providers into batches and
' runs one parameterised IN query per batch, returning each loaded requirement paired with its
' provider ID. Save deletes the entries in the collection's DeleteBucket first, then inserts new
' entities and updates dirty ones, and returns the summed row count. The rows are keyed on the
' provider ID, the domain number and the code number, so the delete and update statements match on
' that triple.
Imports System.Text
Imports FenvoRix.Foundation
Imports System.Data.SqlClient
Imports System.Collections.Concurrent

Partial Public Class ServiceProvider
	Inherits Organisation
	Implements IEmailRecipientContainer
	Implements IRootDocumentContainer


	Partial Public Class StatutoryRequirement
		Inherits OnSiteBusinessEntityBase

		Public Enum RequirementStateEnum
			Compliant
			ComplianceLeeway
			Expired
			Uncollected
			LeadUp
		End Enum

		Public Class ServiceProviderStatutoryRequirementOptions
			Inherits OnSiteBusinessEntityBaseOptions

			''' <summary>
			''' The constructor is Protected Friend, so outside code reaches the instance through
			''' Options rather than creating its own.
			''' </summary>
			Protected Friend Sub New()
			End Sub

			Public ReadOnly Property OrderedStatutoryRequirements As List(Of Code)
				Get
					Dim d As Domain = OnSiteBusinessEntityBaseOptions.GetDomain(DomainEnum.ServiceProviderStatutoryRequirements)
					' Sorts the requirement domain by Sequence and builds a new list on every
					' access, so callers may change the list without affecting the domain.
					Return d.OrderBy(Function(s) s.Sequence).ToList
				End Get
			End Property

			Public ReadOnly Property OrderedActiveStatutoryRequirements As List(Of Code)
				Get
					' Filters the sequence-ordered list, so active codes keep their Sequence
					' order.
					Return Me.OrderedStatutoryRequirements.Where(Function(s) s.Active).ToList
				End Get
			End Property

		End Class

		Public Shared Function Options() As ServiceProviderStatutoryRequirementOptions
			' A Static local is created on the first call and then shared by every later call, so
			' all callers see the same options object.
			Static opts As New ServiceProviderStatutoryRequirementOptions
			Return opts
		End Function

		''' <summary>
		''' Loads a collection of ServiceProvider.StatutoryRequirement objects for a collection of 
		''' ServiceProvider business entities using just one database call and returns them in a ConcurrentBag
		''' of tuples, each tuple containing the ServiceProvider.StatutoryRequirement object and the ServiceProvider ID 
		''' corresponding to it.  It is useful if we intend to load up the StatutoryRequirement collections of a large 
		''' number of ServiceProviders.  We cannot just return the StatutoryRequirements and then do a join back to the 
		''' ServiceProviders since they are not bidirectionally related to each other, so we need to return the ServiceProviderID
		''' so that the joins can be conducted programmatically.
		''' </summary>
		Public Overloads Shared Function Load(Of TStatutoryRequirement As {New, StatutoryRequirement})(forServiceProviders As IEnumerable(Of ServiceProvider), sqlConn As Data.SqlClient.SqlConnection, Optional sqlTrans As Data.SqlClient.SqlTransaction = Nothing) As IEnumerable(Of (ServiceProviderID As Guid, StatutoryRequirement As StatutoryRequirement))
			Dim statutoryRequirements As New ConcurrentBag(Of (ServiceProviderID As Guid, StatutoryRequirement As StatutoryRequirement))
			' Distinct removes repeated providers before each one is numbered. CInt rounds the
			' index divided by 1000, so runs of roughly a thousand providers share a group key,
			' and each group becomes one query.
			For Each batch In forServiceProviders.Distinct.Select(Function(x, i) Tuple.Create(x, i)).GroupBy(Function(x) CInt(x.Item2 / 1000)).Select(Function(x) x.Select(Function(i) i.Item1))
				' Skips any empty batch, so an empty input produces no queries and returns an
				' empty bag.
				If Not batch.IsNullOrEmpty Then
					' Each batch gets a fresh builder, so the parameter names @SP0, @SP1 and so on
					' can start again at zero in every batch without clashing.
					Dim loadBuilder = StatutoryRequirement.GetLoadBuilder(Of TStatutoryRequirement)()
					With loadBuilder.WhereBuilder
						Dim parameters = batch.Select(Function(sp, i) New SqlParameter("@SP" & i.ToString, sp.ServiceProviderID)).ToList
						.AddParameters(parameters)
						' String.Join calls SqlParameter.ToString, which returns the parameter
						' name, so the clause reads, for example, "IN (@SP0,@SP1,@SP2)".
						.Where($"{ ServiceProviderIDDescriptor.DatabaseColumnName} IN ({String.Join(",", parameters)})")
					End With
					' The provider ID column is read with a callback that pairs each loaded
					' requirement with its own provider ID and adds the pair to the bag. This is
					' how requirements are joined back to their providers in code.
					loadBuilder.AddColumn(ServiceProviderIDDescriptor, Sub(sr As TStatutoryRequirement, ServiceProviderID As Guid) statutoryRequirements.Add((ServiceProviderID, sr)))
					loadBuilder.Load(sqlConn, sqlTrans)
				End If
			Next

			' Results from every batch are in this one bag, and a ConcurrentBag does not keep
			' insertion order.
			Return statutoryRequirements
		End Function

		Public Shared Function Save(parentServiceProvider As ServiceProvider, statutoryRequirementsToSave As BusinessEntityCollection(Of ServiceProvider.StatutoryRequirement),
										ByVal sqlConn As SqlConnection, Optional sqlTrans As SqlTransaction = Nothing) As Integer
			If (parentServiceProvider Is Nothing) Then
				Throw New ArgumentNullException("parentServiceProvider", "Cannot save StatutoryRequirements while the parent ServiceProvider is nothing.")
			ElseIf (statutoryRequirementsToSave Is Nothing) Then
				Throw New ArgumentNullException("statutoryRequirementsToSave", "Cannot save StatutoryRequirements while the StatutoryRequirement collection is nothing.")
			Else
				' Delete those no longer in the collection
				Dim rows = 0
				' Deletes run before the inserts and updates. Each deleted entity removes the row
				' that matches its provider ID, domain number and code number.
				rows += statutoryRequirementsToSave.DeleteBucket.Sum(Function(srs) srs.SaveDeleted(parentServiceProvider, sqlConn, sqlTrans))

				For Each srs In statutoryRequirementsToSave

					' Entities that are neither new nor dirty are skipped and add nothing to the
					' count.
					If srs.PersistenceState = IPersistenceState.PersistenceStateEnum.IsNew Then
						srs.BeginSaveEntity()
						rows += srs.SaveCreated(parentServiceProvider, sqlConn, sqlTrans)
					ElseIf srs.PersistenceState = IPersistenceState.PersistenceStateEnum.IsDirty Then
						srs.BeginSaveEntity()
						rows += srs.SaveModified(parentServiceProvider, sqlConn, sqlTrans)
					End If

				Next

				' The total combines the rows deleted, inserted and updated.
				Return rows
			End If
		End Function

		Private Function SaveCreated(parentServiceProvider As ServiceProvider, ByVal sqlConn As SqlConnection, ByVal sqlTrans As SqlTransaction) As Integer
			Dim rows = 0
			' Repeats the state check, so calling this on an entity that is not new writes nothing
			' and returns 0.
			If PersistenceState = IPersistenceState.PersistenceStateEnum.IsNew Then
				Dim builder As SqlBuilder = New OnSiteSaveCreatedSqlBuilder(Me)
				' The provider ID comes from the parent passed in, not from the entity, so the row
				' is filed under whichever provider is being saved.
				builder.AddColumn(ServiceProviderIDDescriptor, parentServiceProvider.ServiceProviderID)
				builder.AddColumn(StatutoryRequirementDomainNumberDescriptor, StatutoryRequirementDomainNumber)
				builder.AddColumn(StatutoryRequirementCodeDescriptor, StatutoryRequirementCode.CodeNumber)
				builder.AddColumn(CreatedByDescriptor, CreatedBy)
				builder.AddColumn(CreationTimeDescriptor, CreationTime)
				builder.AddColumn(ExpiryDateDescriptor, ExpiryDate)
				builder.AddColumn(ExpiryDateLastUpdatedByDescriptor, ExpiryDateLastUpdatedBy)
				builder.AddColumn(ExpiryDateLastUpdatedTimeDescriptor, ExpiryDateLastUpdatedTime)
				builder.AddColumn(CommentDescriptor, Comment)
				builder.AddColumn(CompanyDescriptor, Company)
				builder.AddColumn(PolicyNumberDescriptor, PolicyNumber)
				rows = builder.UpdateDatabase(SERVICE_PROVIDER_STATUTORY_REQUIREMENT_DATABASE_TABLE, sqlConn, sqlTrans)
			End If
			Return rows
		End Function

		Private Function SaveDeleted(parentServiceProvider As ServiceProvider, ByVal sqlConn As SqlConnection, sqlTrans As SqlTransaction) As Integer
			Dim builder As New Text.StringBuilder(512)
			builder.Append("DELETE FROM ").AppendLine(SERVICE_PROVIDER_STATUTORY_REQUIREMENT_DATABASE_TABLE)
			builder.Append("WHERE ")
			' The parameter names are written as @ followed by the column name, so the descriptor
			' parameters added below must carry those same names.
			builder.AppendFormat("{0} = @{0} AND ", ServiceProviderIDDescriptor.DatabaseColumnName)
			builder.AppendFormat("{0} = @{0} AND ", StatutoryRequirementDomainNumberDescriptor.DatabaseColumnName)
			builder.AppendFormat("{0} = @{0}", StatutoryRequirementCodeDescriptor.DatabaseColumnName)
			Dim totalRowsAffected As Integer

			Using sqlComm As New SqlCommand(builder.ToString, sqlConn, sqlTrans)
				sqlComm.Parameters.AddDescriptor(ServiceProviderIDDescriptor).Value = parentServiceProvider.ServiceProviderID
				sqlComm.Parameters.AddDescriptor(StatutoryRequirementDomainNumberDescriptor).Value = StatutoryRequirementDomainNumber
				sqlComm.Parameters.AddDescriptor(StatutoryRequirementCodeDescriptor).Value = StatutoryRequirementCode.CodeNumber
				totalRowsAffected = sqlComm.ExecuteNonQuery
			End Using
			Return totalRowsAffected
		End Function

		''' <summary>
		''' Updates only the expiry, comment, company and policy columns. The three-part key goes
		''' into the WHERE clause through AddPrimaryKey, and the creation fields stay as they were
		''' first inserted.
		''' </summary>
		Private Function SaveModified(parentServiceProvider As ServiceProvider, ByVal sqlConn As SqlConnection, ByVal sqlTrans As SqlTransaction) As Integer
			Dim rows = 0
			If PersistenceState = IPersistenceState.PersistenceStateEnum.IsDirty Then
				Dim builder As New OnSiteSaveModifiedSqlBuilder(Me)
				builder.AddPrimaryKey(ServiceProviderIDDescriptor, parentServiceProvider.ServiceProviderID)
				builder.AddPrimaryKey(StatutoryRequirementDomainNumberDescriptor, StatutoryRequirementDomainNumber)
				builder.AddPrimaryKey(StatutoryRequirementCodeDescriptor, StatutoryRequirementCode.CodeNumber)
				builder.AddColumn(ExpiryDateDescriptor, ExpiryDate)
				builder.AddColumn(ExpiryDateLastUpdatedByDescriptor, ExpiryDateLastUpdatedBy)
				builder.AddColumn(ExpiryDateLastUpdatedTimeDescriptor, ExpiryDateLastUpdatedTime)
				builder.AddColumn(CommentDescriptor, Comment)
				builder.AddColumn(CompanyDescriptor, Company)
				builder.AddColumn(PolicyNumberDescriptor, PolicyNumber)
				rows = builder.UpdateDatabase(SERVICE_PROVIDER_STATUTORY_REQUIREMENT_DATABASE_TABLE, sqlConn, sqlTrans)
			End If
			Return rows
		End Function

		''' <summary>
		''' Fails if the base rules fail. A save or delete attempt passes whatever the connectivity,
		''' and any other request passes only while Connectivity.IsOnline is true.
		''' </summary>
		Protected Overrides Function IsBusinessRuleCompliant(assister As PermissionAssister) As Boolean
			If Not MyBase.IsBusinessRuleCompliant(assister) Then
				Return False
			ElseIf assister.PermissionRequest.HasFlag(PermissionRequestEnum.SaveWasAttempted) OrElse assister.PermissionRequest.HasFlag(PermissionRequestEnum.DeleteWasAttempted) Then
				Return True
			Else
				Return Connectivity.IsOnline
			End If
		End Function

	End Class

End Class
