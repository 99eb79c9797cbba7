' Stand-in for FenvoRix.Foundation (the maker's framework, which can't be had): ComWrapper, a Using-block holder that releases a COM object.
Imports System.Runtime.CompilerServices
Imports System.Runtime.InteropServices

Namespace FenvoRix.Foundation

    Public NotInheritable Class ComWrapper

        Private Sub New()
        End Sub

        ''' <summary>Maps one value to another (e.g. a document to whether it is kept). Declared here so that files importing only ComWrapper see it; elsewhere it is named ComWrapper.UnaryTransform or found through that import.</summary>
        Public Delegate Function UnaryTransform(Of In T, Out TResult)(value As T) As TResult

        ''' <summary>Wraps <paramref name="wrappedObject"/>; disposing the wrapper runs <paramref name="releaseAction"/> (when given) and then releases the object.</summary>
        Public Shared Function Wrap(Of T)(wrappedObject As T, Optional releaseAction As Action(Of T) = Nothing) As ComWrapper(Of T)
            Return New ComWrapper(Of T)(wrappedObject, releaseAction)
        End Function

        ''' <summary>Holds a COM object for a Using block. Dispose runs the release action once, then frees the COM reference (if it is one).</summary>
        Public NotInheritable Class ComWrapper(Of T)
            Implements IDisposable

            Private ReadOnly m_ReleaseAction As Action(Of T)
            Private m_IsDisposed As Boolean

            Public Sub New(wrappedObject As T, Optional releaseAction As Action(Of T) = Nothing)
                Me.WrappedObject = wrappedObject
                m_ReleaseAction = releaseAction
            End Sub

            Public ReadOnly Property WrappedObject As T

            Public Sub Dispose() Implements IDisposable.Dispose
                If m_IsDisposed Then Return
                m_IsDisposed = True
                Dim obj As Object = WrappedObject
                If obj Is Nothing Then Return
                Try
                    If m_ReleaseAction IsNot Nothing Then m_ReleaseAction(WrappedObject)
                Finally
                    If Marshal.IsComObject(obj) Then Marshal.FinalReleaseComObject(obj)
                    _WrappedObject = Nothing
                End Try
            End Sub

        End Class

    End Class

    Public Module ComWrapperExtensions

        ''' <summary>As ComWrapper.Wrap, called on the object: <c>obj.Wrap</c>.</summary>
        <Extension()>
        Public Function Wrap(Of T)(wrappedObject As T, Optional releaseAction As Action(Of T) = Nothing) As ComWrapper.ComWrapper(Of T)
            Return ComWrapper.Wrap(wrappedObject, releaseAction)
        End Function

    End Module

End Namespace
