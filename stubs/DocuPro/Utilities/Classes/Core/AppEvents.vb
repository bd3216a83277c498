' Stand-in for the maker's data library (DocuPro), written for this project.
Imports System.Threading
Imports Prism.Events

Namespace Utilities.Classes.Core

    ''' <summary>The application-wide event aggregator.</summary>
    Public NotInheritable Class AppEvents

        Private Sub New()
        End Sub

        ''' <summary>The one aggregator of the application.</summary>
        Public Shared ReadOnly Property DocuProEventAggregator As New EventAggregator(Nothing)

        ''' <summary>
        ''' Gives the aggregator the UI thread's context (call on the UI thread once its
        ''' SynchronizationContext exists); ThreadOption.UIThread subscribers are posted there.
        ''' </summary>
        Public Shared Sub Initialize(uiContext As SynchronizationContext)
            DocuProEventAggregator.SynchronizationContext = uiContext
        End Sub

    End Class

End Namespace
