' STAND-IN for ObriVia.SignalR: there is no SignalR server here. Events pushed to a user are kept
' in memory per user name, so that the code that pushes them runs.
Imports System.Collections.Concurrent

Namespace ObriVia.SignalR
    Public Class EventHelper
        Public Enum eEventClass
            Push = 0
        End Enum

        Public Enum eEventType
            Notify = 0
        End Enum

        Public ReadOnly EventClass As eEventClass
        Public ReadOnly EventType As eEventType
        Public sender As Object
        Public masterIdentity As String

        Public Sub New(eventClass As eEventClass, eventType As eEventType)
            Me.EventClass = eventClass
            Me.EventType = eventType
        End Sub
    End Class

    Public NotInheritable Class Events
        ''' <summary>The events pushed to each user, oldest first.</summary>
        Public Shared ReadOnly Pushed As New ConcurrentDictionary(Of String, ConcurrentQueue(Of EventHelper))(StringComparer.OrdinalIgnoreCase)

        Public Shared Sub FireGenericUserEvent(helper As EventHelper, userName As Object)
            Pushed.GetOrAdd(Convert.ToString(userName), Function(k) New ConcurrentQueue(Of EventHelper)()).Enqueue(helper)
        End Sub
    End Class
End Namespace
