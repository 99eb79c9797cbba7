' Stand-in for FenvoRix.Foundation (the maker's framework, which can't be had): the ID-map tags of relationship descriptors, and PostalAddress.

Namespace FenvoRix.Foundation

    ''' <summary>
    ''' Names, as a type argument of a relationship descriptor, which kind of entity ID keys the
    ''' other side of the relationship (client, job, person, ...). Carries no data.
    ''' </summary>
    Public MustInherit Class BusinessEntityIdMap
    End Class

    Public NotInheritable Class ClientBusinessEntityIdMap : Inherits BusinessEntityIdMap : End Class
    Public NotInheritable Class JobBusinessEntityIdMap : Inherits BusinessEntityIdMap : End Class
    Public NotInheritable Class PersonBusinessEntityIdMap : Inherits BusinessEntityIdMap : End Class
    Public NotInheritable Class OtherBusinessEntityIdMap : Inherits BusinessEntityIdMap : End Class
    Public NotInheritable Class ContactBusinessEntityIdMap : Inherits BusinessEntityIdMap : End Class
    Public NotInheritable Class JobEnquiryBusinessEntityIdMap : Inherits BusinessEntityIdMap : End Class

    ''' <summary>An address that post can be sent to: the type a contact's settable addresses are checked as.</summary>
    Public MustInherit Class PostalAddress
        Inherits BusinessEntityBase
    End Class

End Namespace
