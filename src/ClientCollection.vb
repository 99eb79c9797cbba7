' Typed collection holding Client business entities, using the shared base collection.
Imports FenvoRix.Foundation

Public Class ClientCollection
  Inherits BusinessEntityCollection(Of Client)

End Class
