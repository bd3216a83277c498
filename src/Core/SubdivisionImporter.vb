Imports DataIntegrationWizard.Enums
Imports DocuPro.Common.Core.Extensions
Imports DocuPro.Common.Entities
Imports DocuPro.Services

Namespace Core
    ''' <summary>
    ''' The supporting-table importer for subdivisions: each valid row of the file becomes a
    ''' SubdivisionEntity saved through the LegalsService.
    ''' </summary>
    Public Class SubdivisionImporter
        Inherits SupportingTableImporter

        ''' <summary>
        ''' Returns a new SubdivisionEntity on each call. PopulateEntityField and SaveEntity cast
        ''' their entity argument back with DirectCast, so they throw InvalidCastException for any
        ''' object not made here.
        ''' </summary>
        Protected Overrides Function CreateEntity() As Object
            Return New SubdivisionEntity
        End Function

        Protected Overrides Sub PopulateEntityField(entity As Object, melriBexField As DataIntegrationWizardMelriBexFields, fieldValue As String, record As Dictionary(Of String, Object), docProFieldName As String, convertToUpper As Boolean)
            Dim subdivision = DirectCast(entity, SubdivisionEntity)
            ' Upper-casing runs before the field is chosen, so it applies to every mapped field,
            ' Condo included. For example, "oak ridge" becomes "OAK RIDGE". A Nothing value stays
            ' Nothing.
            If convertToUpper AndAlso fieldValue IsNot Nothing Then fieldValue = fieldValue.ToUpper()
            ' A field not listed below leaves the entity unchanged. The record and docProFieldName
            ' arguments are not read here.
            Select Case melriBexField
                Case DataIntegrationWizardMelriBexFields.SubdivisionName
                    subdivision.Name = fieldValue
                Case DataIntegrationWizardMelriBexFields.SubdivisionCode
                    subdivision.Code = fieldValue
                Case DataIntegrationWizardMelriBexFields.Section
                    subdivision.Section = fieldValue
                Case DataIntegrationWizardMelriBexFields.Township
                    subdivision.Township = fieldValue
                Case DataIntegrationWizardMelriBexFields.Range
                    subdivision.Range = fieldValue
                Case DataIntegrationWizardMelriBexFields.Condo
                    Dim isCondo As Boolean
                    ' If the text does not parse as a Boolean, Condo keeps the value the entity
                    ' already had.
                    If fieldValue.TryParseBoolean(isCondo) Then subdivision.Condo = isCondo
                Case DataIntegrationWizardMelriBexFields.SubdivisionDescription
                    subdivision.Description = fieldValue
                Case DataIntegrationWizardMelriBexFields.SubdivisionNotes
                    subdivision.Notes = fieldValue
            End Select
        End Sub

        Protected Overrides Sub SaveEntity(entity As Object, connectionString As String)
            ' A new LegalsService is created for each saved entity, using the connection string
            ' passed in.
            Dim legalsService As New LegalsService(connectionString)
            legalsService.AddSubdivisionEntity(DirectCast(entity, SubdivisionEntity))
        End Sub
    End Class
End Namespace
