' Stand-in for the maker's data library (DocuPro), written for this project.
Namespace DocuPro.Common.Entities

    ''' <summary>An instrument (document type), table Instruments.</summary>
    <Serializable>
    Public Class InstrumentEntity
        Public Property InstrumentId As Integer
        Public Property Code As String
        Public Property Name As String
        Public Property BookTypeID As Integer?
        Public Property IsDocumentType As Boolean?
        Public Property CanRelease As Boolean?
        Public Property Restricted As Boolean?
        Public Property Active As Boolean?
        Public Property ShowMainTab As Boolean?
        Public Property ShowFeeTab As Boolean?
        Public Property ShowRelatingTab As Boolean?
        Public Property ShowLegalsTab As Boolean?
        Public Property ShowExtendedTab As Boolean?
        Public Property ShowAssessorTab As Boolean?
        Public Property ShowCollateralTab As Boolean?
        Public Property ShowBirthTab As Boolean?
        Public Property ShowDeathTab As Boolean?
        Public Property ShowCPLTab As Boolean?
        Public Property ShowBusinessRegistrationTab As Boolean?
        Public Property ShowNotesTab As Boolean?
        Public Property Doclabel As String
        Public Property DocumentLabel2 As String
        Public Property SalesReport As Boolean?
        Public Property ERecord As Boolean?
        Public Property MortgageRegistration As Boolean?
        Public Property PT55 As Boolean?
        Public Property HasLabelsDefined As Boolean?
        Public Property ExportToiDoc As Boolean?
        Public Property LienSearch As Boolean?
    End Class

End Namespace
