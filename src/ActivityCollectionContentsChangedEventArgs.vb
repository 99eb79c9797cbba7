Imports System
Imports System.Collections.ObjectModel
Imports FenvoRix.Foundation
Imports System.Data.SqlClient
''' <summary>
''' Describes one activity added to or removed from an activity collection. The fields are
''' read-only, so handlers see only the values passed to the constructor.
''' </summary>
Public Class ActivityCollectionContentsChangedEventArgs
  Inherits EventArgs

  ''' <summary>
  ''' Defines the type of change made to the activity collection
  ''' </summary>
  Public Enum ContentChangeTypeEnum
    Added
    Removed
  End Enum

#Region "Public structures"
  ''' <summary>
  ''' Type of content change that occured
  ''' </summary>
  Public ReadOnly ContentChangeType As ContentChangeTypeEnum
  ''' <summary>
  ''' Activity that was added or removed
  ''' </summary>
  Public ReadOnly Activity As Activity
#End Region

#Region "Constructors"
  Public Sub New(ByVal activity As Activity, ByVal contentChangeType As ContentChangeTypeEnum)
    Me.ContentChangeType = contentChangeType
    Me.Activity = activity
  End Sub
#End Region

End Class
