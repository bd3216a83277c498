' Stand-in for the maker's data library (DocuPro), written for this project.
Imports Prism.Events
Imports Utilities.Classes.Core

Namespace Utilities.Events

    ''' <summary>Published with the newly selected database (Nothing when the selection is cleared).</summary>
    Public Class DatabaseSelectionChanged
        Inherits PubSubEvent(Of DatabaseConnectionInfo)
    End Class

End Namespace
