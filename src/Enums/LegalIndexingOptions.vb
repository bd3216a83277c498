' Chooses which legal data is indexed, with explicit values 0 to 3.
Namespace Enums
    Public Enum LegalIndexingOptions
        NoLegals = 0
        Subdivision = 1
        CityAndSubdivision = 2
        NoCitiesOrSubdivisions = 3
    End Enum
End Namespace
