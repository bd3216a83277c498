' Stand-in for the maker's data library (DocuPro), written for this project.
Namespace DocuPro.Common.Entities

    ''' <summary>Links a document to an instrument, with its book/page (table DocInstruments).</summary>
    <Serializable>
    Public Class DocumentInstrumentEntity
        Public Property DocumentInstrumentId As Integer
        Public Property DocumentId As Integer
        Public Property InstrumentId As Integer
        Public Property IsPrimary As Boolean
        Public Property Book As String
        Public Property Page As String
        Public Property VolCert As String
    End Class

End Namespace
