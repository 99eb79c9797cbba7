' Filters a service question's answers by completion state, not-applicable state and an optional
' last-updated date range, and saves those settings to XML and restores them. Each filter wraps
' the question it was built for. IsValidQA tests one answer against the settings, and
' IsRelevantToActivity matches activities by service key. Serialise copies the question key and
' settings into a flat structure before XML encoding, and Deserialise finds the question again
' among all services loaded from the database. Completed and NotApplicable exclude each other, so
' the order in which they are set matters.
Imports System.Xml.Serialization
Imports System.IO
Public Class ServiceQuestionFilter
  Inherits Foundation.DynamicEntity(Of ServiceQuestion)

#Region " Private members "
  Private m_serviceQuestion As ServiceQuestion
#End Region

#Region " Constructors "
  Public Sub New(ByVal serviceQuestion As ServiceQuestion)
    m_serviceQuestion = serviceQuestion

    Entity1 = serviceQuestion

  End Sub
#End Region

#Region " Properties "

  Private m_Completed As Boolean
  Public Property Completed As Boolean
    Get
      Return m_Completed
    End Get
    Set(ByVal value As Boolean)
      ' While NotApplicable is True, setting Completed is silently ignored, so the two flags can
      ' never both be True.
      If value <> m_Completed And Not NotApplicable Then
        m_Completed = value
      End If
    End Set
  End Property

  Public Property LastUpdatedOnFilter As Foundation.DateRangePickerState

  Private m_NotApplicable As Boolean
  Public Property NotApplicable As Boolean
    Get
      Return m_NotApplicable
    End Get
    Set(ByVal value As Boolean)
      ' This mirrors Completed: with Completed already True, setting NotApplicable to True leaves
      ' it False.
      If value <> m_NotApplicable And Not Completed Then
        m_NotApplicable = value
      End If
    End Set
  End Property

  Public ReadOnly Property Service As String
    Get
      Return m_serviceQuestion.Service.GetAlias
    End Get
  End Property

#End Region

#Region " Public methods "

  Public Function IsActive() As Boolean

    ' A filter with both flags False and no date range is inactive and lets every answer through.
    Return Completed Or NotApplicable Or LastUpdatedOnFilter IsNot Nothing

  End Function

  Public Function IsValidQA(ByVal questionAnswer As QuestionAnswer) As Boolean
    Dim isValid As Boolean
    If questionAnswer Is Nothing Then

      ' A missing answer passes only when the filter is inactive, because any active setting
      ' expects a real answer to test.
      isValid = If(Me.IsActive, False, True)

    Else
      ' With no range set, the date test passes; otherwise the answer's LastUpdatedOn must satisfy
      ' the range.
      Dim isValid1 As Boolean = LastUpdatedOnFilter Is Nothing OrElse LastUpdatedOnFilter.IsValidDate(questionAnswer.LastUpdatedOn, True)
      ' With neither flag set, any completion state passes. Otherwise both flags must match the
      ' answer exactly. For example, a filter with Completed True accepts an answer that is
      ' Completed True and NotApplicable False, and rejects one that is Completed False.
      Dim isValid2 As Boolean = (Not Completed And Not NotApplicable) Or (Completed = questionAnswer.Completed And NotApplicable = questionAnswer.NotApplicable)

      isValid = (isValid1 And isValid2)
    End If

    Return isValid
  End Function

  Public Function IsRelevantToActivity(ByVal activity As Activity) As Boolean

    ' Matching is by the service's primary key, not object identity, and activity must not be
    ' Nothing.
    Return Entity1.Service.PrimaryKey.Equals(activity.Service.PrimaryKey)

  End Function

#End Region

#Region " Shared methods "

  ''' <summary>
  ''' The date range is held as its own serialised string, which stays Nothing when the filter has
  ''' no range.
  ''' </summary>
  Public Structure ServiceQuestionFilterXmlSerialiser
    Public QuestionID As Guid
    Public Completed As Boolean
    Public LastUpdatedOnFilter As String
    Public NotApplicable As Boolean

  End Structure

  Public Shared Function Serialise(ByVal serviceQuestionFilter As ServiceQuestionFilter) As String

    If serviceQuestionFilter Is Nothing Then Throw New ArgumentNullException("serviceQuestionFilter", "The serviceQuestionFilter cannot be NULL")

    '1. create a copy of the filter, but using a serializable property
    Dim serialiser As New ServiceQuestionFilterXmlSerialiser
    With serialiser
      ' Only the question's key is written, so the question must be looked up again when
      ' deserialising.
      .QuestionID = serviceQuestionFilter.Entity1.PrimaryKey
      .Completed = serviceQuestionFilter.Completed
      If serviceQuestionFilter.LastUpdatedOnFilter IsNot Nothing Then .LastUpdatedOnFilter = Foundation.DateRangePickerState.Serialise(serviceQuestionFilter.LastUpdatedOnFilter)
      .NotApplicable = serviceQuestionFilter.NotApplicable
    End With

    '2. Serialise the serialiser object
    Dim serialiserInstance As New XmlSerializer(GetType(ServiceQuestionFilterXmlSerialiser))
    Dim retString As String
    Using textWriter As New StringWriter
      serialiserInstance.Serialize(textWriter, serialiser)
      retString = textWriter.ToString
    End Using

    Return retString

  End Function

  Public Shared Function Deserialise(ByVal xmlString As String) As ServiceQuestionFilter

    If String.IsNullOrWhiteSpace(xmlString) Then Throw New ArgumentNullException("xmlStirng", "The xmlString cannot be NULL or empty")

    '1. Deserialise the xml string
    Dim serialiser As ServiceQuestionFilterXmlSerialiser
    Dim serialiserInstance As New XmlSerializer(GetType(ServiceQuestionFilterXmlSerialiser))
    Using textReader As New StringReader(xmlString)
      serialiser = CType(serialiserInstance.Deserialize(textReader), ServiceQuestionFilterXmlSerialiser)
    End Using

    '2. Initialise an instance of ServiceQuestionFilter class and return it.
    Dim serviceQuestion As ServiceQuestion
    Using sqlConn = OnSiteBusinessEntityBase.Connectivity.GetSqlConnection
      sqlConn.Open()
      ' Every service is loaded and searched for the saved question ID. If none holds it,
      ' serviceQuestion stays Nothing and no filter is built; Nothing is returned.
      Dim matchingService = Global.FenvoRix.OnSiteBusinessEntities.Service.Load(sqlConn, Nothing).Where(Function(x) x.Questions.Any(Function(y) y.PrimaryKey = serialiser.QuestionID)).FirstOrDefault
      serviceQuestion = If(matchingService Is Nothing, Nothing, matchingService.Questions.Where(Function(x) x.PrimaryKey = serialiser.QuestionID).FirstOrDefault)
    End Using

    ' If the saved question is no longer found, the caller gets Nothing instead of a filter.
    If serviceQuestion Is Nothing Then Return Nothing

    Dim serviceQuestionFilter As New ServiceQuestionFilter(serviceQuestion)
    ' Completed is restored before NotApplicable, so if both were True in the XML, NotApplicable
    ' is dropped by its setter.
    serviceQuestionFilter.Completed = serialiser.Completed
    If serialiser.LastUpdatedOnFilter IsNot Nothing Then serviceQuestionFilter.LastUpdatedOnFilter = Foundation.DateRangePickerState.Deserialise(serialiser.LastUpdatedOnFilter)
    serviceQuestionFilter.NotApplicable = serialiser.NotApplicable

    Return serviceQuestionFilter

  End Function

#End Region

End Class
