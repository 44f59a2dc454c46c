Option Explicit On

Namespace cwUDTDEF

    ''' <summary>
    ''' Carries selection changes and the preview's requests to the host through one shared event.
    ''' While QueueEvents is set the events are held, and FireEventQueue raises them in order.
    ''' </summary>
    Public Class clsSelectionManager

        Public Enum EventType
            ''' <summary>An instance's Selected changed; the sender is the clsInstance.</summary>
            SelectionChanged
            RequestBuildInCAD
            ShowProperties
            FilterOut
            FilterIn
            ZoomToSelection
        End Enum

        Public Shared Event SelectionEvent(ByVal type As EventType, ByVal sender As Object)

        Public Shared QueueEvents As Boolean

        Private Shared ReadOnly HeldEvents As New List(Of KeyValuePair(Of EventType, Object))

        Public Shared Sub FireEvent(ByVal type As EventType, ByVal sender As Object)
            If QueueEvents Then
                HeldEvents.Add(New KeyValuePair(Of EventType, Object)(type, sender))
            Else
                RaiseEvent SelectionEvent(type, sender)
            End If
        End Sub

        Public Shared Sub FireEventQueue()
            Dim events As KeyValuePair(Of EventType, Object)() = HeldEvents.ToArray
            HeldEvents.Clear()
            For Each held As KeyValuePair(Of EventType, Object) In events
                RaiseEvent SelectionEvent(held.Key, held.Value)
            Next
        End Sub
    End Class

End Namespace
