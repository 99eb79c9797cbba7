Imports FenvoRix.Foundation

''' <summary>
''' Extension class for converting a PermissionAssister into a UserWorkRequestDeclaration.
''' </summary>
Public Module PermissionAssisterExtensions

  <Runtime.CompilerServices.Extension>
  Public Function ConvertToUserWorkRequestDeclaration(ByVal thisPermissionAssister As PermissionAssister) As UserWorkRequestDeclaration
    Dim toReturn As UserWorkRequestDeclaration
    If TypeOf thisPermissionAssister Is MethodPermissionAssister Then
      'We have a Method, pass on the arguments.
      Dim methodAssister As MethodPermissionAssister = DirectCast(thisPermissionAssister, MethodPermissionAssister)
      ' Arguments is always passed, even when it is Nothing, so the resulting declaration has
      ' IsInputSet True.
      toReturn = New UserWorkRequestDeclaration(methodAssister.Name, methodAssister.PermissionRequest, methodAssister.Arguments)
    ElseIf TypeOf thisPermissionAssister Is ClassPermissionAssister Then
      'We have a whole class, there is no value.
      Dim classAssister As ClassPermissionAssister = DirectCast(thisPermissionAssister, ClassPermissionAssister)
      toReturn = New UserWorkRequestDeclaration(classAssister.Name, classAssister.PermissionRequest)
    ElseIf TypeOf thisPermissionAssister Is PropertyPermissionAssister Then
      'We have a property, pass on the value if it is set.
      Dim propertyAssister As PropertyPermissionAssister = DirectCast(thisPermissionAssister, PropertyPermissionAssister)
      ' Copying Value only when IsValueSet keeps IsInputSet matching whether a value was actually
      ' supplied.
      If propertyAssister.IsValueSet Then
        toReturn = New UserWorkRequestDeclaration(propertyAssister.Name, propertyAssister.PermissionRequest, propertyAssister.Value)
      Else
        toReturn = New UserWorkRequestDeclaration(propertyAssister.Name, propertyAssister.PermissionRequest)
      End If
    Else
      ' Any other PermissionAssister type cannot be converted.
      Throw New NotSupportedException
    End If
    Return toReturn
  End Function

End Module
