' Stand-in for FenvoRix.Foundation (the maker's framework, which can't be had): BusinessEntityBase.SqlLoadBuilder, the load builder that maps columns by property setters.
Imports System.Reflection

Namespace FenvoRix.Foundation

    Partial Public MustInherit Class BusinessEntityBase

        ''' <summary>The table that holds the entity's rows.</summary>
        Public Shared Function GetDatabaseTableName(businessEntity As BusinessEntityBase) As String
            Return businessEntity.DatabaseTableName
        End Function

        ''' <summary>
        ''' A load builder whose columns are given by a setter (AddMethod with its descriptor) or by
        ''' the property the setter assigns (AddProperty).
        ''' </summary>
        Public Class SqlLoadBuilder(Of TBusinessEntity As BusinessEntityBase)
            Inherits SqlLoadBuilderBase(Of TBusinessEntity)

            Public Sub New()
            End Sub

            Public Sub New(businessEntityConstructorFunction As Func(Of TBusinessEntity))
                Me.BusinessEntityConstructorFunction = businessEntityConstructorFunction
            End Sub

            ''' <summary>The connection a load uses when none is given.</summary>
            Protected Overridable ReadOnly Property SqlConnection As Data.SqlClient.SqlConnection
                Get
                    Return Nothing
                End Get
            End Property

            ''' <summary>Loads on this builder's own connection (opened and closed here when it is closed).</summary>
            Public Overloads Function Load() As List(Of TBusinessEntity)
                Dim sqlConn = SqlConnection
                Dim opened = sqlConn.State = ConnectionState.Closed
                If opened Then sqlConn.Open()
                Try
                    Return Load(sqlConn)
                Finally
                    If opened Then sqlConn.Close()
                End Try
            End Function

            Public Function AddMethod(Of V)(setter As Action(Of TBusinessEntity, V), propertyDescriptor As BusinessEntityPropertyDescriptor, Optional defaultValue As Object = Nothing) As SqlLoadBuilderColumn
                Dim column = AddColumn(Of V)(propertyDescriptor, setter)
                column.DefaultValue = defaultValue
                Return column
            End Function

            Public Function AddProperty(Of V)(setter As Action(Of TBusinessEntity, V), Optional onlyLoadOnce As Boolean = False) As SqlLoadBuilderColumn
                Dim column = AddProperty(Of V, TBusinessEntity)(setter)
                column.OnlyLoadOnce = onlyLoadOnce
                Return column
            End Function

            ''' <summary>
            ''' A collection of loaded entities to reload: a row whose key (read by the function set
            ''' with SetReloadLookupDictionaryKeyFunction) matches an entity there updates it, other
            ''' rows make new entities that are added to it.
            ''' </summary>
            Public Property ReloadBaseCollection As IEnumerable(Of TBusinessEntity)
                Get
                    Return m_ReloadBaseCollection
                End Get
                Set(value As IEnumerable(Of TBusinessEntity))
                    m_ReloadBaseCollection = value
                    ReloadPersistenceCollection = value
                End Set
            End Property
            Private m_ReloadBaseCollection As IEnumerable(Of TBusinessEntity)

            Public Sub SetReloadLookupDictionaryKeyFunction(keyFunction As Func(Of TBusinessEntity, Guid), propertyDescriptor As BusinessEntityPropertyDescriptor)
                m_ReloadKeyFunction = keyFunction
                BusinessEntityPrimaryKeyColumn = AddColumn(Of Guid)(propertyDescriptor, Sub(e, v)
                                                                                        End Sub)
            End Sub
            Private m_ReloadKeyFunction As Func(Of TBusinessEntity, Guid)

            Protected Friend Overrides Sub MapResultSet(reader As IDataReader, context As Dictionary(Of Object, Object))
                If m_ReloadKeyFunction IsNot Nothing AndAlso m_ReloadBaseCollection IsNot Nothing Then
                    BusinessEntityLookupDictionary = m_ReloadBaseCollection.ToDictionary(m_ReloadKeyFunction)
                End If
                MyBase.MapResultSet(reader, context)
            End Sub

            ''' <summary>The column is the one of the property that the setter assigns (read from the setter's body).</summary>
            Public Function AddProperty(Of V, TE As TBusinessEntity)(setter As Action(Of TE, V)) As SqlLoadBuilderColumn
                Return AddTypedColumn(Of TE, V)(GetAssignedProperty(GetType(TE), setter.Method), setter)
            End Function

            ''' <summary>The descriptor of the last property setter that the method calls on the entity type.</summary>
            Private Shared Function GetAssignedProperty(entityType As Type, method As MethodInfo) As BusinessEntityPropertyDescriptor
                Dim il = method.GetMethodBody().GetILAsByteArray()
                Dim propertyName As String = Nothing
                For i = 0 To il.Length - 5
                    ' call (0x28) and callvirt (0x6F) are followed by a 4-byte method token.
                    If il(i) <> &H28 AndAlso il(i) <> &H6F Then Continue For
                    Dim called As MethodBase = Nothing
                    Try
                        called = method.Module.ResolveMethod(BitConverter.ToInt32(il, i + 1), method.DeclaringType.GetGenericArguments(), Nothing)
                    Catch ex As ArgumentException
                        Continue For
                    End Try
                    If called.Name.StartsWith("set_") AndAlso called.DeclaringType.IsAssignableFrom(entityType) Then propertyName = called.Name.Substring(4)
                Next
                If propertyName Is Nothing Then Throw New ArgumentException("The setter assigns no property of " & entityType.Name & ".")
                Return BusinessEntityPropertyDescriptor.GetPropertyDescriptorFromTypeAndPropertyName(entityType, propertyName)
            End Function
        End Class

    End Class

End Namespace
