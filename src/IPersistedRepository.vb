''' <summary>
''' Disposable repository for savable entities, offering listing, insertion, deletion and a Save
''' call.
''' </summary>
Public Interface IPersistedRepository(Of TEntity As OnSiteBusinessEntityBaseWithSavePattern)
       Inherits IDisposable

	Function GetEntities() As IEnumerable(Of TEntity)

	Sub InsertEntity(entity As TEntity)

	Sub DeleteEntity(entity As TEntity)

	Sub Save()

End Interface
