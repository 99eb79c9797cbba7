''' <summary>
''' Holds the settings for a work release document built from a Word template: the activities to
''' include, a note, and Boolean flags named for table columns and defect fields. It extends the
''' base template generation options. GetDetailsFrom fills an instance from another options object
''' in two steps: base details through the base class first, then these work release fields when the
''' source is the same type.
''' </summary>
Public Class WorkReleaseOptions
  Inherits WordDocumentTemplateGenerationOptions

#Region " Properties "
  ''' <summary>
  ''' No default is assigned, so Activities stays Nothing until set or copied in.
  ''' </summary>
  Public Property Activities As IEnumerable(Of Activity)
  Public Property Note As String
  ''' <summary>
  ''' Every Boolean flag here starts False until it is set or copied in.
  ''' </summary>
  Public Property ShowBookedColumn As Boolean
  Public Property ShowForecastedStartColumn As Boolean
  Public Property ShowStartColumn As Boolean
  Public Property ShowForecastedCompletionColumn As Boolean
  Public Property ShowBookedCompletionColumn As Boolean
  Public Property ShowCompletionColumn As Boolean
  Public Property ShowContactNameAndContactInfoColumn As Boolean
  Public Property ShowDefectDetail As Boolean
  Public Property ShowDefectAction As Boolean
  Public Property ShowDefectLocation As Boolean
  Public Property IsJobWorkRelease As Boolean
  Public Property BulkDefectWorkRelease As Boolean

  ''' <summary>
  ''' Copies the base details first. The work release fields are copied only when the source is a
  ''' WorkReleaseOptions; any other option type leaves them unchanged.
  ''' </summary>
  Public Overrides Sub GetDetailsFrom(options As DocumentTemplateGenerationOptions)
    ' Runs first, so base details are copied whatever the source's type.
    MyBase.GetDetailsFrom(options)

    ' A source of any other type, or Nothing, gives Nothing here rather than throwing.
    Dim workReleaseOptions As WorkReleaseOptions = TryCast(options, WorkReleaseOptions)
    If workReleaseOptions IsNot Nothing Then
      ' Copies the reference, so both option objects share the same Activities collection.
      Me.Activities = workReleaseOptions.Activities
      ' All fourteen properties declared in this class are copied, so afterwards these fields
      ' match the source's.
      Me.Note = workReleaseOptions.Note
      Me.ShowBookedColumn = workReleaseOptions.ShowBookedColumn
      Me.ShowCompletionColumn = workReleaseOptions.ShowCompletionColumn
      Me.ShowContactNameAndContactInfoColumn = workReleaseOptions.ShowContactNameAndContactInfoColumn
      Me.ShowForecastedCompletionColumn = workReleaseOptions.ShowForecastedCompletionColumn
      Me.ShowBookedCompletionColumn = workReleaseOptions.ShowBookedCompletionColumn
      Me.ShowForecastedStartColumn = workReleaseOptions.ShowForecastedStartColumn
      Me.ShowStartColumn = workReleaseOptions.ShowStartColumn
      Me.IsJobWorkRelease = workReleaseOptions.IsJobWorkRelease
      Me.ShowDefectAction = workReleaseOptions.ShowDefectAction
      Me.ShowDefectDetail = workReleaseOptions.ShowDefectDetail
      Me.ShowDefectLocation = workReleaseOptions.ShowDefectLocation
      Me.BulkDefectWorkRelease = workReleaseOptions.BulkDefectWorkRelease
    End If
  End Sub

#End Region

End Class
