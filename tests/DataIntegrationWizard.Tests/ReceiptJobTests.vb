Imports System.Xml.Serialization
Imports DataIntegrationWizard.Args
Imports DataIntegrationWizard.Enums
Imports DataIntegrationWizard.POCO
Imports DocuPro.Common.Entities
Imports DocuPro.Common.POCO
Imports DocuPro.Services
Imports DocuPro.Services.Store

''' <summary>
''' Step 1 "Create Receipts from Documents": the form's receipt loops (WizardHostForm.ReceiptAndDataJobs.vb
''' _AnalyzeReceiptFile, _ValidateReceiptFile, _ProcessReceiptFile) run over a data file, then the
''' store and the report files are read.
''' </summary>
Public Class ReceiptJobTests

    ' An afternoon start, so the reports' 24-hour stamp is 143015.
    Private ReadOnly _start As New Date(2024, 3, 5, 14, 30, 15)
    ''' <summary>
    ''' Four columns, so _RunLoop sets ExpectedFieldCount to 4; the create and unknown-record tests
    ''' use their own three-column header without Instrument.
    ''' </summary>
    Private Const _header As String = "Doc,Customer,Charge,Instrument"
    Private Shared ReadOnly _nl As String = Environment.NewLine

    <Fact>
    Public Sub Analyze_CountsDocumentsAndReportsDuplicateAndInvalidChargeLines()
        Dim store As New TestStore()
        ' The first and third data rows are identical, trailing space included, giving one
        ' duplicated line; only 2024-1 and 2024-2 are documents, and abc and 12x cannot be read as
        ' charges.
        Dim settings = _Settings(store, store.WriteFile("receipts.csv", _header, "2024-1,TITLECO,125.50,Deed ", "2024-2,TITLECO,abc,Deed", "2024-1,TITLECO,125.50,Deed ", "2024-1,TITLECO,12x,Deed"),
                                 DataIntegrationWizardMelriBexFields.DocNumber, DataIntegrationWizardMelriBexFields.CustomerName, DataIntegrationWizardMelriBexFields.ChargeTotal, DataIntegrationWizardMelriBexFields.InstrumentName)
        ' The analyze results get the connection string too, yet the test ends with no receipts
        ' saved.
        Dim results As New AnalyzeReceiptResults(store.ConnectionString, settings)

        _RunLoop(settings, results, AddressOf results.AnalyzeDataFileLine, Sub() results.ReportAnalyzeReceiptResults(_Args(False), _start, _start.AddMinutes(1)))

        ' Five lines include the header; the one document with receipt data fits 2024-1 with
        ' 125.50, since 2024-2 only has abc.
        Dim summary = _Report(settings, "Analyze Receipt Data - Summary_20240305143015.txt")
        Assert.Contains("Number of lines in source file (includes header): 5", summary)
        Assert.Contains("Number of documents found in source files: 2", summary)
        Assert.Contains("Number of documents with Receipt data: 1", summary)
        Assert.Contains("Number of lines duplicated: 1", summary)
        ' This report name has a space before the stamp where the others use an underscore.
        Dim critical = _Report(settings, "Analyze Receipt Data - Critical Issues 20240305143015.txt")
        Assert.Contains($"Document Number: 2024-2{_nl}{vbTab}Total Provided: abc", critical)
        ' A later line of a document is read into its receipt too.
        Assert.Contains($"Document Number: 2024-1{_nl}{vbTab}Total Provided: 12x", critical)
        Assert.Empty(_Store(store).Receipts)
    End Sub

    <Fact>
    Public Sub Validate_WritesTheValidateReportsAndNothingToTheStore()
        Dim store As New TestStore()
        ' The stored document has instrument 2 while the row names Mortgage; the reports still
        ' expect one receipt and no issues of either kind.
        _AddDocument(store, "2024-1", 2)
        Dim settings = _Settings(store, store.WriteFile("receipts.csv", _header, "2024-1,TITLECO,40.00,Mortgage"),
                                 DataIntegrationWizardMelriBexFields.DocNumber, DataIntegrationWizardMelriBexFields.CustomerName, DataIntegrationWizardMelriBexFields.ChargeTotal, DataIntegrationWizardMelriBexFields.InstrumentName)
        ' Validate and Process share ProcessReceiptResults; only the line method fed and
        ' IsValidating differ.
        Dim results As New ProcessReceiptResults(store.ConnectionString, settings)

        _RunLoop(settings, results, AddressOf results.ValidateDataFileLine, Sub() results.ReportResults(_Args(True), _start, _start.AddMinutes(1)))

        Assert.Contains("Number of documents where a receipt would be created: 1", _Report(settings, "Validate Receipt Data - Summary_20240305143015.txt"))
        Assert.Contains("There were no critical issues found", _Report(settings, "Validate Receipt Data - Critical Issues_20240305143015.txt"))
        Assert.Contains("There were no non-critical issues found", _Report(settings, "Validate Receipt Data - Non-Critical Issues_20240305143015.txt"))
        Assert.Empty(_Store(store).Receipts)
    End Sub

    <Fact>
    Public Sub Create_SavesTheReceiptItsItemAndTransactionsWithTheDefaultInstrument()
        Dim store As New TestStore()
        _AddDocument(store, "2024-1", 1)
        ' No Instrument column is mapped here, yet the saved item is expected to carry instrument
        ' 1.
        Dim settings = _Settings(store, store.WriteFile("receipts.csv", "Doc,Customer,Charge", "2024-1,Title Company Inc,125.50"),
                                 DataIntegrationWizardMelriBexFields.DocNumber, DataIntegrationWizardMelriBexFields.CustomerName, DataIntegrationWizardMelriBexFields.ChargeTotal)
        Dim results As New ProcessReceiptResults(store.ConnectionString, settings)

        _RunLoop(settings, results, AddressOf results.ProcessDataFileLine, Sub() results.ReportResults(_Args(False), _start, _start.AddMinutes(1)))

        Dim saved = _Store(store)
        Dim receipt = Assert.Single(saved.Receipts)
        ' The receipt number is CO followed by the document number, and its date is the document's
        ' recorded date 3/1/2024, not the run's start.
        Assert.Equal("CO2024-1", receipt.ReceiptNumber)
        Assert.Equal(1, receipt.CustomerId)
        Assert.Equal(CType(#3/1/2024#, Date?), receipt.ReceiptDateTime)
        Dim document = Assert.Single(saved.Documents)
        Assert.Equal(receipt.ReceiptId, document.ReceiptId)
        Dim item = Assert.Single(saved.ReceiptItems)
        Assert.Equal({receipt.ReceiptId, document.DocumentId, 1}, {item.ReceiptId, item.DocumentId.Value, item.InstrumentId.Value})
        Assert.Equal(125.5D, item.ChargeTotal.Value)
        ' The receipt and document get two transactions, -125.50 then 125.50, in that order.
        Assert.Equal({-125.5D, 125.5D}, saved.Transactions.Where(Function(t) t.ReceiptId = receipt.ReceiptId AndAlso t.DocumentId = document.DocumentId).Select(Function(t) t.Amount.Value).ToArray())
        Assert.Contains("Number of documents where a receipt was created: 1", _Report(settings, "Process Receipt Data - Summary_20240305143015.txt"))
        Assert.Contains("There were no critical issues found", _Report(settings, "Process Receipt Data - Critical Issues_20240305143015.txt"))
    End Sub

    <Fact>
    Public Sub Validate_ReportsUnknownDocumentUnknownCustomerAndNonNumericCharge()
        Dim store As New TestStore()
        _AddDocument(store, "2024-1", 1)
        _AddDocument(store, "2024-2", 1)
        ' Each row fails differently: 2024-9 is not stored, Nobody is not a customer, and ten is
        ' not a number.
        Dim settings = _Settings(store, store.WriteFile("receipts.csv", "Doc,Customer,Charge", "2024-9,TITLECO,10", "2024-1,Nobody,10", "2024-2,TITLECO,ten"),
                                 DataIntegrationWizardMelriBexFields.DocNumber, DataIntegrationWizardMelriBexFields.CustomerName, DataIntegrationWizardMelriBexFields.ChargeTotal)
        Dim results As New ProcessReceiptResults(store.ConnectionString, settings)

        _RunLoop(settings, results, AddressOf results.ValidateDataFileLine, Sub() results.ReportResults(_Args(True), _start, _start.AddMinutes(1)))

        Dim summary = _Report(settings, "Validate Receipt Data - Summary_20240305143015.txt")
        ' All three rows fail; the unreadable charge on 2024-2 counts as no receipt data and lands
        ' in the non-critical report.
        Assert.Contains("Number of documents where a receipt would not be created: 3", summary)
        Assert.Contains("Number of receipts where the document does not exist in MelriBex: 1", summary)
        Assert.Contains("Number of receipts where the instrument does not exist in MelriBex: 0", summary)
        Assert.Contains("Number of receipts where the customer does not exist in MelriBex: 1", summary)
        Assert.Contains("Number of documents without Receipt data (or charge amount is 0): 1", summary)
        Dim critical = _Report(settings, "Validate Receipt Data - Critical Issues_20240305143015.txt")
        Assert.Contains($"the document does not exist in MelriBex:{_nl}{_nl}{vbTab}Document Number: 2024-9{_nl}{vbTab}Line Number: 2", critical)
        Assert.Contains($"the customer does not exist in MelriBex:{_nl}{_nl}{vbTab}Document Number: 2024-1{_nl}{vbTab}Customer: Nobody{_nl}{vbTab}Line Number: 3", critical)
        Assert.Contains($"There were 1 receipts with no charge total or a charge total of $0.00:{_nl}{_nl}{vbTab}Document Number: 2024-2", _Report(settings, "Validate Receipt Data - Non-Critical Issues_20240305143015.txt"))
    End Sub

#Region " Helpers "

    ''' <summary>
    ''' Maps the i-th field given to column i, named Column i, so fields must be listed in the data
    ''' file's column order; department 1 matches the documents _AddDocument saves.
    ''' </summary>
    Private Shared Function _Settings(store As TestStore, dataFile As String, ParamArray fields As DataIntegrationWizardMelriBexFields()) As DataIntegrationWizardSettings
        Dim settings As New DataIntegrationWizardSettings With {.Step1Choice = DataIntegrationWizardStep1Choice.CreateReceipsFromDocuments}
        With settings.SharedSettingsPage1
            .DataFile = dataFile
            .DataFileDelimiter = ","
            .DataFileHasHeaders = True
            .DepartmentId = 1
            .InstrumentName = "Deed"
            .OutputFileFolder = Path.Combine(store.Folder, "Output")
        End With
        For index = 0 To fields.Length - 1
            settings.MappedFieldSettings.MappedFields.Add(New DataIntegrationWizardMappedField($"Column {index}") With {.FieldIndex = index, .MappedMelriBexField = New MelriBexField With {.Field = fields(index)}})
        Next
        Return settings
    End Function

    Private Shared Function _Args(isValidating As Boolean) As DataIntegrationWizardArgs
        Return New DataIntegrationWizardArgs With {.BaseTitle = "Create Receipts from Documents", .SecondaryTitle = "Create Receipts", .ConnectionText = "MelriBex", .IsValidating = isValidating}
    End Function

    ''' <summary>
    ''' The line loop of the form's receipt methods (imports always have a header): the header sets
    ''' ExpectedFieldCount, every other line is fed, then LinesInFile and the reports.
    ''' </summary>
    Private Shared Sub _RunLoop(settings As DataIntegrationWizardSettings, results As ProcessReceiptsResultsBase, feedLine As Action(Of String, Integer), writeReports As Action)
        ' Numbering starts at 1 on the header, so data lines are fed from 2, the same numbers the
        ' reports show.
        Dim lineNumber = 1
        For Each line In File.ReadLines(settings.SharedSettingsPage1.DataFile)
            ' ExpectedFieldCount comes from the header before any data line is fed; the header is
            ' split on commas whatever DataFileDelimiter holds.
            If lineNumber = 1 Then results.ExpectedFieldCount = line.Split(","c).Count Else feedLine(line, lineNumber)
            lineNumber += 1
        Next
        ' After the loop lineNumber is one past the last line, so a five-line file gives
        ' LinesInFile 5; it has to be set before writeReports runs.
        results.LinesInFile = lineNumber - 1
        writeReports()
    End Sub

    ''' <summary>A document with a primary instrument, saved as the Data Only job saves it.</summary>
    Private Shared Sub _AddDocument(store As TestStore, documentNumber As String, instrumentId As Integer)
        ' DateRecorded 3/1/2024 reappears as the receipt date in the create test.
        Dim document As New DocumentEntity With {.DocumentNumber = documentNumber, .DepartmentId = 1, .DateRecorded = #3/1/2024#}
        document.DocumentInstruments.Add(New DocumentInstrumentEntity With {.InstrumentId = instrumentId, .IsPrimary = True})
        ' String.Empty from the save means it succeeded.
        Assert.Equal(String.Empty, New DocumentService(store.ConnectionString).SaveDataIntegrationWizardDocument(document, Nothing, Nothing, Nothing, Nothing, Nothing, False))
    End Sub

    Private Shared Function _Store(store As TestStore) As MelriBexStore
        ' Reads the store from MelriBex.xml on disk, so each call sees whatever the job has saved
        ' up to that moment.
        Using stream = File.OpenRead(Path.Combine(store.Folder, "MelriBex.xml"))
            Return CType(New XmlSerializer(GetType(MelriBexStore)).Deserialize(stream), MelriBexStore)
        End Using
    End Function

    Private Shared Function _Report(settings As DataIntegrationWizardSettings, fileName As String) As String
        ' Uses the exact name, so the stamp in fileName must match _start.
        Return File.ReadAllText(Path.Combine(settings.SharedSettingsPage1.OutputFileFolder, fileName))
    End Function

#End Region

End Class
