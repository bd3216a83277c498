' Wraps one source image file with its page number and decides whether it should be imported into
' a document. ValidateImage first sets ShouldAdd from database lookups and wizard settings, then
' runs the shared sequence check against images already processed, but only when the image is to
' be added. AnalyzeImage runs that sequence check alone. The check marks a page non-sequential
' when its predecessor is missing from the given list, and once any listed image is
' non-sequential, later images are refused too.
Imports DocuPro.Common.Entities
Imports DocuPro.Services
Imports MoreLinq

Namespace POCO
Public Class Image

    Private ReadOnly _documentService As DocumentService

    Public Sub New(imagePageNumber As Integer, connectionString As String,
                   wizardSettings As DataIntegrationWizardSettings, fullImageFilePath As String)
        ImageEntity = New ImageEntity() With {.PageNumber = imagePageNumber}
        UserSettings = wizardSettings
        FullFilePath = fullImageFilePath
        FileName = IO.Path.GetFileName(fullImageFilePath)
        _documentService = New DocumentService(connectionString)
    End Sub
    Private Property UserSettings As DataIntegrationWizardSettings
    Public Property FileName As String
    Public Property FullFilePath As String
    Public Property IsNonSequential As Boolean
    Public Property ImageEntity As ImageEntity
    Public Property FoundInMelriBex As Boolean
    Public Property ShouldAdd As Boolean
    Public Property IsDuplicatedInSource As Boolean
    Public Sub AnalyzeImage(existingImages As List(Of Image))
        _HandleNonSequentialCheck(ImageEntity.PageNumber.Value, existingImages)
    End Sub
    Public Sub ValidateImage(documentId As Integer, documentNumber As String, existingImages As List(Of Image))
        FoundInMelriBex = _documentService.DoesPageExist(documentId, ImageEntity.PageNumber)
        ' When the page already exists and the wizard ignores documents with existing images, the
        ' image is added only if the document currently has no images at all.
        If FoundInMelriBex AndAlso UserSettings.SharedSettingsPage1.IgnoreDocumentsWithExistingImages Then
            ShouldAdd = _documentService.GetTotalImageCountForDocuments({documentId}.ToList,
                                                                        True) = 0
        Else
            If UserSettings.Step2Choice <> Enums.DataIntegrationWizardStep2Choice.CreateNew Then
                ' Outside CreateNew mode the image needs an existing document, so a zero or
                ' negative id means it is skipped.
                ShouldAdd = documentId > 0
            Else
                ShouldAdd = True
            End If
        End If

        If ShouldAdd Then
            _HandleNonSequentialCheck(ImageEntity.PageNumber.Value, existingImages)
        End If

    End Sub
    Private Function _IsPageNumberOutOfSync(newPages As List(Of Integer), pageNumber As Integer) As Boolean
        Dim _shouldAdd As Boolean
        ' For Integer, Nothing is 0, so this returns True exactly when pageNumber - 1 is missing;
        ' for example, existing pages {1, 2} with page 4 give True, and page 3 gives False.
        Dim _previousPage As Integer = If(newPages.Any(Function(item) item = pageNumber - 1),
                                          newPages.Where(Function(item) item = pageNumber - 1).ToList()(0),
                                          Nothing)
        If _previousPage = Nothing Then
            _shouldAdd = True
        End If
        Return _shouldAdd
    End Function

    Private Sub _HandleNonSequentialCheck(pageNumber As Integer, existingImages As List(Of Image))
        Dim _existingPages As List(Of Integer) = existingImages.Select(Function(i) i.ImageEntity.PageNumber.Value).ToList
        ' Page 1 never needs a predecessor.
        If pageNumber > 1 AndAlso _IsPageNumberOutOfSync(_existingPages, pageNumber) Then
            IsNonSequential = True
            ShouldAdd = False
        ElseIf existingImages.Any(Function(i) i.IsNonSequential) Then
            ShouldAdd = False
        End If

    End Sub

End Class
End Namespace
