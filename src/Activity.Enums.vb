' Declares the enumerations nested inside the partial Activity class; only the last is a set of
' combinable bit flags.
Imports FenvoRix.Foundation

Partial Public MustInherit Class Activity
    Inherits OnSiteBusinessEntityBaseWithSavePattern
    Implements IMessageContainer
    Implements Foundation.IPrimaryKey(Of Guid)
    Implements IDocumentContainer
    Implements ISequencedItem

#Region " Public Enums "

    Public Enum ActivityCategoryEnum
        BookingActivity = 0
        WorkingActivity = 1
    End Enum

    Public Enum ActivityDeletionSucessorAction
        DoNothing = 0
        Delete = 1
        Link = 2
    End Enum

    Public Enum AnsweredServiceQuestionsIndicatorEnum
        NoQuestions = 0
        AllUnanswered = 1
        SomeAnswered = 2
        AllAnswered = 3
    End Enum

    ''' <summary>
    ''' Each member except NoMessages is a distinct power of two, so several can be combined with Or
    ''' and tested with And or HasFlag; NoMessages, being zero, means no flag is set.
    ''' </summary>
    <Flags>
    Public Enum MessageIndicatorEnum
        NoMessages = 0
        HasMessages = 1
        HasMessagesAndIsRecipient = 2
        HasMessagesWorkRelease = 4
        HasMessagesWorkReleaseAndIsRecipient = 8
    End Enum

#End Region

End Class
