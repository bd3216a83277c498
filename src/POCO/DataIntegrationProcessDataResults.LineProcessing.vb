' Turns delimited data-file lines into import documents, saves each document to the database once
' it is complete, and writes a report of the supporting records that were added.
' ProcessDataFileLine splits each line and groups lines by their document-number field. It saves
' the previous numbered document when a new number appears, so a run of lines for one document is
' saved as a unit. The read-only properties filter Documents into PT55 party counts, birth and
' death records to create, and skip lists. ReportProcessDataResults stores the run times before
' any report writer runs, because the writers read them for file names and headers.
Imports DataIntegrationWizard.Core
Imports DocuPro.Common.POCO
Imports NameParser
Imports System.Text
Imports System.Text.RegularExpressions
Imports DocuPro.Common.Arguments
Imports DataIntegrationWizard.Main
Imports System.IO
Imports DocuPro.Common.Entities
Imports DocuPro.Common.Enums
Namespace POCO
Partial Public Class DataIntegrationProcessDataResults
  Implements IDisposable
  ''' <summary>
  ''' Sums the parties that have a Pt55Party. Only documents that will be created and whose PT55
  ''' record will also be created count. Example: qualifying documents with 3 and 1 such parties,
  ''' plus one document without a PT55 record, give 4.
  ''' </summary>
  Public ReadOnly Property NumberOfPT55PartyNamesToCreate As Integer
    Get
      Dim partyCount As Integer
      Dim documentsWithPT55Records As List(Of DataIntegrationWizardDocument) = (From
                                                                                  doc In Documents
                                                                                Where doc.ShouldCreate AndAlso Not doc.PT55Record Is Nothing AndAlso doc.PT55Record.ShouldCreate
                                                                                Select doc).ToList
      For Each document As DataIntegrationWizardDocument In documentsWithPT55Records
        partyCount += document.Parties.Where(Function(p) Not p.Pt55Party Is Nothing).Count()
      Next
      Return partyCount
    End Get
  End Property
  Public ReadOnly Property BirthRecordsToCreate As List(Of DataIntegrationWizardBirthAndDeath)
    Get
      ' A birth record counts only when both the document and its record are flagged for creation.
      ' RecordType is compared without regard to case, so "Birth" and "BIRTH" both match.
      Return (From
              doc In Documents
              Where doc.ShouldCreate AndAlso doc.BirthAndDeath IsNot Nothing AndAlso doc.BirthAndDeath.ShouldCreate AndAlso doc.BirthAndDeath.RecordType.Equals("birth", StringComparison.OrdinalIgnoreCase)
              Select doc.BirthAndDeath).ToList
    End Get
  End Property
  Public ReadOnly Property DeathRecordsToCreate As List(Of DataIntegrationWizardBirthAndDeath)
    Get
      Return (From
          doc In Documents
              Where doc.ShouldCreate AndAlso doc.BirthAndDeath IsNot Nothing AndAlso doc.BirthAndDeath.ShouldCreate AndAlso doc.BirthAndDeath.RecordType.Equals("death", StringComparison.OrdinalIgnoreCase)
              Select doc.BirthAndDeath).ToList
    End Get
  End Property
  ''' <summary>
  ''' The skip lists take the other side: documents not being created whose record is marked to
  ''' skip. They are split by reason and record type, and they return the whole document rather than
  ''' just the record.
  ''' </summary>
  Public ReadOnly Property BirthRecordsToSkipDueToMissingGender As List(Of DataIntegrationWizardDocument)
    Get
      Return (From
          doc In Documents
              Where Not doc.ShouldCreate AndAlso doc.BirthAndDeath IsNot Nothing AndAlso doc.BirthAndDeath.ShouldSkip AndAlso doc.BirthAndDeath.IsBirthRecordMissingGender AndAlso doc.BirthAndDeath.RecordType.Equals("birth", StringComparison.OrdinalIgnoreCase)
              Select doc).ToList
    End Get
  End Property
  Public ReadOnly Property DeathRecordsToSkipDueToMissingGender As List(Of DataIntegrationWizardDocument)
    Get
      Return (From
          doc In Documents
              Where Not doc.ShouldCreate AndAlso doc.BirthAndDeath IsNot Nothing AndAlso doc.BirthAndDeath.ShouldSkip AndAlso doc.BirthAndDeath.IsDeathRecordMissingGender AndAlso doc.BirthAndDeath.RecordType.Equals("death", StringComparison.OrdinalIgnoreCase)
              Select doc).ToList
    End Get
  End Property
  Public ReadOnly Property BirthRecordsToSkipDueToInvalidGender As List(Of DataIntegrationWizardDocument)
    Get
      Return (From
          doc In Documents
              Where Not doc.ShouldCreate AndAlso doc.BirthAndDeath IsNot Nothing AndAlso doc.BirthAndDeath.ShouldSkip AndAlso doc.BirthAndDeath.BirthRecordHasInvalidGender AndAlso doc.BirthAndDeath.RecordType.Equals("birth", StringComparison.OrdinalIgnoreCase)
              Select doc).ToList
    End Get
  End Property
  Public ReadOnly Property DeathRecordsToSkipDueToInvalidGender As List(Of DataIntegrationWizardDocument)
    Get
      Return (From
          doc In Documents
              Where Not doc.ShouldCreate AndAlso doc.BirthAndDeath IsNot Nothing AndAlso doc.BirthAndDeath.ShouldSkip AndAlso doc.BirthAndDeath.DeathRecordHasInvalidGender AndAlso doc.BirthAndDeath.RecordType.Equals("death", StringComparison.OrdinalIgnoreCase)
              Select doc).ToList
    End Get
  End Property
  ''' <summary>
  ''' StartTime and EndTime are set by ReportProcessDataResults just before the report writers run,
  ''' which read them.
  ''' </summary>
  Private Property StartTime As Date
  Private Property EndTime As Date
  ''' <summary>
  ''' Zero-based column of the document number within a split line.
  ''' </summary>
  Private Property DocumentNumberFieldIndex As Integer
  Private Property UserSettings As DataIntegrationWizardData
  Private Property ConnectionString As String
  Private Property ExistingSubdivisions As List(Of SubdivisionEditItem)
  Private Property ExistingCities As List(Of CityEntity)
  Private Property ExistingTRSRecords As List(Of TRSGridItem)
  Public Sub ProcessDataFileLine(ByVal dataFileLine As String, ByVal lineNumber As Integer, ByVal saveDocumentAfterProcessing As Boolean)
    ' Blank or whitespace-only lines are ignored and add no document.
    If String.IsNullOrWhiteSpace(dataFileLine.Trim) Then Exit Sub
    ' A delimiter setting of "vbtab", in any case, means a tab character; any other setting is
    ' used as the separator as given.
    Dim fieldValues() As String = dataFileLine.Split(If(String.Equals(UserSettings.SharedSettingsPage1.DataFileDelimiter, "vbtab", StringComparison.OrdinalIgnoreCase), vbTab, UserSettings.SharedSettingsPage1.DataFileDelimiter))
    Dim documentNumber As String = String.Empty
    ' A line too short to reach the document-number column gets an empty number and is handled
    ' like a line without one.
    If fieldValues.Length > Me.DocumentNumberFieldIndex Then documentNumber = fieldValues(Me.DocumentNumberFieldIndex).Trim
    If String.IsNullOrWhiteSpace(documentNumber) Then
      ' The line and its number are kept for reporting. A document built only from the department
      ' id is still added, and no field parsing is done for it.
      Me.LinesWithoutDocumentNumbers.Add(New StringIntegerContainer(dataFileLine, lineNumber))
      Dim doc As New DataIntegrationWizardDocument(Me.UserSettings.SharedSettingsPage1.DepartmentId, False)
      Me.Documents.Add(doc)
    Else
      ' The match is on field 0's import value. SingleOrDefault throws if two documents share that
      ' value, so each document number must map to at most one document.
      Dim existingDocument As DataIntegrationWizardDocument = Me.Documents.Where(Function(d) d.Fields.ContainsKey(0) AndAlso d.Fields(0).FieldValueToImport = documentNumber).SingleOrDefault
      If Not existingDocument Is Nothing Then
        'update the existing document
        existingDocument.ParseFieldValues(fieldValues, lineNumber)
        ' The merged document is saved again right away when it should be created and either the
        ' caller asked for a save or it is no longer the latest numbered document. Example: for
        ' lines A, B, A, the third line finds A while B is latest, so A is saved immediately.
        If existingDocument.ShouldCreate AndAlso (saveDocumentAfterProcessing OrElse existingDocument IsNot Me.Documents.Where(Function(d) d.Fields.ContainsKey(0)).LastOrDefault) Then existingDocument.SaveToDatabase()
      Else
        If Me.Documents.Any Then
          ' A new number means the latest numbered document is complete, so it is saved before the
          ' new one starts. Documents without field 0 are passed over by this lookup.
          Dim lastDoc As DataIntegrationWizardDocument = Me.Documents.Where(Function(d) d.Fields.ContainsKey(0)).LastOrDefault
          If lastDoc IsNot Nothing AndAlso lastDoc.ShouldCreate Then lastDoc.SaveToDatabase()
        End If
        ' The new document receives the same city and subdivision lists that the added-handlers
        ' append to.
        Dim newDocument As New DataIntegrationWizardDocument(documentNumber, Me.UserSettings, Me.ConnectionString, Me.ExistingCities, Me.ExistingSubdivisions)
        Me.Documents.Add(newDocument)
        newDocument.ParseFieldValues(fieldValues, lineNumber)
        ' When saveDocumentAfterProcessing is False, this document is saved only later, by a
        ' following line that either starts a new number or repeats this one.
        If saveDocumentAfterProcessing AndAlso newDocument.ShouldCreate Then newDocument.SaveToDatabase()
      End If
    End If
  End Sub
  ''' <summary>
  ''' Appends to the list handed to each new document, so documents constructed afterwards get the
  ''' added subdivision.
  ''' </summary>
  Private Sub handle_subdivision_added(ByVal addedSubdivision As SubdivisionEditItem)
    Me.ExistingSubdivisions.Add(addedSubdivision)
  End Sub
  Private Sub handle_city_added(ByVal addedCity As CityEntity)
    Me.ExistingCities.Add(addedCity)
  End Sub
#Region "Write Results Report Methods"
  ''' <summary>
  ''' Creates the output folder if it is missing, then stores the times before the four writers run
  ''' in a fixed order: summary, critical issues, non-critical issues, supporting records.
  ''' </summary>
  Public Sub ReportProcessDataResults(ByVal args As DataIntegrationWizardDataArgs, ByVal results As DataIntegrationProcessDataResults, ByVal processStartTime As Date, ByVal processEndTime As Date)
    If Not Directory.Exists(Me.UserSettings.SharedSettingsPage1.OutputFileFolder) Then Directory.CreateDirectory(Me.UserSettings.SharedSettingsPage1.OutputFileFolder)
    Me.StartTime = processStartTime
    Me.EndTime = processEndTime
    _WriteProcessDataSummaryResults(args, results)
    _WriteProcessDataCriticalIssueResults(args, results)
    _WriteProcessDataNonCriticalIssueResults(args, results)
    _WriteProcessDataSupportingRecordsAddedResults(args, results)
  End Sub
  Private Sub _WriteProcessDataSupportingRecordsAddedResults(ByVal args As DataIntegrationWizardDataArgs, ByVal results As DataIntegrationProcessDataResults)
    ' The file name carries StartTime to the second, so every report of one run shares the same
    ' stamp.
    Dim fileName As String = $"{process_data_added_supporting_records_file_name} {Me.StartTime.ToString("yyyyMMddHHmmss")}.txt"
    Dim filePathAndName As String = Path.Combine(Me.UserSettings.SharedSettingsPage1.OutputFileFolder, fileName)
    Dim str As New StringBuilder
    Dim didAddSomethingToFile As Boolean
    ' Builds the header text and strips its tags. The non-greedy pattern removes each tag on its
    ' own rather than everything from the first "<" to the last ">".
    Dim htmlString As String = Regex.Replace(Core.Common.GetFormattedReviewText(args.BaseTitle, args.SecondaryTitle, args.ConnectionText, True, Me.UserSettings, Me.StartTime, Me.EndTime), "<.*?>", String.Empty)
    str.AppendLine(htmlString)
    'Instruments
    If results.InstrumentsToAdd.Any Then
      str.AppendLine("*******************************************************************************")
      str.AppendLine()
      str.AppendLine($"There were {results.InstrumentsToAdd.Count.ToString("N0")} instruments added:")
      str.AppendLine()
      ' Instruments are listed in name order; the section appears whatever the legal indexing
      ' option.
      For Each instrument As InstrumentEntity In results.InstrumentsToAdd.OrderBy(Function(r) r.Name).ToList
        str.AppendLine($"{vbTab}Instrument Name: {instrument.Name}")
        str.AppendLine()
      Next
      str.AppendLine("*******************************************************************************")
      str.AppendLine()
      didAddSomethingToFile = True
    End If
    ' The legal indexing option decides the other sections. LegalDescription lists subdivisions
    ' only, MapInfo lists cities and then subdivisions with their mapped city, and any other
    ' option lists no such section.
    If UserSettings.SharedSettingsPage1.LegalIndexing = LegalIndexingOptions.LegalDescription Then
      'Subdivisions
      If results.SubdivisionsToCreate.Any Then
        str.AppendLine("*******************************************************************************")
        str.AppendLine()
        str.AppendLine($"There were {results.SubdivisionsToCreate.Count.ToString("N0")} subdivisions added:")
        str.AppendLine()
        For Each subdivision As DataIntegrationWizardSubdivision In results.SubdivisionsToCreate.OrderBy(Function(r) r.SubdivisionEntity.Name).ToList
          str.AppendLine($"{vbTab}Subdivision Name: {subdivision.SubdivisionEntity.Name}")
          str.AppendLine()
        Next
        str.AppendLine("*******************************************************************************")
        str.AppendLine()
        didAddSomethingToFile = True
      End If
    ElseIf UserSettings.SharedSettingsPage1.LegalIndexing = LegalIndexingOptions.MapInfo Then
      'cities
      If results.CitiesToCreate.Any Then
        str.AppendLine("*******************************************************************************")
        str.AppendLine()
        str.AppendLine($"There were {results.CitiesToCreate.Count.ToString("N0")} cities added:")
        str.AppendLine()
        For Each city As CityEntity In results.CitiesToCreate.OrderBy(Function(r) r.CityName).ToList
          str.AppendLine($"{vbTab}City Name: {city.CityName}")
          str.AppendLine()
        Next
        str.AppendLine("*******************************************************************************")
        str.AppendLine()
        didAddSomethingToFile = True
      End If
      If results.SubdivisionsToCreate.Any Then
        str.AppendLine("*******************************************************************************")
        str.AppendLine()
        str.AppendLine($"There were {results.SubdivisionsToCreate.Count.ToString("N0")} subdivisions added:")
        str.AppendLine()
        ' Unlike the legal-description section, each subdivision entry here also shows the city it
        ' was mapped to.
        For Each subdivision As DataIntegrationWizardSubdivision In results.SubdivisionsToCreate.OrderBy(Function(r) r.SubdivisionEntity.Name).ToList
          str.AppendLine($"{vbTab}Subdivision Name: {subdivision.SubdivisionEntity.Name}")
          str.AppendLine($"{vbTab}City Name: {subdivision.MappedCityName}")
          str.AppendLine()
        Next
        str.AppendLine("*******************************************************************************")
        str.AppendLine()
        didAddSomethingToFile = True
      End If
    End If
    ' A fallback line is written only when no section was added, so the file is never empty of
    ' results.
    If Not didAddSomethingToFile Then
      str.AppendLine("***** There were no supporting records added *****")
    End If
    ' The file is written whether or not any records were added.
    Core.Common.WriteAllTextToFile(str.ToString, filePathAndName)
  End Sub

#End Region
End Class
End Namespace
