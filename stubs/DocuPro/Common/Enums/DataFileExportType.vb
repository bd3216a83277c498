' Stand-in for the maker's data library (DocuPro), written for this project.
Namespace DocuPro.Common.Enums

    ''' <summary>The kind of data file.</summary>
    Public Enum DataFileExportType
        Delimited = 0
    End Enum

End Namespace
