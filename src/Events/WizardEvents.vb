Imports DocuPro.Common.Entities
Imports DocuPro.Common.POCO

Namespace Events
    ''' <summary>
    ''' Published with the number of images processed so far; the form reports it as progress.
    ''' </summary>
    Public Class ImageProcessed
        Inherits PubSubEvent(Of Integer)
    End Class

    ''' <summary>
    ''' Published with True when the user cancels a running job.
    ''' </summary>
    Public Class DataIntegrationWorkerBackgroundWorkerCancelled
        Inherits PubSubEvent(Of Boolean)
    End Class

    ''' <summary>
    ''' Published when a document adds a city to the database, so the lists loaded by the results classes stay current.
    ''' </summary>
    Public Class CityAdded
        Inherits PubSubEvent(Of CityEntity)
    End Class

    ''' <summary>
    ''' Published when a document adds a subdivision to the database.
    ''' </summary>
    Public Class SubdivisionAdded
        Inherits PubSubEvent(Of SubdivisionEditItem)
    End Class
End Namespace
