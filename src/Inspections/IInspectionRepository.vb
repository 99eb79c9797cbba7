' Inspection repository that adds an initialisation step taking InspectionLoadOptions.
Namespace Inspections
    Public Interface IInspectionRepository
        Inherits IPersistedRepository(Of Inspection)

        Sub InitialiseRepository(loadOptions As InspectionLoadOptions)

    End Interface

End Namespace
