' Tracks the image files that share one document number and carries them from checking to saving.
' AnalyzeImage or ValidateImage is called once per file: each records the file in caller-owned
' source and duplicate lists, parses the document and page number from the file name into
' DocumentNumber, and finds or creates the matching Image in Images through CurrentPage.
' ValidateImage also looks the document up through the DocumentService to set DocumentId and
' DateRecorded, which SaveImages later uses to build relative paths and then either create the
' document or replace its images. The three-argument constructor is the only one that creates the
' DocumentService these calls use, and save failures surface through ErrorOccurredSaving and
' SaveError.
Imports System.Data
Imports System.Data.SqlClient
Imports System.IO
Imports DocuPro.Services
Imports DocuPro.Common
Imports DocuPro.Common.Entities
Imports DocuPro.Common.Enums
Imports DocuPro.Common.Extensions
Imports DocuPro.Common.POCO
Imports DocuPro.Common.POCO.Lookups
Imports MoreLinq

Namespace POCO
Public Class ImageDocument

#Region "Properties"

    Public Property DocumentNumber As String
    Public Property Images As List(Of Image)
    Public Property ExistsInMelriBex As Boolean
    Public Property FileTypes As List(Of StringIntegerContainer)
    Public Property ExistingPages As List(Of Page)
    Public Property DocumentId As Integer
    Public Property ErrorOccurredSaving As Boolean
    Public Property SaveError As String
    Private Property ConnectionString As String
    ''' <summary>
    ''' Image matched to the most recently parsed file name; set by
    ''' _CheckInvalidFileNameFormatAndSetDocument and used straight after by AnalyzeImage or
    ''' ValidateImage.
    ''' </summary>
    Private Property CurrentPage As Image
    ''' <summary>
    ''' Read-only, so the constructors assign it through its backing field _UserSettings.
    ''' </summary>
    Private ReadOnly Property UserSettings As DataIntegrationWizardSettings
    ''' <summary>
    ''' Set only by _HandleMelriBexExistenceCheck; SaveImages turns it into the year, month and day
    ''' folders of each image's relative path.
    ''' </summary>
    Private Property DateRecorded As Date

    Private ReadOnly _documentService As DocumentService

#End Region

#Region "Constructors"

    Public Sub New(imageDocumentNumber As String, ByRef wizardSettings As DataIntegrationWizardSettings)
        Me.DocumentNumber = imageDocumentNumber
        _UserSettings = wizardSettings
        Me.Images = New List(Of Image)

        Me.ExistingPages = New List(Of Page)

        Me.FileTypes = New List(Of StringIntegerContainer)
    End Sub

    Public Sub New(imageDocumentNumber As String,
                   ByRef wizardSettings As DataIntegrationWizardSettings,
                   dbConnectionString As String)

        Me.DocumentNumber = imageDocumentNumber
        _UserSettings = wizardSettings
        Me.ConnectionString = dbConnectionString
        Me.Images = New List(Of Image)

        Me.ExistingPages = New List(Of Page)

        Me.FileTypes = New List(Of StringIntegerContainer)

        _documentService = New DocumentService(dbConnectionString)
    End Sub

#End Region

#Region "Public Methods"

    Public Sub AnalyzeImage(fileInfo As IO.FileInfo, ByRef sourceFilesInSourceDirectory As List(Of StringValueComboBoxItem), ByRef duplicateSourceFiles As List(Of DuplicateFileListing))
        ' The lookup runs before _SetSourceAndCheckForDuplicateSourceFile adds this file to the
        ' list, so a file never matches itself; only an earlier file with the same name, ignoring
        ' case, counts.
        Dim ItemFound = sourceFilesInSourceDirectory.FirstOrDefault(Function(item) item.DisplayText.Equals(fileInfo.Name.ToLower, StringComparison.OrdinalIgnoreCase))
        Dim IsDuplicatedInSource = _SetSourceAndCheckForDuplicateSourceFile(fileInfo,
                                                                            ItemFound,
                                                                            sourceFilesInSourceDirectory,
                                                                            duplicateSourceFiles)

        Dim pageNumber As String = Nothing
        ' Parsing runs even for a duplicate, so a well-formed duplicate name still updates
        ' DocumentNumber and can add a new Image to Images.
        Dim ValidFileNameFormat = _CheckInvalidFileNameFormatAndSetDocument(fileInfo, pageNumber)

        If Not IsDuplicatedInSource Then
            If ValidFileNameFormat Then
                Me.CurrentPage.AnalyzeImage(Me.Images)
            End If
        End If
    End Sub

    Public Sub ValidateImage(fileInfo As IO.FileInfo, ByRef sourceFilesInSourceDirectory As List(Of StringValueComboBoxItem), ByRef duplicateSourceFiles As List(Of DuplicateFileListing))
        Dim ItemFound = sourceFilesInSourceDirectory.FirstOrDefault(Function(item) item.DisplayText.Equals(fileInfo.Name.ToLower, StringComparison.OrdinalIgnoreCase))
        Dim IsDuplicatedInSource = _SetSourceAndCheckForDuplicateSourceFile(fileInfo,
                                                                            ItemFound,
                                                                            sourceFilesInSourceDirectory,
                                                                            duplicateSourceFiles)

        Dim pageNumber As String = Nothing
        Dim ValidFileNameFormat = _CheckInvalidFileNameFormatAndSetDocument(fileInfo, pageNumber)

        If Not IsDuplicatedInSource AndAlso ValidFileNameFormat Then
            'Handle Document Existence in DocuPro 
            _HandleMelriBexExistenceCheck()
            ' Runs after the existence check so the Image is validated against the DocumentId just
            ' looked up.
            Me.CurrentPage.ValidateImage(_DocumentId, _DocumentNumber, Me.Images)
        ElseIf IsDuplicatedInSource Then
            ' A page part that is not numeric, such as "abc" or Nothing, gives page 0.
            Dim duplicateSourcePageNumber As Integer = If(IsNumeric(pageNumber), CInt(pageNumber), 0)
            ' ShouldAdd is False so SaveImages skips this entry while it still lists the file as a
            ' duplicate.
            Me.Images.Add(New Image(duplicateSourcePageNumber,
                                    ConnectionString,
                                    UserSettings,
                                    fileInfo.FullName) With
                 {
                     .ShouldAdd = False,
                     .IsDuplicatedInSource = True
                 })
        End If
    End Sub

    Public Sub SaveImages(resourcePath As String)
        Dim ImageEntityList = New List(Of DataIntegrationWizardImageToAdd)

        Dim NewImage As DataIntegrationWizardImageToAdd
        ' Only images flagged ShouldAdd are saved.
        For Each ImageToAdd In _Images.Where(Function(i) i.ShouldAdd).ToList
            NewImage = New DataIntegrationWizardImageToAdd
            With ImageToAdd
                .ImageEntity.Filename = .FileName
                .ImageEntity.DocumentId = _DocumentId
                .ImageEntity.ImageTypeId = 1
                .ImageEntity.LastModified = Now
                ' The day is padded to two digits (5 becomes "05") and MonthName with True gives
                ' the abbreviated month name, under a folder named for the department.
                .ImageEntity.RelativePath = Path.Combine(Me.UserSettings.SharedSettingsPage1.DepartmentName,
                                                         Me.DateRecorded.Year.ToString,
                                                         MonthName(Me.DateRecorded.Month, True),
                                                         Me.DateRecorded.Day.ToString("00"))

                NewImage.CurrentPathOnDisk = .FullFilePath
                NewImage.ImageEntity = .ImageEntity
                ImageEntityList.Add(NewImage)
            End With
        Next

        Dim ExceptionData As String

        ' CreateNew makes a new document from the settings; any other choice replaces the images
        ' of the document found earlier under DocumentId.
        If Me.UserSettings.Step2Choice = Enums.DataIntegrationWizardStep2Choice.CreateNew Then
            ' Notes are upper-cased when AllCaps is set, and the document date is today only for
            ' the CurrentDate option, otherwise Nothing.
            ExceptionData = _documentService.SaveNewDocumentWithImages(ImageEntityList,
                                                                       _DocumentNumber,
                                                                       Me.UserSettings.SharedSettingsPage1.DepartmentId,
                                                                       If(Me.UserSettings.SharedSettingsPage1.AllCaps,
                                                                          Me.UserSettings.SharedSettingsPage1.Notes.ToUpper,
                                                                          Me.UserSettings.SharedSettingsPage1.Notes),
                                                                       If(Me.UserSettings.SharedSettingsPage1.DefaultDocumentDateOption = DocumentDateDefaultOptions.CurrentDate, Now.Date, CType(Nothing, Date?)),
                                                                       _GetRecordDate(),
                                                                       Me.UserSettings.SharedSettingsPage1.InstrumentId,
                                                                       CType(Me.UserSettings.SharedSettingsPage1.ImageNameFormatId, ImageFileNameFormat),
                                                                       resourcePath)
        Else
            ExceptionData = _documentService.RemoveExistingImagesAndAddNew(_DocumentId,
                                                                           resourcePath,
                                                                           ImageEntityList)
        End If

        ' The service reports failure as text, and empty or whitespace means success; the flags
        ' are only ever set here, never cleared.
        If Not String.IsNullOrWhiteSpace(ExceptionData) Then
            Me.ErrorOccurredSaving = True
            Me.SaveError = ExceptionData
        End If
    End Sub

#End Region

#Region "Private Methods"

    ''' <summary>
    ''' Sets ExistsInMelriBex, DocumentId and DateRecorded for the current DocumentNumber within the
    ''' configured department.
    ''' </summary>
    Private Sub _HandleMelriBexExistenceCheck()
        'Check to see if the document already exists
        Me.ExistsInMelriBex = Me._documentService.DoesDocumentExist(_DocumentNumber, Me.UserSettings.SharedSettingsPage1.DepartmentId)

        If Me.ExistsInMelriBex Then
            ' If GetDocument returns Nothing, DocumentId and DateRecorded keep whatever values
            ' they had before.
            Dim ExistingDocument = Me._documentService.GetDocument(_DocumentNumber, Me.UserSettings.SharedSettingsPage1.DepartmentId)

            If ExistingDocument IsNot Nothing Then
                Me._DocumentId = ExistingDocument.DocumentId
                ' A stored record date wins; otherwise the default from the settings is used.
                Me.DateRecorded = If(ExistingDocument.DateRecorded.HasValue, ExistingDocument.DateRecorded.Value, _GetRecordDate())
            End If
        Else
            ' 0 marks a document that is not stored yet.
            Me._DocumentId = 0

            ' Without a default record date, DateRecorded keeps its earlier value.
            If Me.UserSettings.SharedSettingsPage1.DefaultRecordDate.HasValue Then
                Me.DateRecorded = _GetRecordDate()
            End If
        End If
    End Sub

    ''' <summary>
    ''' Joins the calendar date of DefaultRecordDate with the clock time of DefaultRecordTime,
    ''' falling back to the smallest value a SQL Server datetime accepts when no usable default date
    ''' is set.
    ''' </summary>
    Private Function _GetRecordDate() As Date
        Dim RecordDate As Date

        If Me.UserSettings.SharedSettingsPage1.DefaultRecordDate.HasValue AndAlso
            (Me.UserSettings.SharedSettingsPage1.DefaultRecordDate.Value > Date.MinValue) Then

            RecordDate = New Date(Me.UserSettings.SharedSettingsPage1.DefaultRecordDate.Value.Year,
                                  Me.UserSettings.SharedSettingsPage1.DefaultRecordDate.Value.Month,
                                  Me.UserSettings.SharedSettingsPage1.DefaultRecordDate.Value.Day,
                                  Me.UserSettings.SharedSettingsPage1.DefaultRecordTime.Hour,
                                  Me.UserSettings.SharedSettingsPage1.DefaultRecordTime.Minute,
                                  Me.UserSettings.SharedSettingsPage1.DefaultRecordTime.Second,
                                  Me.UserSettings.SharedSettingsPage1.DefaultRecordTime.Millisecond)
        Else
            RecordDate = SqlTypes.SqlDateTime.MinValue.Value
        End If
        Return RecordDate
    End Function

    ''' <summary>
    ''' Format 1 example: "AB-12-3.tif" has two dashes, so the page is part 2 of "ab-12-3", which is
    ''' "3", and the document number is the first 11 - (1 + 4 + 1) = 5 characters, "AB-12", in the
    ''' original case. A name with no dash makes the whole base name the page and gives Substring a
    ''' length of -1, which throws.
    ''' </summary>
    Private Sub _SetDocumentNumberAndPageNumber(fileInfo As IO.FileInfo, ByRef pageNumber As String, ByRef documentNumber As String)
        If Me.UserSettings.SharedSettingsPage1.ImageNameFormatId = 1 Then
            'Document numbers in DocuPro contain '-' characters
            'File name convention is <doc #>-<page #>.tif
            'Executing a FileInfo.Name call will get the file name only
            'Getting a count of the '-' character
            'will indicate the position of the document and page number content
            'Counting starts with 0
            Dim PositionOfPageNumber As Integer = fileInfo.Name.Length - fileInfo.Name.Replace("-", String.Empty).Length
            pageNumber = fileInfo.Name.ToLower.Replace(fileInfo.Extension.ToLower, String.Empty).Split("-"c)(PositionOfPageNumber)
            documentNumber = fileInfo.Name.Substring(0, fileInfo.Name.Length - (pageNumber.Length + fileInfo.Extension.Length + 1))
        Else
            'Document numbers in DocuPro will contain '.' for the first option and '-' for the second option.
            'File name convention is <doc #>.<page #>.tif if not using the page # in the file name
            'Executing a FileInfo.Name call will get the file name only
            'Getting a count of the '.' character
            'will indicate the position of the document and page number content
            'Counting starts with 0
            Dim NumberOfPeriods As Integer = fileInfo.Name.Length - fileInfo.Name.Replace(".", String.Empty).Length

            ' Example: "AB.12.3.tif" has three periods, so the page is part 2 of "ab.12.3", which
            ' is "3", and the document number is "AB.12". With one period or none, neither output
            ' is set, pageNumber stays Nothing and the caller rejects the file.
            If NumberOfPeriods > 1 Then
                pageNumber = fileInfo.Name.ToLower.Replace(fileInfo.Extension.ToLower, String.Empty).Split("."c)(NumberOfPeriods - 1)
                documentNumber = fileInfo.Name.Substring(0, fileInfo.Name.Length - (pageNumber.Length + fileInfo.Extension.Length + 1))
            End If
        End If
    End Sub
    Private Function _CheckInvalidFileNameFormatAndSetDocument(fileInfo As IO.FileInfo, ByRef pageNumber As String) As Boolean
        Try
            ' A property passed ByRef is copied back after the call, so each parsed file
            ' overwrites DocumentNumber.
            _SetDocumentNumberAndPageNumber(fileInfo, pageNumber, Me.DocumentNumber)

            'Set the CurrentPage for further processing
            If Not String.IsNullOrWhiteSpace(Me.DocumentNumber) AndAlso IsNumeric(pageNumber) Then
                ' A ByRef parameter cannot be used inside a lambda, hence the local copy.
                Dim page As String = pageNumber
                ' A second file with the same page reuses the existing Image; if two Images
                ' already share the page, SingleOrDefault throws and the name is treated as
                ' invalid.
                Me.CurrentPage = Me.Images.Where(Function(i) i.ImageEntity.PageNumber.Value = page).SingleOrDefault

                If Me.CurrentPage Is Nothing Then
                    Me.CurrentPage = New Image(CInt(pageNumber),
                                               Me.ConnectionString,
                                               Me.UserSettings,
                                               fileInfo.FullName)
                    Me.Images.Add(Me.CurrentPage)
                End If

                Return True
            Else
                Return False
            End If

        Catch ex As Exception
            ' Any parsing error, such as a bad index or a negative Substring length, counts as an
            ' invalid file name.
            Return False
        End Try
    End Function

    ''' <summary>
    ''' Checks for duplicate files in the designated source location
    ''' </summary>
    ''' <returns>True if duplicate file found</returns>
    Private Function _SetSourceAndCheckForDuplicateSourceFile(fileInfo As IO.FileInfo,
                                                              ByRef foundSource As StringValueComboBoxItem,
                                                              ByRef sourceFilesInSourceDirectory As List(Of StringValueComboBoxItem),
                                                              ByRef duplicateSourceFiles As List(Of DuplicateFileListing)) As Boolean
        ' Every file is recorded, whether or not it is a duplicate, so that later calls can find
        ' it.
        sourceFilesInSourceDirectory.Add(New StringValueComboBoxItem(fileInfo.FullName, fileInfo.Name))

        If foundSource IsNot Nothing Then
            ' One listing per file name, ignoring case, collects all locations where that name
            ' appears.
            Dim FileFound = duplicateSourceFiles.SingleOrDefault(Function(item) item.FileName.Equals(fileInfo.Name, StringComparison.OrdinalIgnoreCase))

            If FileFound Is Nothing Then
                Dim Duplicates = New DuplicateFileListing
                Duplicates.FileName = fileInfo.Name
                duplicateSourceFiles.Add(Duplicates)
                ' A new listing records the earlier file's path first, then the current one.
                duplicateSourceFiles.SingleOrDefault(Function(item) item.FileName.Equals(fileInfo.Name)).LocationsFound.Add(foundSource.Value)
                duplicateSourceFiles.SingleOrDefault(Function(item) item.FileName.Equals(fileInfo.Name)).LocationsFound.Add(fileInfo.FullName)
            Else
                FileFound.LocationsFound.Add(fileInfo.FullName)
            End If
            ' Any earlier file with the same name makes this one a duplicate.
            Return True
        End If

        Return False
    End Function

#End Region

End Class
End Namespace
