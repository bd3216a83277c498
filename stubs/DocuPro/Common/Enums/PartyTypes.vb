' Stand-in for the maker's data library (DocuPro), written for this project.
Namespace DocuPro.Common.Enums

    ''' <summary>The side of a document a party is on (PartyEntity.PartyType).</summary>
    Public Enum PartyTypes
        Grantor = 1
        Grantee = 2
    End Enum

End Namespace
