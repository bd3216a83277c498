' Stand-in for the maker's data library (DocuPro), written for this project.
Namespace DocuPro.Common.Enums

    ''' <summary>The separator between the fields of a data file.</summary>
    Public Enum DataFileDelimiter
        Comma = 0
        Tab = 1
        Pipe = 2
        Other = 3
    End Enum

End Namespace
