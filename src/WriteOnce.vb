''' <summary>
''' Represents a value that can only be modified once. After which, it becomes immutable.
''' </summary>
''' <typeparam name="T">The type of object wrapped by the <see cref="WriteOnce(Of T)"/>.</typeparam>
Public NotInheritable Class WriteOnce(Of T)

  ''' <summary>
  ''' Gets/sets the Value.
  ''' Throws <exception cref="InvalidOperationException"/> if Set is called more than once
  ''' or if there is no Value set and the Getter is called.
  ''' </summary>
  Public Property Value As T
    Get
      ' Reading an unset value throws instead of returning a default. Use ValueOrDefault or
      ' IsSet to avoid the exception.
      If Not IsSet Then Throw New InvalidOperationException("Value not set.")
      Return m_Value
    End Get
    Set(ByVal value As T)
      ' A second assignment throws even if it passes the same value.
      If IsSet Then Throw New InvalidOperationException("Value already set.")
      m_IsSet = True
      m_Value = value
    End Set
  End Property
  Private m_Value As T
  Private m_IsSet As Boolean

  ''' <summary>
  ''' Gets the Value or returns the Default of <typeparamref name="T"/> if not IsSet.
  ''' </summary>
  Public ReadOnly Property ValueOrDefault As T
    Get
      ' Does not throw. Before the first set it returns the default of T (Nothing for reference
      ' types, zero for numbers).
      Return Me.m_Value
    End Get
  End Property

  Public ReadOnly Property IsSet As Boolean
    Get
      Return Me.m_IsSet
    End Get
  End Property

  Public Overrides Function ToString() As String
    ' An unset value gives Nothing rather than throwing.
    If Not m_IsSet Then Return Nothing
    If m_Value Is Nothing Then Return Nothing
    Return Value.ToString
  End Function

  Public Shared Widening Operator CType(ByVal value As WriteOnce(Of T)) As T
    ' Although declared Widening, this conversion throws when the value is unset.
    Return value.Value
  End Operator

End Class
