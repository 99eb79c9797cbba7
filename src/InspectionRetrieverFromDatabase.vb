' Loads inspections from the database for callers that use the inspection repository interface.
' InitialiseRepository stores the load options, and GetEntities opens a connection and a
' transaction and passes both to Inspection.Load, together with those options.
Imports System.Data.SqlClient
Public Class InspectionRetrieverFromDatabase
  Implements Inspections.IInspectionRepository

  Private m_LoadOptions As Inspections.InspectionLoadOptions

  Public Sub InitialiseRepository(loadOptions As Inspections.InspectionLoadOptions) Implements Inspections.IInspectionRepository.InitialiseRepository
    m_LoadOptions = loadOptions
  End Sub

  Public Sub InsertEntity(entity As Inspections.Inspection) Implements Inspections.IInspectionRepository.InsertEntity
    Throw New NotImplementedException
  End Sub

  Public Sub DeleteEntity(entity As Inspections.Inspection) Implements Inspections.IInspectionRepository.DeleteEntity
    Throw New NotImplementedException
  End Sub

  Public Sub Save() Implements Inspections.IInspectionRepository.Save
    Throw New NotImplementedException
  End Sub

  Public Sub Dispose() Implements Inspections.IInspectionRepository.Dispose
    Throw New NotImplementedException
  End Sub

  Public Function GetEntities() As IEnumerable(Of Inspections.Inspection) Implements Inspections.IInspectionRepository.GetEntities
    ' If InitialiseRepository was never called, default load options are created here and kept, so
    ' later calls reuse the same instance.
    If m_LoadOptions Is Nothing Then
      m_LoadOptions = New Inspections.InspectionLoadOptions()
    End If
    Using sqlConn As SqlConnection = OnSiteBusinessEntityBase.Connectivity.GetSqlConnection
      sqlConn.Open()
      Using sqlTrans As SqlTransaction = sqlConn.BeginTransaction
        ' A new retriever instance, not Me, is handed to Inspection.Load. The Return leaves both
        ' Using blocks, so the transaction and the connection are disposed as soon as Load
        ' returns.
        Return Inspections.Inspection.Load(m_LoadOptions, New InspectionRetrieverFromDatabase(), sqlConn, sqlTrans)
      End Using
    End Using
  End Function

End Class
