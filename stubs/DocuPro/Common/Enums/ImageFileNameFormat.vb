' Stand-in for the maker's data library (DocuPro), written for this project.
Imports System.ComponentModel

Namespace DocuPro.Common.Enums

    ''' <summary>
    ''' How a page image's file name carries the document number and page number.
    ''' The value 1 is the dash form; every other non-zero value is read as the dot form.
    ''' </summary>
    Public Enum ImageFileNameFormat
        <Description("None")>
        None = 0

        ''' <summary>Document number and page number separated by the last dash, e.g. "2019-000123-1.tif".</summary>
        <Description("DocumentNumber-PageNumber.tif (e.g. 2019-000123-1.tif)")>
        DocumentNumberDashPageNumber = 1

        ''' <summary>Document number and page number separated by the last dot before the extension, e.g. "DOC123.1.tif".</summary>
        <Description("DocumentNumber.PageNumber.tif (e.g. DOC123.1.tif)")>
        DocumentNumberDotPageNumber = 2
    End Enum

End Namespace
