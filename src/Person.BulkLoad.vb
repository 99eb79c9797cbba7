' Fills five relationship collections on many Person objects at once, with one Load call per
' relationship type on the given connection and optional transaction rather than one per person.
' Each pass gives Load only the people whose collection is still Nothing. It groups the returned
' rows by their person's PersonID and attaches each group to the matching Person, found through a
' dictionary keyed on PrimaryKey. A step after each pass gives the remaining people an empty
' collection, so afterwards none of the five fields is Nothing.
Imports FenvoRix.Foundation

<ClassPermissionToken(CType(105, PermissionCodeEnum))>
<ClassPermissionToken(CType(108, PermissionCodeEnum))>
<ClassPermissionToken(CType(109, PermissionCodeEnum))>
<ClassPermissionToken(CType(113, PermissionCodeEnum))>
<ClassPermissionToken(CType(117, PermissionCodeEnum))>
<ClassPermissionToken(CType(121, PermissionCodeEnum))>
Partial Public Class Person
    Inherits Contact
    Implements IEmailRecipientContainer, IRootDocumentContainer

#Region "Bulk Load"

    ''' <summary>
    ''' sqlTrans goes unchanged to every Load call, so the reads can run inside a caller's open
    ''' transaction. It is Nothing when omitted.
    ''' </summary>
    Public Shared Sub BulkLoadAllRelationships(ByVal peopleToLoad As IEnumerable(Of Person), ByVal sqlConn As SqlClient.SqlConnection, Optional ByVal sqlTrans As SqlClient.SqlTransaction = Nothing)
        'create lookup dictionary for people of interest
        Dim peopleLookup As Dictionary(Of Guid, Person) = peopleToLoad.ToDictionary(Function(x) x.PrimaryKey) 'will fail if there are duplicate personids in the list of people

        ' Example: people A, B and C, where A's collection is already loaded, B has two rows and C
        ' has none. Load receives only B and C, and it yields one group for B holding two items. C
        ' gets no group and stays Nothing until the next statement.
        For Each grpPOR As IGrouping(Of Guid, PersonOtherRelationship) In PersonOtherRelationship.Load(peopleToLoad.Where(Function(p) p.m_PersonOtherRelationships Is Nothing), sqlConn, sqlTrans).GroupBy(Function(pr) pr.Person.PersonID)
            ' The group key comes from the relationship's Person.PersonID and is looked up against
            ' PrimaryKey, so both must hold the same Guid. A key that is not in the list raises
            ' KeyNotFoundException.
            Dim person As Person = peopleLookup(grpPOR.Key)
            person.m_PersonOtherRelationships = New BusinessEntityCollection(Of PersonOtherRelationship)
            person.m_PersonOtherRelationships.AddRange(grpPOR)
        Next
        ' This must run after the loop. Run before it, every collection would be non-Nothing and
        ' the Load call would receive no one.
        peopleToLoad.Where(Function(p) p.m_PersonOtherRelationships Is Nothing).ToList().ForEach(Sub(p) p.m_PersonOtherRelationships = New BusinessEntityCollection(Of PersonOtherRelationship))

        ' Same two-step fill as above, for person-to-person relationships.
        For Each grpPPR As IGrouping(Of Guid, PersonPersonRelationship) In PersonPersonRelationship.Load(peopleToLoad.Where(Function(p) p.m_PersonPersonRelationships Is Nothing), sqlConn, sqlTrans).GroupBy(Function(pr) pr.Person.PersonID)
            Dim person As Person = peopleLookup(grpPPR.Key)
            person.m_PersonPersonRelationships = New BusinessEntityCollection(Of PersonPersonRelationship)
            person.m_PersonPersonRelationships.AddRange(grpPPR)
        Next
        peopleToLoad.Where(Function(p) p.m_PersonPersonRelationships Is Nothing).ToList().ForEach(Sub(p) p.m_PersonPersonRelationships = New BusinessEntityCollection(Of PersonPersonRelationship))

        ' Same two-step fill, for service provider relationships.
        For Each grpPSPR As IGrouping(Of Guid, PersonServiceProviderRelationship) In PersonServiceProviderRelationship.Load(peopleToLoad.Where(Function(p) p.m_PersonServiceProviderRelationships Is Nothing), sqlConn, sqlTrans).GroupBy(Function(pr) pr.Person.PersonID)
            Dim person As Person = peopleLookup(grpPSPR.Key)
            person.m_PersonServiceProviderRelationships = New BusinessEntityCollection(Of PersonServiceProviderRelationship)
            person.m_PersonServiceProviderRelationships.AddRange(grpPSPR)
        Next
        peopleToLoad.Where(Function(p) p.m_PersonServiceProviderRelationships Is Nothing).ToList().ForEach(Sub(p) p.m_PersonServiceProviderRelationships = New BusinessEntityCollection(Of PersonServiceProviderRelationship))

        ' Same two-step fill, for job relationships.
        For Each grpPJR As IGrouping(Of Guid, PersonJobRelationship) In PersonJobRelationship.Load(peopleToLoad.Where(Function(p) p.m_PersonJobRelationships Is Nothing), sqlConn, sqlTrans).GroupBy(Function(pr) pr.Person.PersonID)
            Dim person As Person = peopleLookup(grpPJR.Key)
            person.m_PersonJobRelationships = New BusinessEntityCollection(Of PersonJobRelationship)
            person.m_PersonJobRelationships.AddRange(grpPJR)
        Next
        peopleToLoad.Where(Function(p) p.m_PersonJobRelationships Is Nothing).ToList().ForEach(Sub(p) p.m_PersonJobRelationships = New BusinessEntityCollection(Of PersonJobRelationship))

        For Each grpPCR As IGrouping(Of Guid, PersonClientRelationship) In PersonClientRelationship.Load(peopleToLoad.Where(Function(p) p.m_PersonClientRelationships Is Nothing), sqlConn, sqlTrans).GroupBy(Function(pr) pr.Person.PersonID)
            Dim person As Person = peopleLookup(grpPCR.Key)
            person.m_PersonClientRelationships = New BusinessEntityCollection(Of PersonClientRelationship)
            person.m_PersonClientRelationships.AddRange(grpPCR)
        Next
        ' After this last pass, each person in peopleToLoad holds all five collections. A later
        ' call with the same people passes every Load call an empty sequence.
        peopleToLoad.Where(Function(p) p.m_PersonClientRelationships Is Nothing).ToList().ForEach(Sub(p) p.m_PersonClientRelationships = New BusinessEntityCollection(Of PersonClientRelationship))
    End Sub

#End Region

End Class
