' Three operations a run can perform; the bracketed [Import] is an escaped identifier named
' Import.
Namespace Enums
    Public Enum ImportOperation
        Analyze
        Validate
        [Import]
    End Enum
End Namespace
