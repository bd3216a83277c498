' Describes one page by its number and file names, plus independent Boolean flags set elsewhere
' for where it was found, whether its format is valid, duplication, removal errors and whether it
' should be added or skipped.
Namespace POCO
Public Class Page
#Region "Field Definitions"
    Public Property PageNumber As Integer
    Public Property FileName As String
    Public Property DocumentFoundInDataFile As Boolean
    Public Property FoundInMelriBex As Boolean
    Public Property ValidFileFormat As Boolean
    Public Property AddToMelriBex As Boolean
    Public Property IsNonSequential As Boolean
    Public Property IsDuplicatedInSource As Boolean
    Public Property FullFileName As String
    Public Property ErrorRemoving As Boolean
    Public Property FoundOnDisk As Boolean
    Public Property DocumentHasImagesAndSkipOptionSet As Boolean

#End Region 'Field Definitions
End Class
End Namespace
