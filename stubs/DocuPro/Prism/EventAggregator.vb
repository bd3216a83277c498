' Stand-in for the maker's data library (DocuPro; here the Prism-shaped event aggregator it uses), written for this project.
Imports System.Threading

Namespace Prism.Events

    ''' <summary>
    ''' Keeps one instance of each event type. UIThread subscribers of every event are posted to
    ''' SynchronizationContext (by default the context current when the aggregator was created).
    ''' </summary>
    Public Class EventAggregator

        Private ReadOnly _events As New Dictionary(Of Type, EventBase)
        Private _synchronizationContext As SynchronizationContext

        Public Sub New()
            Me.New(SynchronizationContext.Current)
        End Sub

        Public Sub New(uiContext As SynchronizationContext)
            _synchronizationContext = uiContext
        End Sub

        ''' <summary>
        ''' The UI context; setting it also moves every event already handed out to the new context.
        ''' </summary>
        Public Property SynchronizationContext As SynchronizationContext
            Get
                SyncLock _events
                    Return _synchronizationContext
                End SyncLock
            End Get
            Set(value As SynchronizationContext)
                SyncLock _events
                    _synchronizationContext = value
                    For Each existing In _events.Values
                        existing.SynchronizationContext = value
                    Next
                End SyncLock
            End Set
        End Property

        ''' <summary>The single instance of TEventType held by this aggregator (created on first request).</summary>
        Public Function GetEvent(Of TEventType As {EventBase, New})() As TEventType
            SyncLock _events
                Dim existing As EventBase = Nothing
                If _events.TryGetValue(GetType(TEventType), existing) Then
                    Return CType(existing, TEventType)
                End If

                Dim created As New TEventType()
                created.SynchronizationContext = _synchronizationContext
                _events.Add(GetType(TEventType), created)
                Return created
            End SyncLock
        End Function

    End Class

End Namespace
