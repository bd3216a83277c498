Imports System.Drawing.Imaging
Imports DataIntegrationWizard.Args
Imports DataIntegrationWizard.Enums
Imports DataIntegrationWizard.POCO
Imports DocuPro.Common.Criteria
Imports DocuPro.Common.Entities
Imports DocuPro.Common.Enums
Imports DocuPro.Common.POCO
Imports DocuPro.Services

''' <summary>
''' The Images Only jobs on a folder of generated TIFF files, each joined as WizardHostForm.BackgroundWorker joins
''' them. Document numbers carry a prefix of their own, because the seed's resource_path is relative
''' and every run copies its images below the same test program folder.
''' </summary>
Public Class ImageJobTests
    Private ReadOnly store As New TestStore()
    Private ReadOnly doc As String = "D" & Guid.NewGuid().ToString("N").Substring(0, 6).ToUpperInvariant()

    Private Function Settings(step2 As DataIntegrationWizardStep2Choice, nameFormat As ImageFileNameFormat) As DataIntegrationWizardSettings
        Dim wizardSettings As New DataIntegrationWizardSettings With {.Step1Choice = DataIntegrationWizardStep1Choice.ImagesOnly, .Step2Choice = step2}
        With wizardSettings.SharedSettingsPage1
            .ImagesFolder = Path.Combine(store.Folder, "Images")
            .ImageNameFormatId = nameFormat
            ' Reports sit outside the images folder, so Walk never feeds a report file and Report
            ' only ever searches this run's reports.
            .OutputFileFolder = Path.Combine(store.Folder, "Reports")
            .DepartmentId = 1
            ' Copied expects this department name as a folder in the copy path.
            .DepartmentName = "Land Records"
            .InstrumentId = 1
            .InstrumentName = "Deed"
            ' New documents are recorded on this date: the create test checks DateRecorded against
            ' it and looks for copies under 2024\Mar\05, while attached pages go under their
            ' existing document's own date.
            .DefaultRecordDate = #3/5/2024#
            .Notes = ""
        End With
        Return wizardSettings
    End Function

    ''' <summary>Writes a one-page TIFF, or with pages = 2 a two-page one (1x1 grey, uncompressed), below the images folder.</summary>
    Private Sub Tiff(wizardSettings As DataIntegrationWizardSettings, relativePath As String, Optional pages As Integer = 1)
        ' relativePath may include a subfolder such as Box 2, so its directory is created first;
        ' CreateDirectory does nothing when the folder already exists.
        Dim filePath = Path.Combine(wizardSettings.SharedSettingsPage1.ImagesFolder, relativePath)
        Directory.CreateDirectory(Path.GetDirectoryName(filePath))
        ' A new 1x1 Bitmap has one frame, so GDI+ handles the one-page case; any other page count
        ' is written byte by byte below.
        If pages = 1 Then
            Using picture As New Drawing.Bitmap(1, 1)
                picture.Save(filePath, ImageFormat.Tiff)
            End Using
            Return
        End If
        Using writer As New BinaryWriter(File.Create(filePath))
            ' Little-endian TIFF header, then the 4-byte offset 8 of the first page's directory,
            ' which begins right after these 8 bytes.
            writer.Write(New Byte() {&H49, &H49, 42, 0}) : writer.Write(8)
            For page = 1 To pages
                ' Each page takes 104 bytes: a 2-byte entry count, eight 12-byte entries (96), a
                ' 4-byte next offset and 2 pixel bytes; page 1 starts at 8 and page 2 at 112.
                Dim at = 8 + (page - 1) * 104
                writer.Write(CShort(8))
                ' Each entry is tag and type as shorts, a count of 1 and a 4-byte value; the value
                ' at + 102 points just past this page's 102-byte directory to its pixel bytes, 110
                ' for page 1 and 214 for page 2.
                For Each entry In {(256, 3, 1), (257, 3, 1), (258, 3, 8), (259, 3, 1), (262, 3, 1), (273, 4, at + 102), (278, 3, 1), (279, 4, 1)}
                    writer.Write(CShort(entry.Item1)) : writer.Write(CShort(entry.Item2)) : writer.Write(1) : writer.Write(entry.Item3)
                Next
                ' Offset of the next page's directory, or 0 on the last page to end the chain;
                ' with pages = 2 this writes 112 and then 0.
                writer.Write(If(page < pages, at + 104, 0))
                ' Only the first byte is pixel data; the second keeps each page block at 104
                ' bytes, so the offsets computed above line up.
                writer.Write(New Byte() {128, 0})
            Next
        End Using
    End Sub

    ''' <summary>
    ''' Hands each file to the job as the form's image walks do: a folder's non-hidden files in name
    ''' order, then its subfolders; isLastFile as _ProcessImages sets it from the progress count.
    ''' </summary>
    Private Shared Sub Walk(wizardSettings As DataIntegrationWizardSettings, feed As Action(Of FileInfo, Boolean))
        ' maximum counts non-hidden files across every subfolder before any file is fed, so
        ' isLastFile can be decided while the walk is still in its first folder.
        Dim folder As New DirectoryInfo(wizardSettings.SharedSettingsPage1.ImagesFolder)
        Dim maximum = folder.GetFiles("*.*", SearchOption.AllDirectories).Count(Function(f) Not f.Attributes.HasFlag(FileAttributes.Hidden))
        ' Counting starts at 1, so the file fed when the counter equals maximum is the last one;
        ' with no files nothing is fed at all.
        Dim fileCounter = 1
        WalkFolder(folder, feed, fileCounter, maximum)
    End Sub

    ''' <summary>
    ''' fileCounter is ByRef so numbering carries on through the recursive calls instead of
    ''' restarting at 1 in each subfolder.
    ''' </summary>
    Private Shared Sub WalkFolder(folder As DirectoryInfo, feed As Action(Of FileInfo, Boolean), ByRef fileCounter As Integer, maximum As Integer)
        ' A folder's own files go first, sorted by name, and hidden files are skipped exactly as
        ' in the count, so the walk and maximum agree.
        For Each file In folder.GetFiles().Where(Function(f) Not f.Attributes.HasFlag(FileAttributes.Hidden)).OrderBy(Function(f) f.Name)
            ' In the first Analyze test seven files are found, so only the seventh one fed gets
            ' True.
            feed(file, fileCounter = maximum)
            fileCounter += 1
        Next
        ' Subfolders follow all of this folder's files, in the order GetDirectories returns them,
        ' without sorting.
        For Each subDir In folder.GetDirectories()
            WalkFolder(subDir, feed, fileCounter, maximum)
        Next
    End Sub

    ''' <summary>
    ''' Analyze and Process pass IsValidating False; only the Validate test builds its Args with
    ''' True.
    ''' </summary>
    Private Shared Function Args(secondaryTitle As String, isValidating As Boolean) As DataIntegrationWizardArgs
        Return New DataIntegrationWizardArgs With {.BaseTitle = "Images Only", .SecondaryTitle = secondaryTitle, .ConnectionText = "MelriBex", .IsValidating = isValidating}
    End Function

    ''' <summary>As IntegrationWorker_DoWork and _AnalyzeImages run Analyze Images.</summary>
    Private Shared Sub Analyze(wizardSettings As DataIntegrationWizardSettings)
        ' Analyze results get the settings and a start time but no connection string, and this
        ' walk ignores isLastFile; the first test checks that no document was stored.
        Dim results As New AnalyzeImagesResults(wizardSettings, Now)
        Walk(wizardSettings, Sub(file, isLastFile) results.AnalyzeImage(file))
        ' Reports are written only after every file has been fed, so their counts cover the whole
        ' folder tree.
        results.WriteResults(Now, Args("Analyze Images", False))
    End Sub

    ''' <summary>As IntegrationWorker_DoWork and _ProcessImages run a Process, with the resource path read as the form reads it.</summary>
    Private Sub Process(wizardSettings As DataIntegrationWizardSettings, startTime As Date)
        ' startTime is a parameter so a test can fix the stamp in the report file names, as the
        ' create test does with 2:30:15 PM.
        Dim results As New ProcessImageResults(wizardSettings, startTime, store.ConnectionString)
        ' The stored resource_path option loses any trailing backslashes here and is then handed
        ' unchanged with every file.
        Dim resource_path = New UtilitiesService(store.ConnectionString).GetOption(New OptionCriteria("resource_path")).TrimEnd("\"c)
        Walk(wizardSettings, Sub(file, isLastFile) results.ProcessImage(file, isLastFile, resource_path))
        ' CreateNew writes the create reports; any other Step2Choice, here
        ' AttachToExistingDocuments, writes the attach reports.
        If wizardSettings.Step2Choice = DataIntegrationWizardStep2Choice.CreateNew Then
            results.WriteAddNewDocumentsResults(Now, Args("Create New", False))
        Else
            results.WriteAttachToExistingResults(Now, Args("Attach Images to Existing Documents", False))
        End If
    End Sub

    Private Shared Function Report(wizardSettings As DataIntegrationWizardSettings, title As String) As String
        ' Finds the one report in the output folder whose name starts with title, whatever its
        ' time stamp; Single throws on none or several, so each title must prefix exactly one
        ' report.
        Return File.ReadAllText(Directory.GetFiles(wizardSettings.SharedSettingsPage1.OutputFileFolder, title & "*").Single())
    End Function

    ''' <summary>Where the stand-in library copies an image: the relative resource_path starts at the program folder.</summary>
    Private Shared Function Copied(recorded As Date, fileName As String) As String
        ' Builds BaseDirectory\Resources\Land Records\year\short month\two-digit day\fileName; for
        ' #3/5/2024# this ends in 2024\Mar\05 under an English culture, since MonthName follows
        ' the current culture.
        Return Path.Combine(AppDomain.CurrentDomain.BaseDirectory, "Resources", "Land Records", recorded.Year.ToString(), MonthName(recorded.Month, True), recorded.Day.ToString("00"), fileName)
    End Function

    ''' <summary>Stores a document, with a page 1 image (kept in the test folder) when withImage is set.</summary>
    Private Function ExistingDocument(number As String, recorded As Date, withImage As Boolean) As Integer
        ' With withImage set, a text file written into store.Folder is attached as page 1 named
        ' old.tif, so the document starts with one image; without it the list is empty and the
        ' document has none.
        Dim documents As New DocumentService(store.ConnectionString)
        Dim images As New List(Of DataIntegrationWizardImageToAdd)
        If withImage Then
            Dim source = store.WriteFile(number & "-old.tif", "old page")
            images.Add(New DataIntegrationWizardImageToAdd With {.CurrentPathOnDisk = source, .ImageEntity = New ImageEntity With {.PageNumber = 1, .Filename = "old.tif", .RelativePath = "old"}})
        End If
        ' An empty string from the save means it succeeded; the new id is then read back by number
        ' and department 1.
        Assert.Equal("", documents.SaveNewDocumentWithImages(images, number, 1, "", Nothing, recorded, 1, ImageFileNameFormat.DocumentNumberDashPageNumber, store.Folder))
        Return documents.GetDocument(number, 1).DocumentId
    End Function

    <Fact>
    Public Sub Analyze_CountsTypesPagesInvalidImagesAndDuplicatesAndWritesNothing()
        Dim wizardSettings = Settings(DataIntegrationWizardStep2Choice.Analysis, ImageFileNameFormat.DocumentNumberDashPageNumber)
        ' Seven files, all named .tif or .TIF: document 1 page 1 sits in three folders, 2-1 has
        ' two pages and 4-1 holds text, giving the four documents, one duplicate, one multi-page
        ' and one invalid image asserted below.
        Tiff(wizardSettings, $"{doc}1-1.tif")
        Tiff(wizardSettings, $"{doc}1-2.tif")
        Tiff(wizardSettings, $"{doc}2-1.tif", pages:=2)
        Tiff(wizardSettings, Path.Combine("Box 2", $"{doc}1-1.tif"))
        Tiff(wizardSettings, Path.Combine("Box 3", $"{doc}1-1.tif"))
        Tiff(wizardSettings, Path.Combine("Box 2", $"{doc}3-1.TIF"))
        ' This must follow the Box 2 TIFF above, which created that folder; the file holds text,
        ' so it counts as an invalid image.
        File.WriteAllText(Path.Combine(wizardSettings.SharedSettingsPage1.ImagesFolder, "Box 2", $"{doc}4-1.tif"), "not an image")

        Analyze(wizardSettings)

        Dim summary = Report(wizardSettings, "Analyze Images - Summary")
        Assert.Contains("Number of files in source directory (including subdirectories): 7", summary)
        ' Of the seven .tif-named files, 6 count as .tif files and 5 as single-page, matching all
        ' but the text file and then all but the two-page one.
        Assert.Contains("Number of .tif files in source directory (including subdirectories): 6", summary)
        Assert.Contains("Number of documents found in source files: 4", summary)
        Assert.Contains("Number of single page .tif files in source directory (including subdirectories): 5", summary)
        Assert.Contains(".tif: 7", summary)
        Assert.Contains("There are 1 multi-page .tif files", summary)
        Assert.Contains("There are 1 invalid images", summary)
        Assert.Contains("There are 1 images that are duplicated", summary)
        Dim critical = Report(wizardSettings, "Analyze Images - Critical Issues")
        Assert.Contains($"File Name: {doc}2-1.tif", critical)
        ' The Box 2 and Box 3 copies are listed by full path, as their bare file names are the
        ' same.
        Assert.Contains(Path.Combine(wizardSettings.SharedSettingsPage1.ImagesFolder, "Box 2", $"{doc}1-1.tif"), critical)
        Assert.Contains(Path.Combine(wizardSettings.SharedSettingsPage1.ImagesFolder, "Box 3", $"{doc}1-1.tif"), critical)
        Assert.Contains($"File Name: {doc}4-1.tif", critical)
        Assert.False(New DocumentService(store.ConnectionString).DoesDocumentExist($"{doc}1", 1))
    End Sub

    <Fact>
    Public Sub Analyze_ReportsANonTiffFileABadlyNamedFileAndAMissingPage()
        Dim wizardSettings = Settings(DataIntegrationWizardStep2Choice.Analysis, ImageFileNameFormat.DocumentNumberDashPageNumber)
        ' One good image, a text file, a real TIFF whose name has no dash, and document 2 with
        ' only its page 2.
        Tiff(wizardSettings, $"{doc}1-1.tif")
        File.WriteAllText(Path.Combine(wizardSettings.SharedSettingsPage1.ImagesFolder, "notes.txt"), "index notes")
        Tiff(wizardSettings, "NODASH.tif")
        Tiff(wizardSettings, Path.Combine("Box 2", $"{doc}2-2.tif"))

        Analyze(wizardSettings)

        Dim summary = Report(wizardSettings, "Analyze Images - Summary")
        Assert.Contains(".txt: 1", summary)
        ' NODASH.tif is a real image, so it is not an invalid image but does count as an invalid
        ' file format.
        Assert.Contains("There are 0 invalid images", summary)
        Assert.Contains("There are 1 .tif files with invalid file formats", summary)
        ' Document 2 lacks page 1, so its single image is skipped.
        Assert.Contains("There are 1 documents missing pages where all of the pages will be skipped for a total of 1 images", summary)
        Dim critical = Report(wizardSettings, "Analyze Images - Critical Issues")
        Assert.Contains("File Name: NODASH.tif", critical)
        Assert.Contains($"Document Number: {doc}2{Environment.NewLine}{vbTab}Missing Pages:{Environment.NewLine}{vbTab}{vbTab}1{Environment.NewLine}", critical)
        ' The .txt file is counted by extension in the summary but not listed as a critical issue.
        Assert.DoesNotContain("notes.txt", critical)
    End Sub

    <Fact>
    Public Sub ValidateCreateNew_ReportsWhatWouldBeAddedAndWritesNothing()
        Dim wizardSettings = Settings(DataIntegrationWizardStep2Choice.CreateNew, ImageFileNameFormat.DocumentNumberDashPageNumber)
        ' Document 1 has pages 1 and 2 at the top plus extra copies of page 2 in Box 2 and Box 3;
        ' document 2 has page 1; the last two names lack a dash and a page.
        Tiff(wizardSettings, $"{doc}1-1.tif")
        Tiff(wizardSettings, $"{doc}1-2.tif")
        Tiff(wizardSettings, Path.Combine("Box 2", $"{doc}2-1.tif"))
        Tiff(wizardSettings, Path.Combine("Box 2", $"{doc}1-2.tif"))
        Tiff(wizardSettings, Path.Combine("Box 3", $"{doc}1-2.tif"))
        Tiff(wizardSettings, "NODASH.tif")
        Tiff(wizardSettings, "NOPAGE.tif")

        ' Validation calls ValidateImageResults directly, with IsValidating True, and its reports
        ' carry Validate Images titles.
        Dim results As New ValidateImageResults(wizardSettings, Now, store.ConnectionString)
        Walk(wizardSettings, Sub(file, isLastFile) results.ValidateImage(file))
        results.WriteResults(Now, Args("Create New", True))

        Dim summary = Report(wizardSettings, "Validate Images - Summary")
        ' Documents 1 and 2 would be created from 1-1, 1-2 and 2-1 (3 images); the two extra 1-2
        ' copies, NODASH and NOPAGE make the 4 not added, 7 in all.
        Assert.Contains("Number of documents found that would be created: 2", summary)
        Assert.Contains("Number of images would be be added: 3", summary)
        Assert.Contains("Number of images that would not be added: 4", summary)
        Dim critical = Report(wizardSettings, "Validate Images - Critical Issues")
        Assert.Contains("File Name: NODASH.tif", critical)
        Assert.Contains("File Name: NOPAGE.tif", critical)
        ' Validation stores no document and copies no image.
        Assert.False(New DocumentService(store.ConnectionString).DoesDocumentExist($"{doc}1", 1))
        Assert.False(File.Exists(Copied(#3/5/2024#, $"{doc}1-1.tif")))
    End Sub

    <Fact>
    Public Sub ProcessCreateNew_CreatesEachDocumentWithItsPagesAndSkipsDocumentsWithImages()
        Dim wizardSettings = Settings(DataIntegrationWizardStep2Choice.CreateNew, ImageFileNameFormat.DocumentNumberDashPageNumber)
        wizardSettings.SharedSettingsPage1.IgnoreDocumentsWithExistingImages = True
        ' Document 9 exists with one image, recorded 2/1/2024, before the run starts.
        Dim existingId = ExistingDocument($"{doc}9", #2/1/2024#, withImage:=True)
        Tiff(wizardSettings, $"{doc}1-1.tif")
        Tiff(wizardSettings, $"{doc}1-2.tif")
        Tiff(wizardSettings, $"{doc}2-1.tif")
        ' Thumbs.db is not hidden, so Walk feeds it and counts it toward maximum.
        File.WriteAllText(Path.Combine(wizardSettings.SharedSettingsPage1.ImagesFolder, "Thumbs.db"), "thumbnails")
        Tiff(wizardSettings, Path.Combine("Box 2", $"{doc}3-1.tif"))
        Tiff(wizardSettings, Path.Combine("Box 2", $"{doc}9-1.tif"))

        ' The fixed start time gives the 20240305143015 stamp in the summary name read below.
        Process(wizardSettings, #3/5/2024 2:30:15 PM#)

        Dim documents As New DocumentService(store.ConnectionString)
        Dim created = documents.GetDocument($"{doc}1", 1)
        Assert.Equal(#3/5/2024#, created.DateRecorded.Value.Date)
        Assert.Equal(2, created.Pages)
        Assert.True(documents.DoesPageExist(created.DocumentId, 2))
        Assert.True(documents.DoesDocumentExist($"{doc}2", 1))
        Assert.True(documents.DoesDocumentExist($"{doc}3", 1))
        Assert.True(File.Exists(Copied(#3/5/2024#, $"{doc}1-2.tif")))
        Assert.True(File.Exists(Copied(#3/5/2024#, $"{doc}3-1.tif")))
        ' Document 9 keeps only its old page: 9-1 is skipped because the document already exists,
        ' so no copy is made either.
        Assert.Equal(1, documents.GetTotalImageCountForDocuments({existingId}.ToList(), False))
        Assert.False(File.Exists(Copied(#3/5/2024#, $"{doc}9-1.tif")))
        Dim summary = File.ReadAllText(Path.Combine(wizardSettings.SharedSettingsPage1.OutputFileFolder, "Process Images - Summary_20240305143015.txt"))
        Assert.Contains("Number of documents found that were created: 3", summary)
        Assert.Contains("There were 1 images skipped because the document already exists in MelriBex", summary)
        Assert.Contains("There are 0 documents with images where an error occurred while saving", summary)
        Assert.Contains($"Document Number: {doc}9", Report(wizardSettings, "Process Images - Critical Issues"))
    End Sub

    <Fact>
    Public Sub ProcessAttach_AddsPagesToExistingDocumentsOnly()
        ' With the dot format, {doc}1.2.tif is page 2 of document {doc}1.
        Dim wizardSettings = Settings(DataIntegrationWizardStep2Choice.AttachToExistingDocuments, ImageFileNameFormat.DocumentNumberDotPageNumber)
        wizardSettings.SharedSettingsPage1.IgnoreDocumentsWithExistingImages = True
        ' Document 1 has no pages, document 2 has one, and document 3 is never stored.
        Dim existingId = ExistingDocument($"{doc}1", #2/1/2024#, withImage:=False)
        Dim withImagesId = ExistingDocument($"{doc}2", #2/1/2024#, withImage:=True)
        Tiff(wizardSettings, $"{doc}1.1.tif")
        Tiff(wizardSettings, $"{doc}1.2.tif")
        Tiff(wizardSettings, Path.Combine("Box 2", $"{doc}2.1.tif"))
        Tiff(wizardSettings, Path.Combine("Box 2", $"{doc}3.1.tif"))

        ' Now is the start time here, so reports are found by title prefix rather than by stamped
        ' name.
        Process(wizardSettings, Now)

        Dim documents As New DocumentService(store.ConnectionString)
        ' Document 1 gains both pages, and their copies go under its own recorded date 2/1/2024,
        ' not DefaultRecordDate.
        Assert.Equal(2, documents.GetTotalImageCountForDocuments({existingId}.ToList(), False))
        Assert.True(File.Exists(Copied(#2/1/2024#, $"{doc}1.2.tif")))
        ' Document 2 already had an image and the option is on, so its new page is skipped.
        Assert.Equal(1, documents.GetTotalImageCountForDocuments({withImagesId}.ToList(), False))
        Assert.False(File.Exists(Copied(#2/1/2024#, $"{doc}2.1.tif")))
        ' Attaching never creates a missing document.
        Assert.False(documents.DoesDocumentExist($"{doc}3", 1))
        Dim summary = Report(wizardSettings, "Process Images - Summary")
        Assert.Contains("Number of documents found that images were added to: 1", summary)
        Assert.Contains("There were 1 images skipped because option is set to skip documents with existing images", summary)
        Assert.Contains("There were 1 images skipped because the document does not exist in MelriBex", summary)
    End Sub

End Class
