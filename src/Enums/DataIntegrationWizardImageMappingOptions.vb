' Two ways an image can map: to a TIFF file or to a folder.
Namespace Enums
    Public Enum DataIntegrationWizardImageMappingOptions
        MapsToTIFFIle = 1
        MapsToFolder = 2
    End Enum
End Namespace
