' Stand-in for the maker's data library (DocuPro; here the Prism-shaped event aggregator it uses), written for this project.
Namespace Prism.Events

    ''' <summary>On which thread a subscriber is called when the event is published.</summary>
    Public Enum ThreadOption
        ''' <summary>On the publisher's thread, before Publish returns.</summary>
        PublisherThread = 0
        ''' <summary>Posted to the UI SynchronizationContext the aggregator was given.</summary>
        UIThread = 1
        ''' <summary>On a thread-pool thread.</summary>
        BackgroundThread = 2
    End Enum

End Namespace
