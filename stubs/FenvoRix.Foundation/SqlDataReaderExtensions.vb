' Stand-in for FenvoRix.Foundation (the maker's framework, which can't be had): data-record helpers that read a column by descriptor, with a value for NULL or as Nullable.
Imports System.Runtime.CompilerServices

Namespace FenvoRix.Foundation

    ''' <summary>
    ''' Reads columns of a data record by descriptor, with a value for NULL, or as Nullable.
    ''' </summary>
    Public Module DataReaderExtensions

        ''' <summary>The ordinal of the descriptor's database column.</summary>
        <Extension>
        Public Function GetOrdinal(record As IDataRecord, propertyDescriptor As BusinessEntityPropertyDescriptor) As Integer
            Return record.GetOrdinal(propertyDescriptor.DatabaseColumnName)
        End Function

        <Extension>
        Public Function GetString(record As IDataRecord, ordinal As Integer, valueIfNull As String) As String
            Return If(record.IsDBNull(ordinal), valueIfNull, record.GetString(ordinal))
        End Function

        <Extension>
        Public Function GetGuid(record As IDataRecord, ordinal As Integer, valueIfNull As Guid) As Guid
            Return If(record.IsDBNull(ordinal), valueIfNull, record.GetGuid(ordinal))
        End Function

        <Extension>
        Public Function GetInt32(record As IDataRecord, ordinal As Integer, valueIfNull As Integer) As Integer
            Return If(record.IsDBNull(ordinal), valueIfNull, record.GetInt32(ordinal))
        End Function

        <Extension>
        Public Function GetBoolean(record As IDataRecord, ordinal As Integer, valueIfNull As Boolean) As Boolean
            Return If(record.IsDBNull(ordinal), valueIfNull, record.GetBoolean(ordinal))
        End Function

        <Extension>
        Public Function GetDateTime(record As IDataRecord, ordinal As Integer, valueIfNull As Date) As Date
            Return If(record.IsDBNull(ordinal), valueIfNull, record.GetDateTime(ordinal))
        End Function

        <Extension>
        Public Function GetNullableString(record As IDataRecord, ordinal As Integer, Optional valueIfNull As String = Nothing) As String
            Return record.GetString(ordinal, valueIfNull)
        End Function

        <Extension>
        Public Function GetNullableInt32(record As IDataRecord, ordinal As Integer) As Integer?
            Return If(record.IsDBNull(ordinal), New Integer?, record.GetInt32(ordinal))
        End Function

        <Extension>
        Public Function GetNullableBoolean(record As IDataRecord, ordinal As Integer) As Boolean?
            Return If(record.IsDBNull(ordinal), New Boolean?, record.GetBoolean(ordinal))
        End Function

        <Extension>
        Public Function GetNullableDateTime(record As IDataRecord, ordinal As Integer) As Date?
            Return If(record.IsDBNull(ordinal), New Date?, record.GetDateTime(ordinal))
        End Function

        <Extension>
        Public Function GetNullableGuid(record As IDataRecord, ordinal As Integer) As Guid?
            Return If(record.IsDBNull(ordinal), New Guid?, record.GetGuid(ordinal))
        End Function

    End Module

End Namespace
