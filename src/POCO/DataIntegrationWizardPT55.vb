' Decides whether one data file line should produce a PT55 record, based on the instrument named
' in that line. The constructor captures the settings, line number, connection string, instrument
' name and document number. ValidatePT55Record then looks the instrument up by name through the
' DocuPro instrument service and sets the three outcome flags. CleanUp releases the entity and the
' settings.
Imports DataIntegrationWizard.Entities
Imports DocuPro.Common.Entities

Namespace POCO
    Public Class DataIntegrationWizardPT55
        Public Property LineNumber As Integer
        Public Property IsInstrumentPT55Instrument As Boolean
        Public Property ShouldCreate As Boolean
        Public Property ShouldSkip As Boolean
        Public Property PT55Entity As Pt55Entity
        Public Property InstrumentName As String
        Public Property DocumentNumber As String
        Public Property ConnectionString As String
        Public Property UserSettings As DataIntegrationWizardSettings
        Public Sub New(wizardSettings As DataIntegrationWizardSettings, dataFileLineNumber As Integer, dbConnectionString As String, pt55InstrumentName As String, mappedDocumentNumber As String)
            UserSettings = wizardSettings
            LineNumber = dataFileLineNumber
            ConnectionString = dbConnectionString
            InstrumentName = pt55InstrumentName
            DocumentNumber = mappedDocumentNumber
        End Sub
        Public Sub ValidatePT55Record()
            ' A new service is built on each call from the stored connection string.
            Dim instrumentService As New DocuPro.Services.InstrumentService(ConnectionString)
            ' For a blank name the flags keep their prior values, which are all False on a new
            ' object.
            If Not String.IsNullOrWhiteSpace(InstrumentName) Then
                Dim fetchedInstrument = instrumentService.GetInstrumentByName(InstrumentName)
                ' PT55 is read with GetValueOrDefault, so a Nothing value counts as not PT55.
                If fetchedInstrument IsNot Nothing AndAlso fetchedInstrument.PT55.GetValueOrDefault() Then
                    ShouldCreate = True
                    ShouldSkip = False
                    IsInstrumentPT55Instrument = True
                Else
                    ' An instrument that is not found is still created when the option is
                    ' AddAndLog, and flagged as PT55; a found instrument that is not PT55, or any
                    ' other option, leads to a skip.
                    If fetchedInstrument Is Nothing AndAlso Not String.IsNullOrWhiteSpace(InstrumentName) AndAlso UserSettings.SharedSettingsPage2.InvalidMappedInstrumentOption = DataIntegrationWizard.Enums.DataIntegrationWizardInvalidInstrumentOptions.AddAndLog Then
                        ShouldCreate = True
                        ShouldSkip = False
                        IsInstrumentPT55Instrument = True
                    Else
                        ShouldSkip = True
                        ShouldCreate = False
                        IsInstrumentPT55Instrument = False
                    End If
                End If
            End If
        End Sub
        Public Sub CleanUp()
            PT55Entity = Nothing
            UserSettings = Nothing
        End Sub
    End Class
End Namespace
