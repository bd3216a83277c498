' Stand-in for the maker's data library (DocuPro), written for this project.
Imports DocuPro.Common.Entities

Namespace DocuPro.Common.POCO

    ''' <summary>A party to save together with its address and PT55 name split (either may be Nothing).</summary>
    <Serializable>
    Public Class PartyWithAddressAndPt55Party
        Public Property Party As PartyEntity
        Public Property PartyAddress As PartyAddressEntity
        Public Property PT55PartyNameEntity As Pt55PartyNameEntity
    End Class

End Namespace
