' Stand-in for FenvoRix.Foundation (the maker's framework, which can't be had): property and method descriptors of the entity core.
Imports System.ComponentModel
Imports System.Collections.Concurrent
Imports System.Linq.Expressions
Imports System.Reflection

Namespace FenvoRix.Foundation

    Public Enum ValidationRequirementEnum
        NA = 0
        cOptional = 1
        Mandatory = 2
    End Enum

    ''' <summary>
    ''' Marks an entity property as mapped: its SQL type, size, range and column. Named values
    ''' left unset take the defaults of BusinessEntityPropertyDescriptor.
    ''' </summary>
    Public MustInherit Class BusinessEntityPropertyDescriptorAttributeBase
        Inherits Attribute

        ''' <summary>Whether a described property is stored in a column of the entity's table.</summary>
        Public Enum PropertyType
            Column = 0
            NotAColumn = 1
        End Enum

        Public Property DescribedPropertyType As PropertyType = PropertyType.Column
    End Class

    <AttributeUsage(AttributeTargets.All, AllowMultiple:=False, Inherited:=True)>
    Public Class BusinessEntityPropertyDescriptorAttribute
        Inherits BusinessEntityPropertyDescriptorAttributeBase

        Friend HasSqlDbType As Boolean
        Private m_SqlDbType As SqlDbType

        Public Sub New()
        End Sub

        Public Sub New(sqlDbType As SqlDbType)
            Me.SqlDbType = sqlDbType
        End Sub

        Public Property SqlDbType As SqlDbType
            Get
                Return m_SqlDbType
            End Get
            Set(value As SqlDbType)
                m_SqlDbType = value
                HasSqlDbType = True
            End Set
        End Property

        Public Property DatabaseColumnName As String
        Public Property FriendlyName As String
        Public Property MaxLength As Integer = -1
        Public Property IsNullable As Boolean = True
        Public Property IsForeignKey As Boolean
        Public Property EditableOffline As Boolean
        Public Property MinInteger As Integer = Integer.MinValue
        Public Property MaxInteger As Integer = Integer.MaxValue
        Public Property MinDecimalValue As Double = Double.NaN
        Public Property MaxDecimalValue As Double = Double.NaN
        Public Property Precision As Integer
        Public Property Scale As Integer
        Public Property BusinessRequirement As ValidationRequirementEnum = ValidationRequirementEnum.NA
        Public Property IsPropertyCollectionForChildren As Boolean
    End Class

    ''' <summary>
    ''' Describes one property of an entity: its name, type, database column and limits. Built from
    ''' the property and its BusinessEntityPropertyDescriptorAttribute, or set up by hand through the
    ''' object initialiser.
    ''' </summary>
    <DebuggerDisplay("{OwnerType.Name}.{Name}")>
    Public Class BusinessEntityPropertyDescriptor

        Private Shared ReadOnly s_ByType As New ConcurrentDictionary(Of Type, Dictionary(Of String, BusinessEntityPropertyDescriptor))
        Private Shared ReadOnly s_ByProperty As New ConcurrentDictionary(Of Tuple(Of Type, String), BusinessEntityPropertyDescriptor)

        Shared Sub New()
            BusinessEntityBase.DefineColumnPropertiesOfLoadedAssemblies()
        End Sub

        Public Sub New()
        End Sub

        Public Sub New(name As String)
            Me.Name = name
        End Sub

        Public Sub New(name As String, dataType As Type)
            Me.Name = name
            Me.DataType = dataType
        End Sub

        Public Sub New(name As String, sqlDbType As SqlDbType)
            Me.Name = name
            DatabaseType = sqlDbType
        End Sub

        ''' <summary>A column-only descriptor; give its DatabaseColumnName in the initialiser.</summary>
        Public Sub New(sqlDbType As SqlDbType)
            DatabaseType = sqlDbType
        End Sub

        ''' <summary>
        ''' Takes name, type and the attribute's values from the named property of ownerType.
        ''' </summary>
        Public Sub New(ownerType As Type, propertyName As String)
            Me.OwnerType = ownerType
            Me.Name = propertyName
            Dim info = FindProperty(ownerType, propertyName)
            If info IsNot Nothing Then Initialise(info)
        End Sub

        ''' <summary>A descriptor of the type that stands for no property (e.g. NotAColumn).</summary>
        Public Sub New(ownerType As Type, propertyType As BusinessEntityPropertyDescriptorAttributeBase.PropertyType)
            Me.OwnerType = ownerType
            Me.DescribedPropertyType = propertyType
        End Sub

        ''' <summary>As New(ownerType, propertyName), with the value type given.</summary>
        Public Sub New(ownerType As Type, propertyName As String, dataType As Type)
            Me.New(ownerType, propertyName)
            Me.DataType = dataType
        End Sub

        Public Sub New(info As PropertyInfo)
            Me.New()
            OwnerType = info.DeclaringType
            Name = info.Name
            Initialise(info)
        End Sub

        Private Sub Initialise(info As PropertyInfo)
            PropertyInfo = info
            DataType = info.PropertyType
            Dim attr = DirectCast(Attribute.GetCustomAttribute(info, GetType(BusinessEntityPropertyDescriptorAttribute), True), BusinessEntityPropertyDescriptorAttribute)
            If attr Is Nothing Then Return
            If attr.HasSqlDbType Then DatabaseType = attr.SqlDbType
            ColumnName = attr.DatabaseColumnName
            If attr.FriendlyName IsNot Nothing Then FriendlyName = attr.FriendlyName
            MaxLength = attr.MaxLength
            IsNullable = attr.IsNullable
            EditableOffline = attr.EditableOffline
            MinInteger = attr.MinInteger
            MaxInteger = attr.MaxInteger
            If Not Double.IsNaN(attr.MinDecimalValue) Then MinDecimal = CDec(attr.MinDecimalValue)
            If Not Double.IsNaN(attr.MaxDecimalValue) Then MaxDecimal = CDec(attr.MaxDecimalValue)
            Precision = attr.Precision
            Scale = attr.Scale
            BusinessRequirement = attr.BusinessRequirement
            DescribedPropertyType = attr.DescribedPropertyType
        End Sub

        Private Shared Function FindProperty(ownerType As Type, propertyName As String) As PropertyInfo
            ' The most derived declaration wins when a property is shadowed.
            Return ownerType.GetProperties(BindingFlags.Public Or BindingFlags.NonPublic Or BindingFlags.Instance Or BindingFlags.Static).
                Where(Function(p) p.Name = propertyName AndAlso p.GetIndexParameters().Length = 0).
                OrderByDescending(Function(p) Depth(p.DeclaringType)).FirstOrDefault()
        End Function

        Private Shared Function Depth(t As Type) As Integer
            Dim d = 0
            Do While t IsNot Nothing
                d += 1
                t = t.BaseType
            Loop
            Return d
        End Function

        Public Property OwnerType As Type
        Public Property PropertyInfo As PropertyInfo
        Public Property Name As String
        Public Property DataType As Type
        Public Property ColumnName As String
        Public Property FriendlySQLStatement As String
        Public Property EditableOffline As Boolean
        Public Property DatabaseType As SqlDbType?
        Public Property MaxLength As Integer = -1
        Public Property IsNullable As Boolean = True
        Public Property MinInteger As Integer = Integer.MinValue
        Public Property MaxInteger As Integer = Integer.MaxValue
        Public Property MinDecimal As Decimal = Decimal.MinValue
        Public Property MaxDecimal As Decimal = Decimal.MaxValue
        Public Property Precision As Integer
        Public Property Scale As Integer
        Public Property BusinessRequirement As ValidationRequirementEnum
        Public Property DescribedPropertyType As BusinessEntityPropertyDescriptorAttributeBase.PropertyType
        ''' <summary>For a DynamicEntity descriptor: the alias of the entity it reads.</summary>
        Public Property SourceEntityAlias As String

        Private m_CommonName As String
        ''' <summary>Defaults to the property name split into words ("FirstName" gives "First Name").</summary>
        Public Property CommonName As String
            Get
                Return If(m_CommonName, SplitPascalCase(Name))
            End Get
            Set(value As String)
                m_CommonName = value
            End Set
        End Property

        Private m_FriendlyName As String
        Public Property FriendlyName As String
            Get
                Return If(m_FriendlyName, CommonName)
            End Get
            Set(value As String)
                m_FriendlyName = value
            End Set
        End Property

        ''' <summary>The column named in the attribute, or else the property name.</summary>
        Public Property DatabaseColumnName As String
            Get
                Return If(String.IsNullOrEmpty(ColumnName), Name, ColumnName)
            End Get
            Set(value As String)
                ColumnName = value
            End Set
        End Property

        Public ReadOnly Property ValidationRequirement As ValidationRequirementEnum
            Get
                Return BusinessRequirement
            End Get
        End Property

        Public ReadOnly Property IsDataRequired As Boolean
            Get
                Return BusinessRequirement = ValidationRequirementEnum.Mandatory
            End Get
        End Property

        Public ReadOnly Property PropertyChangedEventArgs As PropertyChangedEventArgs
            Get
                Return New PropertyChangedEventArgs(Name)
            End Get
        End Property

        Public Overrides Function ToString() As String
            Return If(Name, DatabaseColumnName)
        End Function

        Friend Shared Function SplitPascalCase(text As String) As String
            If String.IsNullOrEmpty(text) Then Return text
            Return System.Text.RegularExpressions.Regex.Replace(text, "(?<=[a-z0-9])(?=[A-Z])|(?<=[A-Z])(?=[A-Z][a-z])", " ")
        End Function

        ''' <summary>The descriptor of the property named by the lambda, one per property.</summary>
        Public Shared Function GetPropertyDescriptor(Of TEntity, TProperty)(propertyLambda As Expression(Of Func(Of TEntity, TProperty))) As BusinessEntityPropertyDescriptor
            Dim info = ReadProperty(propertyLambda.Body)
            If info Is Nothing Then Throw New ArgumentException("The lambda must name a property.", NameOf(propertyLambda))
            ' Made from a class's Shared initialisers: its other descriptors are set before another class reads them.
            BusinessEntityBase.DefineColumnProperties(info.DeclaringType)
            Return ForProperty(info)
        End Function

        ''' <summary>The descriptor of the property read by a parameterless lambda (Function() entity.Name).</summary>
        Public Shared Function GetPropertyDescriptor(Of TProperty)(propertyLambda As Expression(Of Func(Of TProperty))) As BusinessEntityPropertyDescriptor
            Dim info = ReadProperty(propertyLambda.Body)
            If info Is Nothing Then Throw New ArgumentException("The lambda must read a property.", NameOf(propertyLambda))
            ' The property as the read object's runtime type declares it: an override may name another column.
            Dim target = TryCast(If(TryCast(propertyLambda.Body, UnaryExpression)?.Operand, propertyLambda.Body), MemberExpression)?.Expression
            Dim owner = If(target Is Nothing, Nothing, Expression.Lambda(target).Compile().DynamicInvoke())
            If owner IsNot Nothing Then info = If(FindProperty(owner.GetType(), info.Name), info)
            Return ForProperty(info)
        End Function

        ''' <summary>The property a lambda body reads: a member access, or a call of its getter (a property with parameters, e.g. an Optional one).</summary>
        Private Shared Function ReadProperty(body As Expression) As PropertyInfo
            If TypeOf body Is UnaryExpression Then body = DirectCast(body, UnaryExpression).Operand
            Dim getter = TryCast(body, MethodCallExpression)?.Method
            If getter IsNot Nothing Then Return getter.DeclaringType.GetProperties(BindingFlags.Public Or BindingFlags.NonPublic Or BindingFlags.Instance Or BindingFlags.Static).FirstOrDefault(Function(p) getter.Equals(p.GetGetMethod(True)))
            Return TryCast(TryCast(body, MemberExpression)?.Member, PropertyInfo)
        End Function

        Friend Shared Function ForProperty(info As PropertyInfo) As BusinessEntityPropertyDescriptor
            ' Keyed by declaring type and name, so the property reached through any subclass gives the same descriptor.
            Return s_ByProperty.GetOrAdd(Tuple.Create(info.DeclaringType, info.Name), Function(k) New BusinessEntityPropertyDescriptor(info))
        End Function

        Public Shared Function Create(Of TEntity, TProperty)(propertyLambda As Expression(Of Func(Of TEntity, TProperty))) As BusinessEntityPropertyDescriptor
            Return GetPropertyDescriptor(propertyLambda)
        End Function

        ''' <summary>
        ''' The descriptor of the calling class's property of this name (from a Shared field initialiser),
        ''' with the given nullability; a plain named descriptor when the class has no such property.
        ''' </summary>
        <Runtime.CompilerServices.MethodImpl(Runtime.CompilerServices.MethodImplOptions.NoInlining)>
        Public Shared Function Create(Of TProperty)(propertyName As String, isNullable As Boolean) As BusinessEntityPropertyDescriptor
            Dim caller = New StackFrame(1, False).GetMethod()?.DeclaringType
            Dim info = If(caller Is Nothing, Nothing, FindProperty(caller, propertyName))
            Dim result = If(info Is Nothing, New BusinessEntityPropertyDescriptor(propertyName, GetType(TProperty)) With {.OwnerType = caller}, ForProperty(info))
            result.IsNullable = isNullable
            Return result
        End Function

        ''' <summary>
        ''' Every named descriptor of the type and its bases, keyed by property name: the Shared
        ''' *Descriptor fields first, then one for each property carrying the attribute.
        ''' </summary>
        Public Shared Function GetPropertyDescriptors(entityType As Type) As Dictionary(Of String, BusinessEntityPropertyDescriptor)
            BusinessEntityBase.DefineColumnProperties(entityType)
            Return s_ByType.GetOrAdd(entityType, AddressOf CollectDescriptors)
        End Function

        Public Shared Function GetPropertyDescriptors(Of TEntity)() As Dictionary(Of String, BusinessEntityPropertyDescriptor)
            Return GetPropertyDescriptors(GetType(TEntity))
        End Function

        Public Shared Function GetPropertyDescriptorFromTypeAndPropertyName(entityType As Type, propertyName As String) As BusinessEntityPropertyDescriptor
            Dim found As BusinessEntityPropertyDescriptor = Nothing
            GetPropertyDescriptors(entityType).TryGetValue(propertyName, found)
            Return found
        End Function

        Private Shared Function CollectDescriptors(entityType As Type) As Dictionary(Of String, BusinessEntityPropertyDescriptor)
            Dim result As New Dictionary(Of String, BusinessEntityPropertyDescriptor)(StringComparer.OrdinalIgnoreCase)
            Dim t = entityType
            Do While t IsNot Nothing AndAlso t IsNot GetType(Object)
                For Each f In t.GetFields(BindingFlags.Public Or BindingFlags.NonPublic Or BindingFlags.Static Or BindingFlags.DeclaredOnly)
                    If f.FieldType Is GetType(BusinessEntityPropertyDescriptor) Then
                        Dim d = TryCast(f.GetValue(Nothing), BusinessEntityPropertyDescriptor)
                        If d IsNot Nothing AndAlso d.Name IsNot Nothing AndAlso Not result.ContainsKey(d.Name) Then result.Add(d.Name, d)
                    End If
                Next
                For Each p In t.GetProperties(BindingFlags.Public Or BindingFlags.NonPublic Or BindingFlags.Instance Or BindingFlags.Static Or BindingFlags.DeclaredOnly)
                    If Not result.ContainsKey(p.Name) AndAlso p.IsDefined(GetType(BusinessEntityPropertyDescriptorAttribute), True) Then result.Add(p.Name, ForProperty(p))
                Next
                t = t.BaseType
            Loop
            Return result
        End Function

    End Class

    ''' <summary>Names a method of an entity, for method permissions.</summary>
    Public Class BusinessEntityMethodDescriptor
        Public Sub New(name As String)
            Me.Name = name
        End Sub

        Public ReadOnly Property Name As String
        Public Overrides Function ToString() As String
            Return Name
        End Function
    End Class

End Namespace
