' A question answer owned by a ClientActivity. It passes its parent and question to QuestionAnswer
' and narrows ParentActivity to that parent type, and the table name and persist decision come
' from the same parent. Its key is the pair of the parent's and the question's primary keys, the
' same pair the base builds, so both must be set before GetNewDataKey runs.
Partial Public Class ClientActivityQuestionAnswer
  Inherits QuestionAnswer

#Region "Constructors"
  Protected Sub New()
    MyBase.New(True)
  End Sub

  Public Sub New(ByVal parentEvaluation As ClientActivity, ByVal question As ServiceQuestion, isPersisted As Boolean)
    MyBase.New(parentEvaluation, question, isPersisted)
  End Sub
#End Region


#Region "Business Properties and Methods"
  Protected Overrides Function GetNewDataKey() As Foundation.DataKey
    Dim dataKey As New Foundation.DataKey(Of Guid, Guid)
    dataKey.Element1 = dataKey.GetNewElement(ActivityDescriptor, ParentActivity.PrimaryKey)
    dataKey.Element2 = dataKey.GetNewElement(QuestionDescriptor, Question.PrimaryKey)

    Return dataKey
  End Function

#Region " Properties "
  Public Shadows ReadOnly Property ParentActivity() As ClientActivity
    Get
      ' The cast throws InvalidCastException if the base parent is not a ClientActivity, and it
      ' yields Nothing while no parent is set yet.
      Return CType(MyBase.ParentActivity, ClientActivity)
    End Get
  End Property
#End Region

#Region " Methods "

#End Region

#End Region

#Region "Data Access"

#Region " Shared "
  Public Shared NotThis As New Foundation.BusinessEntityPropertyDescriptor(GetType(ClientActivityQuestionAnswer), Foundation.BusinessEntityPropertyDescriptorAttributeBase.PropertyType.NotAColumn)
#End Region

#Region " Save "

  Protected Overrides ReadOnly Property DatabaseTableName() As String
    Get
      Return ParentActivity.GetQuestionAnswerDatabaseTableName()
    End Get
  End Property

  Protected Overrides Function ShouldPersistEntityToDatabase() As Boolean
    Return IsPersisted
  End Function

#End Region

#Region "Common"

#End Region

#End Region

End Class
