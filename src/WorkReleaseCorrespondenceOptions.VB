Public Class WorkReleaseCorrespondenceOptions
  Inherits OutlookDocumentTemplateGenerationOptions

  Public Property Activities As IEnumerable(Of Activity)

  Public Property Note As String

  Public Property ShowBookedColumn As Boolean
  Public Property ShowForecastedStartColumn As Boolean
  Public Property ShowStartColumn As Boolean
  Public Property ShowForecastedCompletionColumn As Boolean
  Public Property ShowBookedCompletionColumn As Boolean
  Public Property ShowCompletionColumn As Boolean
  Public Property ShowContactNameAndContactInfoColumn As Boolean

#Region "Setting Options from Work Order"

  Public Property ShowDefectAction As Boolean
  Public Property ShowDefectDetail As Boolean
  Public Property ShowDefectLocation As Boolean
  Public Property IsJobWorkRelease As Boolean
  Public Property BulkDefectWorkRelease As Boolean


#End Region


#Region "OnSiteVersion2"

  Public Overrides Sub GetDetailsFrom(options As DocumentTemplateGenerationOptions)

    MyBase.GetDetailsFrom(options)

    If TypeOf options Is WorkReleaseCorrespondenceOptions Then
      With DirectCast(options, WorkReleaseCorrespondenceOptions)
        Me.Activities = .Activities
        Me.Note = .Note
        Me.ShowBookedColumn = .ShowBookedColumn
        Me.ShowCompletionColumn = .ShowCompletionColumn
        Me.ShowContactNameAndContactInfoColumn = .ShowContactNameAndContactInfoColumn
        Me.ShowForecastedCompletionColumn = .ShowForecastedCompletionColumn
        Me.ShowBookedCompletionColumn = .ShowBookedCompletionColumn
        Me.ShowDefectDetail = .ShowDefectDetail
        Me.ShowDefectAction = .ShowDefectAction
        Me.ShowForecastedStartColumn = .ShowForecastedStartColumn
        Me.ShowStartColumn = .ShowStartColumn
        Me.IsJobWorkRelease = .IsJobWorkRelease
        Me.BulkDefectWorkRelease = .BulkDefectWorkRelease
        Me.ServiceProvider = .ServiceProvider
        Me.ShowDefectLocation = .ShowDefectLocation
      End With
    End If
  End Sub

  ''' <summary>
  ''' This is the version of GetDetailsFrom that accepts a WorkReleaseOptions in order to apply the options set in the
  ''' user interface.
  ''' </summary>
  Public Overloads Sub GetDetailsFrom(options As WorkReleaseOptions)

    MyBase.GetDetailsFrom(options)

    Me.Activities = options.Activities
    Me.Note = options.Note
    Me.ShowBookedColumn = options.ShowBookedColumn
    Me.ShowCompletionColumn = options.ShowCompletionColumn
    Me.ShowContactNameAndContactInfoColumn = options.ShowContactNameAndContactInfoColumn
    Me.ShowForecastedCompletionColumn = options.ShowForecastedCompletionColumn
    Me.ShowDefectDetail = options.ShowDefectDetail
    Me.ShowDefectAction = options.ShowDefectAction
    Me.ShowBookedCompletionColumn = options.ShowBookedCompletionColumn
    Me.ShowForecastedStartColumn = options.ShowForecastedStartColumn
    Me.ShowStartColumn = options.ShowStartColumn
    Me.IsJobWorkRelease = options.IsJobWorkRelease
    Me.BulkDefectWorkRelease = options.BulkDefectWorkRelease
    Me.ServiceProvider = options.ServiceProvider
    Me.MessageToAttachDocumentTo = options.MessageToAttachDocumentTo
    Me.ShowDefectLocation = options.ShowDefectLocation
  End Sub

#End Region

End Class
