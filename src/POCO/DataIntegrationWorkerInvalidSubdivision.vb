' Plain holder for a city name, a subdivision name and a line number, with no behaviour.
Imports DocuPro.Common.POCO
Imports DataIntegrationWizard.POCO

Namespace POCO
    Public Class DataIntegrationWorkerInvalidSubdivision
        Property CityName As String
        Property SubdivisionName As String
        Property LineNumber As Integer
    End Class
End Namespace
