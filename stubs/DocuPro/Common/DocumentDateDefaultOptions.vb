' Stand-in for the maker's data library (DocuPro), written for this project.
Namespace DocuPro.Common

    ''' <summary>What a document date is set to when the data does not give one.</summary>
    Public Enum DocumentDateDefaultOptions
        NullDate = 0
        OldestCommonlyUsedDate = 1
        CurrentDate = 2
    End Enum

End Namespace
