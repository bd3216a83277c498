Imports DocuPro.Common.Entities
Imports DocuPro.Services

Namespace POCO
    ''' <summary>
    ''' Looks up one document's mapped instrument, by name or else by code, and records whether to
    ''' create, skip or accept it under the invalid-instrument option.
    ''' </summary>
    Public Class DataIntegrationWizardInstrument
        ''' <summary>
        ''' Settings, connection string and line number are stored by the constructor, which also
        ''' sets an empty InstrumentEntity. ValidateFieldValues then reads the mapped name and code
        ''' from one split line, queries InstrumentService and sets the flags and entity. CleanUp
        ''' clears UserSettings, so it must come after ValidateFieldValues, which reads those
        ''' settings through _GetMappedValue.
        ''' </summary>
        Public Property LineNumber As Integer
        Public Property LineText As String
        Public Property InstrumentEntity As InstrumentEntity
        Public Property MappedInstrumentName As String
        Public Property MappedInstrumentCode As String
        Public Property MappedInstrumentExistsInMelriBex As Boolean
        Public Property IsMappedInstrumentMissing As Boolean
        Public Property ShouldCreate As Boolean
        Public Property ShouldSkip As Boolean

        Private Property UserSettings As DataIntegrationWizardSettings
        Private Property ConnectionString As String

        Public Sub New(wizardSettings As DataIntegrationWizardSettings, dbConnectionString As String, dataFileLineNumber As Integer)
            Me.InstrumentEntity = New InstrumentEntity
            UserSettings = wizardSettings
            ConnectionString = dbConnectionString
            Me.LineNumber = dataFileLineNumber

            ' Starts True so a blank instrument, which exits early, is not reported as unknown.
            Me.MappedInstrumentExistsInMelriBex = True
        End Sub

        Public Sub ValidateFieldValues(lineParts As String())
            ' The parts are rejoined with the configured delimiter before any trimming, so
            ' LineText holds the line as it was split.
            Me.LineText = String.Join($"{Me.UserSettings.SharedSettingsPage1.DataFileDelimiter}", lineParts.ToArray())
            Me.MappedInstrumentName = _GetMappedValue(lineParts, Enums.DataIntegrationWizardMelriBexFields.InstrumentName)
            Me.MappedInstrumentCode = _GetMappedValue(lineParts, Enums.DataIntegrationWizardMelriBexFields.InstrumentCode)
            Dim invalidOption = Me.UserSettings.SharedSettingsPage2.InvalidMappedInstrumentOption

            ' This branch runs only when both values are blank. ShouldCreate stays False and
            ' ShouldSkip is True only under SkipDocumentAndLog, so under any other option the
            ' document keeps the empty entity from the constructor.
            If String.IsNullOrWhiteSpace(Me.MappedInstrumentName) AndAlso String.IsNullOrWhiteSpace(Me.MappedInstrumentCode) Then
                Me.IsMappedInstrumentMissing = True
                Me.ShouldSkip = invalidOption = Enums.DataIntegrationWizardInvalidInstrumentOptions.SkipDocumentAndLog
                Exit Sub
            End If

            Dim instrumentService As New InstrumentService(ConnectionString)
            ' The name wins over the code: with name "Deed" and code "D1" only GetInstrumentByName
            ' runs, and the code is not tried when it finds nothing.
            Dim found As InstrumentEntity = If(Not String.IsNullOrWhiteSpace(Me.MappedInstrumentName),
                                               instrumentService.GetInstrumentByName(Me.MappedInstrumentName),
                                               instrumentService.GetInstrumentByCode(Me.MappedInstrumentCode))
            If found Is Nothing Then
                Me.MappedInstrumentExistsInMelriBex = False
                ' The name falls back to the code, so name "" and code "D1" gives Name "D1" and
                ' Code "D1".
                Me.InstrumentEntity = New InstrumentEntity With {.Name = If(String.IsNullOrWhiteSpace(Me.MappedInstrumentName), Me.MappedInstrumentCode, Me.MappedInstrumentName), .Code = Me.MappedInstrumentCode}
                ' Under UseDefaultAndLog both flags stay False.
                Me.ShouldCreate = invalidOption = Enums.DataIntegrationWizardInvalidInstrumentOptions.AddAndLog
                Me.ShouldSkip = invalidOption = Enums.DataIntegrationWizardInvalidInstrumentOptions.SkipDocumentAndLog
            Else
                ' A found instrument leaves ShouldCreate and ShouldSkip unchanged.
                Me.InstrumentEntity = found
            End If
        End Sub

        Public Sub CleanUp()
            UserSettings = Nothing
        End Sub

        Private Function _GetMappedValue(lineParts As String(), field As Enums.DataIntegrationWizardMelriBexFields) As String
            ' SingleOrDefault throws if the field is mapped more than once. Entries without a
            ' MappedMelriBexField are ignored.
            Dim mappedField = Me.UserSettings.MappedFieldSettings.MappedFields.Where(Function(mf) mf.MappedMelriBexField IsNot Nothing AndAlso mf.MappedMelriBexField.Field = field).SingleOrDefault
            ' An unmapped field, or an index past the end of a short line, yields an empty string.
            If mappedField Is Nothing OrElse mappedField.FieldIndex >= lineParts.Length Then Return String.Empty
            Return lineParts(mappedField.FieldIndex).Trim
        End Function
    End Class
End Namespace
