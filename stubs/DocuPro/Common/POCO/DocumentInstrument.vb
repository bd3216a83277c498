' Stand-in for the maker's data library (DocuPro), written for this project.
Namespace DocuPro.Common.POCO

    ''' <summary>An instrument attached to a document, with the instrument's name.</summary>
    <Serializable>
    Public Class DocumentInstrument
        Public Property DocumentId As Integer
        Public Property InstrumentId As Integer
        Public Property InstrumentName As String
        Public Property IsPrimary As Boolean
    End Class

End Namespace
