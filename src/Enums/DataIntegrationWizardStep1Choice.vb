' Lists the choices for the first wizard step, from image and data imports through lookup-table
' imports to creating receipts, each with a DescriptionAttribute label for display.
Imports System.ComponentModel

Namespace Enums

    Public Enum DataIntegrationWizardStep1Choice

        ''' <summary>
        ''' Numbering starts at 1, so the default value 0 names no choice.
        ''' </summary>
        <Description("Import Image(s) Only")>
        ImagesOnly = 1

        <Description("Import Data Only")>
        DataOnly = 2

        <Description("Import Images & Data Together")>
        ImagesAndData = 3

        <Description("Data File w/ Specific Image Mapping")>
        DataFileWithMappedImages = 4

        <Description("Instrument Import")>
        InstrumentImport = 5

        <Description("City Import")>
        CitiesImport = 6

        <Description("Subdivisions Import")>
        SubdivisionsImport = 7

        <Description("TRS Import")>
        TRSImport = 8

        <Description("Customer Import")>
        CustomerImport = 9

        <Description("Create Receipts from Documents")>
        CreateReceipsFromDocuments = 10
    End Enum

End Namespace
