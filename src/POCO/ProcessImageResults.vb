' Groups incoming image files into documents keyed by a document number taken from each TIFF file.
' Each numbered TIFF is validated into its document, and any other file is recorded as an
' unmatched source file. ProcessImage handles one file per call, and the document, unmatched and
' duplicate lists are shared across calls, so state builds up over the whole run. A document's
' images are saved when the next document starts or when the last file arrives, which relies on
' the files of one document coming consecutively. After processing, one of the two write methods
' records the end time and writes the summary results, then the critical results.
Imports System.IO
Imports System.Windows.Forms
Imports DevExpress.Pdf.Native
Imports DevExpress.XtraEditors.Repository
Imports DevExpress.XtraExport.Helpers
Imports DevExpress.XtraGrid.Columns
Imports DevExpress.XtraGrid.Views.Base
Imports DevExpress.XtraGrid.Views.Grid
Imports DevExpress.XtraGrid.Views.Grid.ViewInfo
Imports DocuPro.Common.POCO.Lookups
Imports DocuPro.Common.Utilities
Imports NameParser.Parse
Imports ExcelDataReader
Imports System.Windows.Forms.VisualStyles.VisualStyleElement.Window
Imports DataIntegrationWizard.POCO
Imports DataIntegrationWizard.Args
Imports System.Data.Entity

Namespace POCO
    Partial Public Class ProcessImageResults : Inherits ProcessImagesResultsBase : Implements IDisposable

        ''' <summary>
        ''' The settings and connection string kept here are handed to every ImageDocument created
        ''' in ProcessImage.
        ''' </summary>
        Public Sub New(wizardSettings As DataIntegrationWizardSettings, processStartTime As Date, dbConnectionString As String)
            UserSettings = wizardSettings
            StartTime = processStartTime
            ConnectionString = dbConnectionString
        End Sub

        ''' <summary>
        ''' isLastFile must be True only for the final file of the run, because every branch then
        ''' saves the newest document with images to add, since no later call would.
        ''' </summary>
        Public Sub ProcessImage(fileInfo As FileInfo, ByRef isLastFile As Boolean, resourcePath As String)
            SetFileDetails(fileInfo)
            ' Lowercasing before Contains matches both .tif and .tiff extensions, whatever their
            ' case.
            If fileInfo.Extension.ToLower().Contains("tif") Then
                DocumentNumber = GetDocumentNumber(fileInfo)
                If Not String.IsNullOrWhiteSpace(DocumentNumber) Then
                    ' Documents are added only when no case-insensitive match exists, so this
                    ' method never leaves two entries that SingleOrDefault would reject.
                    Dim currentDocument =
                    Documents.Where(Function(d) d.DocumentNumber.Equals(DocumentNumber, StringComparison.OrdinalIgnoreCase)).SingleOrDefault()
                    If currentDocument Is Nothing Then

                        ' The newest document is the one still open; starting a new number closes
                        ' it, and its images are saved only if at least one is flagged to add.
                        If Documents.Count > 0 Then
                            Dim previousDocument = Documents(Documents.Count - 1)
                            If previousDocument.Images.Any(Function(i) i.ShouldAdd) Then
                                previousDocument.SaveImages(resourcePath)
                            End If
                        End If

                        currentDocument = New ImageDocument(DocumentNumber, UserSettings, ConnectionString)
                        Documents.Add(currentDocument)
                        ' Validation receives the shared unmatched and duplicate lists, which
                        ' persist across calls.
                        currentDocument.ValidateImage(fileInfo, SourceFilesInSourceDirectory, DuplicateSourceFiles)
                        ' No later file will start another document, so the last file saves its
                        ' own.
                        If isLastFile AndAlso currentDocument.Images.Any(Function(i) i.ShouldAdd) Then
                            currentDocument.SaveImages(resourcePath)
                        End If
                    Else
                        ' A match means this file belongs to a document already started, so it is
                        ' only validated; saving waits for the next document or the last file.
                        currentDocument.ValidateImage(fileInfo, SourceFilesInSourceDirectory, DuplicateSourceFiles)
                        If isLastFile AndAlso currentDocument.Images.Any(Function(i) i.ShouldAdd) Then
                            currentDocument.SaveImages(resourcePath)
                        End If

                    End If
                Else
                    ' A TIFF with no document number is recorded as unmatched. As the last file
                    ' it saves the previous document; otherwise the next document saves it.
                    SourceFilesInSourceDirectory.Add(New StringValueComboBoxItem(fileInfo.FullName, fileInfo.Name))
                    If isLastFile AndAlso Documents.Count > 0 Then
                        Dim previousDocument = Documents(Documents.Count - 1)
                        If previousDocument.Images.Any(Function(i) i.ShouldAdd) Then
                            previousDocument.SaveImages(resourcePath)
                        End If
                    End If

                End If
            Else
                ' Files that are not TIFF are recorded as unmatched and likewise save the
                ' previous document only as the last file.
                SourceFilesInSourceDirectory.Add(New StringValueComboBoxItem(fileInfo.FullName, fileInfo.Name))
                If isLastFile AndAlso Documents.Count > 0 Then
                    Dim previousDocument = Documents(Documents.Count - 1)
                    If previousDocument.Images.Any(Function(i) i.ShouldAdd) Then
                        previousDocument.SaveImages(resourcePath)
                    End If
                End If

            End If

        End Sub

        ''' <summary>
        ''' Sets EndTime, then writes the summary results and then the critical results for
        ''' attaching to existing documents.
        ''' </summary>
        Public Sub WriteAttachToExistingResults(processEndTime As Date, args As DataIntegrationWizardArgs)
            EndTime = processEndTime
            WriteAttachToExistingSummaryResults(args)
            WriteAttachToExistingCriticalResults(args)
        End Sub

        ''' <summary>
        ''' Follows the same order as the attach writer, for runs that add new documents; being
        ''' Friend, it is callable only within this assembly.
        ''' </summary>
        Friend Sub WriteAddNewDocumentsResults(processEndTime As Date, args As DataIntegrationWizardArgs)
            EndTime = processEndTime
            WriteAddNewDocumentsSummaryResults(args)
            WriteAddNewDocumentsCriticalResults(args)
        End Sub

        Public Sub Dispose() Implements IDisposable.Dispose

        End Sub

    End Class

End Namespace
