' Two severity levels with display labels; Critical is 0, the default value.
Imports System.ComponentModel

Namespace Enums
    Public Enum SeverityLevel

        <Description("Critical")>
        Critical

        <Description("Non-Critical")>
        NonCritical

    End Enum
End Namespace
