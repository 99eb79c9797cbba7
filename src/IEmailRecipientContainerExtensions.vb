' Turns a container's active, email-type custom control values that hold valid addresses into
' EmailRecipientWithContainer wrappers tied to that container; containers without custom control
' values yield an empty sequence.
Imports System.Runtime.CompilerServices
Imports FenvoRix.Foundation

Public Module IEmailRecipientContainerExtensions
    <Extension>
    Public Function GetCustomControlEmailContainers(emailRecipientContainer As IEmailRecipientContainer) As IEnumerable(Of EmailRecipientWithContainer)
        Dim ccvContainer = TryCast(emailRecipientContainer, ICustomControlValueContainer)
        If ccvContainer Is Nothing Then Return Enumerable.Empty(Of EmailRecipientWithContainer)

        ' The query is deferred, so each enumeration filters again and creates new wrappers.
        Return ccvContainer.CustomControlValues.Where(
            Function(ccv) ccv.CustomControl.Active And
                          ccv.CustomControl.ValueType = CustomControl.CustomControlValueTypeEnum.Email And
                          ccv.Email.IsValidEmailAddress(";"c)
        ).SelectMany(
            Function(ccv) ccv.GetEmailContainers
        ).Select(
            Function(ec) New EmailRecipientWithContainer(emailRecipientContainer, ec)
        )
    End Function

End Module
