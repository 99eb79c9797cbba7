' Stand-in for FenvoRix.Foundation (the maker's framework, which can't be had): Pending (REST) AddDescriptor overload for a closure lambda, until the SQL part adds it to DataHelperModule; the SQL owner replaces and deletes this file.
Imports System.Data.SqlClient
Imports System.Linq.Expressions
Imports System.Runtime.CompilerServices

Namespace FenvoRix.Foundation

    Public Module PendingDataHelperExtensions

        ''' <summary>Adds the parameter for the property a lambda names on a captured object: <c>Parameters.AddDescriptor(Function() filter.StoredFilterID)</c>.</summary>
        <Extension>
        Public Function AddDescriptor(Of TProperty)(parameters As SqlParameterCollection, propertyLambda As Expression(Of Func(Of TProperty))) As SqlParameter
            Return parameters.AddDescriptor(BusinessEntityPropertyDescriptor.GetPropertyDescriptor(propertyLambda))
        End Function

    End Module

End Namespace
