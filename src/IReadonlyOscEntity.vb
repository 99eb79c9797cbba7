''' <summary>
''' An entity that callers only read. No member is called through it; IOscCollector builds on it.
''' </summary>
Public Interface IReadonlyOscEntity

End Interface
