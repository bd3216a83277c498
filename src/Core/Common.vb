Imports System.IO
Imports System.Text
Imports DataIntegrationWizard.POCO

Namespace Core
    ''' <summary>
    ''' Shared pieces of the wizard's review page and of the report files.
    ''' </summary>
    Public Module Common

        ''' <summary>
        ''' The summary of a run: HTML for the review page; the report writers strip its tags.
        ''' With <paramref name="includeRunTimes"/> the start and end of the run are added.
        ''' </summary>
        Public Function GetFormattedReviewText(baseTitle As String,
                                               secondaryTitle As String,
                                               connectionText As String,
                                               includeRunTimes As Boolean,
                                               settings As DataIntegrationWizardSettings,
                                               startTime As Date,
                                               endTime As Date) As String
            Dim page1 = settings.SharedSettingsPage1
            Dim text As New StringBuilder
            text.AppendLine($"<b>{baseTitle}: {secondaryTitle}</b>")
            text.AppendLine($"Connected To: {connectionText}")
            If Not String.IsNullOrWhiteSpace(page1.ImagesFolder) Then text.AppendLine($"Images Folder: {page1.ImagesFolder}")
            If Not String.IsNullOrWhiteSpace(page1.DataFile) Then text.AppendLine($"Data File: {page1.DataFile}")
            text.AppendLine($"Output Folder: {page1.OutputFileFolder}")
            If Not String.IsNullOrWhiteSpace(page1.DepartmentName) Then text.AppendLine($"Department: {page1.DepartmentName}")
            If Not String.IsNullOrWhiteSpace(page1.InstrumentName) Then text.AppendLine($"Default Instrument: {page1.InstrumentName}")
            If page1.DefaultRecordDate.HasValue AndAlso page1.DefaultRecordDate.Value <> Date.MinValue Then text.AppendLine($"Default Record Date: {page1.DefaultRecordDate.Value:d} {page1.DefaultRecordTime:t}")
            text.AppendLine($"Mapped Fields: {settings.MappedFieldSettings.MappedFields.Where(Function(mf) mf.MappedMelriBexField IsNot Nothing).Count()}")
            If includeRunTimes Then
                text.AppendLine($"Started: {startTime}")
                text.AppendLine($"Ended: {endTime}")
            End If
            Return text.ToString()
        End Function

        ''' <summary>
        ''' Writes a report file, creating its folder when needed.
        ''' </summary>
        Public Sub WriteAllTextToFile(text As String, path As String)
            Dim folder = IO.Path.GetDirectoryName(path)
            If Not String.IsNullOrEmpty(folder) Then Directory.CreateDirectory(folder)
            File.WriteAllText(path, text)
        End Sub

    End Module
End Namespace
