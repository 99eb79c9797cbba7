Imports System.Runtime.CompilerServices
Imports FenvoRix.Foundation

Public Module IServiceFunctionExtensions
    ''' <summary>
    ''' Can we add or remove a function reference to this service? Should be limited to functions that have a single parameter that is an enuerable set of a service 
    ''' </summary>
    ''' <returns></returns>
    <Extension>
    Public Function CanAddOrRemoveServiceReferences(thisIServiceFunction As IServiceFunction) As Boolean
        If thisIServiceFunction Is Nothing _
            OrElse thisIServiceFunction.Function Is Nothing Then Return False

        ' Count = 1 is checked first, so First always has an element. Only an enumerable whose
        ' elements are Activities or Services passes.
        Return thisIServiceFunction.Function.ParameterTypes.Count = 1 AndAlso
                IsServiceEnumerable(thisIServiceFunction.Function.ParameterTypes.First)
    End Function

    Private Function IsServiceEnumerable(parameterType As Type) As Boolean
        If parameterType Is Nothing Then Return False
        Return parameterType.GetInterfaces.Concat({parameterType}).Any(
            Function(t) t.IsGenericType AndAlso t.GetGenericTypeDefinition Is GetType(IEnumerable(Of )) AndAlso
                (GetType(Activity).IsAssignableFrom(t.GetGenericArguments(0)) OrElse GetType(Service).IsAssignableFrom(t.GetGenericArguments(0))))
    End Function

    ''' <summary>
    ''' Returns whether calls to this function take a string as a paramter.
    ''' </summary>
    ''' <returns></returns>
    <Extension>
    Public Function DoesFunctionCallNeedsStringInput(thisIServiceFunction As IServiceFunction) As Boolean
        ' A null Function or null ParameterTypes gives False. A null service function itself is
        ' not guarded here.
        If thisIServiceFunction.Function?.ParameterTypes Is Nothing Then Return False

        Return thisIServiceFunction.Function.ParameterTypes.Contains(GetType(String))
    End Function

    ''' <summary>
    ''' Gets Function Value for a particular input. Does NOT check for function compatibility.
    ''' </summary>
    ''' <param name="primaryInput">The input parameter that should match the ParameterType(0)</param>
    ''' <returns></returns>
    <Extension>
    Public Function GetFunctionValue(thisIServiceFunction As IServiceFunction, primaryInput As Object) As Object
        ' Failures come back as message strings in place of a value, so callers cannot tell them
        ' from a string result by type.
        If thisIServiceFunction.Function Is Nothing Then Return "No Function to call"

        'get and validate the running function
        If Not String.IsNullOrEmpty(thisIServiceFunction.GetFunctionError) Then Return "Invalid Function"

        ' Compile runs on every call, before the invoke.
        thisIServiceFunction.Function.Compile()
        Return thisIServiceFunction.Function.CalculateInvoke(thisIServiceFunction.ExtractFunctionInputs(primaryInput).ToArray)
    End Function


    ''' <summary>
    '''  Returns an error when the service references don't match the ones this function requires
    ''' </summary>
    <Extension>
    Public Function GetServiceReferenceCollectionError(thisIServiceFunction As IServiceFunction) As String
        ' A count mismatch is only an error when the function cannot take an enumerable of
        ' services. Both operands are always evaluated.
        If Not (thisIServiceFunction.ServiceReferenceCollection.Count = thisIServiceFunction.Function.GetExpectedServiceParameters.Count) And Not thisIServiceFunction.CanAddOrRemoveServiceReferences Then
            Return "Missing/Extra Services; please reset the Services."
        End If

        If thisIServiceFunction.ServiceReferenceCollection.HasErrors Then
            Return "Service Reference Collection has errors."
        End If

        Return Nothing
    End Function

    <Extension>
    Public Function GetFunctionError(thisIServiceFunction As IServiceFunction) As String
        Dim thisFunction As [Function] = thisIServiceFunction?.Function

        If thisFunction Is SystemFunction.EmptyFunction Or thisFunction Is Nothing Then Return "Must Select a Function"

        ' Both validations run before any HasErrors check. The collection's errors are read later
        ' through GetServiceReferenceCollectionError.
        thisFunction.Validate()
        thisIServiceFunction.ServiceReferenceCollection.Validate()
        If thisFunction.HasErrors Then
            Return "There is a problem with the selected Function's Structure."
        End If

        ' This checks the inputs that ExtractFunctionInputs would supply against the function's
        ' signature.
        If Not thisIServiceFunction.Function.CanCalculateInvoke(thisIServiceFunction.GetValidMultipleUseFunctionInputTypes.ToList, thisIServiceFunction.GetValidFunctionInputTypes.ToArray) Then
            Return "It is impossible to get a value the selected function from this item."
        End If

        Return thisIServiceFunction.GetServiceReferenceCollectionError
    End Function

    ''' <summary>
    ''' Resets all the services; removing any previous entries
    ''' </summary>
    <Extension>
    Public Sub ResetServices(thisIServiceFunction As IServiceFunction)
        thisIServiceFunction.ServiceReferenceCollection.Clear()

        Dim expectedServiceTypes = thisIServiceFunction.Function.GetExpectedServiceParameters

        ' This adds one blank reference per expected Activity or Service parameter. Only the count
        ' matters here, which matches the count check in GetServiceReferenceCollectionError.
        thisIServiceFunction.ServiceReferenceCollection.AddRange(expectedServiceTypes.Select(Function(t) New FunctionServiceReference(thisIServiceFunction)))
    End Sub

    <Extension>
    Private Function ExtractFunctionInputs(thisIServiceFunction As IServiceFunction, primaryInput As Object) As IEnumerable(Of Object)
        'assume that the primaryID is of type string -> future can extended to be other types
        Dim parameters = New List(Of Object) From {primaryInput}
        ' The subject is only added when it is not blank, so later arguments move up one position
        ' when it is missing.
        If Not String.IsNullOrWhiteSpace(thisIServiceFunction.MessageSubject) Then
            parameters.Add(thisIServiceFunction.MessageSubject)
        End If

        'if the object is the workflow, inject the rest of the columns
        Dim workflowObject = TryCast(primaryInput, Workflow)
        If workflowObject IsNot Nothing Then
            parameters.AddRange(workflowObject.GetExecutiveReportColumnObjects)
            parameters.AddRange(thisIServiceFunction.ServiceReferenceCollection.Select(Function(sr) sr.ReferencedService))
            ' Activities are resolved in reference Sequence order. The services on the line above
            ' keep the collection's own order.
            Dim activities = thisIServiceFunction.ServiceReferenceCollection.OrderBy(Function(sr) sr.Sequence).Select(Function(sr) sr.GetActivity(workflowObject.Activities)).ToList
            parameters.AddRange(activities)

            ' The same activities are passed twice: first each as its own argument, then the whole
            ' list as one more argument.
            parameters.Add(activities)
        End If

        Return parameters.ToList
    End Function

    <Runtime.CompilerServices.Extension()>
    Private Function GetExpectedServiceParameters(fromFunction As [Function]) As IEnumerable(Of Type)
        If fromFunction Is Nothing Then Return Enumerable.Empty(Of Type)

        ' Subclasses of Activity or Service count as well, since this uses IsAssignableFrom.
        Return fromFunction.ParameterTypes.Where(Function(pt) GetType(Activity).IsAssignableFrom(pt) Or GetType(Service).IsAssignableFrom(pt))
    End Function
End Module
