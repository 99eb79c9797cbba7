' Loads a set of jobs and everything attached to them, returning the new jobs, or Nothing when the
' load is cancelled. It first reads lookup data into per-load dictionaries keyed by GUID: regions,
' global calendars and workflow statuses on every load, and services, questions, service
' providers, users and defect categories on deep loads only. It then reads clients and walks the
' result sets of one command in a fixed order (jobs, then on deep loads non-work-day events,
' variations, activities, variation links, and optionally messages and recipients), and each
' loader attaches rows to parents already in the dictionaries. After the reader closes, it runs
' further deep loads, resolves deferred message and service provider links and calls EndLoadEntity
' on each job. A Finally block empties the dictionaries on a background task.
Imports System.Collections.Concurrent
Imports System.Linq.Expressions
Imports System.Threading
Imports FenvoRix.Foundation

Partial Public Class Job
	Inherits ProductionWorkflow(Of JobActivity)
	Implements IMessageContainer, OfflineSyncLog.IOfflineSynchronisable, ICustomControlValueContainer, IRootDocumentContainer

	'REMINDER: If you update the Job Load procedure make sure to update the Deep Copy procedure as well.
	' This constant is required for the JobFilterTable parameter so that if it throws an error a DBA can know which table was used when debugging.

	Private Overloads Shared Function Load(jobFilterTable As String,
	                             databaseFilter As JobLoadOptions,
	                             sqlLoadJobCommand As SqlClient.SqlCommand,
	                             loadType As Workflow.LoadTypeEnum,
	                             cancellationTokenSource As CancellationTokenSource) As JobCollection

		' A Static local in a Shared function is one object for every call on every thread,
		' created on first use, so all concurrent loads go through the same guard.
		Static _loadGuard As New SimultanousExecutionPreventer
		' Assigned only after the Try block finishes without an early return, so a cancelled load
		' never reaches it.
		Dim coll As JobCollection

		' The guard is entered with the current managed thread id, and the object it returns is
		' disposed when this Using ends, including on each Return Nothing and on exceptions.
		Using _loadGuard.ContinueWorkWhenOtherThreadsCompleted(Threading.Thread.CurrentThread.ManagedThreadId)

			' LoadJobs fills this collection and it becomes the result, while the per-load
			' dictionaries below are only working lookups.
			Dim entitiesCreatedDuringLoad As New JobCollection
			Dim overallStopwatch As Stopwatch = Stopwatch.StartNew()
			Dim debugStopwatch As New Stopwatch

			' These four stay Nothing on any load that is not Deep. The two queues below are
			' passed only to deep-only loaders, so on other loads the later service provider pass
			' finds nothing queued and never touches the Nothing provider dictionary.
			Dim _LoadedServicesForEntitiesDuringLoad As System.Collections.Generic.Dictionary(Of Guid, Service) = Nothing
			Dim _LoadedServiceQuestionsForEntitiesDuringLoad As System.Collections.Generic.Dictionary(Of Guid, ServiceQuestion) = Nothing
			Dim _LoadedServiceProvidersForEntitiesDuringLoad As System.Collections.Generic.Dictionary(Of Guid, ServiceProvider) = Nothing
			Dim _LoadedUsersForEntitiesDuringLoad As System.Collections.Generic.IDictionary(Of Guid, User) = Nothing

			' Always created because clients and jobs are read on every load type; later result
			' sets find their parent rows here by key.
			Dim _LoadedClientsForEntitiesDuringLoad As New System.Collections.Generic.Dictionary(Of Guid, Client)
			Dim _LoadedJobsForEntitiesDuringLoad As New System.Collections.Generic.Dictionary(Of Guid, Job)
			Dim _LoadedJobActivitiesForEntitiesDuringLoad As New System.Collections.Generic.Dictionary(Of Guid, JobActivity)
			Dim _LoadedJobVariationsForEntitiesDuringLoad As New System.Collections.Generic.Dictionary(Of Guid, JobVariation)
			Dim _LoadedMessagesForEntitiesDuringLoad As New System.Collections.Generic.Dictionary(Of Guid, Message)

			Dim workFlowStatusDict As System.Collections.Generic.IDictionary(Of Guid, WorkflowStatus)
			' Pairs of an entity and the provider id it refers to, filled by LoadActivities and
			' LoadJobMessages and resolved near the end, after any providers missing from the
			' dictionary have been loaded.
			Dim _JobActivitiesQueuedToGetASP As New List(Of KeyValuePair(Of JobActivity, Guid))
			Dim _MessagesQueuedToGetASP As New List(Of KeyValuePair(Of Message, Guid))
			' bag of values used to access concurrently (thread-safe). No need to lock
			Dim _MessageToAssociate As New ConcurrentBagOfValues(Of Guid, Message)


			' Set only in the Deep branch and read only there.
			Dim _defectCategories As BusinessEntityCollection(Of DefectCategory) = Nothing


			Dim recordCount As Int32

			' Every Return Nothing below still runs the Finally block, so the dictionaries are
			' cleared on cancellation too.
			Try ' **** TRY START - manage cancel

				debugStopwatch.Start()

				' A cancellation token source of Nothing means the load can't be cancelled. When
				' cancellation is requested, the load returns Nothing instead of a partial
				' collection, and the jobs built so far are dropped.
				If cancellationTokenSource IsNot Nothing AndAlso cancellationTokenSource.IsCancellationRequested Then
					Return Nothing
				End If

				Dim regionList As List(Of Region)
				Using debugTimer As New DebugLoadTimer("Regions")
					regionList = Region.Load(sqlLoadJobCommand.Connection,
					                         sqlLoadJobCommand.Transaction)
					debugTimer.LoadedRecords = regionList.Count
				End Using
				If cancellationTokenSource IsNot Nothing AndAlso cancellationTokenSource.IsCancellationRequested Then
					Return Nothing
				End If

				Dim GlobalCalendarList As BusinessEntityCollection(Of NonWorkDayGlobalCalendar)
				Using debugTimer As New DebugLoadTimer("GlobalCalendars")
					GlobalCalendarList = NonWorkDayCalendar.GlobalCalendars(sqlLoadJobCommand.Connection,
					                                                        sqlLoadJobCommand.Transaction)
					debugTimer.LoadedRecords = GlobalCalendarList.Count
				End Using
				If cancellationTokenSource IsNot Nothing AndAlso cancellationTokenSource.IsCancellationRequested Then
					Return Nothing
				End If

				Using debugTimer As New DebugLoadTimer("WorkflowStatuses")
					' Only items that are WorkflowStatus are kept, keyed by PrimaryKey;
					' ToDictionary throws if two statuses share a key.
					workFlowStatusDict = JobWorkflowStatus.Load(sqlLoadJobCommand.Connection, sqlLoadJobCommand.Transaction).OfType(Of WorkflowStatus)().ToDictionary(Function(ws) ws.PrimaryKey)
					debugTimer.LoadedRecords = workFlowStatusDict.Count
				End Using

				' Lookups needed only to resolve references in the deep result sets and the
				' follow-up loads.
				If loadType = Workflow.LoadTypeEnum.Deep Then

					If cancellationTokenSource IsNot Nothing AndAlso cancellationTokenSource.IsCancellationRequested Then
						Return Nothing
					End If

					Dim servicesDictionary As System.Collections.Generic.List(Of Service)
					Using debugTimer As New DebugLoadTimer("Services")
						servicesDictionary = Service.Load(sqlLoadJobCommand.Connection,
						                                  sqlLoadJobCommand.Transaction)

						' Populate Services Dictionary
						_LoadedServicesForEntitiesDuringLoad = servicesDictionary.ToDictionary(Function(s) s.PrimaryKey)
						' Flattens the questions of every service into one dictionary for
						' LoadActivityQuestionAnswers; the same question key under two services
						' would make ToDictionary throw.
						_LoadedServiceQuestionsForEntitiesDuringLoad = (From s In servicesDictionary From sq In s.Questions Select sq).ToDictionary(Function(q) q.PrimaryKey)
						debugTimer.LoadedRecords = servicesDictionary.Count
						' Clearing the list leaves the two dictionaries built from it intact.
						servicesDictionary.Clear()
						servicesDictionary = Nothing
					End Using

					If cancellationTokenSource IsNot Nothing AndAlso cancellationTokenSource.IsCancellationRequested Then
						Return Nothing
					End If

					Using debugTimer As New DebugLoadTimer("ServiceProviders")
						' With no filter, JobID becomes Nothing through the null-conditional.
						' Messages and statutory requirements are not loaded for these providers.
						Dim serviceProviderDatabaseFilter As New ServiceProvider.ServiceProviderDatabaseFilter With {
							.JobID = databaseFilter?.WorkflowID,
							.LoadMessages = False,
							.LoadStatutoryRequirements = False
						}

						' Keyed by ServiceProviderID; the additional-provider pass further down
						' adds to this same dictionary.
						_LoadedServiceProvidersForEntitiesDuringLoad = ServiceProvider.Load(serviceProviderDatabaseFilter,
							sqlLoadJobCommand.Connection,
							sqlLoadJobCommand.Transaction,
							Nothing).ToDictionary(Function(sp) sp.ServiceProviderID)
						debugTimer.LoadedRecords = _LoadedServiceProvidersForEntitiesDuringLoad.Count
					End Using

					If cancellationTokenSource IsNot Nothing AndAlso cancellationTokenSource.IsCancellationRequested Then
						Return Nothing
					End If

					Using debugTimer As New DebugLoadTimer("Users")
						' Taken from User.AllUsers instead of the command's connection, which is
						' why it is left out of the dictionaries cleared in the Finally block.
						_LoadedUsersForEntitiesDuringLoad = User.AllUsers.GuidIndex
						debugTimer.LoadedRecords = _LoadedUsersForEntitiesDuringLoad.Count
					End Using

					_defectCategories = DefectCategory.Load(sqlLoadJobCommand.Connection, sqlLoadJobCommand.Transaction, True)


				End If ' loadType

				debugStopwatch.Reset()

				If cancellationTokenSource IsNot Nothing AndAlso cancellationTokenSource.IsCancellationRequested Then
					Return Nothing
				End If

				Using debugTimer As New DebugLoadTimer("Clients")
					' Clients are read for the filter table first so that LoadJobs can find each
					' job's client in the dictionary.
					Client.Load(New ClientOldLoadOptions With {.JobFilterTable = jobFilterTable, .WithNoLock = databaseFilter.WithNoLock}, sqlLoadJobCommand.Connection, sqlLoadJobCommand.Transaction, Nothing).ForEach(
						Sub(c)
							_LoadedClientsForEntitiesDuringLoad.Add(c.ClientID, c)
						End Sub)

					debugTimer.LoadedRecords = _LoadedClientsForEntitiesDuringLoad.Count
					recordCount += _LoadedClientsForEntitiesDuringLoad.Count
				End Using


				If cancellationTokenSource IsNot Nothing AndAlso cancellationTokenSource.IsCancellationRequested Then
					Return Nothing
				End If

				' One command yields several result sets, and each NextResult moves to the next
				' one, so the order of the loader calls below must match the order the command
				' returns them in.
				Using sqlReader As SqlClient.SqlDataReader = sqlLoadJobCommand.ExecuteReader

					If cancellationTokenSource IsNot Nothing AndAlso cancellationTokenSource.IsCancellationRequested Then
						Return Nothing
					End If

					Using debugTimer As New DebugLoadTimer(JOB_DATABASE_TABLE)
						' The jobs set is always first. LoadJobs fills both the result collection
						' and the job dictionary that every later set uses to find its parent job.
						debugTimer.LoadedRecords = LoadJobs(sqlReader,
						                                    loadType,
						                                    workFlowStatusDict,
						                                    _LoadedClientsForEntitiesDuringLoad,
						                                    entitiesCreatedDuringLoad,
						                                    _LoadedJobsForEntitiesDuringLoad,
						                                    regionList,
						                                    GlobalCalendarList,
						                                    cancellationTokenSource)
						' The row count from each loader is added to the running total.
						recordCount += debugTimer.LoadedRecords.Value
					End Using

					If loadType = Workflow.LoadTypeEnum.Deep Then

						If cancellationTokenSource IsNot Nothing AndAlso cancellationTokenSource.IsCancellationRequested Then
							Return Nothing
						End If
						sqlReader.NextResult()

						Using debugTimer As New DebugLoadTimer("JobNonWorkDayEvents")
							debugTimer.LoadedRecords = LoadJobNonWorkDayEvents(sqlReader,
							                                                   _LoadedJobsForEntitiesDuringLoad,
							                                                   cancellationTokenSource)
							recordCount += debugTimer.LoadedRecords.Value
						End Using

						If cancellationTokenSource IsNot Nothing AndAlso cancellationTokenSource.IsCancellationRequested Then
							Return Nothing
						End If

						' Variations are read before activities because LoadActivities takes the
						' variation dictionary.
						sqlReader.NextResult()

						Using debugTimer As New DebugLoadTimer("Variations")
							debugTimer.LoadedRecords = LoadVariations(sqlReader,
							                                          _LoadedJobsForEntitiesDuringLoad,
							                                          _LoadedJobVariationsForEntitiesDuringLoad,
							                                          cancellationTokenSource)
							recordCount += debugTimer.LoadedRecords.Value
						End Using

						If cancellationTokenSource IsNot Nothing AndAlso cancellationTokenSource.IsCancellationRequested Then
							Return Nothing
						End If

						sqlReader.NextResult()

						Using debugTimer As New DebugLoadTimer("Activities")
							' Needs every dictionary built so far. The service and provider
							' dictionaries, and the users from the Deep branch, are non-Nothing
							' here because this code runs only on deep loads. Activities whose
							' provider is not yet known go into the queue.
							debugTimer.LoadedRecords = LoadActivities(sqlReader,
							                                          _LoadedJobsForEntitiesDuringLoad,
							                                          _LoadedJobActivitiesForEntitiesDuringLoad,
							                                          _LoadedJobVariationsForEntitiesDuringLoad,
							                                          _LoadedServicesForEntitiesDuringLoad,
							                                          _LoadedServiceProvidersForEntitiesDuringLoad,
							                                          _JobActivitiesQueuedToGetASP,
							                                          _defectCategories,
							                                          _LoadedUsersForEntitiesDuringLoad,
							                                          cancellationTokenSource)
							recordCount += debugTimer.LoadedRecords.Value
						End Using

						If cancellationTokenSource IsNot Nothing AndAlso cancellationTokenSource.IsCancellationRequested Then
							Return Nothing
						End If
						sqlReader.NextResult()

						Using debugTimer As New DebugLoadTimer("Variation Affected Activities")
							' Links variations to activities, so both dictionaries must already be
							' filled.
							debugTimer.LoadedRecords = LoadVariationAffectedActivities(sqlReader,
							                                                           _LoadedJobVariationsForEntitiesDuringLoad,
							                                                           _LoadedJobActivitiesForEntitiesDuringLoad,
							                                                           cancellationTokenSource)
							recordCount += debugTimer.LoadedRecords.Value
						End Using

						If cancellationTokenSource IsNot Nothing AndAlso cancellationTokenSource.IsCancellationRequested Then
							Return Nothing
						End If

						' The message and recipient sets are read only when this flag is set, so
						' they are expected after the variation links in that case.
						If databaseFilter.IncludeJobMessages Then

							sqlReader.NextResult()

							Using debugTimer As New DebugLoadTimer("Job Messages")
								debugTimer.LoadedRecords = LoadJobMessages(sqlReader,
								                                           _LoadedJobsForEntitiesDuringLoad,
								                                           _LoadedUsersForEntitiesDuringLoad,
								                                           _LoadedServiceProvidersForEntitiesDuringLoad,
								                                           _MessagesQueuedToGetASP,
								                                           _LoadedMessagesForEntitiesDuringLoad,
								                                           _MessageToAssociate,
								                                           cancellationTokenSource)
								recordCount += debugTimer.LoadedRecords.Value
							End Using

							' Recipients come after messages because they are matched through the
							' message dictionary.
							sqlReader.NextResult()

							Using debugTimer As New DebugLoadTimer("Job Message Recipients")
								debugTimer.LoadedRecords = LoadMessageRecipients(sqlReader,
								                                                 _LoadedUsersForEntitiesDuringLoad,
								                                                 _LoadedMessagesForEntitiesDuringLoad,
								                                                 cancellationTokenSource)
							End Using
						End If
					End If
				End Using

				' The reader is disposed by now, so the loads below can run their own commands on
				' the same connection and transaction.
				If loadType = Workflow.LoadTypeEnum.Deep Then

					If cancellationTokenSource IsNot Nothing AndAlso cancellationTokenSource.IsCancellationRequested Then
						Return Nothing
					End If

					If databaseFilter.IncludePredecessors Then
						recordCount += LoadPredecessors(_LoadedJobActivitiesForEntitiesDuringLoad, jobFilterTable, cancellationTokenSource, sqlLoadJobCommand.Connection, sqlLoadJobCommand.Transaction)
					End If

					If cancellationTokenSource IsNot Nothing AndAlso cancellationTokenSource.IsCancellationRequested Then
						Return Nothing
					End If

					If databaseFilter.IncludeQuestionAnswers Then
						' Answers are matched to activities and to service questions through the
						' dictionaries built above.
						recordCount += LoadActivityQuestionAnswers(_LoadedJobActivitiesForEntitiesDuringLoad,
						                                           _LoadedServiceQuestionsForEntitiesDuringLoad,
						                                           jobFilterTable,
						                                           cancellationTokenSource, sqlLoadJobCommand.Connection, sqlLoadJobCommand.Transaction)
					End If


					Dim daOptions As DefectActivityLoadOptions = New DefectActivityLoadOptions With
						{
						 .JobDict = _LoadedJobsForEntitiesDuringLoad,
						 .JobLoadOptions = databaseFilter,
						 .ServiceDict = _LoadedServicesForEntitiesDuringLoad,
						 .ServiceProviderDict = _LoadedServiceProvidersForEntitiesDuringLoad,
						 .UserDict = _LoadedUsersForEntitiesDuringLoad
						}

					' _defectCategories is non-Nothing here because the same deep branch above
					' loaded it.
					daOptions.DefectCategories = _defectCategories.ToDictionary(Function(dc) dc.PrimaryKey)
					daOptions.ServiceTypeDict = ServiceType.Load(sqlLoadJobCommand.Connection, sqlLoadJobCommand.Transaction, Nothing).ToDictionary(Function(st) st.PrimaryKey)

					Dim loadedDefectActivities As List(Of DefectActivity) = DefectActivity.Load(daOptions, sqlLoadJobCommand.Connection, sqlLoadJobCommand.Transaction, False).ToList()

					' Each defect activity is attached to its own job through AddFromDataBase.
					loadedDefectActivities.ForEach(
						Sub(da)
							da.Job.DefectActivities.AddFromDataBase(da)
						End Sub
					)

					' Runs after the defect activities are attached, so each JobActivity across
					' all loaded jobs can link to them.
					Dim alist As List(Of JobActivity) = _LoadedJobsForEntitiesDuringLoad.Values.SelectMany(Function(jl) jl.GetAllActivities()).OfType(Of JobActivity)().ToList()
					alist.ForEach(
						Sub(a)
							a.InitializeLinkedDefectActivities()
						End Sub
					)

				End If

				If databaseFilter.LoadCustomControlValues Then
					' Selective loading of custom controls is allowed only on a Shallow load. For
					' example, a Deep load with one entry in CustomControlValuesToLoad throws here
					' before any value is read.
					If databaseFilter.CustomControlValuesToLoad.Any And loadType <> Workflow.LoadTypeEnum.Shallow Then
						Throw New Exception("Cannot selectively load Custom Controls unless using a Shallow Job Load.")
					End If
					' Values are read against the filter table when one was created, otherwise
					' against the job table. Each value is added to the container it reports.
					For Each ccv In CustomControlValue.Load(_LoadedJobsForEntitiesDuringLoad.Values, If(databaseFilter.WasFilterTableCreated = True, databaseFilter.FilterTableName, JOB_DATABASE_TABLE),
					                                        sqlLoadJobCommand.Connection,
					                                        sqlLoadJobCommand.Transaction, databaseFilter.CustomControlValuesToLoad)
						ccv.CustomControlValueContainer.CustomControlValues.Add(ccv)
					Next

					' After the adds above, every custom control on every loaded job is marked not
					' dirty.
					_LoadedJobsForEntitiesDuringLoad.Values.ToList.ForEach(
						Sub(j) j.EnumerateAllCustomControls(Sub(ccv) ccv.IsDirty = False)
					)

				End If

				If cancellationTokenSource IsNot Nothing AndAlso cancellationTokenSource.IsCancellationRequested Then
					Return Nothing
				End If

				' Value1 is the parent message id and Value2 the reply; the parent and reply links
				' are both set. The bag is empty when no messages were read.
				For Each jobGuid As BagOfValuesItem2(Of Guid, Message) In _MessageToAssociate
					'-- now we've loaded everything for this job we check for the parent and the replies and associate all here
					jobGuid.Value2.ParentMessage = _LoadedMessagesForEntitiesDuringLoad(jobGuid.Value1)
					_LoadedMessagesForEntitiesDuringLoad(jobGuid.Value1).Replies.Add(jobGuid.Value2)
				Next

				If cancellationTokenSource IsNot Nothing AndAlso cancellationTokenSource.IsCancellationRequested Then
					Return Nothing
				End If

				' Loop through the JobActivities that were queued to get SPs and try and get their reference
				Dim referencedServiceProviders As IEnumerable(Of Guid) = _JobActivitiesQueuedToGetASP.Select(Function(_kvp) _kvp.Value)
				Dim referencedMessageServiceProviders As IEnumerable(Of Guid) = _MessagesQueuedToGetASP.Select(Function(_kvp) _kvp.Value)
				Dim referencedSerProvKeys As List(Of Guid) = (referencedServiceProviders.Union(referencedMessageServiceProviders)).ToList

				' THEN load the ones we are referencing but do not yet have
				If referencedSerProvKeys.Any Then
					Using debugTimer As New DebugLoadTimer("Additional ServiceProviders")
						Dim additionalSerProv As BusinessEntityCollection(Of ServiceProvider) =
							ServiceProvider.Load(New ServiceProvider.ServiceProviderDatabaseFilter With {.ServiceProviderIDs = referencedSerProvKeys},
							sqlLoadJobCommand.Connection, sqlLoadJobCommand.Transaction, Nothing)

						' Add the additionally loaded SPs to the dictionary so we can assign it again later
						For Each sp As ServiceProvider In additionalSerProv
							_LoadedServiceProvidersForEntitiesDuringLoad.Add(sp.ServiceProviderID, sp)
						Next
						' The count is the size of the whole provider dictionary after the
						' additions, not just the providers loaded here.
						debugTimer.LoadedRecords = _LoadedServiceProvidersForEntitiesDuringLoad.Count
					End Using
				End If

				For Each kvpJaIdSpId As KeyValuePair(Of JobActivity, Guid) In _JobActivitiesQueuedToGetASP
					' The ServiceProvider property is passed ByRef, so VB copies the result back.
					' A provider id that is still not found sets the property to Nothing.
					_LoadedServiceProvidersForEntitiesDuringLoad.TryGetValue(kvpJaIdSpId.Value, kvpJaIdSpId.Key.ServiceProvider)
				Next kvpJaIdSpId

				For Each kvpMsgIdSpId As KeyValuePair(Of Message, Guid) In _MessagesQueuedToGetASP
					_LoadedServiceProvidersForEntitiesDuringLoad.TryGetValue(kvpMsgIdSpId.Value, kvpMsgIdSpId.Key.ServiceProvider)
				Next kvpMsgIdSpId

				If cancellationTokenSource IsNot Nothing AndAlso cancellationTokenSource.IsCancellationRequested Then
					Return Nothing
				End If

				debugStopwatch.Start()
				' Runs last, once every related entity, link and value is attached to each job.
				For Each loadedJob In _LoadedJobsForEntitiesDuringLoad
					loadedJob.Value.EndLoadEntity()
				Next loadedJob
				debugStopwatch.Reset()

				overallStopwatch.Stop()

			Finally ' **** TRY END - manage cancel
				' The Finally block runs on success, on cancellation and on exceptions. The
				' clearing is started on another task, so the caller does not wait for it, and it
				' empties only the lookup dictionaries, not the returned jobs.
				System.Threading.Tasks.Task.Factory.StartNew(Sub() ClearReleventDictionaries(_LoadedServicesForEntitiesDuringLoad, _LoadedServiceQuestionsForEntitiesDuringLoad, _LoadedServiceProvidersForEntitiesDuringLoad, _LoadedClientsForEntitiesDuringLoad, _LoadedJobsForEntitiesDuringLoad, _LoadedJobActivitiesForEntitiesDuringLoad, _LoadedJobVariationsForEntitiesDuringLoad, _LoadedMessagesForEntitiesDuringLoad))
			End Try

			' Reached only when the Try block ran to its end without returning Nothing.
			coll = entitiesCreatedDuringLoad
		End Using
		Return coll
	End Function

	''' <summary>
	''' Empties the lookups that a load built for itself, once it is done with them. The user index
	''' belongs to User.AllUsers and is not passed in. A lookup that was not built is skipped.
	''' </summary>
	Private Shared Sub ClearReleventDictionaries(ParamArray dictionaries As IDictionary())
		' The generic dictionaries arrive through the non-generic IDictionary interface they
		' implement, so one loop handles every key and value type.
		For Each dictionary In dictionaries
			dictionary?.Clear()
		Next
	End Sub
End Class
