' Stand-in for the NameParser library, written for this project.
Namespace NameParser

    ''' <summary>Parsing preference for HumanName.</summary>
    Public Enum Prefer
        ''' <summary>A comma means "Last, First Middle"; otherwise "First Middle Last".</summary>
        [Default] = 0
    End Enum

End Namespace
