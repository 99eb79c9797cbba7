Public Class StoppageCorrespondenceOptions
  Inherits OutlookDocumentTemplateGenerationOptions

  Public Property Jobs As IEnumerable(Of Job)

#Region "OnSiteVersion2"

  Public Overrides Sub GetDetailsFrom(options As DocumentTemplateGenerationOptions)

    MyBase.GetDetailsFrom(options)

    If TypeOf options Is StoppageCorrespondenceOptions Then
      Me.Jobs = DirectCast(options, StoppageCorrespondenceOptions).Jobs
    End If
  End Sub

#End Region

End Class
