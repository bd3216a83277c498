' Checks whether the related document number on a data file line refers to a document that already
' exists. The constructor finds which column holds the related document number and creates a
' DocumentService. The caller must assign RelatedDocumentEntity before calling
' ValidateFieldValues; otherwise the line is marked invalid and nothing else happens.
Imports DocuPro.Common.Entities
Imports DocuPro.Services

Namespace POCO
    Public Class DataIntegrationWizardRelatedDocument
        Public Property MappedRelatedDocumentExistInMelriBex As Boolean
        Public Property MappedRelatedDocumentNumber As String
        Public Property LineNumber As Integer
        Public Property RelatedDocumentEntity As RelatedDocumentEntity
        Public Property IsValid As Boolean
        Private ReadOnly _documentService As DocumentService

        Private Property UserSettings As DataIntegrationWizardSettings
        Private Property RelatedDocumentNumberFieldIndex As Integer

        Public Sub New(wizardSettings As DataIntegrationWizardSettings, dbConnectionString As String, dataFileLineNumber As Integer)
            Me.UserSettings = wizardSettings
            ' Starts true so that lines that are invalid or carry a blank number are not reported
            ' as missing.
            Me.MappedRelatedDocumentExistInMelriBex = True

            Dim relatedDocumentField = wizardSettings.MappedFieldSettings.MappedFields.Where(Function(mf) mf.MappedMelriBexField IsNot Nothing AndAlso mf.MappedMelriBexField.Field = Enums.DataIntegrationWizardMelriBexFields.RelatedDocNumber).SingleOrDefault
            Me.RelatedDocumentNumberFieldIndex = relatedDocumentField.FieldIndex
            Me.LineNumber = dataFileLineNumber

            _documentService = New DocumentService(dbConnectionString)
        End Sub

        Public Sub ValidateFieldValues(lineParts As String(), ByRef existingDocuments As List(Of String))
            ' A related entity counts as valid when it has a nonzero id or a non-blank number.
            Me.IsValid = (Me.RelatedDocumentEntity IsNot Nothing AndAlso (Me.RelatedDocumentEntity.RelatedDocumentId <> 0 OrElse Not String.IsNullOrWhiteSpace(Me.RelatedDocumentEntity.RelatedDocumentNumber)))
            If Me.IsValid Then
                Me.MappedRelatedDocumentNumber = lineParts(Me.RelatedDocumentNumberFieldIndex).Trim
                If Not String.IsNullOrWhiteSpace(Me.MappedRelatedDocumentNumber) Then
                    ' The in-memory list of document numbers is checked first, so the
                    ' DocumentService query for the department runs only when the number is not in
                    ' that list.
                    Dim documentExists = existingDocuments.Contains(Me.MappedRelatedDocumentNumber) OrElse _documentService.DoesDocumentExist(Me.MappedRelatedDocumentNumber, Me.UserSettings.SharedSettingsPage1.DepartmentId)
                    If Not documentExists Then
                        Me.MappedRelatedDocumentExistInMelriBex = False
                    End If
                End If
            End If
        End Sub

        Public Sub CleanUp()
            Me.UserSettings = Nothing
            Me.RelatedDocumentEntity = Nothing
        End Sub
    End Class
End Namespace
