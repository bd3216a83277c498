' Says whether a duplicate was found inside the file or in the database.
Namespace Enums
    Public Enum DuplicateType
        InFile
        InDatabase
    End Enum
End Namespace
