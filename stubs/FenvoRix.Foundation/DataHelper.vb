' Stand-in for FenvoRix.Foundation (the maker's framework, which can't be had): data-access helpers (parameters from descriptors, SQL literals, reference rows).
Imports System.Data.SqlClient
Imports System.Runtime.CompilerServices

Namespace FenvoRix.Foundation

    Public Module DataHelperModule

        ''' <summary>The value as a database parameter takes it: Nothing becomes DBNull, an enum its number.</summary>
        Public Function ToDatabaseValue(value As Object, Optional guidEmptyAsNull As Boolean = False) As Object
            If value Is Nothing OrElse TypeOf value Is DBNull Then Return DBNull.Value
            If TypeOf value Is [Enum] Then Return Convert.ChangeType(value, [Enum].GetUnderlyingType(value.GetType()))
            If guidEmptyAsNull AndAlso TypeOf value Is Guid AndAlso DirectCast(value, Guid) = Guid.Empty Then Return DBNull.Value
            Return value
        End Function

        ''' <summary>A parameter typed from the descriptor (its SqlDbType and size when it has them).</summary>
        Public Function CreateParameter(propertyDescriptor As BusinessEntityPropertyDescriptor, parameterName As String, value As Object) As SqlParameter
            Dim parameter As New SqlParameter With {.ParameterName = parameterName}
            If propertyDescriptor IsNot Nothing AndAlso propertyDescriptor.DatabaseType.HasValue Then
                parameter.SqlDbType = propertyDescriptor.DatabaseType.Value
                If propertyDescriptor.MaxLength > 0 Then parameter.Size = propertyDescriptor.MaxLength
            End If
            parameter.Value = ToDatabaseValue(value)
            Return parameter
        End Function

        ''' <summary>A parameter named "@" + the descriptor's column unless a name is given.</summary>
        Public Function CreateNewSqlParameter(propertyDescriptor As BusinessEntityPropertyDescriptor, value As Object, Optional parameterName As String = Nothing) As SqlParameter
            Return CreateParameter(propertyDescriptor, If(String.IsNullOrEmpty(parameterName), "@" & propertyDescriptor.DatabaseColumnName, parameterName), value)
        End Function

        ''' <summary>Adds a parameter "@" + column name typed from the descriptor; the caller sets its Value.</summary>
        <Extension>
        Public Function AddDescriptor(parameters As SqlParameterCollection, propertyDescriptor As BusinessEntityPropertyDescriptor) As SqlParameter
            Return parameters.Add(CreateParameter(propertyDescriptor, "@" & propertyDescriptor.DatabaseColumnName, Nothing))
        End Function

        ''' <summary>As AddDescriptor, with the descriptor of the property the lambda reads.</summary>
        <Extension>
        Public Function AddDescriptor(Of TEntity, TProperty)(parameters As SqlParameterCollection, propertyLambda As Linq.Expressions.Expression(Of Func(Of TEntity, TProperty))) As SqlParameter
            Return parameters.AddDescriptor(BusinessEntityPropertyDescriptor.GetPropertyDescriptor(propertyLambda))
        End Function

        ''' <summary>
        ''' The value as a T-SQL literal: NULL, numbers as they are, bits as 0/1, dates as
        ''' 'yyyy-MM-ddTHH:mm:ss.fff' (read alike under any DATEFORMAT), text as N'...' and Guids
        ''' quoted, with embedded quotes doubled.
        ''' </summary>
        Public Function GetSqlValueAsString(Of T)(value As T) As String
            Return GetSqlValueAsString(CObj(value))
        End Function

        Public Function GetSqlValueAsString(value As Object) As String
            value = ToDatabaseValue(value)
            If TypeOf value Is DBNull Then Return "NULL"
            If TypeOf value Is Boolean Then Return If(CBool(value), "1", "0")
            If TypeOf value Is Date Then Return "'" & CDate(value).ToString("yyyy-MM-dd'T'HH:mm:ss.fff", Globalization.CultureInfo.InvariantCulture) & "'"
            If TypeOf value Is Byte OrElse TypeOf value Is Short OrElse TypeOf value Is Integer OrElse TypeOf value Is Long OrElse
               TypeOf value Is Decimal OrElse TypeOf value Is Double OrElse TypeOf value Is Single Then
                Return Convert.ToString(value, Globalization.CultureInfo.InvariantCulture)
            End If
            Return If(TypeOf value Is String, "N'", "'") & Convert.ToString(value, Globalization.CultureInfo.InvariantCulture).Replace("'", "''") & "'"
        End Function

        ''' <summary>The comparison most WHERE clauses use.</summary>
        Public Const OpEquals As Op = Op.Equals

        ''' <summary>The text, or DBNull for Nothing or an empty string.</summary>
        Public Function DBNullString(value As String) As Object
            If String.IsNullOrEmpty(value) Then Return DBNull.Value
            Return value
        End Function

        ''' <summary>The Guid, or DBNull for Nothing or an empty Guid.</summary>
        Public Function DBNullGuid(value As Guid?) As Object
            If Not value.HasValue OrElse value.Value = Guid.Empty Then Return DBNull.Value
            Return value.Value
        End Function

        ''' <summary>The entity's PrimaryKey for a foreign key column, or DBNull when there is no entity.</summary>
        <Extension>
        Public Function DBNullForeignKey(entity As BusinessEntityBase) As Object
            If entity Is Nothing Then Return DBNull.Value
            Dim keyed As Object = entity
            Return keyed.PrimaryKey
        End Function

        ''' <summary>The column's value, or Nothing for DBNull.</summary>
        <Extension>
        Public Function GetNullableValue(record As IDataRecord, ordinal As Integer) As Object
            If record.IsDBNull(ordinal) Then Return Nothing
            Return record.GetValue(ordinal)
        End Function

        ''' <summary>A colour as its ARGB number, or DBNull for an empty colour.</summary>
        Public Function DBNullColourAsInt32(colour As Drawing.Color) As Object
            If colour.IsEmpty Then Return DBNull.Value
            Return colour.ToArgb()
        End Function

        ''' <summary>Inserts the link row (ownerColumn, referenceColumn) into a reference table.</summary>
        Public Function SaveCreatedReference(referenceTable As String, ownerColumn As String, ownerID As Object, referenceColumn As String, referenceID As Object, sqlConn As SqlConnection, Optional sqlTrans As SqlTransaction = Nothing) As Integer
            Using sqlCmd = GetReferenceCommand("INSERT INTO " & referenceTable & " ([" & ownerColumn & "], [" & referenceColumn & "]) VALUES (@Owner, @Reference)", ownerID, referenceID)
                sqlCmd.Connection = sqlConn
                sqlCmd.Transaction = sqlTrans
                Return sqlCmd.ExecuteNonQuery()
            End Using
        End Function

        ''' <summary>Deletes the link row (ownerColumn, referenceColumn) from a reference table.</summary>
        Public Function SaveDeletedReference(referenceTable As String, ownerColumn As String, ownerID As Object, referenceColumn As String, referenceID As Object, sqlConn As SqlConnection, Optional sqlTrans As SqlTransaction = Nothing) As Integer
            Using sqlCmd = GetReferenceCommand("DELETE FROM " & referenceTable & " WHERE [" & ownerColumn & "] = @Owner AND [" & referenceColumn & "] = @Reference", ownerID, referenceID)
                sqlCmd.Connection = sqlConn
                sqlCmd.Transaction = sqlTrans
                Return sqlCmd.ExecuteNonQuery()
            End Using
        End Function

        Friend Function GetReferenceCommand(sqlText As String, ownerID As Object, referenceID As Object) As SqlCommand
            Dim sqlCmd As New SqlCommand(sqlText)
            sqlCmd.Parameters.AddWithValue("@Owner", ToDatabaseValue(ownerID))
            sqlCmd.Parameters.AddWithValue("@Reference", ToDatabaseValue(referenceID))
            Return sqlCmd
        End Function

        ''' <summary>
        ''' Reads a database value into T: DBNull gives Nothing / the default, enums come from their
        ''' number, Nullable(Of X) from X, and other types are converted.
        ''' </summary>
        Public Function FromDatabaseValue(Of T)(value As Object) As T
            Return DirectCast(FromDatabaseValue(value, GetType(T)), T)
        End Function

        Public Function FromDatabaseValue(value As Object, targetType As Type) As Object
            Dim underlying = If(Nullable.GetUnderlyingType(targetType), targetType)
            If value Is Nothing OrElse TypeOf value Is DBNull Then
                Return If(targetType.IsValueType AndAlso Nullable.GetUnderlyingType(targetType) Is Nothing, Activator.CreateInstance(targetType), Nothing)
            End If
            If underlying.IsInstanceOfType(value) Then Return value
            If underlying.IsEnum Then
                If TypeOf value Is String Then Return [Enum].Parse(underlying, CStr(value))
                Return [Enum].ToObject(underlying, value)
            End If
            If underlying Is GetType(Guid) Then Return If(TypeOf value Is Byte(), New Guid(DirectCast(value, Byte())), Guid.Parse(Convert.ToString(value)))
            If underlying Is GetType(Object) Then Return value
            Return Convert.ChangeType(value, underlying, Globalization.CultureInfo.InvariantCulture)
        End Function

    End Module

    Public Module ObjectExtensions
        ''' <summary>Returns the object itself (ends a With block or a fluent chain with its value).</summary>
        <Extension>
        Public Function GetSelf(Of T)(value As T) As T
            Return value
        End Function
    End Module

End Namespace
