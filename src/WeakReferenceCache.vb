''' <summary>
''' Sorters and placeholders that are cached only weakly are stored through here, so that two
''' threads which both built one agree on the one that is kept.
''' </summary>
Friend Module WeakReferenceCache

    ''' <summary>
    ''' Stores value as the cache's target unless another thread stored one first, and returns
    ''' the one that is cached.
    ''' </summary>
    Friend Function StoreUnlessCached(Of T As Class)(cache As WeakReference, value As T) As T
        SyncLock cache
            Dim cached As T = TryCast(cache.Target, T)
            If cached IsNot Nothing Then Return cached
            cache.Target = value
            Return value
        End SyncLock
    End Function

End Module
