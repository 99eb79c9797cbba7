''' <summary>
''' Adds to the output-format contract for an object that holds a Function and a sequenced list of
''' service references. It also says which input types the function accepts and where those
''' references are stored.
''' </summary>
Public Interface IServiceFunction
    Inherits IFunctionOutputFormat

    ReadOnly Property IServiceFunctionID As Guid

    ReadOnly Property ServiceReferenceCollection As Foundation.PersistedSequencedList(Of FunctionServiceReference)

    Property [Function] As [Function]
    Property MessageSubject As String

    Function GetValidFunctionInputTypes() As IEnumerable(Of Type)
    Function GetValidMultipleUseFunctionInputTypes() As IEnumerable(Of Type)
    Function CanChangeFunction() As Boolean
    Function GetMessageSubjectError() As String
    Function GetServiceReferenceDatabaseTableName() As String
    ''' <summary>
    ''' Together with the two methods that follow, this gives the descriptors for the primary key,
    ''' parent object ID and service ID columns of the table named by
    ''' GetServiceReferenceDatabaseTableName.
    ''' </summary>
    Function GetServiceReferenceDatabaseTablePrimaryKeyBepd() As Foundation.BusinessEntityPropertyDescriptor
    Function GetServiceReferenceDatabaseTableParentObjectIdBepd() As Foundation.BusinessEntityPropertyDescriptor
    Function GetServiceReferenceDatabaseTableServiceIdBepd() As Foundation.BusinessEntityPropertyDescriptor

End Interface
