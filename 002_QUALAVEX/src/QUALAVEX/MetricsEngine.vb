Imports System.Threading
Imports EvvaLin.Interfaces.Consumers.Metrics
Imports QUALAVEX.Common
Imports QUALAVEX.Common.Metrics
Imports EvvaLin.Interfaces

Namespace QUALAVEX
''' <summary>
''' The engine keeps computer and network device policies, effective metrics, data stores and time
''' trackers in separate collections. Most of these are guarded by _lockObject.
''' </summary>
Public Class MetricsEngine
	Public Property EngineHost As IMetricsEngineHost
	Public Property ComputerId As Integer
	Public Property Logger As ILogger

	''' <summary>
	''' Logging is silently skipped when no Logger is set.
	''' </summary>
	Private Sub Debug(message As String)
		If Logger IsNot Nothing Then
			Logger.Debug(message)
		End If
	End Sub

#Region " Computer Metric Collection "

	Private _lastMetricPolicyCalculation As New DateTime(0)

	Private ReadOnly _lockObject As New Object()

	Private _calculateMetricPolicy As Boolean = False

	Private _computerMetricTemplateMap As New Dictionary(Of Guid, IMetricTemplate)
	Private _computerMetricPolicyList As New List(Of MetricPolicy)

	Private Sub CopyInComputerMetricPolicyList(templates As List(Of MetricPolicy))
		SyncLock _lockObject
			_computerMetricPolicyList.Clear()

			For Each p As MetricPolicy In templates
				_computerMetricPolicyList.Add(p)
			Next
		End SyncLock
	End Sub

	''' <summary>
	''' The returned list is separate from the engine's list, so it can be enumerated without the
	''' lock, and later additions or removals on the engine's list do not affect it.
	''' </summary>
	Public Function GetComputerMetricPolicyListClone() As List(Of MetricPolicy)
		Dim ps As New List(Of MetricPolicy)()

		SyncLock _lockObject
			For Each p As MetricPolicy In _computerMetricPolicyList
				ps.Add(p)
			Next
		End SyncLock

		Return ps
	End Function

	''' <summary>
	''' Metric policies indicate in the data model which metrics are being collected. This can be for
	''' a Computer or a Network Device
	''' </summary>
	Private _networkDeviceMetricPolicyList As New List(Of MetricPolicy)

	Private Sub CopyInNetworkDeviceMetricPolicyList(templates As List(Of MetricPolicy))
		SyncLock _lockObject
			_networkDeviceMetricPolicyList.Clear()

			' A Nothing argument leaves the list empty.
			If templates IsNot Nothing Then
				For Each p As MetricPolicy In templates
					_networkDeviceMetricPolicyList.Add(p)
				Next
			End If
		End SyncLock
	End Sub

	Public Function GetNetworkDeviceMetricPolicyListClone() As List(Of MetricPolicy)
		Dim ps As New List(Of MetricPolicy)()

		SyncLock _lockObject
			For Each p As MetricPolicy In _networkDeviceMetricPolicyList
				ps.Add(p)
			Next
		End SyncLock

		Return ps
	End Function

	''' <summary>
	''' Returns a metric template based on the supplied GUID, if it exists
	''' <example>Dim template as IMetricTemplate = GetMetricTemplate(someGuid)</example>
	''' </summary>
	''' <param name="g">GUID of a metric template</param>
	''' <returns>An IMetricTemplate object, or Nothing</returns>
	Public Function GetMetricTemplate(g As Guid) As IMetricTemplate
		' The lookup takes no lock and returns Nothing for an unknown GUID. Callers that
		' dereference the result must first make sure the template is registered.
		If _computerMetricTemplateMap.ContainsKey(g) Then
			Return _computerMetricTemplateMap(g)
		Else
			Return Nothing
		End If
	End Function

	''' <summary>
	''' Computer stores are keyed by template GUID alone, so all targets of one template share a
	''' single store.
	''' </summary>
	Private _computerDataStores As New Dictionary(Of Guid, IMetricDataStore)()
	''' <summary>
	''' The key is a KeyValuePair, which is a structure, so two keys with the same device id and
	''' GUID compare equal. Each device therefore gets its own store per template.
	''' </summary>
	Private _networkDeviceDataStores As New Dictionary(Of KeyValuePair(Of Integer, Guid), IMetricDataStore)()

	Public Function GetNetworkDataStore(deviceId As Integer, templateGuid As Guid) As IMetricDataStore
		Dim storeKey As KeyValuePair(Of Integer, Guid) = ( _
			New KeyValuePair(Of Integer, Guid)(deviceId, templateGuid))

		' A missing store is created empty on first request, so callers always receive a store.
		SyncLock _lockObject
			If _networkDeviceDataStores.ContainsKey(storeKey) = False Then
				_networkDeviceDataStores.Add(storeKey, New MetricDataStore())
			End If

			Return _networkDeviceDataStores(storeKey)
		End SyncLock
	End Function

	Public Function GetComputerDataStore(templateGuid As Guid) As IMetricDataStore
		SyncLock _lockObject
			If _computerDataStores.ContainsKey(templateGuid) = False Then
				_computerDataStores.Add(templateGuid, New MetricDataStore())
			End If

			Return _computerDataStores(templateGuid)
		End SyncLock
	End Function

	Public Function GetComputerDataStoreKeys() As List(Of Guid)
		Dim ks As New List(Of Guid)()
		SyncLock _lockObject
			For Each k As Guid In _computerDataStores.Keys
				ks.Add(k)
			Next
		End SyncLock

		Return ks
	End Function

	Public Function GetNetworkDeviceDataStoreKeys() As List(Of KeyValuePair(Of Integer, Guid))
		Dim ks As New List(Of KeyValuePair(Of Integer, Guid))()
		SyncLock _lockObject
			For Each k As KeyValuePair(Of Integer, Guid) In _networkDeviceDataStores.Keys
				ks.Add(k)
			Next
		End SyncLock

		Return ks
	End Function

	''' <summary>
	''' Adds a Metric Template to the engine.
	''' </summary>
	''' <param name="template">Template object which has already been completely sorted out.</param>
	Private Sub RegisterTemplate(template As IMetricTemplate)
		' The first template registered for a GUID wins; later registrations with the same GUID
		' are ignored.
		If Not _computerMetricTemplateMap.ContainsKey(template.TemplateGuid) Then
			_computerMetricTemplateMap.Add(template.TemplateGuid, template)
		End If
	End Sub

	''' <summary>
	''' Effective Metric Collection
	''' 
	''' An effective metric is an instance of collected data in the agent that is
	''' running on a Computer or Network Device. This allows this software to collect 
	''' metrics.
	''' </summary>
	Private _computerEffectiveMetrics As New List(Of EffectiveMetricPolicy)()

	''' <summary>
	''' Adds an Effective Metric object to the list. 
	''' 
	''' THREADING SAFE
	''' </summary>
	''' <param name="metric"></param>
	Private Sub AddToComputerEffectiveMetricList(metric As EffectiveMetricPolicy)
		' An existing logically equivalent entry is kept, along with its EffectiveMetricId. Only
		' its configuration is replaced, and it is marked unsynchronized so the next registration
		' sends it again. An unchanged entry keeps its synchronized state.
		SyncLock _lockObject
			For Each e As EffectiveMetricPolicy In _computerEffectiveMetrics
				If e.IsLogicallyEquivalent(metric) Then
					If e.IsConfigurationEquivalent(metric) = False Then
						e.SetConfigurationInformation(metric)
						e.IsSynchronized = False
					End If

					Return
				End If
			Next

			_computerEffectiveMetrics.Add(metric)
		End SyncLock
	End Sub

	''' <summary>
	''' Makes a clone of the computer effective metric list.
	''' 
	''' THREADING SAFE
	''' </summary>
	''' <returns></returns>
	Public Function GetComputerEffectiveMetricClone() As List(Of EffectiveMetricPolicy)
		Dim lst As New List(Of EffectiveMetricPolicy)()

		SyncLock _lockObject
			For Each e As EffectiveMetricPolicy In _computerEffectiveMetrics
				lst.Add(e)
			Next
		End SyncLock

		Return lst
	End Function

	''' <summary>
	''' Returns a single Effective Metric Policy
	''' Thread context safe
	''' </summary>
	Public Function GetComputerEffectiveMetric(id As Integer) As EffectiveMetricPolicy
		' Returns the first entry with a matching id, or Nothing when none matches.
		SyncLock _lockObject
			For Each em As EffectiveMetricPolicy In _computerEffectiveMetrics
				If em.EffectiveMetricId = id Then
					Return em
				End If
			Next
		End SyncLock

		Return Nothing
	End Function

	''' <summary>
	''' Retrieves a list of effective metrics that have not yet been synchronized
	''' to the metric policy table in the database.
	''' </summary>
	''' <returns>A list of effective metrics</returns>
	Private Function GetEffectiveMetricList() As List(Of EffectiveMetricPolicy)

		Dim emps As New List(Of EffectiveMetricPolicy)()

		SyncLock _lockObject
			For Each e As EffectiveMetricPolicy In _computerEffectiveMetrics
				If e.IsSynchronized = False Then
					emps.Add(e)
				End If
			Next
		End SyncLock

		Return emps
	End Function

#End Region

#Region " Network Device Metric Collection "

	Private _networkDeviceEffectiveMetricPolicy As New List(Of EffectiveMetricPolicy)()

	''' <summary>
	''' Adds an Effective Metric object to the list for a network device. 
	''' 
	''' THREADING SAFE
	''' </summary>
	''' <param name="metricPolicy"></param>
	Private Sub AddToNetworkDeviceEffectiveMetricList(metricPolicy As EffectiveMetricPolicy)
		SyncLock _lockObject
			For Each e As EffectiveMetricPolicy In _networkDeviceEffectiveMetricPolicy
				If e.IsLogicallyEquivalent(metricPolicy) Then
					If e.IsConfigurationEquivalent(metricPolicy) = False Then
						e.SetConfigurationInformation(metricPolicy)
						e.IsSynchronized = False
					End If

					Return
				End If
			Next

			_networkDeviceEffectiveMetricPolicy.Add(metricPolicy)
		End SyncLock
	End Sub

	''' <summary>
	''' Makes a clone of the network device effective metric list.
	''' 
	''' THREADING SAFE
	''' </summary>
	''' <returns></returns>
	Public Function GetNetworkDeviceEffectiveMetricClone() As List(Of EffectiveMetricPolicy)
		Dim lst As New List(Of EffectiveMetricPolicy)()

		SyncLock _lockObject
			For Each e As EffectiveMetricPolicy In _networkDeviceEffectiveMetricPolicy
				lst.Add(e)
			Next
		End SyncLock

		Return lst
	End Function

	''' <summary>
	''' Returns a single Network device effective metric policy
	''' Thread context safe
	''' </summary>
	Public Function GetNetworkDeviceEffectiveMetric(id As Integer) As EffectiveMetricPolicy
		SyncLock _lockObject
			For Each em As EffectiveMetricPolicy In _networkDeviceEffectiveMetricPolicy
				If em.EffectiveMetricId = id Then
					Return em
				End If
			Next
		End SyncLock

		Return Nothing
	End Function

	''' <summary>
	''' Retrieves a list of effective metrics that have not yet been synchronized
	''' to the metric policy table in the database.
	''' </summary>
	''' <returns>A list of effective metrics</returns>
	Private Function GetNetworkDeviceEffectiveMetricList() As List(Of EffectiveMetricPolicy)
		Dim emps As New List(Of EffectiveMetricPolicy)

		SyncLock _lockObject
			For Each e As EffectiveMetricPolicy In _networkDeviceEffectiveMetricPolicy
				If e.IsSynchronized = False Then
					emps.Add(e)
				End If
			Next
		End SyncLock

		Return emps
	End Function

#End Region

#Region " Create Effective Metrics From Static Facilities "

	Private Sub SortOutUniqueEffectiveMetricList(emp As EffectiveMetricPolicy, uniqueMetrics As List(Of EffectiveMetricPolicy))
		' This merges duplicates within a single calculation pass. The first entry seen is kept
		' and later equivalent entries are folded into it through MergePolicy.
		For Each em As EffectiveMetricPolicy In uniqueMetrics
			If em.IsLogicallyEquivalent(emp) Then
				Debug(String.Format(Tokens.Metrics.SortingOutLogicallyEquivalentEffectiveMetrics))
				Debug(String.Format(Tokens.Metrics.SampleRateCSAndId, em.SampleIntervalInSeconds, em.SampleIntervalId))
				Debug(String.Format(Tokens.Metrics.SampleRateAgainstId, emp.SampleIntervalInSeconds, emp.SampleIntervalId))
				em.MergePolicy(emp)
				Return
			End If
		Next
		uniqueMetrics.Add(emp)
	End Sub

#End Region

#Region " Calculation of Effective Metrics "

	''' <summary>
	''' This gets called every 24 hours and is responsible for looking through all the 
	''' installed metric templates and calculating out the metrics we need.  If the
	''' metrics change, we need to mark them as unsynchronized, which will force
	''' the system to recreate the metric with the server.
	''' </summary>
	Public Sub CalculateNetworkDeviceEffectiveMetrics()
		'' Get a list of metrics for network devices
		Dim metricList As List(Of MetricPolicy) = EngineHost.GetAllNetworkDeviceMetricPolicies()

		Dim template As IMetricTemplate
		Dim emp As EffectiveMetricPolicy
		Dim uniqueMetrics As New List(Of EffectiveMetricPolicy)()

		' A Nothing result leaves the stored policy list and the effective metrics unchanged.
		If metricList Is Nothing Then Return

		CopyInNetworkDeviceMetricPolicyList(metricList)

		''' <summary>
		''' Go through the list of metrics.  If these metrics are for our local device,
		''' then we need to examine them and see what arrays and instances we need to
		''' create
		''' </summary>
		For Each mp As MetricPolicy In metricList
			' A failure on one policy drops only that policy's entries for this pass; the
			' remaining policies are still processed.
			Try
				' Policies whose template GUID is not registered are skipped silently.
				' InitializeMetricsEngine must run before a calculation, or every policy is
				' skipped.
				If _computerMetricTemplateMap.ContainsKey(mp.TemplateGuid) Then

					'' Look and see if we have a template with that GUID
					template = _computerMetricTemplateMap(mp.TemplateGuid)

					Select Case template.TargetType

						Case IMetricTemplate.TemplateTargetTypes.Computer

							' On this path a Computer-type template always uses the system
							' computer target key.
							emp = EffectiveMetricPolicy.CreateFromMetricPolicy(mp, Tokens.Common.SystemComputerTargetKey)
							SortOutUniqueEffectiveMetricList(emp, uniqueMetrics)

						Case IMetricTemplate.TemplateTargetTypes.ComputerArraySet

							Dim dgic As List(Of IDataGatherInstruction) = template.GetPreArrayEnumerationInstructions()
							Dim dataValues As Dictionary(Of String, Object)

							' The pre-enumeration step is optional. When a template has none,
							' GetArrayEnumerationInstructions receives Nothing.
							If dgic IsNot Nothing Then
								dataValues = EngineHost.GetNetworkInformation(mp.TargetId, dgic)
							Else
								dataValues = Nothing
							End If

							dgic = template.GetArrayEnumerationInstructions(dataValues)

							' When the template returns no enumeration instructions, this policy
							' yields no effective metrics.
							If dgic IsNot Nothing Then
								dataValues = EngineHost.GetNetworkInformation(mp.TargetId, dgic)
								Dim keys As List(Of String) = template.ConvertArrayEnumerationToTargetKeys(mp.ConfigurationMetdata, dataValues)
								For Each s As String In keys
									emp = EffectiveMetricPolicy.CreateFromMetricPolicy(mp, s)
									SortOutUniqueEffectiveMetricList(emp, uniqueMetrics)
								Next
							End If

					End Select
				End If
			Catch ex As Exception

			End Try
		Next

		''' <summary>
		''' Cautious here; I avoid using a payload update because what ends up
		''' happening is that somebody is making a policy change, but these metrics aren't
		''' collecting information.  Timing is the issue, we want to avoid that as much
		''' as possible and instead rely on our timer to clock out metrics updates.
		''' </summary>

		For Each e As EffectiveMetricPolicy In uniqueMetrics
			AddToNetworkDeviceEffectiveMetricList(e)
		Next

		' This collects every entry that is still unsynchronized, including entries from earlier
		' passes that were not yet marked synchronized, so these are sent again.
		uniqueMetrics = GetNetworkDeviceEffectiveMetricList()

		If (uniqueMetrics.Count > 0) Then
			EngineHost.RegisterEffectiveMetricPolicies(uniqueMetrics)
		End If

	End Sub

	''' <summary>
	''' This gets called every 24 hours and is responsible for looking through all the 
	''' installed metric templates and calculating out the metrics we need.  If the
	''' metrics change, we need to mark them as unsynchronized, which will force
	''' the system to recreate the metric with the server.
	''' </summary>
	Public Sub CalculateComputerMetricPolicies()
		'' Get a list of metrics for the computer
		Dim metricList As List(Of MetricPolicy) = EngineHost.GetAllComputerDeviceMetricPolicies()

		Dim template As IMetricTemplate
		Dim emp As EffectiveMetricPolicy
		Dim uniqueMetrics As New List(Of EffectiveMetricPolicy)()

		' A Nothing result leaves the stored policy list and the effective metrics unchanged.
		If metricList Is Nothing Then Return

		CopyInComputerMetricPolicyList(metricList)

		''' <summary>
		''' Go through the list of metrics.  If these metrics are for our local device,
		''' then we need to examine them and see what arrays and instances we need to
		''' create
		''' </summary>
		For Each mp As MetricPolicy In metricList
			Try
				If _computerMetricTemplateMap.ContainsKey(mp.TemplateGuid) Then

					'' Look and see if we have a template with that GUID
					template = _computerMetricTemplateMap(mp.TemplateGuid)

					Select Case template.TargetType
						Case IMetricTemplate.TemplateTargetTypes.Computer

							Dim targetKey As String

							If template.IsKeyAutoGenerated Then
								targetKey = Tokens.Common.SystemComputerTargetKey
							Else
								targetKey = mp.TargetKey
							End If

							emp = EffectiveMetricPolicy.CreateFromMetricPolicy(mp, targetKey)
							SortOutUniqueEffectiveMetricList(emp, uniqueMetrics)

						Case IMetricTemplate.TemplateTargetTypes.ComputerArraySet

							Dim dgic As List(Of IDataGatherInstruction) = template.GetPreArrayEnumerationInstructions()
							Dim dataValues As Dictionary(Of String, Object)

							If dgic IsNot Nothing Then
								dataValues = EngineHost.GetComputerInformation(dgic)
							Else
								dataValues = Nothing
							End If

							dgic = template.GetArrayEnumerationInstructions(dataValues)

							If dgic IsNot Nothing Then
								dataValues = EngineHost.GetComputerInformation(dgic)
								Dim keys As List(Of String)
								keys = template.ConvertArrayEnumerationToTargetKeys(mp.ConfigurationMetdata, dataValues)

								For Each s As String In keys
									Debug(Tokens.Metrics.CreateComputerArraySetItemForTarget & s)
									emp = EffectiveMetricPolicy.CreateFromMetricPolicy(mp, s)
									SortOutUniqueEffectiveMetricList(emp, uniqueMetrics)
								Next
							End If
					End Select
				End If
			Catch ex As Exception

			End Try
		Next

		''' <summary>
		''' Cautious here; I avoid using a payload update because what ends up
		''' happening is that somebody is making a policy change, but these metrics aren't
		''' collecting information.  Timing is the issue, we want to avoid that as much
		''' as possible and instead rely on our timer to clock out metrics updates.
		''' </summary>

		For Each e As EffectiveMetricPolicy In uniqueMetrics
			AddToComputerEffectiveMetricList(e)
		Next

		' This collects every entry that is still unsynchronized, including entries from earlier
		' passes that were not yet marked synchronized, so these are sent again.
		uniqueMetrics = GetEffectiveMetricList()

		If (uniqueMetrics.Count > 0) Then
			EngineHost.RegisterEffectiveMetricPolicies(uniqueMetrics)
		End If
	End Sub

#End Region

#Region " Policy Arbitration "

	Private _effectiveComputerMetricPolicyDelivery As New Dictionary(Of Integer, MetricTimeTracking)()

	''' <summary>
	'''  Checks to see if an Effective Metric is currently enqueued, if yes, fetch it, if not
	'''  create it and return it.
	''' </summary>
	''' <param name="effectiveMetricPolicyId"></param>
	''' <returns></returns>
	Public Function GetComputerTimeTracker(effectiveMetricPolicyId As Integer) As MetricTimeTracking
		If _effectiveComputerMetricPolicyDelivery.ContainsKey(effectiveMetricPolicyId) Then
			Return _effectiveComputerMetricPolicyDelivery(effectiveMetricPolicyId)
		Else
			Dim t As New MetricTimeTracking()
			' If Add throws, the exception is swallowed and the new tracker is returned without
			' being stored. Its LastCollection is then not remembered for later calls.
			Try
				_effectiveComputerMetricPolicyDelivery.Add(effectiveMetricPolicyId, t)
			Catch ex As Exception
			End Try

			Return t
		End If
	End Function

	Private _effectiveNetworkDeviceMetricPolicyDelivery As New Dictionary(Of Integer, MetricTimeTracking)()

	''' <summary>
	'''  Checks to see if an Effective Metric is currently enqueued, if yes, fetch it, if not
	'''  create it and return it.
	''' </summary>
	''' <param name="effectiveMetricPolicyId"></param>
	''' <returns></returns>
	Public Function GetNetworkDeviceTimeTracker(effectiveMetricPolicyId As Integer) As MetricTimeTracking
		If _effectiveNetworkDeviceMetricPolicyDelivery.ContainsKey(effectiveMetricPolicyId) Then
			Return _effectiveNetworkDeviceMetricPolicyDelivery(effectiveMetricPolicyId)
		Else
			Dim t As New MetricTimeTracking()

			Try
				_effectiveNetworkDeviceMetricPolicyDelivery.Add(effectiveMetricPolicyId, t)
			Catch ex As Exception
			End Try

			Return t
		End If
	End Function

	Private Function IsEffectiveMetricReadyForCollection(emp As EffectiveMetricPolicy, tracker As MetricTimeTracking, t As DateTime) As Boolean
		If emp.IsCollectionAlignedWithClock Then
			Return False
		Else
			' LastCollection is written with DateTime.UtcNow, so the local check time is converted
			' to UTC first. DateTime subtraction compares ticks only and ignores Kind.
			Dim diff As TimeSpan = t.ToUniversalTime() - tracker.LastCollection

			' The test is strictly greater. Example: with a 300 second interval and a last
			' collection at 10:00:00 UTC, 10:05:00 is not ready but 10:05:01 is. Clock-aligned
			' policies are never ready on this path.
			If diff.TotalSeconds > emp.SampleIntervalInSeconds Then
				Return True
			Else
				Return False
			End If
		End If
	End Function

	Public Function GetApplicableComputerEffectiveMetricPolicies(computerId As Integer) As List(Of EffectiveMetricPolicy)
		Dim policyList As New List(Of EffectiveMetricPolicy)()

		' The time is captured once, so every policy in the list is judged against the same
		' instant.
		Dim checkTime As DateTime = DateTime.[Now]

		SyncLock _lockObject
			For Each em As EffectiveMetricPolicy In _computerEffectiveMetrics
				If em.TargetType = IMetricTemplate.TemplateTargetTypes.Computer Then
					If em.TargetId = computerId Then
						If em.IsValidForCollection() Then
							' Looking up the tracker creates one when none exists, but nothing
							' here advances it. Calling this twice gives the same answer unless
							' time has passed.
							Dim timeTracker As MetricTimeTracking = GetComputerTimeTracker(em.EffectiveMetricId)

							If IsEffectiveMetricReadyForCollection(em, timeTracker, checkTime) Then
								policyList.Add(em)
							End If
						End If
					End If
				End If
			Next
		End SyncLock

		Return policyList
	End Function

	Public Function GetApplicableNetworkEffectiveMetricPolicies(deviceId As Integer) As List(Of EffectiveMetricPolicy)
		Dim policyList As New List(Of EffectiveMetricPolicy)()

		Dim checkTime As DateTime = DateTime.[Now]

		SyncLock _lockObject
			For Each em As EffectiveMetricPolicy In _networkDeviceEffectiveMetricPolicy
				If em.TargetType = IMetricTemplate.TemplateTargetTypes.NetworkDevice Then
					If em.TargetId = deviceId Then
						If em.IsValidForCollection() Then
							Dim timeTracker As MetricTimeTracking = GetNetworkDeviceTimeTracker(em.EffectiveMetricId)

							If IsEffectiveMetricReadyForCollection(em, timeTracker, checkTime) Then
								policyList.Add(em)
							End If
						End If
					End If
				End If
			Next
		End SyncLock

		Return policyList
	End Function

#End Region
	
#Region " Collector "

	''' <summary>
	''' Holds a date object that represents the last time
	''' data was collected for an effective metric task
	''' </summary>
	Public Class MetricTimeTracking
		''' <summary>
		''' The default of tick 0 makes a freshly created tracker due at once, so a new policy is
		''' collected on its first check.
		''' </summary>
		Public Property LastCollection As New DateTime(0)

		''' <summary>
		''' Should be called immediately after an effective metric policy task is
		''' queued for collection.
		''' </summary>
		Public Sub OnQueueForCollection()
			LastCollection = DateTime.UtcNow
		End Sub

		Public Function ShouldCollectionHappen(emp As EffectiveMetricPolicy) As Boolean
			If emp.IsCollectionAlignedWithClock Then
				Return False
			Else
				Dim diff As TimeSpan = DateTime.UtcNow - LastCollection

				' The test is greater-or-equal. Example: with a 300 second interval, a policy last
				' queued at 10:00:00 UTC is due at 10:05:00. Clock-aligned policies always return
				' False here.
				If diff.TotalSeconds >= emp.SampleIntervalInSeconds Then
					Return True
				Else
					Return False
				End If
			End If
		End Function
	End Class

	''' <summary>
	''' Given a list of different effective metric policies, collect their values and store any appropriate data
	''' </summary>
	Public Sub PerformNetworkDeviceCollections(deviceId As Integer, allEffectiveMetricPolicyList As List(Of EffectiveMetricPolicy))
		Dim template As IMetricTemplate
		Dim dataStore As IMetricDataStore

		Dim preDataGatherInstructions As New List(Of IDataGatherInstruction)()
		Dim currentDgi As List(Of IDataGatherInstruction)

		' This starts as an empty dictionary, so templates receive an empty set rather than
		' Nothing when no pre-collection instructions exist. If no periodic instructions are
		' produced, allValues still holds the pre-collection results when records are converted.
		Dim allValues As New Dictionary(Of String, Object)()

		Dim uniqueTemplateGuids As New List(Of Guid)()

		Dim metricPolicyList As New List(Of EffectiveMetricPolicy)()

		Dim computerPolicy As EffectiveMetricPolicy

		''' <summary>
		''' First we weed out metric policies that don't
		''' have the necessary templates
		''' </summary>
		For Each computerPolicy In allEffectiveMetricPolicyList
			If computerPolicy.TargetId = deviceId Then

				template = GetMetricTemplate(computerPolicy.TemplateGuid)

				If template IsNot Nothing Then
					metricPolicyList.Add(computerPolicy)

					If Not uniqueTemplateGuids.Contains(computerPolicy.TemplateGuid) Then
						uniqueTemplateGuids.Add(computerPolicy.TemplateGuid)
					End If
				Else
					Debug(String.Format(Tokens.Metrics.NWTemplatePolicy, computerPolicy.TemplateGuid))
				End If
			End If
		Next

		For Each computerPolicy In metricPolicyList
			template = GetMetricTemplate(computerPolicy.TemplateGuid)
			dataStore = GetNetworkDataStore(deviceId, computerPolicy.TemplateGuid)

			currentDgi = template.GetPreCollectionInstructions(computerPolicy.TargetKey, computerPolicy.ConfigurationMetdata, dataStore)
			If currentDgi IsNot Nothing Then
				preDataGatherInstructions.AddRange(currentDgi)
			End If
		Next

		''' <summary>
		''' Now that we've gathered all the pre-data gather instructions, grab the values and call
		''' a method to enumerate the values into another collection of data gather instructions from the template
		''' </summary>
		If preDataGatherInstructions.Count > 0 Then
			Debug(Tokens.Metrics.PreCollectInstructionsCount & preDataGatherInstructions.Count.ToString())
			' All pre-collection instructions for the device go out in one batched call. Their
			' results feed GetPeriodicCollectionInstructions for every policy.
			allValues = EngineHost.GetNetworkInformation(deviceId, preDataGatherInstructions)
		End If

		''' <summary>
		''' Clear out the old pre-data gather instructions and send in 
		''' the id and data store to collect the background information
		''' </summary>
		preDataGatherInstructions.Clear()

		For Each computerPolicy In metricPolicyList
			template = GetMetricTemplate(computerPolicy.TemplateGuid)
			Debug(String.Format(Tokens.Metrics.GenerateingMetricDataGatherInstructions, template.TemplateShortName))
			' TargetId equals deviceId because of the earlier filter, so this is the same store
			' the other loops use.
			dataStore = GetNetworkDataStore(computerPolicy.TargetId, computerPolicy.TemplateGuid)

			currentDgi = template.GetPeriodicCollectionInstructions(computerPolicy.TargetKey, computerPolicy.ConfigurationMetdata, dataStore, allValues)

			If currentDgi IsNot Nothing Then
				preDataGatherInstructions.AddRange(currentDgi)
			End If
		Next

		If preDataGatherInstructions.Count > 0 Then
			Debug(Tokens.Metrics.CollectionInstructionCount & preDataGatherInstructions.Count.ToString())

			allValues = EngineHost.GetNetworkInformation(deviceId, preDataGatherInstructions)

			Debug(String.Format(Tokens.Metrics.ValuesCollected, allValues.Count))
		Else
			Debug(String.Format(Tokens.Metrics.NoCollectionInstructions, deviceId))
		End If

		For Each computerPolicy In metricPolicyList
			template = GetMetricTemplate(computerPolicy.TemplateGuid)

			If template Is Nothing Then Continue For

			dataStore = GetNetworkDataStore(deviceId, computerPolicy.TemplateGuid)

			template.ConvertCollectedDataToRecords(computerPolicy.TargetKey, allValues, dataStore)
			EngineHost.SaveNetworkDeviceCollectedData(deviceId, computerPolicy, dataStore, template)
			template.UpdateMetricObjectModelValues(computerPolicy.TargetKey, computerPolicy.ConfigurationMetdata, dataStore)
		Next

		' Summary values are computed once per template, only after every policy's records for
		' that template have been converted.
		For Each templateGuid As Guid In uniqueTemplateGuids
			template = GetMetricTemplate(templateGuid)
			dataStore = GetNetworkDataStore(deviceId, templateGuid)
			template.UpdateMetricObjectSummaryValues(dataStore)
		Next
	End Sub

	''' <summary>
	''' Given a list of different effective metric policies, collect their values and store any appropriate data
	''' </summary>
	Public Sub PerformComputerDeviceCollections(computerId As Integer, effectiveMetricPolicyList As List(Of EffectiveMetricPolicy))
		Dim template As IMetricTemplate
		Dim dataStore As IMetricDataStore

		Dim preDataGatherInstructions As New List(Of IDataGatherInstruction)()
		Dim currentDgi As List(Of IDataGatherInstruction)

		Dim allValues As New Dictionary(Of String, Object)()

		Dim uniqueTemplateGuids As New List(Of Guid)()

		Dim metricPolicyList As New List(Of EffectiveMetricPolicy)()

		Dim computerPolicy As EffectiveMetricPolicy

		' This maps each ComputerArraySet template GUID to one policy, so
		' UpdateMetricObjectSummaryValues runs once per template even when several array items
		' share it. Computer-type templates get no summary update here.
		Dim updateComputerObjectModelList As New Dictionary(Of Guid, EffectiveMetricPolicy)()

		''' <summary>
		''' First we weed out metric policies that don't
		''' have the necessary templates
		''' </summary>
		For Each computerPolicy In effectiveMetricPolicyList
			' Only policies already registered with the server, whose template is known to this
			' engine, are collected.
			If computerPolicy.IsSynchronized Then
				template = GetMetricTemplate(computerPolicy.TemplateGuid)

				If template IsNot Nothing Then
					metricPolicyList.Add(computerPolicy)
				End If
			End If
		Next

		''' <summary>
		''' We reassign to the new list of effective policies.  This gives the the work
		''' list some flexibility going forward if we want to make other modifications
		''' to the chosen policies (e.g. the weed out duplicate templates across targets)
		''' </summary>
		effectiveMetricPolicyList = metricPolicyList

		For Each computerPolicy In effectiveMetricPolicyList
			template = GetMetricTemplate(computerPolicy.TemplateGuid)

			If Not uniqueTemplateGuids.Contains(computerPolicy.TemplateGuid) Then
				uniqueTemplateGuids.Add(computerPolicy.TemplateGuid)
			End If

			dataStore = GetComputerDataStore(computerPolicy.TemplateGuid)

			currentDgi = template.GetPreCollectionInstructions(computerPolicy.TargetKey, computerPolicy.ConfigurationMetdata, dataStore)

			If currentDgi IsNot Nothing Then
				preDataGatherInstructions.AddRange(currentDgi)
			End If
		Next

		''' <summary>
		''' Now that we've gathered all the pre-data gather instructions, grab the values and call
		''' a method to enumerate the values into another collection of data gather instructions from the template
		''' </summary>
		If preDataGatherInstructions.Count > 0 Then
			allValues = EngineHost.GetComputerInformation(preDataGatherInstructions)
		End If

		''' <summary>
		''' Clear out the old pre-data gather instructions and send in 
		''' the id and data store to collect the background information
		''' </summary>
		preDataGatherInstructions.Clear()

		For Each computerPolicy In effectiveMetricPolicyList
			template = GetMetricTemplate(computerPolicy.TemplateGuid)
			dataStore = GetComputerDataStore(computerPolicy.TemplateGuid)

			currentDgi = template.GetPeriodicCollectionInstructions(computerPolicy.TargetKey, computerPolicy.ConfigurationMetdata, dataStore, allValues)

			preDataGatherInstructions.AddRange(currentDgi)
		Next

		If preDataGatherInstructions.Count > 0 Then
			allValues = EngineHost.GetComputerInformation(preDataGatherInstructions)
		End If

		For Each computerPolicy In effectiveMetricPolicyList
			' A failure on one policy is logged and skips only that policy. Because the summary
			' registration comes after the save, a template gets a summary update only if at least
			' one of its policies succeeded.
			Try
				template = GetMetricTemplate(computerPolicy.TemplateGuid)
				dataStore = GetComputerDataStore(computerPolicy.TemplateGuid)

				template.ConvertCollectedDataToRecords(computerPolicy.TargetKey, allValues, dataStore)
				EngineHost.SaveComputerCollectedData(computerPolicy, dataStore, template)
				template.UpdateMetricObjectModelValues(computerPolicy.TargetKey, computerPolicy.ConfigurationMetdata, dataStore)

				'' For cases where we can have more than one effective policy for a single template, we don't
				'' want to call the summary values multiple times, so we try very hard to see that we don't
				'' call it more times than needed.
				If template.TargetType = IMetricTemplate.TemplateTargetTypes.ComputerArraySet Then
					If Not updateComputerObjectModelList.ContainsKey(computerPolicy.TemplateGuid) Then
						updateComputerObjectModelList.Add(computerPolicy.TemplateGuid, computerPolicy)
					End If
				End If

			Catch exception As Exception
				Debug(String.Format(Tokens.Exception.MetricFailure, exception.Message))
			End Try
		Next

		'' Update Data Store
		For Each mp As EffectiveMetricPolicy In updateComputerObjectModelList.Values
			dataStore = GetComputerDataStore(mp.TemplateGuid)
			template = GetMetricTemplate(mp.TemplateGuid)
			template.UpdateMetricObjectSummaryValues(dataStore)
		Next
	End Sub

#End Region

#Region " Engine Processing "

	''' <summary>
	''' Registers the metric templates known to the engine
	''' </summary>
	Public Sub InitializeMetricsEngine()
		RegisterTemplate(New QUALAVEX.Common.Metrics.Templates.ComputerTemplates.PingMetricTemplate())
		RegisterTemplate(New QUALAVEX.Common.Metrics.Templates.ComputerTemplates.DriveMetricTemplate())
		RegisterTemplate(New QUALAVEX.Common.Metrics.Templates.StandardSNMP.StandardPrinterInkLevels())
		RegisterTemplate(New QUALAVEX.Common.Metrics.Templates.ComputerTemplates.ProcessMetricTemplate())
		RegisterTemplate(New QUALAVEX.Common.Metrics.Templates.StandardSNMP.SystemInformation())
		RegisterTemplate(New QUALAVEX.Common.Metrics.Templates.StandardSNMP.StandardUpsInformationTemplate())
	End Sub

	''' <summary>
	''' Recalculates the effective metric policies every 24 hours, or sooner when a
	''' recalculation has been requested
	''' </summary>
	Private Sub CheckMetricPolicyRecalculation()
		' _lastMetricPolicyCalculation starts at tick 0, so the first call always recalculates.
		' Example: after a run at 08:00 UTC, the next one is due at 08:00 UTC the following day,
		' unless a recalculation is requested sooner.
		Dim elapsed As TimeSpan = DateTime.UtcNow - _lastMetricPolicyCalculation

		If elapsed.TotalHours >= 24 OrElse _calculateMetricPolicy Then
			' The timestamp and the request flag are reset before the calculations run. An
			' exception thrown from them therefore does not cause a retry on every tick; the next
			' attempt waits for the next 24 hour mark or a new request. Computer policies are
			' always calculated before network device policies.
			_lastMetricPolicyCalculation = DateTime.UtcNow
			_calculateMetricPolicy = False
			CalculateComputerMetricPolicies()
			CalculateNetworkDeviceEffectiveMetrics()
		End If
	End Sub

	''' <summary>
	''' Queues the effective metric policies that are due and performs their collections
	''' </summary>
	Public Sub DoMetricEngineProcessing()
		Dim queuedPolicies As New List(Of EffectiveMetricPolicy)()

		' The recalculation runs before anything is queued, so a changed policy set takes effect
		' in the same pass.
		CheckMetricPolicyRecalculation()

		' Computer policies are queued here whether or not they are synchronized.
		' PerformComputerDeviceCollections then keeps only synchronized ones with a registered
		' template, so an unsynchronized policy still has its tracker advanced but collects
		' nothing this pass.
		For Each emp As EffectiveMetricPolicy In _computerEffectiveMetrics
			Dim tracker As MetricTimeTracking = GetComputerTimeTracker(emp.EffectiveMetricId)

			If tracker.ShouldCollectionHappen(emp) Then
				queuedPolicies.Add(emp)
				' The timestamp is taken when the policy is queued, not when its collection
				' finishes. The interval is therefore measured between queueings, and a slow or
				' failed collection neither delays nor brings forward the next one.
				tracker.OnQueueForCollection()
			End If
		Next

		If queuedPolicies.Count > 0 Then
			PerformComputerDeviceCollections(ComputerId, queuedPolicies)

			For Each emp As EffectiveMetricPolicy In queuedPolicies
				GetMetricTemplate(emp.TemplateGuid)
				GetComputerDataStore(emp.TemplateGuid)
			Next
		End If

		queuedPolicies.Clear()

		For Each emp As EffectiveMetricPolicy In _networkDeviceEffectiveMetricPolicy
			If emp.IsSynchronized Then
				Dim tracker As MetricTimeTracking = GetNetworkDeviceTimeTracker(emp.EffectiveMetricId)

				If tracker.ShouldCollectionHappen(emp) Then
					queuedPolicies.Add(emp)
					tracker.OnQueueForCollection()
				End If
			End If
		Next

		If queuedPolicies.Count > 0 Then
			Dim deviceIds As New List(Of Integer)()

			For Each emp As EffectiveMetricPolicy In queuedPolicies
				If Not deviceIds.Contains(emp.TargetId) Then
					deviceIds.Add(emp.TargetId)
				End If
			Next

			' Every call gets the whole queued list. PerformNetworkDeviceCollections keeps only
			' the entries whose TargetId matches, so each device's batch holds just its own
			' policies.
			For Each deviceId As Integer In deviceIds
				Debug(Tokens.Metrics.PerformingNetworkDeviceCollections & deviceId.ToString())
				PerformNetworkDeviceCollections(deviceId, queuedPolicies)
			Next
		End If
	End Sub

#End Region
	
End Class
End Namespace
