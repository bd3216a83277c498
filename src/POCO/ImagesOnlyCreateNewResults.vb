' Holds the outcome of one run as separate lists per category, such as created images and
' documents, images rejected for file name format, invalid TIF, no matching document number or
' duplicated page numbers, plus a count of TIF files on disk. The constructor fills every list
' with an empty instance so callers can add entries at once, and the count starts at zero.
Imports DataIntegrationWizard.POCO
Imports DocuPro.Common.POCO

Namespace POCO
   Public Class ImagesOnlyCreateNewResults

      ''' <summary>
      ''' Lists start empty rather than Nothing, so reading Count on an untouched category gives
      ''' zero.
      ''' </summary>
      Public Sub New()
         ImagesCreated = New List(Of StringIntegerContainer)
         ImagesWithInvalidFileNameFormats = New List(Of String)
         ImagesWithNoMatchingDocumentNumber = New List(Of String)
         ImagesWithDuplicatedPageNumbers = New List(Of StringIntegerContainer)
         DocumentsCreated = New List(Of AddedDocumentListing)
         ExistingDocuments = New List(Of String)
         NonSequentialPages = New List(Of NonSequentialPagesListing)
         DocumentsInSource = New List(Of String)
         InvalidTIFImages = New List(Of String)
      End Sub

      Public Property DocumentsCreated As List(Of AddedDocumentListing)
      Public Property ExistingDocuments As List(Of String)
      Public Property ImagesCreated As List(Of StringIntegerContainer)

      Public Property ImagesWithInvalidFileNameFormats As List(Of String)
      Public Property InvalidTIFImages As List(Of String)
      Public Property ImagesWithNoMatchingDocumentNumber As List(Of String)
      Public Property ImagesWithDuplicatedPageNumbers As List(Of StringIntegerContainer)
      Public Property NonSequentialPages As List(Of NonSequentialPagesListing)
      Public Property DocumentsInSource As List(Of String)

      Public Property TifFilesOnDiskCount As Integer
   End Class
End Namespace
