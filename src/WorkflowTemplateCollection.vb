''' <summary>
''' Keeps the default-template flags exclusive within the collection. When one template turns on its
''' default contact, job or job-variation flag, every other template in the collection holding that
''' same flag has it turned off and is saved at once. Handlers are attached on insert and detached
''' on removal, so templates removed from the collection no longer affect it.
''' </summary>
Public Class WorkflowTemplateCollection
  Inherits Foundation.BusinessEntityCollection(Of WorkflowTemplate)

  Protected Overridable Sub WorkflowTemplate_PropertyChanged(ByVal sender As Object, ByVal e As System.ComponentModel.PropertyChangedEventArgs)
    If e.PropertyName = WorkflowTemplate.IsDefaultContactTemplateDescriptor.Name Then
      Dim _WorkflowTemplate As WorkflowTemplate = sender
      ' Turning a flag off raises the same event but does nothing here, which also stops the
      ' resets in the loop below from recursing.
      If _WorkflowTemplate.IsDefaultContactTemplate Then
        ' Clear all others contact entries
        For Each _WorkflowTemplateOther As WorkflowTemplate In Me.Except({_WorkflowTemplate}).Where(Function(wt As WorkflowTemplate) wt.IsDefaultContactTemplate)
          _WorkflowTemplateOther.IsDefaultContactTemplate = False
          SaveWorkflowTemplate(_WorkflowTemplateOther)
        Next
      End If
    End If
    If e.PropertyName = WorkflowTemplate.IsDefaultJobTemplateDescriptor.Name Then
      Dim _WorkflowTemplate As WorkflowTemplate = sender
      If _WorkflowTemplate.IsDefaultJobTemplate Then
        ' Clear all others job entries
        For Each _WorkflowTemplateOther As WorkflowTemplate In Me.Except({_WorkflowTemplate}).Where(Function(wt As WorkflowTemplate) wt.IsDefaultJobTemplate)
          _WorkflowTemplateOther.IsDefaultJobTemplate = False
          SaveWorkflowTemplate(_WorkflowTemplateOther)
        Next
      End If
    End If
    If e.PropertyName = WorkflowTemplate.IsDefaultJobVariationTemplateDescriptor.Name Then
      Dim _WorkflowTemplate As WorkflowTemplate = sender
      If _WorkflowTemplate.IsDefaultJobVariationTemplate Then
        ' Clear all others job variation entries
        For Each _WorkflowTemplateOther As WorkflowTemplate In Me.Except({_WorkflowTemplate}).Where(Function(wt As WorkflowTemplate) wt.IsDefaultJobVariationTemplate)
          _WorkflowTemplateOther.IsDefaultJobVariationTemplate = False
          SaveWorkflowTemplate(_WorkflowTemplateOther)
        Next
      End If
    End If
  End Sub
  Private Sub SaveWorkflowTemplate(ByVal workflowTemplateToSave As WorkflowTemplate)
    ' Each reset template is saved in its own connection and transaction, so one failure does not
    ' undo the others.
    Using _SqlConn = OnSiteBusinessEntities.OnSiteBusinessEntityBase.Connectivity.GetSqlConnection()
      Try
        _SqlConn.Open()
        Using _SqlTrans = _SqlConn.BeginTransaction()
          workflowTemplateToSave.SaveEntity(_SqlConn, _SqlTrans)
          _SqlTrans.Commit()
        End Using
        ' Called only after the commit succeeds, so the entity is marked saved only when the
        ' database holds the change.
        workflowTemplateToSave.EndSaveEntity()
      Catch _Ex As Exception
        ' The exception is logged and not rethrown, so the calling loop goes on to the remaining
        ' templates.
        workflowTemplateToSave.CancelSaveEntity()
        Foundation.LogFile.EnterException("frmWorkflowTemplateControl.SaveWorkflowTemplate", _Ex, $"Attempted to save Workflow Template named '{workflowTemplateToSave.Name} '.")
      End Try
    End Using
  End Sub

  Protected Overrides Sub OnItemInserted(ByVal item As WorkflowTemplate)
    AddHandler item.PropertyChanged, AddressOf WorkflowTemplate_PropertyChanged
    MyBase.OnItemInserted(item)
  End Sub

  Protected Overrides Sub OnItemRemoved(ByVal item As WorkflowTemplate)
    ' Detaching the handler stops a removed template from clearing flags on templates that are
    ' still in the collection.
    RemoveHandler item.PropertyChanged, AddressOf WorkflowTemplate_PropertyChanged
    MyBase.OnItemRemoved(item)
  End Sub


End Class
