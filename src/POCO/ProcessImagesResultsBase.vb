' Collects the outcome of scanning a folder of image files and matching them to documents, and
' writes it as timestamped text reports into the output folder from UserSettings. SetFileDetails
' and GetDocumentNumber fill the extension tally, the TIFF counts and the lists of unreadable or
' badly named files. Documents holds ImageDocument entries whose images carry ShouldAdd,
' FoundInMelriBex and IsNonSequential flags, and the read-only properties recompute from it on
' every read. Four writers produce a summary or a critical-issue file for the attach-to-existing
' or add-new-documents mode, with names and wording set by args.IsValidating. UserSettings,
' StartTime and EndTime must be set before writing.
Imports System.IO
Imports System.Text
Imports System.Text.RegularExpressions
Imports DataIntegrationWizard.Args
Imports DataIntegrationWizard.Core
Imports DocuPro.Common.POCO
Imports DocuPro.Common.POCO.Lookups
Imports DocuPro.Services
Imports MoreLinq.Extensions

Namespace POCO
    Public Class ProcessImagesResultsBase
        ''' <summary>
        ''' Report file name prefixes. Each writer appends an underscore, StartTime formatted as
        ''' yyyyMMddHHmmss and ".txt". A validation run and a processing run therefore never share a
        ''' file name, while the summary and critical-issue files of one run share the same
        ''' timestamp.
        ''' </summary>
        Private Const validate_images_summary_file_name As String = "Validate Images - Summary"
        Private Const validate_images_critical_issues_file_name As String = "Validate Images - Critical Issues"
        Private Const process_images_summary_file_name As String = "Process Images - Summary"
        Private Const process_images_critical_issues_file_name As String = "Process Images - Critical Issues"

        ''' <summary>
        ''' Backing field for ConnectionString, kept separately so that the setter can also rebuild
        ''' DocumentService from the same value.
        ''' </summary>
        Private _connectionString As String

        ''' <summary>
        ''' Creates the four lists that lack an As New initializer, so that Add, Any and Count in
        ''' the tallies and reports never meet Nothing. Documents, SourceFilesInSourceDirectory and
        ''' DuplicateSourceFiles are created by their own declarations.
        ''' </summary>
        Public Sub New()
            FileTypes = New List(Of StringIntegerContainer)
            InvalidTIFImages = New List(Of ImageFileException)
            ImagesWithInvalidFileNameFormats = New List(Of ImageFileException)
            MultiPageTiffFiles = New List(Of ImageFileException)
        End Sub

        ''' <summary>
        ''' Decides single- versus multi-page by decoding the file with the WPF TIFF decoder and
        ''' counting its frames. A file whose content is not a readable TIFF makes the decoder
        ''' throw, and that exception leaves this function. The Using block closes the stream on
        ''' both paths, so the file is not left open.
        ''' </summary>
        Private Function _IsMultipageTiff(filePath As String) As Boolean
            Dim isMultipage As Boolean = False

            Using fs As FileStream = File.OpenRead(filePath)
                Dim decoder = New System.Windows.Media.Imaging.TiffBitmapDecoder(fs, System.Windows.Media.Imaging.BitmapCreateOptions.PreservePixelFormat, System.Windows.Media.Imaging.BitmapCacheOption.Default)

                isMultipage = decoder.Frames.Count > 1
            End Using

            Return isMultipage
        End Function

        Protected Property DocumentService As DocumentService
        Protected Property DocumentNumber As String
        Protected Property DocumentId As Integer
        Protected Property StartTime As DateTime
        Protected Property EndTime As DateTime
        Protected Property UserSettings As DataIntegrationWizardSettings
        ''' <summary>
        ''' Every assignment replaces DocumentService with a new instance built from the new string.
        ''' Set this before any code that relies on DocumentService.
        ''' </summary>
        Protected Property ConnectionString As String
            Set(value As String)
                _connectionString = value
                DocumentService = New DocumentService(_connectionString)
            End Set
            Get
                Return _connectionString
            End Get
        End Property

        ''' <summary>
        ''' One entry per distinct extension, compared case-insensitively, with IntegerValue as its
        ''' running count. For files "a.tif", "b.TIF" and "c.pdf", the result is ".tif" = 2 and
        ''' ".pdf" = 1; StringValue keeps the casing of the first file seen.
        ''' </summary>
        Protected Property FileTypes As List(Of StringIntegerContainer)
        ''' <summary>
        ''' Files that SetFileDetails could not process. Their count is added into
        ''' ImagesNotAddedCount and reported as invalid images in both summaries.
        ''' </summary>
        Protected Property InvalidTIFImages As List(Of ImageFileException)

        ''' <summary>
        ''' Counts every image of each document that has any gap, not just the flagged ones, because
        ''' the whole document is skipped. Documents of 5 and 3 images, each with one flagged page,
        ''' give 8.
        ''' </summary>
        Protected ReadOnly Property PagesSkippedDueToAnyPagesBeingNonSequential As Integer
            Get
                Dim totalImagesSkipped As Integer = 0

                For Each doc As ImageDocument In DocumentsWithNonSequentialPages
                    totalImagesSkipped += doc.Images.Count
                Next

                Return totalImagesSkipped
            End Get
        End Property

        ''' <summary>
        ''' Counts only the flagged images themselves. A 5-image document with 2 flagged images adds
        ''' 2 here but 5 to PagesSkippedDueToAnyPagesBeingNonSequential.
        ''' </summary>
        Protected ReadOnly Property NonSequentialPageCount As Integer
            Get
                Dim nonSequentialCount As Integer = 0

                For Each document As ImageDocument In DocumentsWithNonSequentialPages
                    nonSequentialCount += document.Images.Where(Function(i) i.IsNonSequential).Count
                Next

                Return nonSequentialCount
            End Get
        End Property

        Protected ReadOnly Property DocumentsWithNonSequentialPages As List(Of ImageDocument)
            Get
                ' MoreLinq DistinctBy keeps the first document for each DocumentNumber. If
                ' Documents held two entries with the same number, only the first one's images
                ' reach the two counts above.
                Return Documents.Where(Function(d) d.Images.Any(Function(i) i.IsNonSequential)).Select(Function(d) d).DistinctBy(Function(d) d.DocumentNumber).ToList
            End Get
        End Property

        ''' <summary>
        ''' Filled by the catch in GetDocumentNumber, with at most one entry per full path (compared
        ''' case-insensitively). The writers list it sorted by path and add its count into
        ''' ImagesNotAddedCount.
        ''' </summary>
        Protected Property ImagesWithInvalidFileNameFormats As List(Of ImageFileException)

        ''' <summary>
        ''' Rises only for .tif files the decoder could open, whether single- or multi-page.
        ''' Unreadable files go to InvalidTIFImages instead.
        ''' </summary>
        Public Property TifFilesOnDiskCount As Integer
        Protected Property MultiPageTiffFiles As List(Of ImageFileException)
        ''' <summary>
        ''' The summary uses this count and the next two only when Step2Choice is
        ''' RemoveExistingImagesAndReplaceWithNewImages. ExistingPages are the pages already stored
        ''' for a document; ImagesNotOnDiskCount is the subset whose FoundOnDisk is False.
        ''' </summary>
        Protected ReadOnly Property DocumentsWithRemovedImagesCount As Integer
            Get
                Return Documents.Where(Function(item) item.ExistingPages.Any()).Count()
            End Get
        End Property
        Protected ReadOnly Property RemovedImagesCount As Integer
            Get
                Return Documents.SelectMany(Function(doc) doc.ExistingPages).Count()
            End Get
        End Property
        Protected ReadOnly Property ImagesNotOnDiskCount As Integer
            Get
                Return Documents.SelectMany(Function(doc) doc.ExistingPages.Where(Function(page) Not page.FoundOnDisk)).Count()
            End Get
        End Property
        Protected ReadOnly Property DocumentsWithImagesAddedCount As Integer
            Get
                ' A document counts when it saved without error and has at least one image to add.
                ' Together with the next property this splits Documents in two, so both counts add
                ' up to Documents.Count.
                Return Documents.Where(Function(item) If(Not item.ErrorOccurredSaving, item.Images.Any(Function(image) image.ShouldAdd), False)).Count()
            End Get
        End Property

        Protected ReadOnly Property DocumentsWithImagesNotAddedCount As Integer
            Get
                ' The complement of DocumentsWithImagesAddedCount: a document with a save error,
                ' or one with no image marked ShouldAdd.
                Return Documents.Where(Function(item) If(Not item.ErrorOccurredSaving, Not item.Images.Any(Function(image) image.ShouldAdd), True)).Count()
            End Get
        End Property

        Protected ReadOnly Property ImagesAddedCount As Integer
            Get
                ' The Any filter does not change the sum, since a document without ShouldAdd
                ' images adds 0, but excluding save-error documents does. For two clean documents
                ' with 3 and 2 ShouldAdd images and one failed document with 4, the result is 5.
                Dim selectedDocuments = Documents.Where(Function(doc) If(Not doc.ErrorOccurredSaving, doc.Images.Any(Function(page) page.ShouldAdd), False)).Select(Function(d) d).ToList

                Return selectedDocuments.Sum(Function(d) d.Images.Where(Function(i) i.ShouldAdd).Count)
            End Get
        End Property

        Protected ReadOnly Property ImagesToAddThatExistInMelriBexCount As Integer
            Get
                ' Counts images that will be added although they already exist; the attach reports
                ' show this as the overwrite figure when IgnoreDocumentsWithExistingImages is off.
                Dim selectedDocuments = Documents.Where(Function(doc) If(Not doc.ErrorOccurredSaving, doc.Images.Any(Function(page) page.ShouldAdd), False)).Select(Function(d) d).ToList

                Return selectedDocuments.Sum(Function(d) d.Images.Where(Function(i) i.ShouldAdd AndAlso i.FoundInMelriBex).Count)
            End Get
        End Property

        Protected ReadOnly Property ImagesToSkipThatExistInMelriBexCount As Integer
            Get
                ' Limited to documents that exist in MelriBex and saved without error.
                Dim selectedDocuments = Documents.Where(Function(doc) If(Not doc.ErrorOccurredSaving AndAlso doc.ExistsInMelriBex, doc.Images.Any(Function(page) Not page.ShouldAdd), False)).Select(Function(d) d).ToList

                ' Counts images left out by ShouldAdd that were found already existing; the attach
                ' reports show this as the skip figure when IgnoreDocumentsWithExistingImages is
                ' on.
                Return selectedDocuments.Sum(Function(d) d.Images.Where(Function(i) Not i.ShouldAdd AndAlso i.FoundInMelriBex).Count)
            End Get
        End Property

        Protected ReadOnly Property ImagesToSkipBecauseDocumentDoesNotExist As Integer
            Get
                ' Counts every image of a document that does not exist, whatever its ShouldAdd
                ' flag or save error. It computes the same sum as
                ' ImagesWithNoMatchingDocumentInMelriBexCount.
                Dim selectedDocuments = Documents.Where(Function(doc) Not doc.ExistsInMelriBex).Select(Function(d) d).ToList

                Return selectedDocuments.Sum(Function(d) d.Images.Count)
            End Get
        End Property

        Protected ReadOnly Property ImagesToSkipBecauseDocumentExists As Integer
            Get
                ' Add-new-documents counterpart of the property above: every image of a document
                ' that already exists, which that mode skips entirely.
                Dim selectedDocuments = Documents.Where(Function(doc) doc.ExistsInMelriBex).Select(Function(d) d).ToList

                Return selectedDocuments.Sum(Function(d) d.Images.Count)
            End Get
        End Property

        Protected ReadOnly Property DocumentsInImagesThatAreNotInMelriBex As List(Of ImageDocument)
            Get
                ' This list and the next one split Documents by ExistsInMelriBex alone. The
                ' critical-issue writers list them by document number together with their page
                ' numbers.
                Dim selectedDocuments = Documents.Where(Function(doc) Not doc.ExistsInMelriBex).Select(Function(d) d).ToList

                Return selectedDocuments
            End Get
        End Property

        Protected ReadOnly Property DocumentsInImagesThatAreInMelriBex As List(Of ImageDocument)
            Get
                Dim selectedDocuments = Documents.Where(Function(doc) doc.ExistsInMelriBex).Select(Function(d) d).ToList

                Return selectedDocuments
            End Get
        End Property

        Protected ReadOnly Property DocumentsWhereErrorOccurredSaving As List(Of ImageDocument)
            Get
                ' Only the critical-issue and summary writers for a processing run read this; a
                ' validation run leaves its sections out.
                Return Documents.Where(Function(d) d.ErrorOccurredSaving).ToList
            End Get
        End Property

        Protected ReadOnly Property DocumentsWithImagesAdded As List(Of ImageDocument)
            Get
                ' The list form of DocumentsWithImagesAddedCount, using the same condition.
                Return Documents.Where(Function(d) If(Not d.ErrorOccurredSaving, d.Images.Any(Function(image) image.ShouldAdd), False)).ToList
            End Get
        End Property

        Protected ReadOnly Property DocumentsWithImagesNotAdded As List(Of ImageDocument)
            Get
                ' Unlike DocumentsWithImagesNotAddedCount, a clean document qualifies here if any
                ' single image is not marked ShouldAdd. A document with both kinds of images
                ' therefore appears in this list and in DocumentsWithImagesAdded.
                Return Documents.Where(Function(doc) If(Not doc.ErrorOccurredSaving, doc.Images.Any(Function(image) Not image.ShouldAdd), True)).ToList
            End Get
        End Property

        Protected ReadOnly Property DocumentsFoundWithImagesThatExistInMelriBex As List(Of ImageDocument)
            Get
                ' Picks clean documents with any image that already exists, whether or not that
                ' image is marked ShouldAdd. The attach critical-issue file uses it for both the
                ' skip and the overwrite wording.
                Return Documents.Where(Function(doc) If(Not doc.ErrorOccurredSaving, doc.Images.Any(Function(image) image.FoundInMelriBex), False)).ToList
            End Get
        End Property

        Protected ReadOnly Property ImagesNotAddedCount As Integer
            Get
                ' Counts only images with ShouldAdd False in the selected documents, then adds
                ' every invalid TIFF and every badly named file. One document with 1 image not to
                ' add, 2 invalid TIFFs and 1 bad name give 4.
                Dim selectedDocuments = Documents.Where(Function(doc) If(Not doc.ErrorOccurredSaving, doc.Images.Any(Function(page) Not page.ShouldAdd), True)).Select(Function(d) d).ToList

                Return selectedDocuments.Sum(Function(d) d.Images.Where(Function(i) Not i.ShouldAdd).Count) + InvalidTIFImages.Count + ImagesWithInvalidFileNameFormats.Count
            End Get
        End Property

        Protected ReadOnly Property DocsWithImagesAlreadyInMelriBex As List(Of ImageDocument)
            Get
                ' Narrows DocumentsWithImagesNotAdded to documents with at least one image already
                ' present.
                Return DocumentsWithImagesNotAdded.Where(Function(doc) doc.Images.Any(Function(page) page.FoundInMelriBex)).Select(Function(doc) doc).ToList
            End Get
        End Property

        Protected ReadOnly Property ImagesAlreadyInMelriBexCount As Integer
            Get
                ' Counts every already-present image of those documents, including any that are
                ' also marked ShouldAdd.
                Return DocsWithImagesAlreadyInMelriBex.SelectMany(Function(item) item.Images.Where(Function(i) i.FoundInMelriBex)).Count
            End Get
        End Property

        Protected ReadOnly Property ImagesWithNoMatchingDocumentInMelriBexCount As Integer
            Get
                Return Documents.Where(Function(item) Not item.ExistsInMelriBex).Select(Function(item) item).Sum(Function(item) item.Images.Count)
            End Get
        End Property

        Protected ReadOnly Property ImagesWithNoMatchingDocument As List(Of ImageDocument)
            Get

            End Get
        End Property

        Protected ReadOnly Property ImagesWithNoMatchingDocumentInDataFileCount As List(Of ImageDocument)
            Get

            End Get
        End Property

        ''' <summary>
        ''' SinglePageTiffCount and the MultiPageTiffFiles list are filled from the same decoder
        ''' check, so together they cover the TIFFs counted in TifFilesOnDiskCount by
        ''' SetFileDetails.
        ''' </summary>
        Protected Property SinglePageTiffCount As Integer
        ''' <summary>
        ''' Only its Count is read here, for the "files in source directory" line of both summaries.
        ''' </summary>
        Protected Property SourceFilesInSourceDirectory As New List(Of StringValueComboBoxItem)
        ''' <summary>
        ''' Each entry has a FileName and the LocationsFound where that name occurs. The
        ''' critical-issue files print each location on its own line, indented with two tabs.
        ''' </summary>
        Protected Property DuplicateSourceFiles As New List(Of DuplicateFileListing)

        Public Property Documents As New List(Of ImageDocument)

        ''' <summary>
        ''' Derives the document number by cutting the page-number segment and the extension off the
        ''' end of the file name. Files whose extension does not contain ".tif" return an empty
        ''' string untouched. Any exception while parsing records the file in
        ''' ImagesWithInvalidFileNameFormats and also returns the empty string, so an empty result
        ''' means "no document" in both cases.
        ''' </summary>
        Protected Function GetDocumentNumber(fileInfo As IO.FileInfo) As String
            Dim documentNumber = String.Empty

            If fileInfo.Extension.ToLower.Contains(".tif") Then
                Try
                    ' Format 1 separates parts with dashes; every other ImageNameFormatId is
                    ' treated as the dot format.
                    If UserSettings.SharedSettingsPage1.ImageNameFormatId = 1 Then
                        'ProjectNumber-DocumentNumber-PageNumber.TIF
                        Dim dashes As Integer = fileInfo.Name.Length - fileInfo.Name.Replace("-", String.Empty).Length
                        ' The dash count is the index of the last segment. For "P1-D22-003.tif",
                        ' dashes is 2, the lowered name without ".tif" is "p1-d22-003", and index
                        ' 2 gives "003". Replace removes every occurrence of the extension text,
                        ' not just the trailing one.
                        Dim pageNumberWithExtension = fileInfo.Name.ToLower.Replace(fileInfo.Extension.ToLower, String.Empty).Split("-"c)(dashes)
                        ' The +1 drops the separator before the page segment: 14 - (3 + 4 + 1) = 6
                        ' keeps "P1-D22", in the original casing. "scan.tif" has no dash, so the
                        ' whole stem is the segment and the length is 8 - 9 = -1; Substring throws
                        ' and the catch records the file.
                        documentNumber = fileInfo.Name.Substring(0, fileInfo.Name.Length - (pageNumberWithExtension.Length + fileInfo.Extension.Length + 1))

                    Else
                        'ProjectNumber.DocumentNumber.PageNumber.TIF
                        Dim dots As Integer = fileInfo.Name.Length - fileInfo.Name.Replace(".", String.Empty).Length

                        If dots > 1 Then
                            ' Once the extension is removed one dot fewer remains, so index dots - 1 is
                            ' the last segment. For "P1.D22.003.tif", dots is 3 and the segment is
                            ' "003"; the next line then keeps 14 - (3 + 4 + 1) = 6 characters,
                            ' "P1.D22".
                            Dim pageNumberWithExtension = fileInfo.Name.ToLower.Replace(fileInfo.Extension.ToLower, String.Empty).Split("."c)(dots - 1)
                            documentNumber = fileInfo.Name.Substring(0, fileInfo.Name.Length - (pageNumberWithExtension.Length + fileInfo.Extension.Length + 1))

                        End If
                    End If

                Catch fex As Exception
                    ' Checks by full path, case-insensitively, so a file parsed more than once is
                    ' listed once. Because a file is only added when absent, SingleOrDefault finds
                    ' at most one match.
                    Dim imageFileException = (From item As ImageFileException In ImagesWithInvalidFileNameFormats
                                              Where item.FilePath.Equals(fileInfo.FullName, StringComparison.OrdinalIgnoreCase)).SingleOrDefault

                    If imageFileException Is Nothing Then
                        Dim suppressedFile As New ImageFileException(fileInfo.Name, fileInfo.FullName)
                        ImagesWithInvalidFileNameFormats.Add(suppressedFile)
                    End If
                End Try
            End If

            Return documentNumber
        End Function
        ''' <summary>
        ''' Tallies the file's extension, then opens a .tif file as a TIFF to sort it into single- or
        ''' multi-page. If anything throws, the file goes into InvalidTIFImages and
        ''' TifFilesOnDiskCount is not incremented, but its extension has already been counted in
        ''' FileTypes.
        ''' </summary>
        Protected Sub SetFileDetails(fileInfo As IO.FileInfo)
            Try
                ' The first file with a new extension starts its entry at 1; later ones raise that
                ' entry's count.
                If Not FileTypes.Any(Function(type) type.StringValue.Equals(fileInfo.Extension, StringComparison.OrdinalIgnoreCase)) Then
                    FileTypes.Add(New StringIntegerContainer With {.StringValue = fileInfo.Extension, .IntegerValue = 1})
                Else
                    ' Only one entry can match, because entries are added only when no match
                    ' exists. SingleOrDefault therefore returns that entry rather than throwing.
                    Dim type = FileTypes.SingleOrDefault(Function(fileType) fileType.StringValue.Equals(fileInfo.Extension, StringComparison.OrdinalIgnoreCase))

                    type.IntegerValue += 1
                End If
                ' Other files are counted by extension only.
                If Not fileInfo.Extension.ToLower.Contains("tif") Then Exit Sub
                ' A .tif file the TIFF decoder cannot read throws here and lands in the catch below.
                If _IsMultipageTiff(fileInfo.FullName) Then
                    Dim ior As New ImageFileException(fileInfo.Name, fileInfo.FullName)
                    MultiPageTiffFiles.Add(ior)

                Else
                    SinglePageTiffCount += 1
                End If

                ' Skipped when the decoder throws, so unreadable TIFFs are tallied by extension
                ' but not as TIFFs on disk.
                TifFilesOnDiskCount += 1
            Catch ex As Exception
                Dim ipr As New ImageFileException(fileInfo.Name, fileInfo.FullName)
                InvalidTIFImages.Add(ipr)
            End Try
        End Sub

        ''' <summary>
        ''' Writes the attach-to-existing summary. Nothing is written when UserSettings is Nothing.
        ''' Every figure is read from the derived properties at this moment, so Documents and the
        ''' file lists must be complete before this call.
        ''' </summary>
        Protected Sub WriteAttachToExistingSummaryResults(args As DataIntegrationWizardArgs)
            If UserSettings IsNot Nothing Then
                Dim NewFileName As String
                Dim Succeedword As String
                Dim FailWord As String

                ' A validation run says "would be" and "would not be", a processing run "were" and
                ' "were not". The same words fill every line below.
                If args.IsValidating Then
                    NewFileName = $"{validate_images_summary_file_name}_{StartTime.ToString("yyyyMMddHHmmss")}.txt"
                    Succeedword = "would be"
                    FailWord = "would not be"
                Else
                    NewFileName = $"{process_images_summary_file_name}_{Me.StartTime.ToString("yyyyMMddHHmmss")}.txt"
                    Succeedword = "were"
                    FailWord = "were not"
                End If

                Dim NewFilePath As String = System.IO.Path.Combine(Me.UserSettings.SharedSettingsPage1.OutputFileFolder, NewFileName)
                Dim sb As New StringBuilder
                ' The lazy pattern removes each tag on its own: "<b>Title</b>" becomes "Title". A
                ' greedy ".*" would remove everything from the first "<" to the last ">".
                Dim header = Regex.Replace(GetFormattedReviewText(args.BaseTitle, args.SecondaryTitle, args.ConnectionText, True, UserSettings, StartTime, EndTime), "<.*?>", "")

                sb.AppendLine(header)
                sb.AppendLine($"Number of files in source directory (including subdirectories): {(SourceFilesInSourceDirectory.Count.ToString("N0"))}")
                sb.AppendLine($"Number of .tif files in source directory (including subdirectories): {TifFilesOnDiskCount.ToString("N0")}")

                ' The removal figures are written only when the run replaces existing images.
                If UserSettings.Step2Choice = Enums.DataIntegrationWizardStep2Choice.RemoveExistingImagesAndReplaceWithNewImages Then
                    sb.AppendLine($"Number of documents found that images that {Succeedword} removed from: {DocumentsWithRemovedImagesCount.ToString("N0")}")
                    sb.AppendLine($"Number of images that {Succeedword} removed from the database (and file system if they exist): {RemovedImagesCount.ToString("N0")}")
                    sb.AppendLine($"Number of images that have a database entry but the file does not exist on disk: {ImagesNotOnDiskCount.ToString("N0")}")

                    If Not args.IsValidating Then
                    End If
                End If

                sb.AppendLine($"Number of documents found in source file: {Documents.Count.ToString("N0")}")
                sb.AppendLine($"Number of documents found that images {Succeedword} added to: {DocumentsWithImagesAddedCount.ToString("N0")}")
                sb.AppendLine($"Number of documents found that images {FailWord} added to: {DocumentsWithImagesNotAddedCount.ToString("N0")}")
                sb.AppendLine($"Number of images {Succeedword} be added: {ImagesAddedCount.ToString("N0")}")
                sb.AppendLine($"Number of images that {FailWord} added: {ImagesNotAddedCount.ToString("N0")}")
                sb.AppendLine()

                sb.AppendLine("******************* Critical Issues - Will Prevent Data From Loading *******************")
                sb.AppendLine()

                ' The option decides whether images already in MelriBex are reported as
                ' skipped or as overwritten; only one of the two counts is shown.
                If UserSettings.SharedSettingsPage1.IgnoreDocumentsWithExistingImages Then
                    sb.AppendLine($"  There {Succeedword} {ImagesToSkipThatExistInMelriBexCount.ToString("N0")} images skipped because option is set to skip documents with existing images")
                Else
                    sb.AppendLine($"  There are {ImagesToAddThatExistInMelriBexCount.ToString("N0")} images that {Succeedword} overwritten because option is not set to skip documents with existing images")
                End If

                sb.AppendLine($"  There {Succeedword} {ImagesToSkipBecauseDocumentDoesNotExist.ToString("N0")} images skipped because the document does not exist in MelriBex")

                sb.AppendLine($"  There are {DuplicateSourceFiles.Count.ToString("N0")} images duplicated in source directory")
                sb.AppendLine($"  There are {ImagesWithInvalidFileNameFormats.Count.ToString("N0")} .tif files with an invalid file naming format")
                sb.AppendLine($"  There are {InvalidTIFImages.Count.ToString("N0")} invalid images")

                ' The data-file line appears only when images are imported with data. If the
                ' property yields Nothing, "?." and If fall back to 0.
                If UserSettings.Step1Choice = Enums.DataIntegrationWizardStep1Choice.ImagesAndData Then
                    sb.AppendLine($"  There are {If(ImagesWithNoMatchingDocumentInDataFileCount?.Count, 0).ToString("N0")} images with no matching document in source file")
                End If

                ' The first number counts the documents with gaps and the second every image in
                ' them, since all pages of such a document are skipped.
                sb.AppendLine($"  There are {DocumentsWithNonSequentialPages.Count.ToString("N0")} documents missing pages where all of the pages will be skipped for a total of {PagesSkippedDueToAnyPagesBeingNonSequential.ToString("N0")} images")

                ' Save errors can only come from a processing run, so validation leaves this line
                ' out.
                If Not args.IsValidating Then
                    sb.AppendLine($"  There are {DocumentsWhereErrorOccurredSaving.Count.ToString("N0")} documents with images where an error occurred while saving")
                End If

                sb.AppendLine()
                sb.AppendLine("****************************************************************************************")

                WriteAllTextToFile(sb.ToString, NewFilePath)
            End If
        End Sub

        ''' <summary>
        ''' Writes the attach-mode critical-issue file. Unlike the summary writer it does not check
        ''' UserSettings, so UserSettings must be set before the call. Each section is added only
        ''' when it has entries and sets criticalIssuesFound.
        ''' </summary>
        Protected Sub WriteAttachToExistingCriticalResults(args As DataIntegrationWizardArgs)
            Dim NewFileName As String

            If args.IsValidating Then
                NewFileName = $"{validate_images_critical_issues_file_name}_{StartTime.ToString("yyyyMMddHHmmss")}.txt"
            Else
                NewFileName = $"{process_images_critical_issues_file_name}_{StartTime.ToString("yyyyMMddHHmmss")}.txt"
            End If

            Dim NewFilePath As String = System.IO.Path.Combine(Me.UserSettings.SharedSettingsPage1.OutputFileFolder, NewFileName)
            Dim sb As New StringBuilder
            Dim header = Regex.Replace(GetFormattedReviewText(args.BaseTitle, args.SecondaryTitle, args.ConnectionText, True, UserSettings, StartTime, EndTime), "<.*?>", "")
            Dim criticalIssuesFound As Boolean = False

            sb.AppendLine(header)

            ' Shown when either count is positive; the option chooses the skip or the overwrite
            ' wording, but both list the same documents.
            If ImagesToSkipThatExistInMelriBexCount > 0 OrElse ImagesToAddThatExistInMelriBexCount > 0 Then
                sb.AppendLine("*******************************************************************************")
                sb.AppendLine()

                If UserSettings.SharedSettingsPage1.IgnoreDocumentsWithExistingImages Then
                    sb.AppendLine($"There were {DocumentsFoundWithImagesThatExistInMelriBex.Count.ToString("N0")} Documents with images that already exist in MelriBex for a total of {ImagesToSkipThatExistInMelriBexCount} images that will be skipped:")
                Else
                    sb.AppendLine($"There were {DocumentsFoundWithImagesThatExistInMelriBex.Count.ToString("N0")} Documents with images that already exist in MelriBex for a total of {ImagesToAddThatExistInMelriBexCount} images that will be overwritten:")
                End If

                sb.AppendLine()

                ' Lists each document's pages already in MelriBex, whether or not they are
                ' marked to be added; documents with a save error are left out.
                For Each document In DocumentsFoundWithImagesThatExistInMelriBex.OrderBy(Function(r) r.DocumentNumber).ToList
                    sb.AppendLine($"{vbTab}Document Number: {document.DocumentNumber}")
                    sb.AppendLine()

                    For Each image In document.Images.Where(Function(i) i.FoundInMelriBex)
                        sb.AppendLine($"{vbTab}Page Number: {image.ImageEntity.PageNumber}")
                    Next

                    sb.AppendLine()
                Next

                sb.AppendLine("*******************************************************************************")
                sb.AppendLine()

                criticalIssuesFound = True
            End If

            ' Lists every image of each missing document, with a blank line after each page.
            If ImagesToSkipBecauseDocumentDoesNotExist > 0 Then
                sb.AppendLine("*******************************************************************************")
                sb.AppendLine()

                sb.AppendLine($"There were {DocumentsInImagesThatAreNotInMelriBex.Count.ToString("N0")} Documents found in the images that do not exist in MelriBex for a total of  {ImagesToSkipBecauseDocumentDoesNotExist} images that will be skipped:")
                sb.AppendLine()

                For Each document In DocumentsInImagesThatAreNotInMelriBex.OrderBy(Function(r) r.DocumentNumber).ToList
                    sb.AppendLine($"{vbTab}Document Number: {document.DocumentNumber}")

                    For Each image In document.Images
                        sb.AppendLine($"{vbTab}Page Number: {image.ImageEntity.PageNumber}")
                        sb.AppendLine()
                    Next

                    sb.AppendLine()
                Next

                sb.AppendLine("*******************************************************************************")
                sb.AppendLine()

                criticalIssuesFound = True
            End If

            ' Listed by full path so that files from the same folder appear together.
            If ImagesWithInvalidFileNameFormats.Any Then
                sb.AppendLine("*******************************************************************************")
                sb.AppendLine()

                sb.AppendLine($"There were {ImagesWithInvalidFileNameFormats.Count.ToString("N0")} images with invalid filename formats:")
                sb.AppendLine()

                For Each result In ImagesWithInvalidFileNameFormats.OrderBy(Function(r) r.FilePath).ToList
                    sb.AppendLine($"{vbTab}File Name: {result.FileName}")
                    sb.AppendLine($"{vbTab}Path: {result.FilePath}")
                    sb.AppendLine()
                Next

                sb.AppendLine("*******************************************************************************")
                sb.AppendLine()

                criticalIssuesFound = True
            End If

            If DuplicateSourceFiles.Any Then
                sb.AppendLine("*******************************************************************************")
                sb.AppendLine()

                sb.AppendLine($"There were {DuplicateSourceFiles.Count.ToString("N0")} duplicated images:")
                sb.AppendLine()

                For Each result In DuplicateSourceFiles.OrderBy(Function(r) r.FileName).ToList
                    sb.AppendLine($"{vbTab}File Name: {result.FileName}")

                    For Each location In result.LocationsFound
                        sb.AppendLine($"{vbTab}{vbTab}{location}")
                    Next

                    sb.AppendLine()
                Next

                sb.AppendLine("*******************************************************************************")
                sb.AppendLine()

                criticalIssuesFound = True
            End If

            ' Recovers the missing page numbers by walking each document's images with a counter
            ' that starts at 1. Every image advances the counter by one; a flagged image first
            ' prints each number below its PageNumber. For images 1, 2 and 5 with 5 flagged, the
            ' counter reaches 3, prints 3 and 4, then moves on to 6. This works only when Images
            ' are in ascending page order.
            If DocumentsWithNonSequentialPages.Any Then
                sb.AppendLine("*******************************************************************************")
                sb.AppendLine()

                sb.AppendLine($"There were {DocumentsWithNonSequentialPages.Count.ToString("N0")} documents with missing pages:")
                sb.AppendLine()

                For Each document In DocumentsWithNonSequentialPages.OrderBy(Function(r) r.DocumentNumber).DistinctBy(Function(d) d.DocumentNumber).ToList
                    sb.AppendLine($"{vbTab}Document Number: {document.DocumentNumber}")
                    sb.AppendLine($"{vbTab}Missing Pages:")
                    Dim fileCount = 1

                    For Each image In document.Images
                        If image.IsNonSequential Then
                            While fileCount < image.ImageEntity.PageNumber
                                sb.AppendLine($"{vbTab}{vbTab}{fileCount.ToString}")
                                fileCount += 1
                            End While
                            fileCount += 1
                        Else
                            fileCount += 1
                        End If
                    Next

                    sb.AppendLine()
                Next

                sb.AppendLine("*******************************************************************************")
                sb.AppendLine()

                criticalIssuesFound = True
            End If

            ' Save errors exist only after processing, so validation skips this section.
            If Not args.IsValidating Then
                If DocumentsWhereErrorOccurredSaving.Any Then
                    sb.AppendLine("*******************************************************************************")
                    sb.AppendLine()

                    sb.AppendLine($"There were {DocumentsWhereErrorOccurredSaving.Count.ToString("N0")} Documents where an error occurred saving images (no images saved for this document):")
                    sb.AppendLine()

                    For Each document In DocumentsWhereErrorOccurredSaving.OrderBy(Function(r) r.DocumentNumber).ToList
                        sb.AppendLine($"{vbTab}Document Number: {document.DocumentNumber}")
                        sb.AppendLine($"{vbTab}Document Number: {document.SaveError}")
                        sb.AppendLine()
                    Next

                    sb.AppendLine("*******************************************************************************")
                    sb.AppendLine()

                    criticalIssuesFound = True
                End If
            End If

            ' Reached with the flag still False only when every section above was empty, so the
            ' file always has at least the header and one line.
            If Not criticalIssuesFound Then
                sb.AppendLine("***** There were no critical issues found *****")
            End If

            WriteAllTextToFile(sb.ToString, NewFilePath)

        End Sub

        ''' <summary>
        ''' Critical-issue file for the add-new-documents mode, where a document that already exists
        ''' in MelriBex is the problem and all its images are skipped. It shares the attach
        ''' mode's file name, missing-page listing and save-error section.
        ''' </summary>
        Protected Sub WriteAddNewDocumentsCriticalResults(args As DataIntegrationWizardArgs)
            Dim NewFileName As String

            If args.IsValidating Then
                NewFileName = $"{validate_images_critical_issues_file_name}_{StartTime.ToString("yyyyMMddHHmmss")}.txt"
            Else
                NewFileName = $"{process_images_critical_issues_file_name}_{StartTime.ToString("yyyyMMddHHmmss")}.txt"
            End If
            Dim NewFilePath As String = System.IO.Path.Combine(Me.UserSettings.SharedSettingsPage1.OutputFileFolder, NewFileName)
            Dim sb As New StringBuilder
            Dim header = Regex.Replace(GetFormattedReviewText(args.BaseTitle, args.SecondaryTitle, args.ConnectionText, True, UserSettings, StartTime, EndTime), "<.*?>", "")
            Dim criticalIssuesFound As Boolean = False

            sb.AppendLine(header)

            ' In this mode a document that already exists is the problem, so all its images are
            ' listed, with a blank line after each page.
            If ImagesToSkipBecauseDocumentExists > 0 Then
                sb.AppendLine("*******************************************************************************")
                sb.AppendLine()

                sb.AppendLine($"There were {DocumentsInImagesThatAreInMelriBex.Count.ToString("N0")} Documents found in the images that already exist in MelriBex for a total of  {ImagesToSkipBecauseDocumentExists} images that will be skipped:")
                sb.AppendLine()

                For Each document In DocumentsInImagesThatAreInMelriBex.OrderBy(Function(r) r.DocumentNumber).ToList
                    sb.AppendLine($"{vbTab}Document Number: {document.DocumentNumber}")

                    For Each image In document.Images
                        sb.AppendLine($"{vbTab}Page Number: {image.ImageEntity.PageNumber}")
                        sb.AppendLine()
                    Next

                    sb.AppendLine()
                Next

                sb.AppendLine("*******************************************************************************")
                sb.AppendLine()

                criticalIssuesFound = True
            End If

            ' Same listing as in the attach-mode critical-issue file, sorted by full path.
            If ImagesWithInvalidFileNameFormats.Any Then
                sb.AppendLine("*******************************************************************************")
                sb.AppendLine()

                sb.AppendLine($"There were {ImagesWithInvalidFileNameFormats.Count.ToString("N0")} images with invalid filename formats:")
                sb.AppendLine()

                For Each result In ImagesWithInvalidFileNameFormats.OrderBy(Function(r) r.FilePath).ToList
                    sb.AppendLine($"{vbTab}File Name: {result.FileName}")
                    sb.AppendLine($"{vbTab}Path: {result.FilePath}")
                    sb.AppendLine()
                Next

                sb.AppendLine("*******************************************************************************")
                sb.AppendLine()

                criticalIssuesFound = True
            End If

            If DuplicateSourceFiles.Any Then
                sb.AppendLine("*******************************************************************************")
                sb.AppendLine()

                sb.AppendLine($"There were {DuplicateSourceFiles.Count.ToString("N0")} duplicated images:")
                sb.AppendLine()

                For Each result In DuplicateSourceFiles.OrderBy(Function(r) r.FileName).ToList
                    sb.AppendLine($"{vbTab}File Name: {result.FileName}")

                    For Each location In result.LocationsFound
                        sb.AppendLine($"{vbTab}{vbTab}{location}")
                    Next

                    sb.AppendLine()
                Next

                sb.AppendLine("*******************************************************************************")
                sb.AppendLine()

                criticalIssuesFound = True
            End If

            ' Same missing-page walk as in the attach-mode writer; it depends on Images being in
            ' ascending page order.
            If DocumentsWithNonSequentialPages.Any Then
                sb.AppendLine("*******************************************************************************")
                sb.AppendLine()

                sb.AppendLine($"There were {DocumentsWithNonSequentialPages.Count.ToString("N0")} documents with missing pages:")
                sb.AppendLine()

                For Each document In DocumentsWithNonSequentialPages.OrderBy(Function(r) r.DocumentNumber).DistinctBy(Function(d) d.DocumentNumber).ToList
                    sb.AppendLine($"{vbTab}Document Number: {document.DocumentNumber}")
                    sb.AppendLine($"{vbTab}Missing Pages:")
                    Dim fileCount = 1

                    For Each image In document.Images
                        If image.IsNonSequential Then
                            While fileCount < image.ImageEntity.PageNumber
                                sb.AppendLine($"{vbTab}{vbTab}{fileCount.ToString}")
                                fileCount += 1
                            End While
                            fileCount += 1
                        Else
                            fileCount += 1
                        End If
                    Next

                    sb.AppendLine()
                Next

                sb.AppendLine("*******************************************************************************")
                sb.AppendLine()

                criticalIssuesFound = True
            End If

            ' Only a processing run can report save errors.
            If Not args.IsValidating Then
                If DocumentsWhereErrorOccurredSaving.Any Then
                    sb.AppendLine("*******************************************************************************")
                    sb.AppendLine()

                    sb.AppendLine($"There were {DocumentsWhereErrorOccurredSaving.Count.ToString("N0")} Documents where an error occurred saving images (no images saved for this document):")
                    sb.AppendLine()

                    For Each document In DocumentsWhereErrorOccurredSaving.OrderBy(Function(r) r.DocumentNumber).ToList
                        sb.AppendLine($"{vbTab}Document Number: {document.DocumentNumber}")
                        sb.AppendLine($"{vbTab}Document Number: {document.SaveError}")
                        sb.AppendLine()
                    Next

                    sb.AppendLine("*******************************************************************************")
                    sb.AppendLine()

                    criticalIssuesFound = True
                End If
            End If

            If Not criticalIssuesFound Then
                sb.AppendLine("***** There were no critical issues found *****")
            End If

            WriteAllTextToFile(sb.ToString, NewFilePath)
        End Sub

        ''' <summary>
        ''' Writes the add-new-documents summary and does nothing when UserSettings is Nothing. Here
        ''' DocumentsWithImagesAddedCount counts documents to create. In place of the attach mode's
        ''' removal and overwrite lines, it reports the images skipped because their document
        ''' already exists.
        ''' </summary>
        Protected Sub WriteAddNewDocumentsSummaryResults(args As DataIntegrationWizardArgs)
            If UserSettings IsNot Nothing Then
                Dim NewFileName As String
                Dim Succeedword As String
                Dim FailWord As String

                If args.IsValidating Then
                    NewFileName = $"{validate_images_summary_file_name}_{StartTime.ToString("yyyyMMddHHmmss")}.txt"
                    Succeedword = "would be"
                    FailWord = "would not be"
                Else
                    NewFileName = $"{process_images_summary_file_name}_{Me.StartTime.ToString("yyyyMMddHHmmss")}.txt"
                    Succeedword = "were"
                    FailWord = "were not"
                End If

                Dim NewFilePath As String = System.IO.Path.Combine(Me.UserSettings.SharedSettingsPage1.OutputFileFolder, NewFileName)
                Dim sb As New StringBuilder
                Dim header = Regex.Replace(GetFormattedReviewText(args.BaseTitle, args.SecondaryTitle, args.ConnectionText, True, UserSettings, StartTime, EndTime), "<.*?>", "")

                sb.AppendLine(header)
                sb.AppendLine($"Number of files in source directory (including subdirectories): {(SourceFilesInSourceDirectory.Count.ToString("N0"))}")
                sb.AppendLine($"Number of .tif files in source directory (including subdirectories): {TifFilesOnDiskCount.ToString("N0")}")
                sb.AppendLine($"Number of documents found: {Documents.Count.ToString("N0")}")
                sb.AppendLine($"Number of documents found that {Succeedword} created: {DocumentsWithImagesAddedCount.ToString("N0")}")
                sb.AppendLine($"Number of documents found that {FailWord} created: {DocumentsWithImagesNotAddedCount.ToString("N0")}")
                sb.AppendLine($"Number of images {Succeedword} be added: {ImagesAddedCount.ToString("N0")}")
                sb.AppendLine($"Number of images that {FailWord} added: {ImagesNotAddedCount.ToString("N0")}")
                sb.AppendLine()

                sb.AppendLine("******************* Critical Issues - Will Prevent Data From Loading *******************")
                sb.AppendLine()

                sb.AppendLine($"  There {Succeedword} {ImagesToSkipBecauseDocumentExists.ToString("N0")} images skipped because the document already exists in MelriBex")
                sb.AppendLine($"  There are {DuplicateSourceFiles.Count.ToString("N0")} images duplicated in source directory")
                sb.AppendLine($"  There are {ImagesWithInvalidFileNameFormats.Count.ToString("N0")} .tif files with an invalid file naming format")
                sb.AppendLine($"  There are {InvalidTIFImages.Count.ToString("N0")} invalid images")
                ' As in the attach summary, a document with any gap contributes all its images to
                ' the skipped total.
                sb.AppendLine($"  There are {DocumentsWithNonSequentialPages.Count.ToString("N0")} documents missing pages where all of the pages will be skipped for a total of {PagesSkippedDueToAnyPagesBeingNonSequential.ToString("N0")} images")
                If Not args.IsValidating Then
                    sb.AppendLine($"  There are {DocumentsWhereErrorOccurredSaving.Count.ToString("N0")} documents with images where an error occurred while saving")
                End If

                sb.AppendLine()
                sb.AppendLine("****************************************************************************************")

                WriteAllTextToFile(sb.ToString, NewFilePath)
            End If
        End Sub
    End Class
End Namespace
