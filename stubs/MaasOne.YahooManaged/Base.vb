' Stand-in for the download library's base (MaasOne.Base): every downloader runs its work off the
' calling thread and raises its completion on the thread that started it.
Imports System.Threading

Namespace Base

    Public Enum ConnectionState
        Success
        ErrorOccured
        Canceled
    End Enum

    Public Class ConnectionInfo
        Public Property State As ConnectionState
        Public Property StartTime As DateTime
        Public Property Exception As Exception
    End Class

    Public Class Response
        Public Property Connection As New ConnectionInfo
    End Class

    Public Class Response(Of T)
        Inherits Response
        Public Property Result As T
    End Class

    Public MustInherit Class Download

        Private ReadOnly mRunning As New List(Of Object)

        Public ReadOnly Property AsyncDownloadsCount As Integer
            Get
                SyncLock mRunning
                    Return mRunning.Count
                End SyncLock
            End Get
        End Property

        ''' <summary>Every running download completes with ConnectionState.Canceled.</summary>
        Public Sub CancelAsyncAll()
            SyncLock mRunning
                mRunning.Clear()
            End SyncLock
        End Sub

        ''' <summary>
        ''' Runs work on the thread pool and hands its response to complete on the caller's
        ''' synchronization context. progress lets the work post partial results the same way.
        ''' </summary>
        Protected Sub RunAsync(Of T, TResponse As {Response(Of T), New})(work As Func(Of Action(Of Action), T), complete As Action(Of TResponse))
            Dim context As SynchronizationContext = If(SynchronizationContext.Current, New SynchronizationContext())
            Dim token As New Object
            SyncLock mRunning
                mRunning.Add(token)
            End SyncLock
            Dim resp As New TResponse
            resp.Connection.StartTime = DateTime.Now
            Dim isRunning As Func(Of Boolean) = Function()
                                                    SyncLock mRunning
                                                        Return mRunning.Contains(token)
                                                    End SyncLock
                                                End Function
            Dim post As Action(Of Action) = Sub(a) context.Post(Sub(o) If isRunning() Then a(), Nothing)
            ThreadPool.QueueUserWorkItem(
                Sub(o)
                    Try
                        resp.Result = work(post)
                        resp.Connection.State = ConnectionState.Success
                    Catch ex As Exception
                        resp.Connection.State = ConnectionState.ErrorOccured
                        resp.Connection.Exception = ex
                    End Try
                    context.Post(Sub(o2)
                                     Dim wasRunning As Boolean
                                     SyncLock mRunning
                                         wasRunning = mRunning.Remove(token)
                                     End SyncLock
                                     If Not wasRunning Then resp.Connection.State = ConnectionState.Canceled
                                     complete(resp)
                                 End Sub, Nothing)
                End Sub)
        End Sub

    End Class

    Public Class DownloadCompletedEventArgs(Of TResponse)
        Inherits EventArgs
        Public Property Response As TResponse
        Public Property UserArgs As Object
    End Class

End Namespace
