' Exposes settings that are read from numbered codes within numbered domains held in the database.
' Most properties go through GetCode, and a few read a domain directly. GetCode and GetDomain
' share lazily created static caches that any thread may build; InvalidatePersistedData drops them
' so they are rebuilt on the next read. While the current connection is not initialised, both
' methods instead serve in-memory dummy domains and codes from separate caches, so settings can be
' read before a database is configured.
Imports System.Linq.Expressions
Imports System.Collections.Concurrent
Imports System.Collections.ObjectModel
Imports System.Threading
Imports FenvoRix.Foundation
Imports System.Data.SqlClient

Partial Public MustInherit Class OnSiteBusinessEntityBase
    Inherits BusinessEntityBase

    Public Class OnSiteBusinessEntityBaseOptions
        Inherits BusinessEntityBaseOptions

#Region "Options"

        Protected Friend Sub New()
        End Sub

        Public ReadOnly Property OnSiteServiceConnectionString As String
            Get
                ' Reads Field1 of code 1 in the OnSiteServiceOptions domain, and the next property
                ' reads Integer1 of code 2 in the same domain.
                Return GetCode(DomainEnum.OnSiteServiceOptions, 1).Field1
            End Get
        End Property

        Public ReadOnly Property EnabledOnSiteServiceComponents As OnSiteServiceComponentsEnum
            Get
                ' A missing Integer1 becomes 0 through GetValueOrDefault before the cast to the
                ' flags enum.
                Return CType(GetCode(DomainEnum.OnSiteServiceOptions, 2).Integer1.GetValueOrDefault(), OnSiteServiceComponentsEnum)
            End Get
        End Property

        Public ReadOnly Property MobileApiEnabled As Boolean
            Get
                ' A missing Boolean1 reads as False.
                Return GetCode(DomainEnum.Options, OptionsDomainCodesEnum.MobleApiEnabled).Boolean1.GetValueOrDefault()
            End Get
        End Property

        Public ReadOnly Property IsExecutiveRepoterEnabled As Boolean
            Get
                ' Enabled only when Field1 equals the fixed key text exactly. String.Equals here
                ' is an ordinal, case-sensitive comparison, and a Nothing Field1 gives False.
                Return String.Equals(GetCode(DomainEnum.Options, OptionsDomainCodesEnum.ExecutiveReporterKey).Field1, "EXECUTIVE_REPORTER_KEY")
            End Get
        End Property

        Public ReadOnly Property EnabledGateways As GatewayApplicationEnum
            Get
                Return CType(GetCode(DomainEnum.Gateway, GatewayDomainCodesEnum.EnabledGateways).Integer1.GetValueOrDefault(), GatewayApplicationEnum)
            End Get
        End Property

        Public ReadOnly Property SynchronisedWithDatabuildGateway As Boolean
            Get
                ' Each Synchronised property re-reads EnabledGateways through GetCode and tests
                ' one gateway member with the Contains helper.
                Return EnabledGateways.Contains(GatewayApplicationEnum.Databuild)
            End Get
        End Property

        Public ReadOnly Property SynchronisedWithBusinessCraftGateway As Boolean
            Get
                Return EnabledGateways.Contains(GatewayApplicationEnum.BusinessCraft)
            End Get
        End Property

        Public ReadOnly Property SynchronisedWithSapEcmZaldatecGateway As Boolean
            Get
                Return EnabledGateways.Contains(GatewayApplicationEnum.SapEcmZaldatec)
            End Get
        End Property

        Public ReadOnly Property SynchronisedWithClientPortalGateway As Boolean
            Get
                Return EnabledGateways.Contains(GatewayApplicationEnum.ClientPortal)
            End Get
        End Property

        Public ReadOnly Property SynchronisedWithHalcyonMaximizerGateway As Boolean
            Get
                Return EnabledGateways.Contains(GatewayApplicationEnum.HalcyonMaximizer)
            End Get
        End Property

        Public ReadOnly Property SynchronisedWithAchieveZoho As Boolean
            Get
                Return EnabledGateways.Contains(GatewayApplicationEnum.AchieveZoho)
            End Get
        End Property

        Public ReadOnly Property DocumentImporterGatewayEnabled As Boolean
            Get
                Return GetCode(DomainEnum.Gateway, GatewayDomainCodesEnum.DocumentImporterGateway).Boolean1.GetValueOrDefault()
            End Get
        End Property

        Public ReadOnly Property EmailValidationRule As EmailValidationRuleEnum
            Get
                Return CType(GetCode(DomainEnum.Options, OptionsDomainCodesEnum.EmailValidationRule).Integer1.GetValueOrDefault(), EmailValidationRuleEnum)
            End Get
        End Property

        Public ReadOnly Property DataGridViewRowTransactionPrimaryColor As Drawing.Color
            Get
                ' The six grid colours come in pairs, Colour1 and Colour2, from three codes in the
                ' DataGridViewRowFormat domain, and each code is fetched through the code cache.
                Return DataGridViewRowTransactionFormatCode.Colour1
            End Get
        End Property

        Public ReadOnly Property DataGridViewRowTransactionSecondaryColor As Drawing.Color
            Get
                Return DataGridViewRowTransactionFormatCode.Colour2
            End Get
        End Property

        Public ReadOnly Property DataGridViewRowSelectionPrimaryColor As Drawing.Color
            Get
                Return DatagridViewRowSelectionFormatCode.Colour1
            End Get
        End Property

        Public ReadOnly Property DataGridViewRowSelectionSecondaryColor As Drawing.Color
            Get
                Return DatagridViewRowSelectionFormatCode.Colour2
            End Get
        End Property

        Public ReadOnly Property DataGridViewRowReportPrimaryColor As Drawing.Color
            Get
                Return DatagridViewRowReportFormatCode.Colour1
            End Get
        End Property

        Public ReadOnly Property DataGridViewRowReportSecondaryColor As Drawing.Color
            Get
                Return DatagridViewRowReportFormatCode.Colour2
            End Get
        End Property

        Public ReadOnly Property DisplayClientCode As Boolean
            Get
                Return ClientCodeEnabled.Boolean1.GetValueOrDefault()
            End Get
        End Property

        Public ReadOnly Property IsUpgradePendingModeEnabled As Boolean
            Get
                ' The upgrade properties index the Options domain directly by code 2 rather than
                ' going through GetCode, so they do not use the per-code cache.
                Return GetDomain(DomainEnum.Options)(2).Boolean1.GetValueOrDefault()
            End Get
        End Property

        Public ReadOnly Property GetLastUpgradeTime As Date
            Get
                ' ToLocalTime converts from UTC. A Date whose Kind is Unspecified is treated as
                ' UTC, and one whose Kind is Local is returned unchanged.
                Return GetDomain(DomainEnum.Options)(2).Date1.ToLocalTime()
            End Get
        End Property

        Public ReadOnly Property GetUpgradePendingDateTime As Date
            Get
                Return GetDomain(DomainEnum.Options)(2).Date2.ToLocalTime()
            End Get
        End Property

        Public ReadOnly Property IsOnSiteInUpgradePendingMode As Boolean
            Get
                ' Boolean2 counts only while Boolean1 is set. For example, Boolean1 False with
                ' Boolean2 True still gives False.
                If IsUpgradePendingModeEnabled Then
                    Return GetDomain(DomainEnum.Options)(2).Boolean2.GetValueOrDefault()
                Else
                    Return False
                End If
            End Get
        End Property

#End Region 'Options

#Region "Codes"

        Private ReadOnly Property DataGridViewRowTransactionFormatCode As Code
            Get
                Return GetCode(DomainEnum.DataGridViewRowFormat, DataGridViewRowFormatDomainCodesEnum.Transaction)
            End Get
        End Property

        Private ReadOnly Property DatagridViewRowSelectionFormatCode As Code
            Get
                Return GetCode(DomainEnum.DataGridViewRowFormat, DataGridViewRowFormatDomainCodesEnum.Selection)
            End Get
        End Property

        Private ReadOnly Property DatagridViewRowReportFormatCode As Code
            Get
                Return GetCode(DomainEnum.DataGridViewRowFormat, DataGridViewRowFormatDomainCodesEnum.Report)
            End Get
        End Property

        Private ReadOnly Property ClientCodeEnabled As Code
            Get
                Return GetCode(DomainEnum.Options, OptionsDomainCodesEnum.ClientCodeEnabled)
            End Get
        End Property

#End Region ' Codes

#Region "Cache"

        ''' <summary>
        ''' Both caches start as Nothing and are built on first use. They are shared by every
        ''' instance because the fields are Shared.
        ''' </summary>
        Private Shared s_DomainCache As DomainCollection
        Private Shared s_CodeCache As ConcurrentDictionary(Of CodeCacheKey, Code)

        ''' <summary>
        ''' Clearing the references makes the next GetCode or GetDomain build fresh caches. The
        ''' dummy caches kept in the Static locals are not cleared here.
        ''' </summary>
        Public Overrides Sub InvalidatePersistedData()
            s_DomainCache = Nothing
            s_CodeCache = Nothing
            MyBase.InvalidatePersistedData()
        End Sub

        Public Shared Shadows Function GetCode(ByVal domainNumber As DomainEnum, ByVal codeNumber As Integer) As Code
            If Not Connectivity.GetConnection.IsInitialised Then
                'Avoid exception during default(TCode) object initialisation
                Return GetDummyCode(domainNumber, codeNumber)
            End If

            Dim cachedCode As Code = Nothing
            Dim cacheKey As New CodeCacheKey
            With cacheKey
                .DomainNumber = domainNumber
                .CodeNumber = codeNumber
            End With

            ' The field is read once into a local so that a concurrent InvalidatePersistedData
            ' cannot set it to Nothing partway through this call.
            Dim codeCache As ConcurrentDictionary(Of CodeCacheKey, Code) = s_CodeCache
            If codeCache Is Nothing Then
                Dim newCodeCache As New ConcurrentDictionary(Of CodeCacheKey, Code)
                ' CompareExchange installs the new dictionary only if the field is still Nothing.
                ' If another thread has already installed one, its dictionary is returned and
                ' used, so every thread shares the same cache.
                codeCache = If(Interlocked.CompareExchange(s_CodeCache, newCodeCache, Nothing), newCodeCache)
            End If

            If codeCache.TryGetValue(cacheKey, cachedCode) Then
                Return cachedCode
            Else
                ' On a miss the code is read from the domain. If another thread has already added
                ' the same key, TryAdd keeps that entry and this call returns the value it read
                ' itself.
                cachedCode = GetDomain(domainNumber)(codeNumber)
                codeCache.TryAdd(cacheKey, cachedCode)
                Return cachedCode
            End If
        End Function

        ''' <summary>
        ''' As a structure, two keys with the same domain and code number are equal under the
        ''' default value-type equality, so they hit the same dictionary entry.
        ''' </summary>
        Private Structure CodeCacheKey
            Public Property DomainNumber As DomainEnum
            Public Property CodeNumber As Integer
        End Structure

        Protected Shared Shadows Function GetDomain(ByVal domainNumber As DomainEnum) As Domain
            If Not Connectivity.GetConnection.IsInitialised Then
                'Avoid exception during default(TCode) object initialisation
                Return GetDummyDomain(domainNumber)
            End If

            ' The same lazy install-once pattern as the code cache, using a snapshot of the shared
            ' domain collection.
            Dim domainCache As DomainCollection = s_DomainCache
            If domainCache Is Nothing Then
                Dim newDomainCache As DomainCollection = DomainCollection.Instance()
                domainCache = If(Interlocked.CompareExchange(s_DomainCache, newDomainCache, Nothing), newDomainCache)
            End If

            Return domainCache(domainNumber)
        End Function

        ''' <summary>
        ''' Builds placeholder codes while no database connection is initialised. Each domain and
        ''' code-number pair gets a single Code instance, which is also added to its dummy domain.
        ''' </summary>
        Private Shared Function GetDummyCode(ByVal domainNumber As DomainEnum, ByVal codeNumber As Integer) As Code
            ' A Static local in a Shared method lives for the whole process. It is created with
            ' CompareExchange and is then re-read through the field, so every thread sees the
            ' dictionary that won.
            Static s_DummyCodeCache As ConcurrentDictionary(Of CodeCacheKey, Code) = Nothing
            Dim cachedCode As Code = Nothing
            Dim cacheKey As New CodeCacheKey
            With cacheKey
                .DomainNumber = domainNumber
                .CodeNumber = codeNumber
            End With

            If s_DummyCodeCache Is Nothing Then
                Interlocked.CompareExchange(s_DummyCodeCache, New ConcurrentDictionary(Of CodeCacheKey, Code), Nothing)
            End If

            If s_DummyCodeCache.TryGetValue(cacheKey, cachedCode) Then
                Return cachedCode
            Else
                Dim dummyDomain As Domain = GetDummyDomain(domainNumber)
                Dim tryAddReturn As Boolean = s_DummyCodeCache.TryAdd(cacheKey, New Code(dummyDomain, codeNumber))
                ' The value is read back from the dictionary rather than using the freshly
                ' constructed Code, so racing callers all return the same instance.
                cachedCode = s_DummyCodeCache(cacheKey)
                ' Only the caller whose TryAdd succeeded appends the code to the dummy domain, and
                ' it does so under a lock on that domain. Each code is therefore listed once, and
                ' concurrent appends cannot corrupt the collection.
                If tryAddReturn Then
                    SyncLock dummyDomain
                        DirectCast(dummyDomain, Collection(Of Code)).Add(cachedCode)
                    End SyncLock
                End If
                Return cachedCode
            End If
        End Function

        ''' <summary>
        ''' Returns one placeholder Domain per domain number. Its name is "Dummy " followed by the
        ''' enum name split into words.
        ''' </summary>
        Private Shared Function GetDummyDomain(domainNumber As DomainEnum) As Domain
            Static s_DummyDomainCache As ConcurrentDictionary(Of DomainEnum, Domain) = Nothing
            If s_DummyDomainCache Is Nothing Then
                Interlocked.CompareExchange(s_DummyDomainCache, New ConcurrentDictionary(Of DomainEnum, Domain), Nothing)
            End If

            ' Two threads may both build a Domain here, but TryAdd keeps only the first, and the
            ' indexer then returns that stored instance to everyone.
            If Not s_DummyDomainCache.ContainsKey(domainNumber) Then
                s_DummyDomainCache.TryAdd(
                    domainNumber,
                    New Domain(
                        CInt(domainNumber),
                        "Dummy " & domainNumber.ToString.ToSpaceSeperatedPascalCaseString,
                        "Dummy Domain",
                        True
                    )
                )
            End If

            Return s_DummyDomainCache(domainNumber)

        End Function

#End Region 'Cache

    End Class

End Class
