' Stand-in for FenvoRix.Foundation (the maker's framework, which can't be had): data keys that identify entities.
Namespace FenvoRix.Foundation

    Public Interface IDataKey
        ReadOnly Property DataKey As DataKey
    End Interface

    Public Interface IPrimaryKey(Of T)
        ReadOnly Property PrimaryKey As T
    End Interface

    Public Interface IAlias
        Function GetAlias() As String
    End Interface

    ''' <summary>One column of a data key: its descriptor and value.</summary>
    Public MustInherit Class DataKeyElement
        Protected Sub New(propertyDescriptor As BusinessEntityPropertyDescriptor)
            Me.PropertyDescriptor = propertyDescriptor
        End Sub
        Public ReadOnly Property PropertyDescriptor As BusinessEntityPropertyDescriptor
        Public MustOverride Function GetValue() As Object
        Public ReadOnly Property Value As Object
            Get
                Return GetValue()
            End Get
        End Property
        Public Overrides Function Equals(obj As Object) As Boolean
            Dim other = TryCast(obj, DataKeyElement)
            Return other IsNot Nothing AndAlso Object.Equals(GetValue(), other.GetValue())
        End Function
        Public Overrides Function GetHashCode() As Integer
            Return If(GetValue()?.GetHashCode(), 0)
        End Function
        Public Overrides Function ToString() As String
            Return Convert.ToString(GetValue())
        End Function
    End Class

    Public Class DataKeyElement(Of T)
        Inherits DataKeyElement
        Public Sub New(propertyDescriptor As BusinessEntityPropertyDescriptor, value As T)
            MyBase.New(propertyDescriptor)
            Me.Value = value
        End Sub
        Public Shadows ReadOnly Property Value As T
        Public Overrides Function GetValue() As Object
            Return Value
        End Function
        Public Shared Function GetElement(propertyDescriptor As BusinessEntityPropertyDescriptor, value As T) As DataKeyElement(Of T)
            Return New DataKeyElement(Of T)(propertyDescriptor, value)
        End Function
        ''' <summary>A bare value as an element without descriptor (loaders give it one afterwards).</summary>
        Public Shared Widening Operator CType(value As T) As DataKeyElement(Of T)
            Return New DataKeyElement(Of T)(Nothing, value)
        End Operator
    End Class

    ''' <summary>
    ''' The values that identify an entity. Two keys are equal when they are of the same kind and
    ''' hold equal values in the same order.
    ''' </summary>
    Public MustInherit Class DataKey
        Public MustOverride Function GetElements() As IEnumerable(Of DataKeyElement)

        ''' <summary>The first element, whatever its type.</summary>
        Public ReadOnly Property Element1 As DataKeyElement
            Get
                Return GetElements().FirstOrDefault()
            End Get
        End Property

        Public Function GetNewElement(Of T)(propertyDescriptor As BusinessEntityPropertyDescriptor, value As T) As DataKeyElement(Of T)
            Return New DataKeyElement(Of T)(propertyDescriptor, value)
        End Function

        Public Overrides Function Equals(obj As Object) As Boolean
            Dim other = TryCast(obj, DataKey)
            Return other IsNot Nothing AndAlso other.GetType() Is Me.GetType() AndAlso
                GetElements().Select(Function(e) e?.GetValue()).SequenceEqual(other.GetElements().Select(Function(e) e?.GetValue()))
        End Function

        Public Overrides Function GetHashCode() As Integer
            Dim hash = 17
            For Each e In GetElements()
                hash = CInt((hash * 31L + If(e?.GetValue()?.GetHashCode(), 0)) And Integer.MaxValue)
            Next
            Return hash
        End Function

        Public Overrides Function ToString() As String
            Return String.Join(", ", GetElements().Select(Function(e) Convert.ToString(e?.GetValue())))
        End Function

        Public Shared Operator =(a As DataKey, b As DataKey) As Boolean
            Return Object.Equals(a, b)
        End Operator
        Public Shared Operator <>(a As DataKey, b As DataKey) As Boolean
            Return Not Object.Equals(a, b)
        End Operator
    End Class

    Public Class DataKey(Of T1)
        Inherits DataKey
        Public Sub New()
        End Sub
        Public Sub New(descriptor1 As BusinessEntityPropertyDescriptor, value1 As T1)
            Element1 = GetNewElement(descriptor1, value1)
        End Sub
        Public Shadows Property Element1 As DataKeyElement(Of T1)
        Public Overrides Function GetElements() As IEnumerable(Of DataKeyElement)
            Return {Element1}
        End Function
    End Class

    Public Class DataKey(Of T1, T2)
        Inherits DataKey(Of T1)
        Public Sub New()
        End Sub
        Public Sub New(descriptor1 As BusinessEntityPropertyDescriptor, value1 As T1, descriptor2 As BusinessEntityPropertyDescriptor, value2 As T2)
            MyBase.New(descriptor1, value1)
            Element2 = GetNewElement(descriptor2, value2)
        End Sub
        Public Property Element2 As DataKeyElement(Of T2)
        Public Overrides Function GetElements() As IEnumerable(Of DataKeyElement)
            Return MyBase.GetElements().Concat({Element2})
        End Function
    End Class

    Public Class DataKey(Of T1, T2, T3)
        Inherits DataKey(Of T1, T2)
        Public Property Element3 As DataKeyElement(Of T3)
        Public Overrides Function GetElements() As IEnumerable(Of DataKeyElement)
            Return MyBase.GetElements().Concat({Element3})
        End Function
    End Class

    ''' <summary>Compares entities by their data keys.</summary>
    Public Module IDataKeySupport

        ''' <summary>
        ''' True when both are the same object, or both carry equal data keys. Nothing matches only
        ''' Nothing.
        ''' </summary>
        <Runtime.CompilerServices.Extension()>
        Public Function Equivalent(a As IDataKey, b As IDataKey) As Boolean
            If a Is b Then Return True
            If a Is Nothing OrElse b Is Nothing Then Return False
            Return Object.Equals(a.DataKey, b.DataKey)
        End Function

        Public Function GetComparerByDataKey() As IEqualityComparer(Of IDataKey)
            Return New CustomisableEqualityComparer(Of IDataKey) With {
                .ValueEqualsFunction = Function(a, b) Equivalent(a, b),
                .GetHashCodeFunction = Function(a) If(a?.DataKey?.GetHashCode(), 0)}
        End Function
    End Module

End Namespace
