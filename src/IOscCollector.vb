' Extends IReadonlyOscEntity with a Name property that can be read and set.
Partial Public Interface IOscCollector
    Inherits IReadonlyOscEntity

    Property Name As String

End Interface
