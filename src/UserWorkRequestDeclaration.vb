Imports FenvoRix.Foundation

''' <summary>
''' Collection of Properties of methods requested to be used.
''' </summary>
Public Class UserWorkRequestDeclaration

#Region "Constructor"
  ''' <summary>
  ''' Creates a new instance of the UserWorkRequestDeclaration type.
  ''' </summary>
  ''' <param name="propertyName">The property name of the work being requested</param>
  ''' <param name="requestType">The type of work being requested</param>
  Public Sub New(ByVal propertyName As String, ByVal requestType As PermissionRequestEnum)
    ' Rejecting None means every declaration has a request type. ConvertToPermissionAssister still
    ' throws for any type it does not list.
    If requestType = PermissionRequestEnum.None Then
      Throw New ArgumentException("Cannot be blank", NameOf(requestType))
    End If
    _PropertyName = propertyName
    _RequestType = requestType
  End Sub

  ''' <summary>
  ''' Creates a new instance of the UserWorkRequestDeclaration type.
  ''' </summary>
  ''' <param name="propertyName">The property name of the work being requested</param>
  ''' <param name="requestType">The type of work being requested</param>
  ''' <param name="input">The value input into the given work. This should be something like the value being set or the arguments.</param>
  Public Sub New(ByVal propertyName As String, ByVal requestType As PermissionRequestEnum, ByVal input As Object)
    Me.New(propertyName, requestType)
    ' Input is stored even when it is Nothing. IsInputSet separates this case from the
    ' two-argument constructor.
    Me.Input = input
    Me.IsInputSet = True
  End Sub
#End Region

#Region "Properties"
  Public ReadOnly Property PropertyName As String
  Public ReadOnly Property RequestType As PermissionRequestEnum
  Public Property Input As Object
    Get
      Return m_Input
    End Get
    Private Set(value As Object)
      m_Input = value
    End Set
  End Property
  Private m_Input As Object
  Public Property IsInputSet As Boolean
    Get
      Return m_IsInputSet
    End Get
    Private Set(value As Boolean)
      m_IsInputSet = value
    End Set
  End Property
  Private m_IsInputSet As Boolean
#End Region

  Public Function ConvertToPermissionAssister() As Foundation.PermissionAssister
    Select Case RequestType
      Case PermissionRequestEnum.Access
        'We have a Method, set the arguments before returning.
        Dim toReturn As New MethodPermissionAssister(PropertyName, Nothing, RequestType)
        If IsInputSet Then
          ' Input that is not enumerable gives Arguments Nothing. A String is enumerable, so "ab"
          ' becomes a list of the characters 'a' and 'b'.
          toReturn.Arguments = TryCast(Input, System.Collections.IEnumerable)?.Cast(Of Object).ToList
        End If
        Return toReturn
      ' These request types discard Input even when it was set.
      Case PermissionRequestEnum.EditEntity, PermissionRequestEnum.View, PermissionRequestEnum.AddReference, PermissionRequestEnum.Delete, PermissionRequestEnum.Create
        'We have a whole class, the value is useless.
        Return New ClassPermissionAssister(PropertyName, Nothing, RequestType)
      Case PermissionRequestEnum.SetValue, PermissionRequestEnum.GetValue, PermissionRequestEnum.AddToList, PermissionRequestEnum.RemoveFromList
        'We have a property, set the value before returning.
        Dim toReturn As New PropertyPermissionAssister(PropertyName, Nothing, RequestType)
        If IsInputSet Then
          toReturn.Value = Input
        End If
        Return toReturn
      Case Else
        ' Any request type not listed above throws.
        Throw New NotImplementedException
    End Select
  End Function

End Class
