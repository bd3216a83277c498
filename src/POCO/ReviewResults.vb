' Two result collectors that a caller feeds files one at a time and then asks to write reports.
' Each file first goes through SetFileDetails. Files with a tif-like extension and a non-blank
' document number are grouped into ImageDocument entries in Documents, matched by document number
' ignoring case; other files are added to SourceFilesInSourceDirectory. Each ImageDocument is
' handed the shared SourceFilesInSourceDirectory and DuplicateSourceFiles lists to update. After
' the last file, WriteResults is called: validation picks report writers by the wizard's
' Step2Choice, while analysis writes a summary file and a critical-issues text file named with the
' run's start time.
Imports System.Text.RegularExpressions
Imports DataIntegrationWizard.Core
Imports MoreLinq.Extensions

Namespace POCO
    ''' <inheritdoc/>
    Public Class ValidateImageResults
        Inherits ProcessImagesResultsBase
        Implements IDisposable

#Region " Constructors "

        ''' <summary>
        ''' Stores settings, start time and connection string in base-class state; the connection
        ''' string is passed on to every ImageDocument this class creates.
        ''' </summary>
        Public Sub New(wizardSettings As DataIntegrationWizardSettings, processStartTime As Date, dbConnectionString As String)
            UserSettings = wizardSettings
            StartTime = processStartTime
            ConnectionString = dbConnectionString
        End Sub

#End Region

#Region " Public Methods "

        Public Sub ValidateImage(fileInfo As IO.FileInfo)
            ' Runs for every file, including non-tif ones, before any filtering happens.
            SetFileDetails(fileInfo)

            ' The extension is lowercased and tested with a substring match, so ".TIF", ".tif" and
            ' ".tiff" all take the document path.
            If fileInfo.Extension.ToLower.Contains("tif") Then
                ' DocumentNumber is a shared property that each file overwrites; the lambda below
                ' reads whatever value it holds at that moment.
                DocumentNumber = GetDocumentNumber(fileInfo)
                If String.IsNullOrWhiteSpace(DocumentNumber) = False Then
                    ' SingleOrDefault throws if more than one entry matches, so Documents must
                    ' hold at most one entry per number ignoring case; the add-only-when-missing
                    ' step below keeps that true for entries added here.
                    Dim doc = Documents _
                        .Where(Function(d) d.DocumentNumber.Equals(DocumentNumber, StringComparison.OrdinalIgnoreCase)) _
                        .SingleOrDefault
                    ' The first file for a number creates its document; a later file numbered
                    ' "abc" reaches the same entry as an earlier "ABC", so all its pages collect
                    ' in one place.
                    If doc Is Nothing Then
                        doc = New ImageDocument(DocumentNumber, UserSettings, ConnectionString)
                        Documents.Add(doc)
                        doc.ValidateImage(fileInfo, SourceFilesInSourceDirectory, DuplicateSourceFiles)
                    Else
                        doc.ValidateImage(fileInfo, SourceFilesInSourceDirectory, DuplicateSourceFiles)
                    End If
                Else
                    ' A tif file whose document number comes back blank or whitespace is kept as a
                    ' plain source file, with the full path as value and the name as display text.
                    SourceFilesInSourceDirectory.Add(New DocuPro.Common.POCO.Lookups.StringValueComboBoxItem(fileInfo.FullName, fileInfo.Name))
                End If
            Else
                SourceFilesInSourceDirectory.Add(New DocuPro.Common.POCO.Lookups.StringValueComboBoxItem(fileInfo.FullName, fileInfo.Name))
            End If

        End Sub

        ''' <summary>
        ''' Records the end time before dispatching, so the writers below can read EndTime from
        ''' shared state.
        ''' </summary>
        Public Sub WriteResults(processEndTime As Date, args As Args.DataIntegrationWizardArgs)
            EndTime = processEndTime

            ' Both attach choices use the same pair of writers and CreateNew uses the other pair;
            ' any other Step2Choice writes no report.
            If UserSettings.Step2Choice = Enums.DataIntegrationWizardStep2Choice.AttachToExistingDocuments _
                OrElse UserSettings.Step2Choice = Enums.DataIntegrationWizardStep2Choice.UpdateIndexingAndAttachImagesToExistingDocuments Then
                WriteAttachToExistingSummaryResults(args)
                WriteAttachToExistingCriticalResults(args)
            ElseIf UserSettings.Step2Choice = Enums.DataIntegrationWizardStep2Choice.CreateNew Then
                WriteAddNewDocumentsSummaryResults(args)
                WriteAddNewDocumentsCriticalResults(args)
            End If

        End Sub

        Public Sub Dispose() Implements IDisposable.Dispose
            'This class at this time doesn't hold onto any unmanaged resources.
        End Sub

#End Region

    End Class

    ''' <inheritdoc/>
    Public Class AnalyzeImagesResults
        Inherits ProcessImagesResultsBase

#Region " Fields "

        ''' <summary>
        ''' The summary name is joined to the timestamp with an underscore and the critical-issues
        ''' name with a space, e.g. "Analyze Images - Summary_yyyyMMddHHmmss.txt".
        ''' </summary>
        Private Const analyze_images_summary_file_name As String = "Analyze Images - Summary"
        Private Const analyze_images_critical_issues_file_name As String = "Analyze Images - Critical Issues"

#End Region

#Region " Constructors "

        ''' <summary>
        ''' No connection string is taken here, so documents created during analysis are built
        ''' without one.
        ''' </summary>
        Public Sub New(wizardSettings As DataIntegrationWizardSettings, processStartTime As Date)
            UserSettings = wizardSettings
            StartTime = processStartTime
        End Sub

#End Region

#Region " Public Methods "

        ''' <summary>
        ''' Follows the same grouping rules as validation but calls AnalyzeImage on each document
        ''' instead of ValidateImage.
        ''' </summary>
        Public Sub AnalyzeImage(fileInfo As IO.FileInfo)
            SetFileDetails(fileInfo)

            If fileInfo.Extension.ToLower.Contains("tif") Then
                DocumentNumber = GetDocumentNumber(fileInfo)
                If String.IsNullOrWhiteSpace(DocumentNumber) = False Then
                    Dim doc = Documents _
                        .Where(Function(d) d.DocumentNumber.Equals(DocumentNumber, StringComparison.OrdinalIgnoreCase)) _
                        .SingleOrDefault
                    If doc Is Nothing Then
                        doc = New ImageDocument(DocumentNumber, UserSettings)
                        Documents.Add(doc)
                        doc.AnalyzeImage(fileInfo, SourceFilesInSourceDirectory, DuplicateSourceFiles)
                    Else
                        doc.AnalyzeImage(fileInfo, SourceFilesInSourceDirectory, DuplicateSourceFiles)
                    End If
                Else
                    SourceFilesInSourceDirectory.Add(New DocuPro.Common.POCO.Lookups.StringValueComboBoxItem(fileInfo.FullName, fileInfo.Name))
                End If
            Else
                SourceFilesInSourceDirectory.Add(New DocuPro.Common.POCO.Lookups.StringValueComboBoxItem(fileInfo.FullName, fileInfo.Name))
            End If

        End Sub

        ''' <summary>
        ''' EndTime is not stored here; the end time only reaches the report headers as an argument.
        ''' The summary is written before the critical-issues file.
        ''' </summary>
        Public Sub WriteResults(endTime As Date, args As Args.DataIntegrationWizardArgs)
            _WriteSummaryResultsFile(endTime, args)
            _WriteCriticalIssuesFile(endTime, args)
        End Sub

#End Region

#Region " Private Methods "

        ''' <summary>
        ''' Builds a report with the header, then one starred block for each non-empty issue list,
        ''' or a single "no critical issues" line when every list is empty.
        ''' </summary>
        Private Sub _WriteCriticalIssuesFile(processEndTime As Date, args As Args.DataIntegrationWizardArgs)
            Dim areThereCriticalIssues As Boolean
            ' The file is named with StartTime rather than the end time, so both reports from one
            ' run carry the same timestamp.
            Dim fileName = String.Format("{0} {1}.txt", analyze_images_critical_issues_file_name, StartTime.ToString("yyyyMMddHHmmss"))
            Dim filePath = IO.Path.Combine(UserSettings.SharedSettingsPage1.OutputFileFolder, fileName)

            Dim str As New Text.StringBuilder

            'Data Integration Header
            Dim reviewHeader = Regex.Replace(Common.GetFormattedReviewText(args.BaseTitle, args.SecondaryTitle, args.ConnectionText, True, UserSettings, StartTime, processEndTime), "<.*?>", String.Empty)

            ' The header above has every tag removed by the lazy "<.*?>" pattern, so
            ' "<b>Title</b>" becomes "Title" in the plain-text file.
            str.AppendLine(reviewHeader)

            ' Each issue block sets areThereCriticalIssues, which decides whether the closing
            ' fallback line is written.
            If MultiPageTiffFiles.Any Then
                areThereCriticalIssues = True
                str.AppendLine("*******************************************************************************")
                str.AppendLine()
                str.AppendLine(String.Format("There were {0} multipage .tif files in the source directory (including subdirectories):", MultiPageTiffFiles.Count.ToString("N0")))
                str.AppendLine()
                For Each item In MultiPageTiffFiles.OrderBy(Function(r) r.FileName).ToList
                    str.AppendLine(String.Format("{0}File Name: {1}", vbTab, item.FileName))
                    str.AppendLine(String.Format("{0}Path: {1}", vbTab, item.FilePath))
                    str.AppendLine()
                Next
                str.AppendLine("*******************************************************************************")
                str.AppendLine()
            End If

            If ImagesWithInvalidFileNameFormats.Any Then
                areThereCriticalIssues = True
                str.AppendLine("*******************************************************************************")
                str.AppendLine()
                str.AppendLine(String.Format("There were {0} images with invalid filename formats:", ImagesWithInvalidFileNameFormats.Count.ToString("N0")))
                str.AppendLine()
                ' This list is sorted by path, while the other issue lists are sorted by file
                ' name.
                For Each item In ImagesWithInvalidFileNameFormats.OrderBy(Function(r) r.FilePath).ToList
                    str.AppendLine(String.Format("{0}File Name: {1}", vbTab, item.FileName))
                    str.AppendLine(String.Format("{0}Path: {1}", vbTab, item.FilePath))
                    str.AppendLine()
                Next
                str.AppendLine("*******************************************************************************")
                str.AppendLine()
            End If

            If InvalidTIFImages.Any Then
                areThereCriticalIssues = True
                str.AppendLine("*******************************************************************************")
                str.AppendLine()
                str.AppendLine(String.Format("There were {0} invalid images:", InvalidTIFImages.Count.ToString("N0")))
                str.AppendLine()
                For Each item In InvalidTIFImages.OrderBy(Function(r) r.FileName).ToList
                    str.AppendLine(String.Format("{0}File Name: {1}", vbTab, item.FileName))
                    str.AppendLine(String.Format("{0}Path: {1}", vbTab, item.FilePath))
                    str.AppendLine()
                Next
                str.AppendLine("*******************************************************************************")
                str.AppendLine()
            End If

            If DuplicateSourceFiles.Any Then
                areThereCriticalIssues = True
                str.AppendLine("*******************************************************************************")
                str.AppendLine()
                str.AppendLine(String.Format("There were {0} duplicated images:", DuplicateSourceFiles.Count.ToString("N0")))
                str.AppendLine()
                ' Each duplicated file name is written once, followed by every location it was
                ' found at, indented one level further.
                For Each file In DuplicateSourceFiles.OrderBy(Function(r) r.FileName).ToList
                    str.AppendLine(String.Format("{0}File Name: {1}", vbTab, file.FileName))
                    For Each fileLocation In file.LocationsFound
                        str.AppendLine(String.Format("{0}{1}{2}", vbTab, vbTab, fileLocation))
                    Next
                    str.AppendLine()
                Next
                str.AppendLine("*******************************************************************************")
                str.AppendLine()
            End If

            If DocumentsWithNonSequentialPages.Any Then
                areThereCriticalIssues = True
                str.AppendLine("*******************************************************************************")
                str.AppendLine()
                str.AppendLine(String.Format("There were {0} documents with missing pages:", DocumentsWithNonSequentialPages.Count.ToString("N0")))
                str.AppendLine()
                ' Documents are sorted by number and DistinctBy keeps the first of each number, so
                ' a repeated document is listed once; the count in the heading above is taken from
                ' the raw list.
                For Each doc In DocumentsWithNonSequentialPages.OrderBy(Function(r) r.DocumentNumber).DistinctBy(Function(d) d.DocumentNumber).ToList
                    str.AppendLine(String.Format("{0}Document Number: {1}", vbTab, doc.DocumentNumber))
                    str.AppendLine(String.Format("{0}Missing Pages:", vbTab))
                    ' imageSequenceNumber is the page number expected next. Take pages 1, 2 and 5,
                    ' with only 5 flagged non-sequential: after 1 and 2 the counter is 3; at page
                    ' 5 the loop writes 3 and 4, then the counter moves to 6.
                    Dim imageSequenceNumber As Integer = 1
                    For Each pageImage In doc.Images
                        If pageImage.IsNonSequential Then
                            'List every expected page number that comes before this image's page number.
                            Do While imageSequenceNumber < pageImage.ImageEntity.PageNumber
                                str.AppendLine(String.Format("{0}{1}{2}", vbTab, vbTab, imageSequenceNumber.ToString))
                                imageSequenceNumber += 1
                            Loop
                            ' Steps past the flagged page itself so that it is not reported as
                            ' missing.
                            imageSequenceNumber += 1
                        Else
                            ' Sequential pages only advance the counter by one; the counter is not
                            ' reset to the image's own page number.
                            imageSequenceNumber += 1
                        End If
                    Next
                    str.AppendLine()
                Next
                str.AppendLine("*******************************************************************************")
                str.AppendLine()
            End If

            ' Reached only when every issue block above was skipped.
            If areThereCriticalIssues = False Then
                str.AppendLine("***** There were no critical issues found *****")
            End If

            ' The whole report is built in memory and written in one call to the path in the
            ' configured output folder.
            Common.WriteAllTextToFile(str.ToString, filePath)
        End Sub

        ''' <summary>
        ''' Writes nothing when UserSettings is Nothing; the critical-issues writer has no such
        ''' check and reads UserSettings directly.
        ''' </summary>
        Private Sub _WriteSummaryResultsFile(processEndTime As Date, args As Args.DataIntegrationWizardArgs)
            If UserSettings IsNot Nothing Then
                Dim fileName = String.Format("{0}_{1}.txt", analyze_images_summary_file_name, StartTime.ToString("yyyyMMddHHmmss"))
                Dim filePath = IO.Path.Combine(UserSettings.SharedSettingsPage1.OutputFileFolder, fileName)

                Dim str As New Text.StringBuilder

                'Data Integration Header
                Dim reviewHeader = Regex.Replace(Common.GetFormattedReviewText(args.BaseTitle, args.SecondaryTitle, args.ConnectionText, True, UserSettings, StartTime, processEndTime), "<.*?>", String.Empty)

                str.AppendLine(reviewHeader)

                ' Counts the entries in SourceFilesInSourceDirectory, which holds the files set
                ' aside during grouping plus anything the documents themselves added to it.
                str.AppendLine(String.Format("Number of files in source directory (including subdirectories): {0}", SourceFilesInSourceDirectory.Count.ToString("N0")))
                str.AppendLine(String.Format("Number of .tif files in source directory (including subdirectories): {0}", TifFilesOnDiskCount.ToString("N0")))
                str.AppendLine(String.Format("Number of documents found in source files: {0}", Documents.Count.ToString("N0")))
                str.AppendLine(String.Format("Number of single page .tif files in source directory (including subdirectories): {0}", SinglePageTiffCount.ToString("N0")))
                str.AppendLine()
                str.AppendLine("File Extension Breakdown")
                ' Lists each extension and its count, sorted by the extension text.
                For Each fileCount In FileTypes.OrderBy(Function(type) type.StringValue).ToList
                    str.AppendLine(String.Format("{0}: {1}", fileCount.StringValue, fileCount.IntegerValue))
                Next
                str.AppendLine()
                ' This section repeats only the counts; the per-file details are in the
                ' critical-issues file.
                str.AppendLine("******************* Critical Issues - Must be fixed before moving on *******************")
                str.AppendLine()
                str.AppendLine(String.Format("There are {0} multi-page .tif files in source directory (including subdirectories)", MultiPageTiffFiles.Count.ToString("N0")))
                str.AppendLine(String.Format("There are {0} .tif files with invalid file formats", ImagesWithInvalidFileNameFormats.Count.ToString("N0")))
                str.AppendLine(String.Format("There are {0} invalid images", InvalidTIFImages.Count.ToString("N0")))
                str.AppendLine(String.Format("There are {0} images that are duplicated in the source location", DuplicateSourceFiles.Count.ToString("N0")))
                ' The second number counts images rather than documents: every page of a document
                ' with a missing page is skipped.
                str.AppendLine(String.Format("There are {0} documents missing pages where all of the pages will be skipped for a total of {1} images", DocumentsWithNonSequentialPages.Count.ToString("N0"), PagesSkippedDueToAnyPagesBeingNonSequential.ToString("N0")))
                ' The summary is written only after all of its lines have been built, using the
                ' same write helper as the critical-issues file.
                Common.WriteAllTextToFile(str.ToString, filePath)
            End If
        End Sub

#End Region

    End Class

End Namespace
