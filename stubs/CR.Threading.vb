' Stand-in for the outside CR library's thread and queue classes: only the members SULogic calls.
Namespace CR.ThreadClasses
    ''' <summary>The hooks of a worker thread; Close ends the worker and runs OnThreadfinish once.</summary>
    Public MustInherit Class Safe2022Thread
        Inherits CR.Logging.LoggingClass
        Private _running As Boolean = True

        Protected MustOverride ReadOnly Property Name As String
        Protected MustOverride Sub ThreadFunctions()

        Protected MustOverride Sub Wait()

        Protected Overridable Sub OnThreadfinish()
            LogInDebug(Name & " finished")
        End Sub

        Public Sub Close()
            If Not _running Then Return
            _running = False
            OnThreadfinish()
        End Sub
    End Class
End Namespace

Namespace CR.SyncQue
    ''' <summary>A first-in first-out queue safe for several threads.</summary>
    Public Class SyncQueue(Of T)
        Private ReadOnly _items As New Queue(Of T)

        Public Sub AddToque(item As T)
            SyncLock _items
                _items.Enqueue(item)
            End SyncLock
        End Sub

        Public ReadOnly Property Count As Integer
            Get
                SyncLock _items
                    Return _items.Count
                End SyncLock
            End Get
        End Property

        ''' <summary>Nothing when the queue is empty.</summary>
        Public Function RemoveFirst() As T
            SyncLock _items
                If _items.Count = 0 Then Return Nothing
                Return _items.Dequeue()
            End SyncLock
        End Function
    End Class
End Namespace
