' Stand-in for the maker's data library (DocuPro; here the Prism-shaped event aggregator it uses), written for this project.
Namespace Prism.Events

    ''' <summary>
    ''' Base of all events kept by an EventAggregator. The aggregator hands each event the UI
    ''' SynchronizationContext used for ThreadOption.UIThread subscribers.
    ''' </summary>
    Public MustInherit Class EventBase

        Private _synchronizationContext As System.Threading.SynchronizationContext

        ''' <summary>The context UIThread subscribers are posted to (set by the aggregator).</summary>
        Public Property SynchronizationContext As System.Threading.SynchronizationContext
            Get
                SyncLock Me
                    Return _synchronizationContext
                End SyncLock
            End Get
            Set(value As System.Threading.SynchronizationContext)
                SyncLock Me
                    _synchronizationContext = value
                End SyncLock
            End Set
        End Property

    End Class

End Namespace
