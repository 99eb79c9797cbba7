Imports FenvoRix.Foundation
Imports <xmlns=""> ' Disabled VB Namespace-to-Folder warning

''' <summary>
''' Extension class for IUserWarden interface.
''' </summary>
''' <remarks>
''' This style of interface should not be used as Generic Arguments of interfaces are not covariant and thus hard to manage.
''' </remarks>
Public Module IUserWardenExtensions

#Region "Common permission functions"

  ''' <summary>
  ''' Returns if the <paramref name="thisUser"/> can view the given <paramref name="toEntity"/>.
  ''' </summary>
  <Runtime.CompilerServices.Extension>
  Public Function CanView(Of TType As {New})(ByVal userWarden As IUserWarden(Of TType), ByVal thisUser As User, ByVal toEntity As TType) As Boolean
    ' View applies to the entity as a whole, so no property name is given.
    Return userWarden.CanUserDoAction(thisUser, New UserWorkRequestDeclaration(Nothing, PermissionRequestEnum.View), toEntity)
  End Function

  ''' <summary>
  ''' Returns if the <paramref name="thisUser"/> can call the method <paramref name="thisMethod"/> of the given <paramref name="toEntity"/>.
  ''' </summary>
  <Runtime.CompilerServices.Extension>
  Public Function CanAccess(Of TType As {New})(ByVal userWarden As IUserWarden(Of TType), ByVal thisUser As User, ByVal thisMethod As String, ByVal toEntity As TType) As Boolean
    ' No input is set, so IsInputSet is False and a converted MethodPermissionAssister keeps its
    ' Arguments unset.
    Return userWarden.CanUserDoAction(thisUser, New UserWorkRequestDeclaration(thisMethod, PermissionRequestEnum.Access), toEntity)
  End Function

  ''' <summary>
  ''' Returns if the <paramref name="thisUser"/> can call the method <paramref name="thisMethod"/> with the given <paramref name="arguments"/> on the given <paramref name="toEntity"/>.
  ''' </summary>
  ''' <remarks>Note that this is slower than calling the not "Argument" function as it requires converting the params array into an enumerable list.</remarks>
  <Runtime.CompilerServices.Extension>
  Public Function CanAccess(Of TType As {New})(ByVal userWarden As IUserWarden(Of TType), ByVal thisUser As User, ByVal thisMethod As String, ByVal toEntity As TType, ParamArray arguments() As Object) As Boolean
    ' The whole arguments array becomes a single Input. It counts as set even when empty, and
    ' ConvertToPermissionAssister turns it back into a list of objects.
    Return userWarden.CanUserDoAction(thisUser, New UserWorkRequestDeclaration(thisMethod, PermissionRequestEnum.Access, arguments), toEntity)
  End Function
#End Region

#Region "IReferenceCollection, IList, Method"
  ''' <summary>
  ''' Returns if the <paramref name="thisUser"/> can add any creates on the <paramref name="toReferenceCollectionProperty"/> on <paramref name="toEntity"/>.
  ''' </summary>
  ''' <remarks>In your code this will likely look for an Enum of entities that can be created.</remarks>
  <Runtime.CompilerServices.Extension>
  Public Function CanAddReference(Of TType As {New})(ByVal userWarden As IUserWarden(Of TType), ByVal thisUser As User, ByVal toReferenceCollectionProperty As String, ByVal toEntity As TType) As Boolean
    ' No referenced item is passed, so IsInputSet is False. The request covers adding any kind of
    ' reference.
    Return userWarden.CanUserDoAction(thisUser, New UserWorkRequestDeclaration(toReferenceCollectionProperty, PermissionRequestEnum.AddReference), toEntity)
  End Function

  ''' <summary>
  ''' Returns if the <paramref name="thisUser"/> can add any creates of type given in the <paramref name="referencedItem"/> to the <paramref name="toReferenceCollectionProperty"/> on <paramref name="toEntity"/>.
  ''' </summary>
  <Runtime.CompilerServices.Extension>
  Public Function CanAddReference(Of TType As {New})(ByVal userWarden As IUserWarden(Of TType), ByVal thisUser As User, ByVal toReferenceCollectionProperty As String, ByVal toEntity As TType, ByVal referencedItem As Object) As Boolean
    ' referencedItem is stored as Input even when it is Nothing. For AddReference,
    ' ConvertToPermissionAssister drops it and builds a ClassPermissionAssister.
    Return userWarden.CanUserDoAction(thisUser, New UserWorkRequestDeclaration(toReferenceCollectionProperty, PermissionRequestEnum.AddReference, referencedItem), toEntity)
  End Function

  ''' <summary>
  ''' Returns if the <paramref name="thisUser"/> can add to the IList at the given <paramref name="toListProperty"/>.
  ''' </summary>
  <Runtime.CompilerServices.Extension>
  Public Function CanAddToList(Of TType As {New})(ByVal userWarden As IUserWarden(Of TType), ByVal thisUser As User, ByVal toListProperty As String, ByVal toEntity As TType) As Boolean
    ' No value is passed, so the request covers adding anything to the list.
    Return userWarden.CanUserDoAction(thisUser, New UserWorkRequestDeclaration(toListProperty, PermissionRequestEnum.AddToList), toEntity)
  End Function

  ''' <summary>
  ''' Returns if the <paramref name="thisUser"/> can add the given <paramref name="value"/> to the IList at the given <paramref name="toListProperty"/>.
  ''' </summary>
  <Runtime.CompilerServices.Extension>
  Public Function CanAddToList(Of TType As {New})(ByVal userWarden As IUserWarden(Of TType), ByVal thisUser As User, ByVal toListProperty As String, ByVal toEntity As TType, ByVal value As Object) As Boolean
    ' value counts as set even when it is Nothing. IsInputSet is what separates this overload from
    ' the one without a value.
    Return userWarden.CanUserDoAction(thisUser, New UserWorkRequestDeclaration(toListProperty, PermissionRequestEnum.AddToList, value), toEntity)
  End Function
#End Region

#Region "Class, Method, and Property"
  ''' <summary>
  ''' Returns if the <paramref name="thisUser"/> can create new items to assign the given <paramref name="thisProposedEntity"/>.
  ''' Unlike other functions this should not be called on a fresh instance of a BusinessEntity but instead on the <i>proposed item</i>.
  ''' </summary>
  <Runtime.CompilerServices.Extension>
  Public Function CanCreate(Of TType As {New})(ByVal userWarden As IUserWarden(Of TType), ByVal thisUser As User, ByVal thisProposedEntity As TType) As Boolean
    ' Once a user is given, a Nothing proposed entity makes UserWarden return False.
    Return userWarden.CanUserDoAction(thisUser, New UserWorkRequestDeclaration(Nothing, PermissionRequestEnum.Create), thisProposedEntity)
  End Function

  ''' <summary>
  ''' Returns if the <paramref name="thisUser"/> can mark for deletion the given <paramref name="thisEntity"/>.
  ''' </summary>
  <Runtime.CompilerServices.Extension>
  Public Function CanDelete(Of TType As {New})(ByVal userWarden As IUserWarden(Of TType), ByVal thisUser As User, ByVal thisEntity As TType) As Boolean
    ' Delete applies to the whole entity, so the property name is Nothing.
    Return userWarden.CanUserDoAction(thisUser, New UserWorkRequestDeclaration(Nothing, PermissionRequestEnum.Delete), thisEntity)
  End Function

  ''' <summary>
  ''' Returns if the <paramref name="thisUser"/> can edit the given <paramref name="onEntity"/> as a whole. This tests the property Nothing for <see cref="PermissionRequestEnum.EditEntity"/>.
  ''' </summary>
  <Runtime.CompilerServices.Extension>
  Public Function CanEditEntity(Of TType As {New})(ByVal userWarden As IUserWarden(Of TType), ByVal thisUser As User, ByVal onEntity As TType) As Boolean
    ' A Nothing property name asks about the entity as a whole.
    Return userWarden.CanUserDoAction(thisUser, New UserWorkRequestDeclaration(Nothing, PermissionRequestEnum.EditEntity), onEntity)
  End Function

  ''' <summary>
  ''' Returns if the <paramref name="thisUser"/> can Edit the given <paramref name="onEntity"/>.
  ''' </summary>
  <Runtime.CompilerServices.Extension>
  Public Function CanEdit(Of TType As {New})(ByVal userWarden As IUserWarden(Of TType), ByVal thisUser As User, ByVal thisProperty As String, ByVal onEntity As TType) As Boolean
    ' This uses the same request type as CanEditEntity, so PropertyName is the only thing that
    ' tells the two requests apart.
    Return userWarden.CanUserDoAction(thisUser, New UserWorkRequestDeclaration(thisProperty, PermissionRequestEnum.EditEntity), onEntity)
  End Function

  ''' <summary>
  ''' Returns if the <paramref name="thisUser"/> can get the value of the given <paramref name="thisProperty"/> from the given <paramref name="fromEntity"/>.
  ''' </summary>
  <Runtime.CompilerServices.Extension>
  Public Function CanGet(Of TType As {New})(ByVal userWarden As IUserWarden(Of TType), ByVal thisUser As User, ByVal thisProperty As String, ByVal fromEntity As TType) As Boolean
    ' GetValue never carries an input value.
    Return userWarden.CanUserDoAction(thisUser, New UserWorkRequestDeclaration(thisProperty, PermissionRequestEnum.GetValue), fromEntity)
  End Function

  ''' <summary>
  ''' Returns if the <paramref name="thisUser"/> can remove any of the values from the IList at the given <paramref name="fromProperty"/>.
  ''' </summary>
  <Runtime.CompilerServices.Extension>
  Public Function CanRemoveFromList(Of TType As {New})(ByVal userWarden As IUserWarden(Of TType), ByVal thisUser As User, ByVal fromProperty As String, ByVal fromEntity As TType) As Boolean
    ' No item is passed, so the request covers removing any value from the list.
    Return userWarden.CanUserDoAction(thisUser, New UserWorkRequestDeclaration(fromProperty, PermissionRequestEnum.RemoveFromList), fromEntity)
  End Function

  ''' <summary>
  ''' Returns if the <paramref name="thisUser"/> can remove the given <paramref name="removingItem"/> from the IList at the <paramref name="fromProperty"/>.
  ''' </summary>
  <Runtime.CompilerServices.Extension>
  Public Function CanRemoveFromList(Of TType As {New})(ByVal userWarden As IUserWarden(Of TType), ByVal thisUser As User, ByVal fromProperty As String, ByVal fromEntity As TType, ByVal removingItem As Object) As Boolean
    ' removingItem is stored as Input even when it is Nothing.
    Return userWarden.CanUserDoAction(thisUser, New UserWorkRequestDeclaration(fromProperty, PermissionRequestEnum.RemoveFromList, removingItem), fromEntity)
  End Function

  ''' <summary>
  ''' Returns if the <paramref name="thisUser"/> can set the value of the given <paramref name="thisProperty"/> on the given <paramref name="toEntity"/>.
  ''' </summary>
  <Runtime.CompilerServices.Extension>
  Public Function CanSet(Of TType As {New})(ByVal userWarden As IUserWarden(Of TType), ByVal thisUser As User, ByVal thisProperty As String, ByVal toEntity As TType) As Boolean
    ' No value is passed, so IsInputSet is False.
    Return userWarden.CanUserDoAction(thisUser, New UserWorkRequestDeclaration(thisProperty, PermissionRequestEnum.SetValue), toEntity)
  End Function

  ''' <summary>
  ''' Returns if the <paramref name="thisUser"/> can set the value of the given <paramref name="thisProperty"/> to <paramref name="withValue"/> on the given <paramref name="toEntity"/>.
  ''' </summary>
  <Runtime.CompilerServices.Extension>
  Public Function CanSet(Of TType As {New})(ByVal userWarden As IUserWarden(Of TType), ByVal thisUser As User, ByVal thisProperty As String, ByVal toEntity As TType, ByVal withValue As Object) As Boolean
    ' withValue counts as set even when it is Nothing. ConvertToPermissionAssister copies it to
    ' the assister's Value.
    Return userWarden.CanUserDoAction(thisUser, New UserWorkRequestDeclaration(thisProperty, PermissionRequestEnum.SetValue, withValue), toEntity)
  End Function

#End Region

End Module
