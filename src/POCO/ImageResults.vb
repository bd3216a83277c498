Namespace POCO

''' <summary>
''' Collects the counts and lists for the image import results page.
''' </summary>
Public Class ImageResults

#Region "Properties"

		'' Stats for the results page.
    Public Property TifFilesOnDiskCount As Integer    ' Number of Tifs that were found on disk.
    Public Property MultiPageTiffCount As Integer     ' Number of multi-page Tifs on disk.
    Public Property SinglePageTiffCount As Integer    ' Number of single-page Tifs on disk.

    ''' <summary>
    ''' Every list starts empty rather than Nothing, so items can be added without a null check.
    ''' </summary>
    Public Property DocumentsFromImagesOLD As New List(Of String)
    Public Property DocumentsFromImages As New List(Of DocumentWithPagesListing)
    ''' <summary>
    ''' This list and DocumentsFoundInMelriBex are separate lists, one for documents not found in
    ''' MelriBex and one for documents found there.
    ''' </summary>
    Public Property DocumentsNotFoundInMelriBex As New List(Of DocumentWithPagesListing)
    Public Property DuplicateSourceFiles As New List(Of DuplicateFileListing)
    Public Property DocumentsFoundInMelriBex As New List(Of DocumentWithPagesListing)
    Public Property FileTypes As New List(Of DocuPro.Common.POCO.StringIntegerContainer)
    Public Property ImagesWithInvalidFileNameFormats As New List(Of String)
    Public Property InvalidTIFImages As New List(Of String)
    Public Property NonSequentialPages As New List(Of NonSequentialPagesListing)
    Public Property NewDocumentsWithImages As New List(Of ImagesAddedToNewDocumentListing)
    Public Property SourceFilesListing As New List(Of DocuPro.Common.POCO.Lookups.StringValueComboBoxItem)
    ''' <summary>
    ''' This list and DocumentsNotFoundInDataFile are separate lists, one for documents found in the
    ''' data file and one for documents not found there.
    ''' </summary>
    Public Property DocumentsFoundInDataFile As New List(Of DocumentWithPagesListing)
    Public Property DocumentsNotFoundInDataFile As New List(Of DocumentWithPagesListing)
    ' This one contains a list of image file names that do not match any document number listed in the 
    ' data file and therefore they will be ignored when uploading image files.
    Public Property ImagesWithNoMatchingDocumentNumber As New List(Of String)
    Public Property ImagesWithDuplicatedPageNumbers As New List(Of DocuPro.Common.POCO.StringIntegerContainer)
    Public Property ImagesAddedToExistingDocuments As New List(Of DocumentWithPagesListing)
    Public Property MultiPageTiffFiles As New List(Of String)
#End Region

End Class

End Namespace
