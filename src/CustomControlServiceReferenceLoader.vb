' Caches each custom control's list of function service references, loading them all from the
' database at once and handing out one list per control. GetReferencedServices loads the cache on
' first use and fills gaps either with an empty list or by a full reload. ReloadReferences first
' saves the lists already handed out, then rebuilds the whole dictionary and swaps it in. A
' Nothing dictionary means nothing has been loaded yet, which is what AreReferencesLoaded and
' HasReferenceBeenLoaded test.
Imports System.Linq
Imports FenvoRix.Foundation

Public Class CustomControlServiceReferenceLoader

#Region "Properties"

    ''' <summary>
    ''' Nothing until the first reload; afterwards each loaded control maps to its own list, which
    ''' is empty when it references no services.
    ''' </summary>
    Private m_CustomControlServiceReferenceDictionary As Dictionary(Of CustomControl, PersistedSequencedList(Of FunctionServiceReference))

#End Region

#Region "Public Methods"


    Public Function HasReferenceBeenLoaded(ByVal customControl As CustomControl) As Boolean
        If (m_CustomControlServiceReferenceDictionary Is Nothing) Then Return False

        Return m_CustomControlServiceReferenceDictionary.ContainsKey(customControl)
    End Function

    Public Function AreReferencesLoaded() As Boolean
        Return (m_CustomControlServiceReferenceDictionary IsNot Nothing)
    End Function

    Public Function GetReferencedServices(ByVal customControl As CustomControl, Optional ByVal sqlConn As SqlClient.SqlConnection = Nothing, Optional ByVal sqlTrans As SqlClient.SqlTransaction = Nothing) As PersistedSequencedList(Of FunctionServiceReference)
        Dim serviceFunctionReferenceList As PersistedSequencedList(Of FunctionServiceReference) = Nothing

        ' The first call for any control triggers a full load, so the dictionary is populated
        ' before the lookup below.
        If (m_CustomControlServiceReferenceDictionary Is Nothing) Then
            ReloadReferences(sqlConn, sqlTrans)
        End If

        If (Not m_CustomControlServiceReferenceDictionary.TryGetValue(customControl, serviceFunctionReferenceList)) Then
            ' A control that is Clean, or whose value type is not FunctionCall, gets an empty list
            ' without a database round trip. Only a function-call control in any other persistence
            ' state forces a full reload.
            If (customControl.PersistenceState = FenvoRix.Foundation.IPersistenceState.PersistenceStateEnum.Clean) Or
               (customControl.ValueType <> CustomControl.CustomControlValueTypeEnum.FunctionCall) Then
                m_CustomControlServiceReferenceDictionary.Add(customControl, New PersistedSequencedList(Of FunctionServiceReference))
            Else
                ReloadReferences(sqlConn, sqlTrans)
            End If
            ' After a reload the control may still be absent, for example when CustomControl.Load
            ' does not return it. An empty list is registered so later calls for it find a key and
            ' do not reload again.
            If (Not m_CustomControlServiceReferenceDictionary.TryGetValue(customControl, serviceFunctionReferenceList)) Then
                serviceFunctionReferenceList = New PersistedSequencedList(Of FunctionServiceReference)
                m_CustomControlServiceReferenceDictionary.Add(customControl, serviceFunctionReferenceList)
            End If
        End If

        Return serviceFunctionReferenceList
    End Function

    Public Function ReloadReferences(Optional ByVal sqlConn As SqlClient.SqlConnection = Nothing, Optional ByVal sqlTrans As SqlClient.SqlTransaction = Nothing) As Boolean

        ' With no connection, a new one is opened for a recursive call and disposed by Using. That
        ' call's result is returned, and no transaction is used on this path.
        If (sqlConn Is Nothing) Then
            Using newConn = OnSiteBusinessEntityBase.Connectivity.GetSqlConnection
                newConn.Open()
                Return ReloadReferences(newConn, Nothing)
            End Using
        End If

        Dim nonNullControlDictionary As Dictionary(Of CustomControl, PersistedSequencedList(Of FunctionServiceReference)) = Nothing
        ' Copies the current dictionary into the local. This snapshot decides whether there is
        ' anything to save and is the comparand for the final swap.
        Threading.Interlocked.Exchange(nonNullControlDictionary, m_CustomControlServiceReferenceDictionary)
        If (nonNullControlDictionary IsNot Nothing) Then
            ' A Static local persists across calls on this instance, serializing the saves. Edits
            ' made through lists handed out earlier are written before the data is read again.
            Static syncObj As Object = New Object
            SyncLock syncObj
                m_CustomControlServiceReferenceDictionary.Values.ToList.ForEach(Sub(x)
                                                                                    OnSiteBusinessEntityBaseWithSavePattern.Save(x, sqlConn, sqlTrans)
                                                                                End Sub)
            End SyncLock
        End If

        Dim allCustomControls As List(Of CustomControl) = CustomControl.Load(sqlConn, sqlTrans)

        ' Groups all loaded references by the control they point to. Each control gets a fresh
        ' list, filled with AddRange and closed with EndLoadEntities.
        Dim updatedControlDictionary As Dictionary(Of CustomControl, PersistedSequencedList(Of FunctionServiceReference)) = FunctionServiceReference.Load(allCustomControls, Service.Load(sqlConn, sqlTrans),
                                                                                                                                                          "CustomControlService",
                                                                                                                                                          CustomControl.ServiceReferenceDatabaseTablePrimaryKeyDescriptor,
                                                                                                                                                          CustomControl.ServiceReferenceCollectionDescriptor,
                                                                                                                                                          CustomControl.CustomControlIDDescriptor,
                                                                                                                                                          sqlConn, sqlTrans, False).GroupBy(Function(fsr) fsr.ReferencedReportColumn).ToDictionary(Function(fsrg) CType(fsrg.Key, CustomControl), Function(fsrg)
                                                                                                                                                                                                                                                 Dim distinctServices As New PersistedSequencedList(Of FunctionServiceReference)
                                                                                                                                                                                                                                                 distinctServices.AddRange(fsrg)
                                                                                                                                                                                                                                                 distinctServices.EndLoadEntities()
                                                                                                                                                                                                                                                 Return distinctServices
                                                                                                                                                                                                                                             End Function)
        ' Controls with no references still get an empty list, so every control CustomControl.Load
        ' returned becomes a key and HasReferenceBeenLoaded returns True for it.
        allCustomControls.Where(Function(cc) Not (updatedControlDictionary.ContainsKey(cc))).ToList().ForEach(Sub(cc) updatedControlDictionary.Add(cc, New PersistedSequencedList(Of FunctionServiceReference)))

        ' The new dictionary replaces the field only if the field still holds the earlier
        ' snapshot. If another reload swapped in first, this result is discarded and False is
        ' returned.
        Return (Threading.Interlocked.CompareExchange(m_CustomControlServiceReferenceDictionary, updatedControlDictionary.GetSelf, nonNullControlDictionary) Is nonNullControlDictionary)
    End Function

#End Region

End Class
