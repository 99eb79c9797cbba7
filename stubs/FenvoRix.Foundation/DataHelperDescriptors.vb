' Stand-in for FenvoRix.Foundation (the maker's framework, which can't be had): the AddDescriptor overload that adds the parameter for a property a closure lambda names.
Imports System.Data.SqlClient
Imports System.Linq.Expressions
Imports System.Runtime.CompilerServices

Namespace FenvoRix.Foundation

    Public Module DataHelperDescriptors

        ''' <summary>Adds the parameter for the property a lambda names on a captured object: <c>Parameters.AddDescriptor(Function() filter.StoredFilterID)</c>.</summary>
        <Extension>
        Public Function AddDescriptor(Of TProperty)(parameters As SqlParameterCollection, propertyLambda As Expression(Of Func(Of TProperty))) As SqlParameter
            Return parameters.AddDescriptor(BusinessEntityPropertyDescriptor.GetPropertyDescriptor(propertyLambda))
        End Function

    End Module

End Namespace
