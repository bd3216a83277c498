' Stand-in for the maker's data library (DocuPro), written for this project.
Imports DocuPro.Common.Entities

Namespace DocuPro.Common.Arguments

    ''' <summary>The instrument to save; its InstrumentId is filled in by the save.</summary>
    Public Class SaveInstrumentArgs
        Public Property Instrument As InstrumentEntity
    End Class

End Namespace
