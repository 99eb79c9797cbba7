''' <summary>
''' Declares two contracts over Activity objects: a link between a source and a destination activity
''' that can be associated or dissociated, and a list of activities that supports reforecasting and
''' moving entries up or down.
''' </summary>
Public Interface IActivityLink
    ReadOnly Property SourceActivity As Activity

    ReadOnly Property DestinationActivity As Activity

    Sub AssociateSourceToDestination()

    Sub DisassociateSourceToDestination()

End Interface

''' <summary>
''' Out makes the collection covariant, so a collection of a derived activity type can be used where
''' one of Activity is expected.
''' </summary>
Public Interface IActivityCollection(Of Out TActivity As Activity)
    Inherits IEnumerable(Of TActivity)
    Inherits IList

    Function GetReforecastSuppressor() As Foundation.Suppressor

    Function IsReforecastSuppressed() As Boolean

    Function Reforecast() As IEnumerable(Of Workflow)

    Function MoveUp(activity As Activity) As TActivity

    Function MoveDown(activity As Activity) As TActivity

End Interface
