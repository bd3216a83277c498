' Works out where a mapped source field lands in the destination database, first as a table name
' and then as the entity type used for records of that table. _GetMelriBexTableNameForField turns
' a field enum value into a table name, and for several fields the answer depends on
' PersistedData.Step1Choice, so the step 1 import choice must already be stored before fields are
' resolved. _GetObjectType does not take the field itself; it reads the TableName string already
' stored on the mapped field's MappedMelriBexField. Its comparison strings must therefore agree,
' apart from case, with whatever table names are stored there, such as those returned by the first
' method.
Imports DocuPro.Common.Entities
Imports DocuPro.Common.Enums
Imports DocuPro.Services.DocuProService
Imports DocuPro.Services.Models
Imports DataIntegrationWizard.Enums
Imports DataIntegrationWizard.POCO
Imports System.Transactions
Imports DevExpress.Office.Utils
Imports DevExpress.XtraEditors.Repository
Imports DevExpress.XtraWizard
Imports MoreLinq
Imports DocuPro.Common.Data
Imports DocuPro.Common.Utilities

Partial Public Class WizardHostForm
    Inherits Form

    ''' <summary>
    ''' Resolves a field to its table by a single Select Case; fields listed in no case fall to Case
    ''' Else and get String.Empty. The result is not cached, so calling again after Step1Choice
    ''' changes can give a different table for the same field.
    ''' </summary>
    Private Function _GetMelriBexTableNameForField(field As DataIntegrationWizardMelriBexFields) As String

        ' Declared without a value, so any branch that assigns nothing returns Nothing rather than
        ' String.Empty.
        Dim retTableName As String

        ' Each Case lists several enum values separated by commas; the first case holding the
        ' field wins and the others are not checked.
        Select Case field
            Case DataIntegrationWizardMelriBexFields.DocNumber,
                 DataIntegrationWizardMelriBexFields.RecordDateTime,
                 DataIntegrationWizardMelriBexFields.DocumentDate,
                 DataIntegrationWizardMelriBexFields.DocumentNotes,
                 DataIntegrationWizardMelriBexFields.Consideration,
                 DataIntegrationWizardMelriBexFields.MortgageAmount,
                 DataIntegrationWizardMelriBexFields.ExpirationDate,
                 DataIntegrationWizardMelriBexFields.CustomerId,
                 DataIntegrationWizardMelriBexFields.DateReturned,
                 DataIntegrationWizardMelriBexFields.ReceivedFrom,
                 DataIntegrationWizardMelriBexFields.DocID,
                 DataIntegrationWizardMelriBexFields.RecordDate,
                 DataIntegrationWizardMelriBexFields.RecordTime,
                 DataIntegrationWizardMelriBexFields.FileNumber
                ' Core document values, including both the combined RecordDateTime and the
                ' separate RecordDate and RecordTime, all go to the Documents table whatever the
                ' step 1 choice.
                retTableName = "Documents"
            Case DataIntegrationWizardMelriBexFields.ReturnTo,
                 DataIntegrationWizardMelriBexFields.ReturnAdd1,
                 DataIntegrationWizardMelriBexFields.ReturnAdd2,
                 DataIntegrationWizardMelriBexFields.ReturnCity,
                 DataIntegrationWizardMelriBexFields.ReturnState,
                 DataIntegrationWizardMelriBexFields.ReturnZip,
                 DataIntegrationWizardMelriBexFields.ReturnCityStateZip
                ' Return address fields depend on the import choice: with
                ' CreateReceipsFromDocuments, ReturnCity resolves to "Receipts", while with any
                ' other choice it resolves to "Documents".
                If PersistedData.Step1Choice = DataIntegrationWizardStep1Choice.CreateReceipsFromDocuments Then
                    retTableName = "Receipts"
                Else
                    retTableName = "Documents"
                End If
            Case DataIntegrationWizardMelriBexFields.Book,
                 DataIntegrationWizardMelriBexFields.Page,
                 DataIntegrationWizardMelriBexFields.VolCert
                ' Book, Page and VolCert always go to DocInstruments, even under InstrumentImport,
                ' where InstrumentId goes to Instruments instead.
                retTableName = "DocInstruments"
            Case DataIntegrationWizardMelriBexFields.Lot,
                 DataIntegrationWizardMelriBexFields.Block,
                 DataIntegrationWizardMelriBexFields.LegalNotes,
                 DataIntegrationWizardMelriBexFields.AbstractNumber,
                 DataIntegrationWizardMelriBexFields.SurveyName,
                 DataIntegrationWizardMelriBexFields.Custom1,
                 DataIntegrationWizardMelriBexFields.Custom2,
                 DataIntegrationWizardMelriBexFields.Custom3
                ' The legal description fields, including the three custom columns, always resolve
                ' to Legals.
                retTableName = "Legals"
            ' City itself is fixed to Cities, unlike CityId, which moves between Cities,
            ' Subdivisions and Legals by import choice.
            Case DataIntegrationWizardMelriBexFields.City
                retTableName = "Cities"
            Case DataIntegrationWizardMelriBexFields.Grantor,
                 DataIntegrationWizardMelriBexFields.Grantee
                ' Grantor and Grantee share the Parties table; their address parts resolve
                ' separately to PartyAddresses further down.
                retTableName = "Parties"
            Case DataIntegrationWizardMelriBexFields.InstrumentName,
                 DataIntegrationWizardMelriBexFields.InstrumentCode,
                 DataIntegrationWizardMelriBexFields.BookTypeID,
                 DataIntegrationWizardMelriBexFields.IsDocumentType,
                 DataIntegrationWizardMelriBexFields.CanRelease,
                 DataIntegrationWizardMelriBexFields.Restricted,
                 DataIntegrationWizardMelriBexFields.Active,
                 DataIntegrationWizardMelriBexFields.ShowMainTab,
                 DataIntegrationWizardMelriBexFields.ShowFeeTab,
                 DataIntegrationWizardMelriBexFields.ShowRelatingTab,
                 DataIntegrationWizardMelriBexFields.ShowLegalsTab,
                 DataIntegrationWizardMelriBexFields.ShowExtendedTab,
                 DataIntegrationWizardMelriBexFields.ShowAssessorTab,
                 DataIntegrationWizardMelriBexFields.ShowCollateralTab,
                 DataIntegrationWizardMelriBexFields.Doclabel,
                 DataIntegrationWizardMelriBexFields.DocumentLabel2,
                 DataIntegrationWizardMelriBexFields.SalesReport,
                 DataIntegrationWizardMelriBexFields.ERecord,
                 DataIntegrationWizardMelriBexFields.MortgageRegistration,
                 DataIntegrationWizardMelriBexFields.HasLabelsDefined,
                 DataIntegrationWizardMelriBexFields.ExportToiDoc,
                 DataIntegrationWizardMelriBexFields.ShowBirthTab,
         DataIntegrationWizardMelriBexFields.ShowDeathTab,
         DataIntegrationWizardMelriBexFields.ShowBusinessRegistrationTab,
         DataIntegrationWizardMelriBexFields.ShowNotesTab,
         DataIntegrationWizardMelriBexFields.LienSearch
                ' Instrument definition settings such as the tab visibility flags, label settings
                ' and LienSearch always resolve to Instruments.
                retTableName = "Instruments"
            ' Subdivision descriptors are fixed to Subdivisions, while SubdivisionId below depends
            ' on the import choice.
            Case DataIntegrationWizardMelriBexFields.SubdivisionName, DataIntegrationWizardMelriBexFields.SubdivisionCode, DataIntegrationWizardMelriBexFields.Condo, DataIntegrationWizardMelriBexFields.SubdivisionDescription, DataIntegrationWizardMelriBexFields.SubdivisionNotes
                retTableName = "Subdivisions"
            Case DataIntegrationWizardMelriBexFields.InstrumentId
                ' Three-way choice, traced: under InstrumentImport the id is the instrument's own
                ' key in Instruments, under CreateReceipsFromDocuments it goes to ReceiptItems,
                ' and under any other choice, for example CitiesImport, it goes to DocInstruments.
                If PersistedData.Step1Choice = DataIntegrationWizardStep1Choice.InstrumentImport Then
                    retTableName = "Instruments"
                ElseIf PersistedData.Step1Choice = DataIntegrationWizardStep1Choice.CreateReceipsFromDocuments Then
                    retTableName = "ReceiptItems"
                Else
                    retTableName = "DocInstruments"
                End If
            Case DataIntegrationWizardMelriBexFields.CityId
                ' CitiesImport gives Cities and SubdivisionsImport gives Subdivisions; every other
                ' choice treats CityId as a column of Legals.
                If PersistedData.Step1Choice = DataIntegrationWizardStep1Choice.CitiesImport Then
                    retTableName = "Cities"
                ElseIf PersistedData.Step1Choice = DataIntegrationWizardStep1Choice.SubdivisionsImport Then
                    retTableName = "Subdivisions"
                Else
                    retTableName = "Legals"
                End If
            ' CityName always goes to Cities, whatever import is running.
            Case DataIntegrationWizardMelriBexFields.CityName
                retTableName = "Cities"
            Case DataIntegrationWizardMelriBexFields.Section,
                 DataIntegrationWizardMelriBexFields.Township,
                 DataIntegrationWizardMelriBexFields.Range
                ' Section, Township and Range go to TRS only under TRSImport and to Subdivisions
                ' under SubdivisionsImport; for example, a document import sends Section to
                ' Legals.
                If PersistedData.Step1Choice = DataIntegrationWizardStep1Choice.TRSImport Then
                    retTableName = "TRS"
                ElseIf PersistedData.Step1Choice = DataIntegrationWizardStep1Choice.SubdivisionsImport Then
                    retTableName = "Subdivisions"
                Else
                    retTableName = "Legals"
                End If
            Case DataIntegrationWizardMelriBexFields.TRSId,
                 DataIntegrationWizardMelriBexFields.TownshipDirection,
                 DataIntegrationWizardMelriBexFields.RangeDirection
                ' TRSId and the two direction fields have no choice check and always resolve to
                ' TRS.
                retTableName = "TRS"
            Case DataIntegrationWizardMelriBexFields.CustomerPhone,
                 DataIntegrationWizardMelriBexFields.CustomerFax,
                 DataIntegrationWizardMelriBexFields.CustomerActiveFlag
                ' These customer fields always resolve to Customers, with no dependence on the
                ' import choice.
                retTableName = "Customers"
            Case DataIntegrationWizardMelriBexFields.CustomerName
                ' CustomerName goes to Receipts when receipts are built from documents, otherwise
                ' to Customers.
                If PersistedData.Step1Choice = DataIntegrationWizardStep1Choice.CreateReceipsFromDocuments Then
                    retTableName = "Receipts"
                Else
                    retTableName = "Customers"
                End If
            Case DataIntegrationWizardMelriBexFields.CustomerAddress1,
                 DataIntegrationWizardMelriBexFields.CustomerAddress2,
                 DataIntegrationWizardMelriBexFields.CustomerCity,
                 DataIntegrationWizardMelriBexFields.CustomerState,
                 DataIntegrationWizardMelriBexFields.CustomerZip,
                 DataIntegrationWizardMelriBexFields.CustomerCityStateZip
                ' Only two choices are handled here; under any other choice, for example
                ' TRSImport, neither branch assigns, so the address fields come back as Nothing
                ' instead of String.Empty.
                If PersistedData.Step1Choice = DataIntegrationWizardStep1Choice.CreateReceipsFromDocuments Then
                    retTableName = "Receipts"
                ElseIf PersistedData.Step1Choice = DataIntegrationWizardStep1Choice.CustomerImport Then
                    retTableName = "Customers"
                End If
            Case DataIntegrationWizardMelriBexFields.AssessorNumber
                retTableName = "AssessorNumbers"
            Case DataIntegrationWizardMelriBexFields.RelatedDocNumber,
                 DataIntegrationWizardMelriBexFields.RelatedBook,
                 DataIntegrationWizardMelriBexFields.RelatedPage
                ' All three related-document references resolve to RelatedDocs.
                retTableName = "RelatedDocs"
            Case DataIntegrationWizardMelriBexFields.GrantorAddress1,
                 DataIntegrationWizardMelriBexFields.GrantorAddress2,
                 DataIntegrationWizardMelriBexFields.GrantorCityStateZip,
                 DataIntegrationWizardMelriBexFields.GranteeAddress1,
                 DataIntegrationWizardMelriBexFields.GranteeAddress2,
                 DataIntegrationWizardMelriBexFields.GranteeCityStateZip,
                 DataIntegrationWizardMelriBexFields.GrantorCity,
                 DataIntegrationWizardMelriBexFields.GrantorState,
                 DataIntegrationWizardMelriBexFields.GrantorZip,
                 DataIntegrationWizardMelriBexFields.GranteeCity,
                 DataIntegrationWizardMelriBexFields.GranteeState,
                 DataIntegrationWizardMelriBexFields.GranteeZip
                ' Grantor and grantee address parts, whether split into city, state and zip or
                ' combined, share the PartyAddresses table.
                retTableName = "PartyAddresses"
            Case DataIntegrationWizardMelriBexFields.SubdivisionId
                ' Only SubdivisionsImport keeps SubdivisionId in Subdivisions; any other import
                ' stores it on Legals.
                If PersistedData.Step1Choice = DataIntegrationWizardStep1Choice.SubdivisionsImport Then
                    retTableName = "Subdivisions"
                Else
                    retTableName = "Legals"
                End If
            Case DataIntegrationWizardMelriBexFields.ChargeTotal
                ' ChargeTotal is fixed to ReceiptItems with no choice check, unlike InstrumentId,
                ' which reaches ReceiptItems only when receipts are created from documents.
                retTableName = "ReceiptItems"
            Case DataIntegrationWizardMelriBexFields.BirthFirstName,
                 DataIntegrationWizardMelriBexFields.BirthMiddleName,
                 DataIntegrationWizardMelriBexFields.BirthLastName,
                 DataIntegrationWizardMelriBexFields.BirthMothersName,
                 DataIntegrationWizardMelriBexFields.BirthFathersName,
                 DataIntegrationWizardMelriBexFields.BirthCity,
                 DataIntegrationWizardMelriBexFields.BirthCounty,
                 DataIntegrationWizardMelriBexFields.BirthGender,
                 DataIntegrationWizardMelriBexFields.BirthDate,
                 DataIntegrationWizardMelriBexFields.DeathFirstName,
                 DataIntegrationWizardMelriBexFields.DeathMiddleName,
                 DataIntegrationWizardMelriBexFields.DeathLastName,
                 DataIntegrationWizardMelriBexFields.BirthAndDeathSuffix,
                 DataIntegrationWizardMelriBexFields.DeathDate,
                 DataIntegrationWizardMelriBexFields.DeathGender,
                 DataIntegrationWizardMelriBexFields.DeathBirthDate,
                 DataIntegrationWizardMelriBexFields.DeathSSN,
                 DataIntegrationWizardMelriBexFields.DeathMaritalStatus,
                 DataIntegrationWizardMelriBexFields.DeathSurvivingSpouse,
                 DataIntegrationWizardMelriBexFields.DeathMothersName,
                 DataIntegrationWizardMelriBexFields.DeathFathersName,
                 DataIntegrationWizardMelriBexFields.DeathPlaceOfDeath,
                 DataIntegrationWizardMelriBexFields.DeathInformant,
                 DataIntegrationWizardMelriBexFields.DeathCemetery,
                 DataIntegrationWizardMelriBexFields.DeathPlot
                ' Birth and death fields, including the shared BirthAndDeathSuffix, all resolve to
                ' the one BirthAndDeath table.
                retTableName = "BirthAndDeath"
            Case DataIntegrationWizardMelriBexFields.PT55SequenceNumber,
                 DataIntegrationWizardMelriBexFields.PT55ExemptionNumber
                retTableName = "PT55"
            ' Any field not listed above yields an empty name, which matches no branch in
            ' _GetObjectType.
            Case Else
                retTableName = String.Empty
        End Select

        Return retTableName

    End Function

    ''' <summary>
    ''' Picks the record type for a mapped field from the table name set on MappedMelriBexField.
    ''' The comparisons ignore case, so "assessorNumbers" here matches the "AssessorNumbers"
    ''' produced by _GetMelriBexTableNameForField. Table names with no branch here, such as
    ''' Receipts, ReceiptItems, TRS, Customers and String.Empty, leave entityType unset, so callers
    ''' get Nothing back and must handle it.
    ''' </summary>
    Private Function _GetObjectType(mappedField As DataIntegrationWizardMappedField) As Type

        ' Assigned only by a matching branch below.
        Dim entityType As Type

        ' TableName is read through an instance Equals call, so a TableName of Nothing throws
        ' NullReferenceException here rather than falling through to a Nothing result.
        If mappedField.MappedMelriBexField.TableName.Equals("documents", StringComparison.OrdinalIgnoreCase) Then
            ' Type.GetType with an assembly-qualified name loads the type by reflection and
            ' returns Nothing, without throwing, if the assembly or type cannot be found.
            entityType = Type.[GetType]("DocuPro.Common.Entities.DocumentEntity, DocuPro.Common")
        ElseIf mappedField.MappedMelriBexField.TableName.Equals("docinstruments", StringComparison.OrdinalIgnoreCase) OrElse mappedField.MappedMelriBexField.TableName.Equals("instruments", StringComparison.OrdinalIgnoreCase) Then
            ' Document-instrument links and instrument definitions both map to
            ' DocumentInstrumentEntity.
            entityType = Type.[GetType]("DocuPro.Common.Entities.DocumentInstrumentEntity, DocuPro.Common")
        ElseIf mappedField.MappedMelriBexField.TableName.Equals("legals", StringComparison.OrdinalIgnoreCase) OrElse mappedField.MappedMelriBexField.TableName.Equals("cities", StringComparison.OrdinalIgnoreCase) OrElse mappedField.MappedMelriBexField.TableName.Equals("subdivisions", StringComparison.OrdinalIgnoreCase) Then
            ' Legals, Cities and Subdivisions all share the Legal class, which is referenced
            ' directly, so an instance is built only to read its runtime type.
            Dim ctx As New Legal()
            entityType = ctx.GetType
        ElseIf mappedField.MappedMelriBexField.TableName.Equals("parties", StringComparison.OrdinalIgnoreCase) Then
            ' Parties map to PartyEntity, resolved by name like the other entity types.
            entityType = Type.[GetType]("DocuPro.Common.Entities.PartyEntity, DocuPro.Common")
        ElseIf mappedField.MappedMelriBexField.TableName.Equals("partyaddresses", StringComparison.OrdinalIgnoreCase) Then
            ' Party addresses map to PartyAddressEntity.
            entityType = Type.[GetType]("DocuPro.Common.Entities.PartyAddressEntity, DocuPro.Common")
        ElseIf mappedField.MappedMelriBexField.TableName.Equals("assessorNumbers", StringComparison.OrdinalIgnoreCase) Then
            ' AssessorNumbers map to AssessorNumberEntity.
            entityType = Type.[GetType]("DocuPro.Common.Entities.AssessorNumberEntity, DocuPro.Common")
        ElseIf mappedField.MappedMelriBexField.TableName.Equals("relatedDocs", StringComparison.OrdinalIgnoreCase) Then
            ' RelatedDocs map to RelatedDocumentEntity.
            entityType = Type.[GetType]("DocuPro.Common.Entities.RelatedDocumentEntity, DocuPro.Common")
        ElseIf mappedField.MappedMelriBexField.TableName.Equals("birthanddeath", StringComparison.OrdinalIgnoreCase) Then
            ' BirthAndDeath maps to BirthAndDeathEntity.
            entityType = Type.[GetType]("DocuPro.Common.Entities.BirthAndDeathEntity, DocuPro.Common")
        ElseIf mappedField.MappedMelriBexField.TableName.Equals("pt55", StringComparison.OrdinalIgnoreCase) Then
            ' PT55 maps to Pt55Entity; the "pt55" test matches the "PT55" name from the first
            ' method only because case is ignored.
            entityType = Type.[GetType]("DocuPro.Common.Entities.Pt55Entity, DocuPro.Common")
        End If

        ' Returns the chosen type, or Nothing when no branch matched or the type lookup by name
        ' failed.
        Return entityType

    End Function

End Class
