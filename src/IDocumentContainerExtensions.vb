Imports System.Runtime.CompilerServices
Imports System.Text
Imports FenvoRix.Foundation

<HideModuleName()> _
Public Module IDocumentContainerExtensions

    ''' <summary>
    ''' Check whether a IDocumenContainer has any documents.
    ''' </summary>
    ''' <returns></returns>
    <System.Runtime.CompilerServices.Extension()> _
    Public Function CalculateContainerHasDocuments(Of TDocumentContainer As IDocumentContainer)(thisContainer As TDocumentContainer, sqlConn As SqlClient.SqlConnection, Optional sqlTrans As SqlClient.SqlTransaction = Nothing) As Boolean
        ' The single container is wrapped in a one-element array, so the result always holds
        ' exactly one tuple and First cannot fail.
        Return CalculateIfContainersHasDocuments(Of TDocumentContainer)(New TDocumentContainer() {thisContainer}, sqlConn, sqlTrans).First().Item2
    End Function

    ''' <summary>
    ''' Loops through a set of containers, returning a bool to signify whether a container has a document.
    ''' </summary>
    ''' <param name="containers"></param>
    ''' <param name="sqlConn"></param>
    ''' <param name="sqlTrans"></param>
    ''' <param name="wholeTableQueryTolerance"></param>
    ''' <returns></returns>
    <System.Runtime.CompilerServices.Extension()> _
    Public Function CalculateIfContainersHasDocuments(Of TDocumentContainer As IDocumentContainer)(containers As IEnumerable(Of TDocumentContainer), sqlConn As SqlClient.SqlConnection, Optional sqlTrans As SqlClient.SqlTransaction = Nothing, Optional wholeTableQueryTolerance As Integer = 100) As IEnumerable(Of (TDocumentContainer, Boolean))
        ' Values above 1000 are rejected before any work. With zero or a negative value, any set
        ' of two or more containers reads the whole table.
        If wholeTableQueryTolerance > 1000 Then
            Throw New ArgumentOutOfRangeException(NameOf(wholeTableQueryTolerance), wholeTableQueryTolerance, "Query Tolerance cannot be over 1000 items due to limitations put on by SQL Server.")
        End If

        'Just return if there are no containers.
        If containers.IsNullOrEmpty() Then
            ' Empty input returns without touching the database.
            Return Enumerable.Empty(Of (TDocumentContainer, Boolean))
        End If

        'Create a list of all the container keys that have at least one document.
        Dim containerHasDocumentPks As New HashSet(Of Guid)

        'Get the SQL for all of the containers where a document exists.
        Dim firstContainer = containers.First()

        'We use tolerance here to simulate whether to use a large WHERE IN (x,x,x) or just run the whole table. When the number of elements is high, most containers are being used so just return them all. 
        Dim parameters As IEnumerable(Of SqlClient.SqlParameter) = Enumerable.Empty(Of SqlClient.SqlParameter)
        ' The key column and table names come from the first container only, so every container
        ' passed in must share them. Above the tolerance no WHERE clause is added and parameters
        ' stay empty, so every key in the table is read and then matched in memory through the
        ' hash set.
        Dim sql As New StringBuilder(256)
        sql.AppendLine("SELECT DISTINCT <ID>")
        sql.AppendLine("FROM <ReferenceTable>")

        'If there is only one container always use a = rather than an In.
        If containers.Count = 1 Then
            sql.AppendLine("WHERE <ID> = <Parameters>")
            parameters = {New SqlClient.SqlParameter("@x", SqlDbType.UniqueIdentifier) With {.Value = firstContainer.PrimaryKey}}
            sql.Replace("<Parameters>", parameters.First().ParameterName)

            'If the whole table is to be queried go with that, too.
        ElseIf containers.Count <= wholeTableQueryTolerance Then
            ' Example: three containers with the default tolerance give "WHERE key IN
            ' (@x0,@x1,@x2)", one parameter per container.
            sql.AppendLine("WHERE <ID> IN (<Parameters>)")
            parameters = containers.Select(Function(x, i) New SqlClient.SqlParameter("@x" & i.ToString(), SqlDbType.UniqueIdentifier) With {.Value = x.PrimaryKey}).ToList
            sql.Replace("<Parameters>", String.Join(",", parameters.Select(Function(x) x.ParameterName)))
        End If

        'Do each replace with the relevent template.
        sql.Replace("<ID>", firstContainer.DocumentContainerPrimaryKeyName)
        sql.Replace("<ReferenceTable>", firstContainer.DocumentReferenceTable)

        'Get results from the SQL.
        Using cmd As New SqlClient.SqlCommand(sql.ToString, sqlConn, sqlTrans)
            ' This is empty in the whole-table case.
            cmd.Parameters.AddRange(parameters.ToArray())

            'Update the hashset to store a list of containers that DO have documents.
            Using dr = cmd.ExecuteReader()
                Do While (dr.Read())
                    ' DISTINCT keeps keys unique. Keys for containers outside the set do no harm,
                    ' since the result only tests Contains. The result is a lazy Select over
                    ' containers, so containers is enumerated again whenever the result is read.
                    containerHasDocumentPks.Add(dr.GetGuid(0))
                Loop
            End Using
        End Using

        'Return a tuple of containers with the bool of whether they have a document or not.
        Return containers.Select(Function(x) (x, containerHasDocumentPks.Contains(x.PrimaryKey)))
    End Function

    ''' <summary>
    ''' A view of this container's documents, seen from <paramref name="sourceDocumentContainer"/>.
    ''' </summary>
    <System.Runtime.CompilerServices.Extension()> _
    Public Function GetSingleContainerView(thisContainer As IDocumentContainer, sourceDocumentContainer As IDocumentContainer) As DocumentContainerView
        Return DocumentContainerViewSingle.GetSingleContainerView(sourceDocumentContainer, thisContainer)
    End Function

End Module
