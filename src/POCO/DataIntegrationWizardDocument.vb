' Turns one delimited import line into a document with its parties, legals, instrument, related
' document, PT55 and birth-and-death records, and saves it. The first constructor reads the column
' mapping and site options once. A caller then uses one of three methods. AnalyzeFieldValues fills
' the four Fields* problem lists. ValidateFieldValues decides ShouldCreate and builds helper
' objects. ParseFieldValues walks mapped columns in FieldIndex order, pre-processes each value,
' routes it to an entity by table name, and lets _PostProcessObjects attach the pending objects.
' SaveToDatabase then fills defaults, renumbers sort orders and writes everything through
' DocumentService, but only while ShouldCreate holds.
Imports System.Data.SqlTypes
Imports DataIntegrationWizard.Enums
Imports DataIntegrationWizard.Events
Imports DocuPro.Common
Imports DocuPro.Common.Core
Imports DocuPro.Common.Core.Extensions
Imports DocuPro.Common.Criteria
Imports DocuPro.Common.Entities
Imports DocuPro.Common.Enums
Imports DocuPro.Common.POCO
Imports DocuPro.Services
Imports DocuPro.Services.LegalsService

Namespace POCO
''' <summary>
''' One instance keeps state across calls. Parties, Legals, the assessor numbers and the document
''' instruments grow with each parsed line and are never cleared here. The _new* fields hold only
''' the current line's pending objects.
''' </summary>
Public Class DataIntegrationWizardDocument

#Region "Constants"
    ''' <summary>
    ''' Bounds of a SQL Server int. Integer text is compared against them as Long, so a value such
    ''' as 3000000000 can be caught without an Integer overflow.
    ''' </summary>
    Private Const sql_server_min_int_value As Long = -2147483648
    Private Const sql_server_max_int_value As Long = 2147483647
#End Region

#Region "Private Variables"
    ''' <summary>
    ''' These services are built only in the first constructor. Code that uses them, such as
    ''' SaveToDatabase and _SetEntityProperties, needs an instance made that way.
    ''' </summary>
    Private ReadOnly _documentService As DocumentService
    Private ReadOnly _instrumentService As InstrumentService
    Private ReadOnly _legalsService As LegalsService
    ''' <summary>
    ''' Pending objects for the line being parsed. ParseFieldValues clears them,
    ''' _SetEntityProperties creates and fills them, and _PostProcessObjects moves them into
    ''' Parties, Legals and DocumentEntity.DocumentInstruments.
    ''' </summary>
    Private _newGrantor As DataIntegrationWizardParty
    Private _newGrantee As DataIntegrationWizardParty
    Private _newLegal As DataIntegrationWizardLegal
    Private _newDocInstrument As DocumentInstrumentEntity
#End Region

#Region "Public Variables"
    Public Property BirthAndDeath As DataIntegrationWizardBirthAndDeath
    Public Property DocumentEntity As DocumentEntity
    Public Property Parties As List(Of DataIntegrationWizardParty) = New List(Of DataIntegrationWizardParty)
    Public Property Instrument As DataIntegrationWizardInstrument
    Public Property RelatedDocument As DataIntegrationWizardRelatedDocument
    Public Property PT55Record As DataIntegrationWizardPT55
    Public Property Legals As List(Of DataIntegrationWizardLegal) = New List(Of DataIntegrationWizardLegal)
    Public Property ExistsInMelriBex As Boolean
    Public Property HasValidDepartment As Boolean
    ''' <summary>
    ''' Filled only by AnalyzeFieldValues. Each entry records the mapped field, the line number and
    ''' the offending text. The max-length entries also keep the truncated text.
    ''' </summary>
    Public Property FieldsThatExceedMaxLength As List(Of DataIntegrationWizardFieldThatExceedsMaxLength) = New List(Of DataIntegrationWizardFieldThatExceedsMaxLength)
    Public Property FieldsWithValueOutOfRange As List(Of DataIntegrationWizardValueOutOfRangeFields) = New List(Of DataIntegrationWizardValueOutOfRangeFields)
    Public Property FieldsWithInvalidDataTypes As List(Of DataIntegrationWizardFieldWithInvalidDataType) = New List(Of DataIntegrationWizardFieldWithInvalidDataType)
    Public Property FieldsContainingFutureDates As List(Of DataIntegrationWizardFutureDateField) = New List(Of DataIntegrationWizardFutureDateField)
    ''' <summary>
    ''' Starts true. Validate and Parse reset it from the document-existence check, and
    ''' SaveToDatabase leaves it true only when SaveError comes back blank.
    ''' </summary>
    Public Property ShouldCreate As Boolean = True
    Public Property SaveError As String
    Public Property ProcessingError As String
    ''' <summary>
    ''' These three flags are worked out once in the constructor from the table names of the mapped
    ''' fields. They decide whether the per-line birth-and-death and legal checks run at all.
    ''' </summary>
    Public Property AreBirthAndDeathFieldsMapped As Boolean
    Private Property AreLegalFieldsMapped As Boolean
    Private Property ArePartyFieldsMapped As Boolean
    Public Property ConnectionString As String
    Private Property UserSettings As DataIntegrationWizardData
    Private Property ExistingSubdivisions As List(Of SubdivisionEditItem)
    Private Property ExistingCities As List(Of CityEntity)
    Private Property IsInstrumentNameFieldMapped As Boolean
    ''' <summary>
    ''' Read from site options in the constructor. A digit option that is not numeric becomes 0,
    ''' which turns off the matching zero padding in _PreProcessField.
    ''' </summary>
    Private ReadOnly Property ResourcePath As String
    Private ReadOnly Property MinimumRangeDigits As Integer
    Private ReadOnly Property MinimumTownshipDigits As Integer
#End Region

#Region "Public Methods"
    ''' <summary>
    ''' Stores the caller's city and subdivision lists as they are. They are later handed to the
    ''' legal, city and subdivision helpers, so those helpers work against the same list objects.
    ''' </summary>
    Public Sub New(documentNumber As String, wizardSettings As DataIntegrationWizardData, dbConnectionString As String, ByRef cities As List(Of CityEntity), ByRef subdivisions As List(Of SubdivisionEditItem))
        UserSettings = wizardSettings
        ConnectionString = dbConnectionString
        ExistingCities = cities
        ExistingSubdivisions = subdivisions
        ' A mapped field counts only if it has a MelriBex target whose table is legals, compared
        ' without regard to case. Fields with no target are ignored.
        AreLegalFieldsMapped = UserSettings.MappedFieldSettings.MappedFields.Any(Function(mf) mf.MappedMelriBexField IsNot Nothing AndAlso mf.MappedMelriBexField.TableName.Equals("legals", StringComparison.OrdinalIgnoreCase))
        ArePartyFieldsMapped = UserSettings.MappedFieldSettings.MappedFields.Any(Function(mf) mf.MappedMelriBexField IsNot Nothing AndAlso mf.MappedMelriBexField.TableName.Equals("parties", StringComparison.OrdinalIgnoreCase))
        AreBirthAndDeathFieldsMapped = UserSettings.MappedFieldSettings.MappedFields.Any(Function(mf) mf.MappedMelriBexField IsNot Nothing AndAlso mf.MappedMelriBexField.TableName.Equals("birthanddeath", StringComparison.OrdinalIgnoreCase))
        ' SingleOrDefault throws if InstrumentName is mapped to more than one column. So each
        ' MelriBex field is expected to be mapped at most once, and the same holds for the other
        ' single-field lookups in this class.
        Dim mappedInstrumentField = (From mf In UserSettings.MappedFieldSettings.MappedFields Where mf.MappedMelriBexField IsNot Nothing AndAlso mf.MappedMelriBexField.Field = MelriBexFields.InstrumentName).SingleOrDefault
        IsInstrumentNameFieldMapped = mappedInstrumentField IsNot Nothing

        Dim utilitiesService As New UtilitiesService(_ConnectionString)
        Dim minimumTownshipDigitsStr As String = utilitiesService.GetOption(New OptionCriteria("max_twp_digits"))
        Dim minimumRangeDigitsStr As String = utilitiesService.GetOption(New OptionCriteria("max_rge_digits"))
        ' TrimEnd removes every trailing backslash. A value ending in two backslashes loses both.
        _ResourcePath = utilitiesService.GetOption(New OptionCriteria("resource_path")).TrimEnd({"\"c})
        ' IsNumeric guards CInt. An option of 3 gives 3, while a blank or text option gives 0.
        _MinimumTownshipDigits = If(IsNumeric(minimumTownshipDigitsStr), CInt(minimumTownshipDigitsStr), 0)
        _MinimumRangeDigits = If(IsNumeric(minimumRangeDigitsStr), CInt(minimumRangeDigitsStr), 0)

        ' The document number and department set here are the key that DoesDocumentExist checks at
        ' the start of every validate or parse call.
        DocumentEntity = New DocumentEntity()
        DocumentEntity.DocumentNumber = documentNumber
        DocumentEntity.DepartmentId = UserSettings.SharedSettingsPage1.DepartmentId

        _documentService = New DocumentService(Me.ConnectionString)
        _instrumentService = New InstrumentService(Me.ConnectionString)
        _legalsService = New LegalsService(Me.ConnectionString)
    End Sub

    ''' <summary>
    ''' Sets up only the department, the create flag and an empty PT55 record. The mapping,
    ''' connection string and services stay unset.
    ''' </summary>
    Public Sub New(departmentId As Integer, shouldCreateDocument As Boolean)

        ShouldCreate = shouldCreateDocument
        DocumentEntity = New DocumentEntity
        PT55Record = New DataIntegrationWizardPT55
        DocumentEntity.DepartmentId = departmentId
    End Sub

    ''' <summary>
    ''' Analyzes field values and logs errors during the analysis.
    ''' </summary>
    Public Sub AnalyzeFieldValues(ByVal lineParts As String(), lineNumber As Integer)

        ' Only mapped fields with a non-zero MelriBex field are analyzed. Nothing here changes
        ' DocumentEntity; each problem found is only appended to one of the Fields* lists.
        For Each mappedField As DataIntegrationWizardMappedField In UserSettings.MappedFieldSettings.MappedFields.Where(Function(item) item.MappedMelriBexField IsNot Nothing AndAlso item.MappedMelriBexField.Field <> 0)
            ' lineParts must hold an entry at every mapped FieldIndex. A shorter line throws
            ' IndexOutOfRangeException, and this method does not catch it.
            Dim fieldValue As String = lineParts(mappedField.FieldIndex).Trim
            If Not String.IsNullOrWhiteSpace(fieldValue) AndAlso mappedField.MappedMelriBexField.DataType IsNot Nothing Then
                ' The data type picks the check. A varchar with a numeric MaxLength gets a length
                ' check, an exact int gets a range check, and any type containing date (date,
                ' datetime, smalldatetime) gets a date check. Other types, such as money or bit,
                ' are not analyzed.
                If mappedField.MappedMelriBexField.DataType.ToLower().Contains("varchar") AndAlso IsNumeric(mappedField.MappedMelriBexField.MaxLength) Then
                    _AnalyzeStringField(mappedField, fieldValue, UserSettings.SharedSettingsPage1.Notes, lineNumber)

                ElseIf Not String.IsNullOrWhiteSpace(fieldValue) AndAlso mappedField.MappedMelriBexField.DataType.Equals("int", StringComparison.OrdinalIgnoreCase) Then
                    _AnalyzeIntegerField(mappedField, fieldValue, lineNumber)

                ElseIf Not String.IsNullOrWhiteSpace(fieldValue) AndAlso mappedField.MappedMelriBexField.DataType.ToLower().Contains("date") Then
                    _AnalyzeDateField(mappedField, fieldValue, lineNumber)
                End If
            End If
        Next
    End Sub

    ''' <summary>
    ''' Decides whether this line's document should be created and builds the validating helpers for
    ''' instrument, birth-and-death, related document, legals and PT55. It also adds parties and an
    ''' assessor number directly. Each stage runs only while ShouldCreate is still true, so the
    ''' first failing stage stops the rest.
    ''' </summary>
    Public Sub ValidateFieldValues(ByVal lineParts As String(), lineNumber As Integer)
        Dim ds As New DocumentService(ConnectionString)
        ' A document number that already exists in the department is never created again, so every
        ' later check is skipped for it.
        ExistsInMelriBex = ds.DoesDocumentExist(DocumentEntity.DocumentNumber, DocumentEntity.DepartmentId.Value)
        ShouldCreate = Not ExistsInMelriBex

        ' The InstrumentNameAlias column holds the PT55 flag as boolean text. It is looked up once
        ' here for both the party and the PT55 checks below.
        Dim mappedInstrumentTypeField = (From mf In UserSettings.MappedFieldSettings.MappedFields Where mf.MappedMelriBexField IsNot Nothing AndAlso mf.MappedMelriBexField.Field = MelriBexFields.InstrumentNameAlias).SingleOrDefault
        If (ShouldCreate) Then
            ' Instrument validations.
            If (IsInstrumentNameFieldMapped) Then

                Instrument = New DataIntegrationWizardInstrument(UserSettings, ConnectionString, lineNumber)
                Instrument.ValidateFieldValues(lineParts)

                ' Under AddAndLog, a missing instrument name stops creation. Under
                ' SkipDocumentAndLog, a missing or unknown name hands the decision to the
                ' instrument helper's ShouldCreate. Any other combination leaves ShouldCreate
                ' unchanged.
                If (Instrument.IsMappedInstrumentNameMissing AndAlso UserSettings.SharedSettingsPage2.InvalidMappedInstrumentOption = DataIntegrationWizardInvalidInstrumentOptions.AddAndLog) Then
                    ShouldCreate = False
                ElseIf (UserSettings.SharedSettingsPage2.InvalidMappedInstrumentOption = DataIntegrationWizardInvalidInstrumentOptions.SkipDocumentAndLog) Then
                    If (ShouldCreate AndAlso (Instrument.IsMappedInstrumentNameMissing OrElse Not Instrument.MappedInstrumentNameExistsInMelriBex)) Then
                        ShouldCreate = Instrument.ShouldCreate
                    End If
                End If
            End If

            If (ShouldCreate) Then

                ' The birth-and-death helper runs only when its columns are mapped and this line
                ' has a value in at least one of them. Its ShouldCreate then replaces the
                ' document's.
                If (AreBirthAndDeathFieldsMapped AndAlso _DoesLineContainBirthAndDeath(lineParts)) Then
                    ' The helper is created once and reused by later calls, so the same object is
                    ' revalidated for each line.
                    If (BirthAndDeath Is Nothing) Then
                        BirthAndDeath = New DataIntegrationWizardBirthAndDeath(UserSettings)
                    End If

                    BirthAndDeath.ValidateFieldValues(lineParts, lineNumber)
                    ShouldCreate = BirthAndDeath.ShouldCreate
                End If

                If (ShouldCreate) Then
                    ' Check related document.
                    Dim mappedRelatedDoc = (From mf In UserSettings.MappedFieldSettings.MappedFields Where mf.MappedMelriBexField IsNot Nothing AndAlso mf.MappedMelriBexField.Field = MelriBexFields.RelatedDocument).SingleOrDefault
                    If (mappedRelatedDoc IsNot Nothing) Then
                        RelatedDocument = New DataIntegrationWizardRelatedDocument(UserSettings, ConnectionString, lineNumber)
                        RelatedDocument.ValidateFieldValues(lineParts)
                    End If

                    ' A new legal helper is added for every line that carries legal data, valid or
                    ' not. SaveToDatabase later keeps only those whose ShouldCreate is true.
                    If (AreLegalFieldsMapped AndAlso _DoesLineContainLegal(lineParts)) Then
                        Dim legal = New DataIntegrationWizardLegal(UserSettings, ConnectionString, ExistingCities, ExistingSubdivisions, lineNumber)
                        legal.ValidateFieldValues(lineParts)
                        Legals.Add(legal)
                    End If

                    Dim mappedAssessorNumber = (From mf In UserSettings.MappedFieldSettings.MappedFields Where mf.MappedMelriBexField IsNot Nothing AndAlso mf.MappedMelriBexField.Field = MelriBexFields.AssessorNumber).SingleOrDefault
                    If (mappedAssessorNumber IsNot Nothing) Then
                        ' A blank assessor column adds nothing. Any other value adds one assessor
                        ' number entry to the document.
                        Dim assessorNumber = lineParts(mappedAssessorNumber.FieldIndex).Trim
                        If (Not String.IsNullOrWhiteSpace(assessorNumber)) Then DocumentEntity.AssessorNumbers.Add(New AssessorNumberEntity With {.AssessorNumber1 = assessorNumber})
                    End If

                    Dim mappedGrantor = (From mf In UserSettings.MappedFieldSettings.MappedFields Where mf.MappedMelriBexField IsNot Nothing AndAlso mf.MappedMelriBexField.Field = MelriBexFields.Grantor).SingleOrDefault
                    Dim mappedGrantee = (From mf In UserSettings.MappedFieldSettings.MappedFields Where mf.MappedMelriBexField IsNot Nothing AndAlso mf.MappedMelriBexField.Field = MelriBexFields.Grantee).SingleOrDefault

                    ' A blank grantor column produces no party. A named party also has its address
                    ' columns validated against the same line.
                    If (mappedGrantor IsNot Nothing) Then

                        Dim partyName = lineParts(mappedGrantor.FieldIndex).Trim

                        If (Not String.IsNullOrWhiteSpace(partyName)) Then
                            Dim party = New DataIntegrationWizardParty(partyName, PartyTypes.Grantor, UserSettings)
                            party.ValidatePartyAddress(lineParts, lineNumber)
                            Dim blnPT55 As Boolean
                            ' ProcessPT55PartyName runs whenever the alias column parses as a
                            ' boolean, whether the parsed value is true or false. The PT55 record
                            ' below also requires the parsed value to be true.
                            If (mappedInstrumentTypeField IsNot Nothing AndAlso StringExtensions.TryParseBoolean(lineParts(mappedInstrumentTypeField.FieldIndex), blnPT55)) Then
                                party.ProcessPT55PartyName()
                            End If
                            Parties.Add(party)
                        End If
                    End If

                    If (mappedGrantee IsNot Nothing) Then
                        Dim partyName = lineParts(mappedGrantee.FieldIndex).Trim

                        If (Not String.IsNullOrWhiteSpace(partyName)) Then
                            ' The grantee path is the same as the grantor path except for
                            ' PartyTypes.Grantee.
                            Dim party As New DataIntegrationWizardParty(partyName, PartyTypes.Grantee, UserSettings)
                            party.ValidatePartyAddress(lineParts, lineNumber)
                            Dim blnPT55 As Boolean
                            If (mappedInstrumentTypeField IsNot Nothing AndAlso StringExtensions.TryParseBoolean(lineParts(mappedInstrumentTypeField.FieldIndex), blnPT55)) Then
                                party.ProcessPT55PartyName()
                            End If
                            Parties.Add(party)
                        End If
                    End If

                    If (mappedInstrumentTypeField IsNot Nothing) Then
                        Dim blnPT55 As Boolean
                        Dim instrumentType As String = lineParts(mappedInstrumentTypeField.FieldIndex)
                        ' A PT55 record is validated only when the alias column parses as true.
                        ' Text that does not parse, or parses as false, leaves PT55Record
                        ' untouched.
                        If (StringExtensions.TryParseBoolean(instrumentType, blnPT55)) AndAlso blnPT55 Then
                            ' An existing record, such as the empty one made by the second
                            ' constructor, is reused and given this line's settings, line number,
                            ' instrument and document number. If no instrument helper exists, the
                            ' instrument name passed is Nothing.
                            If (PT55Record Is Nothing) Then
                                PT55Record = New DataIntegrationWizardPT55(UserSettings, lineNumber, ConnectionString, If(Instrument IsNot Nothing, Instrument.MappedInstrumentName, Nothing), DocumentEntity.DocumentNumber)
                            Else
                                PT55Record.UserSettings = UserSettings
                                PT55Record.LineNumber = lineNumber
                                PT55Record.ConnectionString = ConnectionString
                                PT55Record.InstrumentName = If(Instrument IsNot Nothing, Instrument.MappedInstrumentName, Nothing)
                                PT55Record.DocumentNumber = DocumentEntity.DocumentNumber
                            End If
                            PT55Record.ValidatePT55Record()
                        End If
                    End If
                End If
            End If
        End If
    End Sub

    ''' <summary>
    ''' Fills the entities for one line. It repeats the existence and instrument checks from
    ''' ValidateFieldValues, then feeds every mapped column, in FieldIndex order, through
    ''' pre-processing and into an entity. Any exception thrown on the way is captured rather than
    ''' raised.
    ''' </summary>
    Public Sub ParseFieldValues(ByVal lineParts As String(), lineNumber As Integer)
        ' Clearing the pending objects keeps one line's grantor, grantee, legal or instrument from
        ' being attached again while the next line is processed.
        _newGrantor = Nothing
        _newGrantee = Nothing
        _newDocInstrument = Nothing
        _newLegal = Nothing

        Dim ds As New DocumentService(ConnectionString)
        ExistsInMelriBex = ds.DoesDocumentExist(DocumentEntity.DocumentNumber, DocumentEntity.DepartmentId.Value)
        ShouldCreate = Not ExistsInMelriBex

        If (ShouldCreate) Then
            ' Instrument validations.
            If (IsInstrumentNameFieldMapped) Then
                Instrument = New DataIntegrationWizardInstrument(UserSettings, ConnectionString, lineNumber)
                Instrument.ValidateFieldValues(lineParts)

                If (Instrument.IsMappedInstrumentNameMissing AndAlso UserSettings.SharedSettingsPage2.InvalidMappedInstrumentOption = DataIntegrationWizardInvalidInstrumentOptions.AddAndLog) Then
                    ShouldCreate = False
                ElseIf (UserSettings.SharedSettingsPage2.InvalidMappedInstrumentOption = DataIntegrationWizardInvalidInstrumentOptions.SkipDocumentAndLog) Then
                    If (ShouldCreate AndAlso (Instrument.IsMappedInstrumentNameMissing OrElse Not Instrument.MappedInstrumentNameExistsInMelriBex)) Then
                        ShouldCreate = Instrument.ShouldCreate
                    End If
                End If
            End If

            If (ShouldCreate) Then
                If (DocumentEntity IsNot Nothing) Then
                    Try
                        ' Columns are handled in ascending FieldIndex, and that order matters. A
                        ' party or legal must be created by an earlier column before its address
                        ' or sort-order column can attach to it. RecordTime needs DateRecorded to
                        ' be set already. Fields with a blank FieldName are skipped here, though
                        ' analysis includes them.
                        For Each mappedField As DataIntegrationWizardMappedField In (From item As DataIntegrationWizardMappedField In UserSettings.MappedFieldSettings.MappedFields Where Not String.IsNullOrWhiteSpace(item.FieldName) AndAlso item.MappedMelriBexField IsNot Nothing AndAlso item.MappedMelriBexField.Field <> 0 Order By item.FieldIndex).ToList()
                            Dim fieldValue As String = lineParts(mappedField.FieldIndex).Trim()
                            Dim preProcessedValue As String = _PreProcessField(mappedField, fieldValue)
                            ' A type comes back only for known tables. Anything else goes to
                            ' _ProcessNonStandardField, which handles sort orders, quarter and
                            ' sixteenth sections, and the PT55 alias.
                            Dim objectType As Type = _GetObjectType(mappedField)

                            If (objectType IsNot Nothing) Then
                                _ProcessEntity(mappedField, objectType, preProcessedValue, lineNumber, lineParts)
                            Else
                                _ProcessNonStandardField(mappedField, preProcessedValue, lineParts, lineNumber)
                            End If
                        Next
                        ' Runs only after every column has been seen, because the pending objects
                        ' are complete only then.
                        _PostProcessObjects(lineParts, lineNumber)
                    Catch ex As Exception
                        ' Tags the exception with the line number and keeps its full text in
                        ' ProcessingError. The whole line is then marked not to be created instead
                        ' of the error propagating.
                        ex.Data.Add("Line Number", lineNumber)
                        ProcessingError = ex.ToString()
                        ShouldCreate = False
                    End Try
                End If
            End If
        End If
    End Sub

    ''' <summary>
    ''' Does nothing when ShouldCreate is false. Otherwise it finishes the entities and hands the
    ''' document and all its child records to one DocumentService call.
    ''' </summary>
    Public Sub SaveToDatabase()
        If (ShouldCreate) Then
            ' Must run before the collections below are read. It fills document defaults,
            ' renumbers sort orders and ensures RelatedDocument exists, which the save call
            ' dereferences.
            _PostProcessNewEntities()

            Dim newParties As New List(Of PartyWithAddressAndPt55Party)
            ' Only legals flagged ShouldCreate are saved. The PT55 and birth-and-death entities
            ' are passed only when their helper exists, is flagged ShouldCreate and has an entity;
            ' otherwise Nothing is passed.
            Dim newLegals As List(Of LegalEntity) = Legals.Where(Function(l) l.ShouldCreate).Select(Function(l) l.LegalEntity).ToList
            Dim newPt55 As Pt55Entity = If(PT55Record IsNot Nothing AndAlso PT55Record.ShouldCreate AndAlso PT55Record.PT55Entity IsNot Nothing, PT55Record.PT55Entity, Nothing)
            Dim bdEntity As BirthAndDeathEntity = If(BirthAndDeath IsNot Nothing AndAlso BirthAndDeath.ShouldCreate AndAlso BirthAndDeath.BirthAndDeathEntity IsNot Nothing, BirthAndDeath.BirthAndDeathEntity, Nothing)
            For Each party As DataIntegrationWizardParty In Parties
                ' Every party is wrapped with its address and PT55 party name, whichever of those
                ' are set.
                newParties.Add(New PartyWithAddressAndPt55Party With {.Party = party.Party, .PartyAddress = party.PartyAddress, .PT55PartyNameEntity = party.Pt55Party})
            Next

            SaveError = _documentService.SaveDataIntegrationWizardDocumentAndChildRecords(DocumentEntity, newParties, newLegals, RelatedDocument.RelatedDocumentEntity, newPt55, bdEntity)
            ' A blank error string means the save succeeded, so ShouldCreate stays true only in
            ' that case.
            ShouldCreate = String.IsNullOrWhiteSpace(SaveError)
        End If
    End Sub
#End Region

#Region "Private Methods"
    ''' <summary>
    ''' Handles mapped fields whose table has no entity type. It writes onto whichever pending
    ''' objects exist when the column is reached, so only objects created by columns with a lower
    ''' FieldIndex are affected.
    ''' </summary>
    Private Sub _ProcessNonStandardField(mappedField As DataIntegrationWizardMappedField, preProcessedValue As String, ByVal lineParts As String(), lineNumber As Integer)
        ' One numeric party sort order is copied to the pending grantor, grantee and legal alike.
        ' Text that is not numeric is ignored.
        If (IsNumeric(preProcessedValue) AndAlso mappedField.MappedMelriBexField.Field = MelriBexFields.PartySortOrder) Then
            If (_newGrantor IsNot Nothing AndAlso _newGrantor.Party IsNot Nothing) Then
                _newGrantor.Party.SortOrder = CInt(preProcessedValue)
            End If

            If (_newGrantee IsNot Nothing AndAlso _newGrantee.Party IsNot Nothing) Then
                _newGrantee.Party.SortOrder = CInt(preProcessedValue)
            End If

            If (_newLegal IsNot Nothing AndAlso _newLegal.LegalEntity IsNot Nothing) Then
                _newLegal.LegalEntity.SortOrder = CInt(preProcessedValue)
            End If

        ElseIf (Not String.IsNullOrWhiteSpace(preProcessedValue) AndAlso mappedField.MappedMelriBexField.Field = MelriBexFields.QuarterSection) Then
            ' Quarter and sixteenth sections are stored on the legal helper, not on LegalEntity.
            ' They are dropped if no legal is pending yet.
            If (_newLegal IsNot Nothing) Then
                _newLegal.QuarterSection = preProcessedValue
            End If

        ElseIf (Not String.IsNullOrWhiteSpace(preProcessedValue) AndAlso mappedField.MappedMelriBexField.Field = MelriBexFields.SixteenthSection) Then
            If (_newLegal IsNot Nothing) Then
                _newLegal.SixteenthSection = preProcessedValue
            End If

        ElseIf (Not String.IsNullOrWhiteSpace(preProcessedValue) AndAlso mappedField.MappedMelriBexField.Field = MelriBexFields.InstrumentNameAlias) Then
            ' Process PT55 grantee name.
            Dim mappedInstrumentTypeField = (From mf In UserSettings.MappedFieldSettings.MappedFields Where mf.MappedMelriBexField IsNot Nothing AndAlso mf.MappedMelriBexField.Field = MelriBexFields.InstrumentNameAlias).SingleOrDefault
            ' The alias column triggers PT55 processing when it parses as a boolean, whether true
            ' or false. Blank alias text never reaches this branch.
            Dim pt55 As Boolean
            If (mappedInstrumentTypeField IsNot Nothing) Then
                If (StringExtensions.TryParseBoolean(lineParts(mappedInstrumentTypeField.FieldIndex), pt55)) Then
                    ' Check if record is PT55.

                    If (PT55Record Is Nothing) Then
                        ' An existing PT55Record is reused and refreshed with this line's values
                        ' instead of being replaced.
                        PT55Record = New DataIntegrationWizardPT55(UserSettings, lineNumber, ConnectionString, Instrument.MappedInstrumentName, DocumentEntity.DocumentNumber)
                    Else
                        PT55Record.UserSettings = UserSettings
                        PT55Record.LineNumber = lineNumber
                        PT55Record.ConnectionString = ConnectionString
                        PT55Record.InstrumentName = Instrument.MappedInstrumentName
                        PT55Record.DocumentNumber = DocumentEntity.DocumentNumber
                    End If
                    PT55Record.ValidatePT55Record()
                    ' Pending party names are adjusted for PT55 only when the record validated as
                    ' creatable.
                    If (PT55Record.ShouldCreate) Then
                        If (_newGrantee IsNot Nothing) Then
                            _newGrantee.ProcessPT55PartyName()
                        End If

                        If (_newGrantor IsNot Nothing) Then
                            _newGrantor.ProcessPT55PartyName()
                        End If
                    End If
                End If
            End If
        End If
    End Sub

    ''' <summary>
    ''' Date checks for analysis. A value that parses is checked against the SqlDateTime range and
    ''' against the current time. A RecordTime value is checked only as a time of day. Anything
    ''' else, including an exception from parsing, is logged as an invalid data type.
    ''' </summary>
    Private Sub _AnalyzeDateField(mappedField As DataIntegrationWizardMappedField, fieldValue As String, lineNumber As Integer)
        Try
            If (mappedField.MappedMelriBexField.Field <> MelriBexFields.RecordTime AndAlso IsDate(fieldValue)) Then
                ' The field value is a valid date.  Validate it.
                Dim dateValue As Date = CDate(fieldValue)
                ' SQL datetime starts later than the .NET Date minimum, so a date that parses can
                ' still be out of range and gets logged here with both limits.
                If (dateValue < SqlDateTime.MinValue.Value OrElse dateValue > SqlDateTime.MaxValue.Value) Then
                    FieldsWithValueOutOfRange.Add(New DataIntegrationWizardValueOutOfRangeFields With {
                        .MelriBexField = CType(mappedField.MappedMelriBexField.Field, DataIntegrationWizardMelriBexFields),
                        .LineNumber = lineNumber,
                        .FieldValue = fieldValue,
                        .MinimumAllowedValue = SqlDateTime.MinValue.ToString(),
                        .MaximumAllowedValue = SqlDateTime.MaxValue.ToString()
                    })
                End If

                ' Future dates are logged on their own list. They are not rejected.
                If (dateValue > Now()) Then
                    FieldsContainingFutureDates.Add(New DataIntegrationWizardFutureDateField With {
                        .MelriBexField = CType(mappedField.MappedMelriBexField.Field, DataIntegrationWizardMelriBexFields),
                        .LineNumber = lineNumber,
                        .FieldValue = fieldValue
                    })
                End If
            ElseIf (mappedField.MappedMelriBexField.Field = MelriBexFields.RecordTime) Then
                ' A bare time cannot be checked on its own, so it is joined to the SqlDateTime
                ' minimum date and the combination is tested. For example, 10:15 is tested as that
                ' date plus 10:15, and 25:99 fails.
                Dim timeValue As String = String.Format("{0} {1}", SqlDateTime.MinValue.Value.ToShortDateString(), fieldValue)
                If (Not IsDate(timeValue)) Then
                    FieldsWithInvalidDataTypes.Add(New DataIntegrationWizardFieldWithInvalidDataType With {
                        .MelriBexField = CType(mappedField.MappedMelriBexField.Field, DataIntegrationWizardMelriBexFields),
                        .LineNumber = lineNumber,
                        .FieldValue = fieldValue,
                        .DataType = mappedField.MappedMelriBexField.DataType
                    })
                End If
            Else
                FieldsWithInvalidDataTypes.Add(New DataIntegrationWizardFieldWithInvalidDataType With {
                    .MelriBexField = CType(mappedField.MappedMelriBexField.Field, DataIntegrationWizardMelriBexFields),
                    .LineNumber = lineNumber,
                    .FieldValue = fieldValue,
                    .DataType = mappedField.MappedMelriBexField.DataType
                })
            End If
        Catch ex As Exception
            ' Any failure while parsing or comparing is logged as an invalid data type rather than
            ' raised.
            FieldsWithInvalidDataTypes.Add(New DataIntegrationWizardFieldWithInvalidDataType With {
                .MelriBexField = CType(mappedField.MappedMelriBexField.Field, DataIntegrationWizardMelriBexFields),
                .LineNumber = lineNumber,
                .FieldValue = fieldValue,
                .DataType = mappedField.MappedMelriBexField.DataType
            })
        End Try
    End Sub

    ''' <summary>
    ''' Integer check for analysis. For example, 3000000000 parses as Long but exceeds 2147483647,
    ''' so it is logged as out of range; abc makes CLng throw and is logged as an invalid data type.
    ''' </summary>
    Private Sub _AnalyzeIntegerField(mappedField As DataIntegrationWizardMappedField, fieldValue As String, lineNumber As Integer)
        Try
            Dim intValue As Long = CLng(fieldValue)
            If (intValue < DataIntegrationWizardDocument.sql_server_min_int_value OrElse intValue > DataIntegrationWizardDocument.sql_server_max_int_value) Then
                FieldsWithValueOutOfRange.Add(New DataIntegrationWizardValueOutOfRangeFields With {
                    .MelriBexField = CType(mappedField.MappedMelriBexField.Field, DataIntegrationWizardMelriBexFields),
                    .LineNumber = lineNumber,
                    .FieldValue = fieldValue,
                    .MinimumAllowedValue = sql_server_min_int_value.ToString(),
                    .MaximumAllowedValue = sql_server_max_int_value.ToString()
                })
            End If
        Catch ex As Exception
            FieldsWithInvalidDataTypes.Add(New DataIntegrationWizardFieldWithInvalidDataType With {
                .MelriBexField = CType(mappedField.MappedMelriBexField.Field, DataIntegrationWizardMelriBexFields),
                .LineNumber = lineNumber,
                .FieldValue = fieldValue,
                .DataType = mappedField.MappedMelriBexField.DataType
            })
        End Try
    End Sub

    ''' <summary>
    ''' Length check for analysis. For the Notes field it first builds the same combined text that
    ''' _PreProcessField will store, so the length tested is the length that will be written.
    ''' </summary>
    Private Sub _AnalyzeStringField(mappedField As DataIntegrationWizardMappedField, fieldValue As String, defaultNotes As String, lineNumber As Integer)
        ' The default notes are appended after a line break. For example, abc plus default x
        ' becomes abc, a new line, then x. An empty field would start with the break, and
        ' TrimStart removes it.
        If mappedField.MappedMelriBexField.Field = MelriBexFields.Notes AndAlso Not String.IsNullOrWhiteSpace(defaultNotes) Then
            fieldValue = String.Format("{0}{1}{2}", fieldValue, Environment.NewLine, defaultNotes.Trim)
            fieldValue = fieldValue.TrimStart(Environment.NewLine.ToCharArray())
        End If

        ' The max length is the column's, after any notes are appended. For example, a
        ' 60-character value with MaxLength 50 is logged together with its first 50 characters.
        If (fieldValue.Length > CInt(mappedField.MappedMelriBexField.MaxLength)) Then
            FieldsThatExceedMaxLength.Add(New DataIntegrationWizardFieldThatExceedsMaxLength With {
                .MelriBexField = CType(mappedField.MappedMelriBexField.Field, DataIntegrationWizardMelriBexFields),
                .LineNumber = lineNumber,
                .FieldValue = fieldValue,
                .TruncatedValue = fieldValue.Substring(0, CInt(mappedField.MappedMelriBexField.MaxLength)),
                .MaxLength = CInt(mappedField.MappedMelriBexField.MaxLength)
            })
        End If
    End Sub

    ''' <summary>
    ''' Returns true as soon as any column mapped to the legals table has a non-blank value on this
    ''' line. With no legal columns mapped, it returns false.
    ''' </summary>
    Private Function _DoesLineContainLegal(lineParts As String()) As Boolean
        Dim containsLegal As Boolean = False

        For Each mappedField As DataIntegrationWizardMappedField In (From mf In UserSettings.MappedFieldSettings.MappedFields Where mf.MappedMelriBexField IsNot Nothing AndAlso mf.MappedMelriBexField.TableName.Equals("legals", StringComparison.OrdinalIgnoreCase))
            Dim fieldValue As String = lineParts(mappedField.FieldIndex).Trim
            If Not String.IsNullOrWhiteSpace(fieldValue) Then
                containsLegal = True
                Exit For
            End If
        Next
        Return containsLegal
    End Function

    ''' <summary>
    ''' Same scan as _DoesLineContainLegal, applied to columns mapped to the birthanddeath table.
    ''' </summary>
    Private Function _DoesLineContainBirthAndDeath(lineParts As String()) As Boolean
        Dim containsBirthAndDeath As Boolean = False

        For Each mappedField As DataIntegrationWizardMappedField In (From mf In UserSettings.MappedFieldSettings.MappedFields Where mf.MappedMelriBexField IsNot Nothing AndAlso mf.MappedMelriBexField.TableName.Equals("birthanddeath", StringComparison.OrdinalIgnoreCase))
            Dim fieldValue As String = lineParts(mappedField.FieldIndex).Trim
            If Not String.IsNullOrWhiteSpace(fieldValue) Then
                containsBirthAndDeath = True
                Exit For
            End If
        Next
        Return containsBirthAndDeath
    End Function

    ''' <summary>
    ''' Prepares the accumulated entities for saving. It fills document defaults, renumbers legal,
    ''' grantor and grantee sort orders from 1 in each group, creates an empty RelatedDocument when
    ''' none exists, and marks the first document instrument as primary.
    ''' </summary>
    Private Sub _PostProcessNewEntities()
        Dim sortOrder As Integer = 1

        ' A document with no page count is saved with 0 pages.
        If (Not DocumentEntity.Pages.HasValue) Then
            DocumentEntity.Pages = 0
        End If

        DocumentEntity.CreateDateTime = Now()
        DocumentEntity.CreatorId = 1
        DocumentEntity.LastModificationId = 1
        DocumentEntity.LastModifiedDateTime = Now()
        ' Pads the document number to 20 characters with leading zeros. For example, 123 becomes
        ' 17 zeros followed by 123.
        DocumentEntity.DocumentNumberPadded = DocumentEntity.DocumentNumber.PadLeft(20, "0"c)
        DocumentEntity.Source = "PAPER"
        DocumentEntity.ReceiptId = 0

        ' Default notes from the settings.
        If String.IsNullOrWhiteSpace(DocumentEntity.Notes) AndAlso
            Not String.IsNullOrWhiteSpace(UserSettings.SharedSettingsPage1.Notes) Then
            ' The default notes apply only when no notes were mapped or the mapped value was
            ' blank. Non-blank mapped notes already had the defaults appended during
            ' pre-processing.
            DocumentEntity.Notes = UserSettings.SharedSettingsPage1.Notes
        End If

        ' A missing document date becomes the current time only under the CurrentDate option;
        ' otherwise it stays empty.
        If (Not DocumentEntity.DocumentDate.HasValue AndAlso UserSettings.SharedSettingsPage1.DefaultDocumentDateOption = DocumentDateDefaultOptions.CurrentDate) Then
            DocumentEntity.DocumentDate = Now()
        End If

        For Each legal In (From l In Legals Where l.LegalEntity IsNot Nothing AndAlso l.ShouldCreate Order By l.LegalEntity.SortOrder, l.LineNumber).ToList()
            legal.LegalEntity.SortOrder = sortOrder
            legal.LegalEntity.Legal = legal.Legal
            sortOrder += 1
        Next
        sortOrder = 1
        ' Grantors and grantees are numbered separately, each starting again from 1.
        For Each party In (From p In Parties Where p.Party IsNot Nothing AndAlso p.Party.PartyType = PartyTypes.Grantor Order By p.Party.SortOrder, p.LineNumber).ToList()
            party.Party.SortOrder = sortOrder
            sortOrder += 1
        Next
        sortOrder = 1
        For Each party In (From p In Parties Where p.Party IsNot Nothing AndAlso p.Party.PartyType = PartyTypes.Grantee Order By p.Party.SortOrder, p.LineNumber).ToList()
            party.Party.SortOrder = sortOrder
            sortOrder += 1
        Next

        ' SaveToDatabase reads RelatedDocument.RelatedDocumentEntity without a null check, so an
        ' empty helper is created here.
        If (RelatedDocument Is Nothing) Then
            RelatedDocument = New DataIntegrationWizardRelatedDocument()
        End If

        ' Make new instrument primary.
        If (DocumentEntity.DocumentInstruments.Any) Then
            ' Only the first instrument in the list is made primary; the others keep whatever
            ' IsPrimary they had.
            DocumentEntity.DocumentInstruments(0).IsPrimary = True
        End If
    End Sub

    ''' <summary>
    ''' Attaches the line's pending objects once all its columns have been processed, then
    ''' revalidates the birth-and-death helper with its filled entity. It does nothing when the line
    ''' is not to be created.
    ''' </summary>
    Private Sub _PostProcessObjects(ByVal lineParts As String(), lineNumber As Integer)
        If (ShouldCreate) Then
            If (_newGrantor IsNot Nothing) Then
                Parties.Add(_newGrantor)
            End If

            If (_newGrantee IsNot Nothing) Then
                Parties.Add(_newGrantee)
            End If

            If (_newLegal IsNot Nothing) Then
                Legals.Add(_newLegal)
            End If

            If (_newDocInstrument IsNot Nothing) Then
                ' A pending instrument is skipped when the document already has one with the same
                ' Book and Page. SingleOrDefault throws if two existing instruments match;
                ' ParseFieldValues catches that and marks the line.
                Dim newDocInstrument = (From di In DocumentEntity.DocumentInstruments Where di.Book = _newDocInstrument.Book AndAlso di.Page = _newDocInstrument.Page).SingleOrDefault
                If (newDocInstrument Is Nothing) Then
                    DocumentEntity.DocumentInstruments.Add(_newDocInstrument)
                End If
            End If

            If (BirthAndDeath IsNot Nothing) Then
                BirthAndDeath.ValidateFieldValues(lineParts, lineNumber)
            End If
        Else
            ' Do not create a record if the instrument doesn't exist.
        End If
    End Sub

    ''' <summary>
    ''' Handles date and time fields and the related-document lookup itself. Every other field goes
    ''' to _SetEntityProperties.
    ''' </summary>
    Private Sub _ProcessEntity(mappedField As DataIntegrationWizardMappedField, objectType As Type, preProcessedValue As String, lineNumber As Integer, ByVal lineParts As String())
        If mappedField.MappedMelriBexField.Field = MelriBexFields.RelatedDocument AndAlso Not String.IsNullOrWhiteSpace(preProcessedValue) Then
            ' The related-document value is treated as a document number in the same department.
            ' When a match is found, its id is stored and the value is blanked, so the generic
            ' setter reached later writes nothing over it.
            Dim existingDocument As DocumentEntity = _documentService.GetDocument(preProcessedValue, UserSettings.SharedSettingsPage1.DepartmentId)
            If existingDocument IsNot Nothing Then
                If (RelatedDocument Is Nothing) Then
                    RelatedDocument = New DataIntegrationWizardRelatedDocument()
                End If
                If (RelatedDocument.RelatedDocumentEntity Is Nothing) Then
                    RelatedDocument.RelatedDocumentEntity = New RelatedDocumentEntity()
                End If
                RelatedDocument.RelatedDocumentEntity.RelatedDocumentId = existingDocument.DocumentId
                preProcessedValue = String.Empty
            End If
        End If

        If (mappedField.MappedMelriBexField.Field = MelriBexFields.RecordDate) Then
            ' Store the record date in the document entity because the integrator object has no field on which to store the parsed date.
            If (DocumentEntity IsNot Nothing) Then
                Dim date1 As Date
                ' Text that does not parse falls back first to the date part of the default record
                ' date, then to _GetRecordDate.
                Dim success As Boolean = Date.TryParse(preProcessedValue, date1)
                If success Then
                    DocumentEntity.DateRecorded = date1
                ElseIf UserSettings.SharedSettingsPage1.DefaultRecordDate.HasValue Then
                    DocumentEntity.DateRecorded = New Date(UserSettings.SharedSettingsPage1.DefaultRecordDate.Value.Year, UserSettings.SharedSettingsPage1.DefaultRecordDate.Value.Month, UserSettings.SharedSettingsPage1.DefaultRecordDate.Value.Day)
                Else
                    DocumentEntity.DateRecorded = _GetRecordDate()
                End If

                ' Without a mapped RecordTime column, the default record time always replaces the
                ' time part, even when the parsed value had a time of its own.
                If (Not UserSettings.MappedFieldSettings.MappedFields.Any(Function(f) f.MappedMelriBexField IsNot Nothing AndAlso f.MappedMelriBexField.Field = MelriBexFields.RecordTime)) Then
                    DocumentEntity.DateRecorded = New Date(DocumentEntity.DateRecorded.Value.Year,
                                                           DocumentEntity.DateRecorded.Value.Month,
                                                           DocumentEntity.DateRecorded.Value.Day,
                                                           UserSettings.SharedSettingsPage1.DefaultRecordTime.Hour,
                                                           UserSettings.SharedSettingsPage1.DefaultRecordTime.Minute,
                                                           UserSettings.SharedSettingsPage1.DefaultRecordTime.Second,
                                                           UserSettings.SharedSettingsPage1.DefaultRecordTime.Millisecond)
                End If
            End If
        ElseIf (mappedField.MappedMelriBexField.Field = MelriBexFields.RecordTime) Then
            ' Update the record date time.
            If (DocumentEntity IsNot Nothing AndAlso DocumentEntity.DateRecorded.HasValue) Then
                ' Runs only after an earlier column has set DateRecorded. Only the time part is
                ' replaced, taken from the parsed value or, if parsing fails, from the default
                ' record time.
                Dim time1 As Date
                Dim success As Boolean = Date.TryParse(preProcessedValue, time1)
                If success Then
                    DocumentEntity.DateRecorded = New Date(DocumentEntity.DateRecorded.Value.Year, DocumentEntity.DateRecorded.Value.Month, DocumentEntity.DateRecorded.Value.Day, time1.Hour, time1.Minute, time1.Second, time1.Millisecond)
                Else
                    DocumentEntity.DateRecorded = New Date(DocumentEntity.DateRecorded.Value.Year, DocumentEntity.DateRecorded.Value.Month, DocumentEntity.DateRecorded.Value.Day, UserSettings.SharedSettingsPage1.DefaultRecordTime.Hour, UserSettings.SharedSettingsPage1.DefaultRecordTime.Minute, UserSettings.SharedSettingsPage1.DefaultRecordTime.Second, UserSettings.SharedSettingsPage1.DefaultRecordTime.Millisecond)
                End If
            End If
        Else
            _SetEntityProperties(mappedField, preProcessedValue, objectType, lineNumber, lineParts)
        End If
    End Sub

    ''' <summary>
    ''' Normalizes one raw value before it reaches an entity. It appends default notes, cuts text to
    ''' the column's MaxLength, and applies at most one field-specific rule. Township and range are
    ''' padded to the digit options (with 3 digits, 5 becomes 005), section to two digits (7 becomes
    ''' 07), and leading zeros are removed from lots (007 becomes 7, and 000 becomes empty).
    ''' </summary>
    Private Function _PreProcessField(mappedField As DataIntegrationWizardMappedField, fieldValue As String) As String
        If (mappedField.MappedMelriBexField.DataType IsNot Nothing) Then
            ' Length handling applies only to varchar columns with a numeric MaxLength, the same
            ' condition that _AnalyzeStringField uses.
            If (mappedField.MappedMelriBexField.DataType.ToLower().Contains("varchar") AndAlso IsNumeric(mappedField.MappedMelriBexField.MaxLength)) Then
                If mappedField.MappedMelriBexField.Field = MelriBexFields.Notes AndAlso Not String.IsNullOrWhiteSpace(UserSettings.SharedSettingsPage1.Notes) Then
                    fieldValue = String.Format("{0}{1}{2}", fieldValue, Environment.NewLine, UserSettings.SharedSettingsPage1.Notes.Trim)
                    fieldValue = fieldValue.TrimStart(Environment.NewLine.ToCharArray())
                End If

                ' Over-long values are truncated, except legal descriptions that contain a comma;
                ' those are kept whole.
                If (fieldValue.Length > CInt(mappedField.MappedMelriBexField.MaxLength)) Then
                    If mappedField.MappedMelriBexField.Field <> MelriBexFields.LegalDescription Then
                        fieldValue = fieldValue.Substring(0, CInt(mappedField.MappedMelriBexField.MaxLength))
                    ElseIf Not fieldValue.Contains(",") Then
                        ' Only truncate if an associated legal description doesn't exist.
                        fieldValue = fieldValue.Substring(0, CInt(mappedField.MappedMelriBexField.MaxLength))
                    End If

                End If
            End If
        End If

        ' Perform pre entity-processing on the field values.
        If (mappedField.MappedMelriBexField.Field = MelriBexFields.LegalDescription) Then
            ' Legal descriptions lose their surrounding double-quote characters.
            fieldValue = fieldValue.TrimStart(""""c, String.Empty).TrimEnd(""""c, String.Empty)
        ElseIf (mappedField.MappedMelriBexField.Field = MelriBexFields.Township AndAlso MinimumTownshipDigits > 0 AndAlso Not String.IsNullOrWhiteSpace(fieldValue)) Then
            ' Pad township with zeroes.
            fieldValue = fieldValue.PadLeft(MinimumTownshipDigits, "0"c)
        ElseIf (mappedField.MappedMelriBexField.Field = MelriBexFields.Range AndAlso MinimumRangeDigits > 0 AndAlso Not String.IsNullOrWhiteSpace(fieldValue)) Then
            ' Pad range with zeroes.
            fieldValue = fieldValue.PadLeft(MinimumRangeDigits, "0"c)
        ElseIf (mappedField.MappedMelriBexField.Field = MelriBexFields.Section AndAlso Not String.IsNullOrWhiteSpace(fieldValue)) Then
            ' Pad section with zeroes.
            fieldValue = fieldValue.PadLeft(2, "0"c)
        ElseIf (mappedField.MappedMelriBexField.Field = MelriBexFields.Lot) Then
            ' Remove leading 0's.
            fieldValue = fieldValue.TrimStart("0"c)
        ElseIf (mappedField.MappedMelriBexField.Field = MelriBexFields.DateRecorded AndAlso Not IsDate(fieldValue) AndAlso UserSettings.Step2Choice <> DataIntegrationWizardStep2Choice.Analysis) Then
            ' Process the date field.
            fieldValue = _GetRecordDate().ToString()
        ElseIf (mappedField.MappedMelriBexField.Field = MelriBexFields.DateRecorded AndAlso IsDate(fieldValue)) Then
            ' A DateRecorded value that is not a date is replaced by _GetRecordDate unless the
            ' wizard is in analysis mode.
            Dim blnSetRecordTime As Boolean = False
            Dim recordDate As Date = CDate(fieldValue)
            ' A date whose short-time text reads 12:00 AM is treated as having no time and,
            ' outside analysis mode, gets the default record time. A value with a real time keeps
            ' it.
            If (recordDate.ToShortTimeString().Equals("12:00 AM", StringComparison.OrdinalIgnoreCase)) Then
                ' Set record time and date.
                blnSetRecordTime = (UserSettings.Step2Choice <> DataIntegrationWizardStep2Choice.Analysis)
            End If

            If (blnSetRecordTime) Then
                recordDate = New Date(CDate(fieldValue).Year, CDate(fieldValue).Month, CDate(fieldValue).Day, UserSettings.SharedSettingsPage1.DefaultRecordTime.Hour, UserSettings.SharedSettingsPage1.DefaultRecordTime.Minute, UserSettings.SharedSettingsPage1.DefaultRecordTime.Second, UserSettings.SharedSettingsPage1.DefaultRecordTime.Millisecond)
                fieldValue = recordDate.ToString()
            End If
        ElseIf (mappedField.MappedMelriBexField.Field = MelriBexFields.RecordTime AndAlso String.IsNullOrWhiteSpace(fieldValue)) Then
            ' Set default record time.
            fieldValue = UserSettings.SharedSettingsPage1.DefaultRecordTime.ToLongTimeString()
        ElseIf (mappedField.MappedMelriBexField.Field = MelriBexFields.DateExecuted AndAlso Not IsDate(fieldValue)) Then
            ' A DateExecuted value that is not a date becomes the current time under the
            ' CurrentDate option, or empty otherwise. The date setter then writes Nothing for the
            ' empty case.
            fieldValue = If(UserSettings.SharedSettingsPage1.DefaultDocumentDateOption = DocumentDateDefaultOptions.CurrentDate, Now.ToString(), String.Empty)
        ElseIf (mappedField.MappedMelriBexField.Field = MelriBexFields.GranteeSortOrder AndAlso fieldValue.Trim() = "0") Then
            ' The party sort order was potentially set to 0.  this value is invalid and is caused
            ' by a number-string conversion that failed, resulting in value to default to 0.
            fieldValue = String.Empty
        ElseIf (mappedField.MappedMelriBexField.Field = MelriBexFields.GrantorSortOrder AndAlso fieldValue.Trim() = "0") Then
            ' The party sort order was potentially set to 0.  this value is invalid and is caused
            ' by a number-string conversion that failed, resulting in value to default to 0.
            fieldValue = String.Empty
        ElseIf (mappedField.MappedMelriBexField.Field = MelriBexFields.BirthGender OrElse mappedField.MappedMelriBexField.Field = MelriBexFields.DeathGender) Then ' Gender (dic field)
            ' Gender codes f and m, in any case, become female and male. Any other text passes
            ' through unchanged.
            If (fieldValue.Trim().Equals("f", StringComparison.OrdinalIgnoreCase)) Then
                fieldValue = "female"
            ElseIf (fieldValue.Trim().Equals("m", StringComparison.OrdinalIgnoreCase)) Then
                fieldValue = "male"
            End If
        End If

        Return fieldValue
    End Function

    ''' <summary>
    ''' Maps a table name, compared without regard to case, to the entity type whose properties are
    ''' looked up by reflection. City and subdivision columns resolve against LegalEntity. An
    ''' unknown table returns Nothing, which sends the value to _ProcessNonStandardField.
    ''' </summary>
    Private Function _GetObjectType(mappedField As DataIntegrationWizardMappedField) As Type
        Dim objectType As Type = Nothing

        If (mappedField.MappedMelriBexField.TableName.Equals("documents", StringComparison.OrdinalIgnoreCase)) Then
            Dim document As New DocumentEntity()
            objectType = document.GetType()

        ElseIf (mappedField.MappedMelriBexField.TableName.Equals("docinstruments", StringComparison.OrdinalIgnoreCase) OrElse mappedField.MappedMelriBexField.TableName.Equals("instruments", StringComparison.OrdinalIgnoreCase)) Then
            Dim docInstrument As New DocumentInstrumentEntity()
            objectType = docInstrument.GetType()

        ElseIf (mappedField.MappedMelriBexField.TableName.Equals("legals", StringComparison.OrdinalIgnoreCase) OrElse mappedField.MappedMelriBexField.TableName.Equals("cities", StringComparison.OrdinalIgnoreCase) OrElse mappedField.MappedMelriBexField.TableName.Equals("subdivisions", StringComparison.OrdinalIgnoreCase)) Then
            Dim legal As New LegalEntity()
            objectType = legal.GetType()

        ElseIf (mappedField.MappedMelriBexField.TableName.Equals("parties", StringComparison.OrdinalIgnoreCase)) Then
            Dim party As New PartyEntity()
            objectType = party.GetType()

        ElseIf (mappedField.MappedMelriBexField.TableName.Equals("partyaddresses", StringComparison.OrdinalIgnoreCase)) Then
            Dim partyAddress As New PartyAddressEntity()
            objectType = partyAddress.GetType()

        ElseIf (mappedField.MappedMelriBexField.TableName.Equals("assessorNumbers", StringComparison.OrdinalIgnoreCase)) Then
            Dim assessorNumber As New AssessorNumberEntity()
            objectType = assessorNumber.GetType()

        ElseIf (mappedField.MappedMelriBexField.TableName.Equals("relatedDocs", StringComparison.OrdinalIgnoreCase)) Then
            Dim relatedDoc As New RelatedDocumentEntity()
            objectType = relatedDoc.GetType()

        ElseIf (mappedField.MappedMelriBexField.TableName.Equals("birthanddeath", StringComparison.OrdinalIgnoreCase)) Then
            Dim bd As New BirthAndDeathEntity()
            objectType = bd.GetType()

        ElseIf (mappedField.MappedMelriBexField.TableName.Equals("pt55", StringComparison.OrdinalIgnoreCase)) Then
            Dim pt55 As New Pt55Entity()
            objectType = pt55.GetType()
        End If

        Return objectType
    End Function

    ''' <summary>
    ''' Builds the fallback record date. It is the default record date plus the default record time
    ''' when a date above Date.MinValue is set; otherwise it is the SqlDateTime minimum, the
    ''' earliest value SQL datetime accepts.
    ''' </summary>
    Private Function _GetRecordDate() As Date
        Dim recordDate As Date

        If (UserSettings.SharedSettingsPage1.DefaultRecordDate.HasValue AndAlso UserSettings.SharedSettingsPage1.DefaultRecordDate.Value > Date.MinValue) Then
            recordDate = New Date(UserSettings.SharedSettingsPage1.DefaultRecordDate.Value.Year, UserSettings.SharedSettingsPage1.DefaultRecordDate.Value.Month, UserSettings.SharedSettingsPage1.DefaultRecordDate.Value.Day, UserSettings.SharedSettingsPage1.DefaultRecordTime.Hour, UserSettings.SharedSettingsPage1.DefaultRecordTime.Minute, UserSettings.SharedSettingsPage1.DefaultRecordTime.Second, UserSettings.SharedSettingsPage1.DefaultRecordTime.Millisecond)
        Else
            recordDate = SqlDateTime.MinValue.Value
        End If

        Return recordDate
    End Function

    ''' <summary>
    ''' Routes one value to the entity for its table. The property named by PropertyFieldName on
    ''' objectType is the target, and most branches create their pending or child object on first
    ''' use. Some branches add cities, subdivisions or instruments to the database immediately
    ''' instead of waiting for SaveToDatabase.
    ''' </summary>
    Private Sub _SetEntityProperties(mappedField As DataIntegrationWizardMappedField, fieldValue As String, objectType As Type, lineNumber As Integer, ByVal lineParts As String())
        Dim itemProperty As Reflection.PropertyInfo = objectType.GetProperty(mappedField.MappedMelriBexField.PropertyFieldName)

        If Parties Is Nothing Then Parties = New List(Of DataIntegrationWizardParty)
        If DocumentEntity.DocumentInstruments Is Nothing Then DocumentEntity.DocumentInstruments = New List(Of DocumentInstrumentEntity)

        If (mappedField.MappedMelriBexField.TableName.Equals("documents", StringComparison.OrdinalIgnoreCase)) Then
            _SetPropertyValueFromString(DocumentEntity, mappedField, fieldValue, itemProperty)

        ElseIf (mappedField.MappedMelriBexField.TableName.Equals("docinstruments", StringComparison.OrdinalIgnoreCase)) Then
            ' Numeric instrument ids are checked against existing instruments. An unknown or
            ' non-numeric id gets the default instrument only under UseDefaultAndLog; under other
            ' options no pending instrument is created by this field.
            If (mappedField.MappedMelriBexField.Field = MelriBexFields.InstrumentId) Then
                ' Create an instrument if one does not exist.  Do not save to the database at this point.
                If (Not String.IsNullOrWhiteSpace(fieldValue) AndAlso IsNumeric(fieldValue)) Then
                    Dim existingInstrumentEntity As InstrumentEntity = _instrumentService.GetInstrumentEntity(CInt(fieldValue), False)
                    If (existingInstrumentEntity IsNot Nothing) Then
                        If (_newDocInstrument Is Nothing) Then
                            _newDocInstrument = New DocumentInstrumentEntity()
                        End If
                        _newDocInstrument.InstrumentId = existingInstrumentEntity.InstrumentId
                    Else
                        ' The instrument doesn't exist.  Assign instrument to match to default if default is the specified option.
                        If (UserSettings.SharedSettingsPage2.InvalidMappedInstrumentOption = DataIntegrationWizardInvalidInstrumentOptions.UseDefaultAndLog) Then
                            If (_newDocInstrument Is Nothing) Then
                                _newDocInstrument = New DocumentInstrumentEntity
                            End If
                            _newDocInstrument.InstrumentId = UserSettings.SharedSettingsPage1.InstrumentId
                        End If
                    End If
                Else
                    ' Instrument name is not numeric (or null).  Assign instrument id to default if specified.
                    If (UserSettings.SharedSettingsPage2.InvalidMappedInstrumentOption = DataIntegrationWizardInvalidInstrumentOptions.UseDefaultAndLog) Then
                        If (_newDocInstrument Is Nothing) Then
                            _newDocInstrument = New DocumentInstrumentEntity()
                        End If

                        _newDocInstrument.InstrumentId = UserSettings.SharedSettingsPage1.InstrumentId
                    End If
                End If
            Else
                ' Other docinstrument columns, such as Book or Page, are written onto the pending
                ' instrument, creating it if needed.
                If (_newDocInstrument Is Nothing) Then
                    _newDocInstrument = New DocumentInstrumentEntity()
                End If

                _SetPropertyValueFromString(_newDocInstrument, mappedField, fieldValue, itemProperty)
            End If

        ElseIf (mappedField.MappedMelriBexField.TableName.Equals("legals", StringComparison.OrdinalIgnoreCase)) Then
            ' The pending legal is created with its LegalEntity the first time any legal column is
            ' reached on this line.
            If (_newLegal Is Nothing) Then
                _newLegal = New DataIntegrationWizardLegal
                _newLegal.LegalEntity = New LegalEntity()
            End If

            If (Legals Is Nothing) Then
                Legals = New List(Of DataIntegrationWizardLegal)
            End If

            ' ShouldCreate latches. It becomes true at the first non-blank legal value and blank
            ' values after that do not reset it.
            If (Not _newLegal.ShouldCreate) Then
                _newLegal.ShouldCreate = Not String.IsNullOrWhiteSpace(fieldValue)
            End If

            ' Look-up city id.
            If (mappedField.MappedMelriBexField.Field = MelriBexFields.City AndAlso (Not _newLegal.LegalEntity.CityId.HasValue OrElse _newLegal.LegalEntity.CityId.Value = 0)) Then
                ' City and subdivision names are resolved to ids only while no id is set, so an
                ' earlier column's id wins. An unknown name leaves the id unset.
                If Not String.IsNullOrWhiteSpace(fieldValue) Then
                    Dim cityId As Integer? = _legalsService.GetCityId(fieldValue)
                    If (cityId.HasValue) Then
                        _newLegal.LegalEntity.CityId = cityId.Value
                    End If
                End If
            ElseIf (mappedField.MappedMelriBexField.Field = MelriBexFields.Subdivision AndAlso (Not _newLegal.LegalEntity.SubdivisionId.HasValue OrElse _newLegal.LegalEntity.SubdivisionId.Value = 0)) Then
                ' Look-up subdivision id.
                If Not String.IsNullOrWhiteSpace(fieldValue) Then
                    Dim subdivisionId As Integer? = _legalsService.GetSubdivisionId(fieldValue, False)
                    If (subdivisionId.HasValue) Then
                        _newLegal.LegalEntity.SubdivisionId = subdivisionId.Value
                    End If
                End If
            ElseIf (mappedField.MappedMelriBexField.Field = MelriBexFields.SubdivisionId AndAlso (Not _newLegal.LegalEntity.SubdivisionId.HasValue OrElse _newLegal.LegalEntity.SubdivisionId.Value = 0)) Then
                If Not String.IsNullOrWhiteSpace(fieldValue) Then
                    Dim subdivisionId As Integer? = _legalsService.GetSubdivisionIdByCode(fieldValue)
                    If (subdivisionId.HasValue) Then
                        _newLegal.LegalEntity.SubdivisionId = subdivisionId.Value
                    End If
                End If
            End If

            ' After any id lookup, the value itself is still written to the mapped property.
            _SetPropertyValueFromString(_newLegal.LegalEntity, mappedField, fieldValue, itemProperty)
            ' The raw subdivision text is also kept on the helper for either a subdivision name or
            ' id column.
            If (itemProperty.Name.Equals("SubdivisionName", StringComparison.OrdinalIgnoreCase) OrElse itemProperty.Name.Equals("SubdivisionId", StringComparison.OrdinalIgnoreCase)) Then
                _newLegal.MappedSubdivision = fieldValue
            End If

        ElseIf (mappedField.MappedMelriBexField.TableName.Equals("parties", StringComparison.OrdinalIgnoreCase)) Then
            ' Only the first non-blank grantor or grantee value on a line creates the pending
            ' party. The helper gets the raw trimmed column text as the name, while the entity
            ' property gets the pre-processed value, which may be truncated or upper-cased.
            If (Not String.IsNullOrWhiteSpace(fieldValue)) Then
                If (mappedField.MappedMelriBexField.Field = MelriBexFields.Grantor) Then
                    If (_newGrantor Is Nothing) Then
                        Dim mappedGrantorField = (From mf In UserSettings.MappedFieldSettings.MappedFields Where mf.MappedMelriBexField IsNot Nothing AndAlso mf.MappedMelriBexField.Field = MelriBexFields.Grantor).SingleOrDefault
                        If (mappedGrantorField IsNot Nothing) Then
                            Dim partyName = lineParts(mappedGrantorField.FieldIndex).Trim
                            If (Not String.IsNullOrWhiteSpace(partyName)) Then
                                _newGrantor = New DataIntegrationWizardParty(partyName, PartyTypes.Grantor, UserSettings)
                                _newGrantor.Party = New PartyEntity With {.PartyType = PartyTypes.Grantor}
                                _SetPropertyValueFromString(_newGrantor.Party, mappedField, fieldValue, itemProperty)
                            End If
                        End If
                    End If
                ElseIf (mappedField.MappedMelriBexField.Field = MelriBexFields.Grantee) Then
                    If (_newGrantee Is Nothing) Then
                        Dim mappedGranteeField = (From mf In UserSettings.MappedFieldSettings.MappedFields Where mf.MappedMelriBexField IsNot Nothing AndAlso mf.MappedMelriBexField.Field = MelriBexFields.Grantee).SingleOrDefault
                        If (mappedGranteeField IsNot Nothing) Then
                            Dim partyName = lineParts(mappedGranteeField.FieldIndex).Trim
                            If (Not String.IsNullOrWhiteSpace(partyName)) Then
                                _newGrantee = New DataIntegrationWizardParty(partyName, PartyTypes.Grantee, UserSettings)
                                _newGrantee.Party = New PartyEntity With {.PartyType = PartyTypes.Grantee}
                                _SetPropertyValueFromString(_newGrantee.Party, mappedField, fieldValue, itemProperty)
                            End If
                        End If
                    End If
                End If
            End If

        ElseIf (mappedField.MappedMelriBexField.TableName.Equals("partyaddresses", StringComparison.OrdinalIgnoreCase)) Then
            If Not String.IsNullOrWhiteSpace(fieldValue) Then
                ' Grantor addresses are recognized by the field's enum name containing grantor;
                ' every other address field is treated as a grantee address.
                If (mappedField.MappedMelriBexField.Field.ToString().ToLower().Contains("grantor")) Then
                    ' With no pending party the address value is dropped, which is why address
                    ' columns must come after the party column in FieldIndex order.
                    If (_newGrantor Is Nothing) Then Exit Sub
                    If (_newGrantor.PartyAddress Is Nothing) Then
                        _newGrantor.PartyAddress = New PartyAddressEntity()
                    End If
                    ' The first GrantorAddress value fills AddressLine1. Later GrantorAddress
                    ' values, and other address fields, go through the generic setter.
                    If (mappedField.MappedMelriBexField.Field = MelriBexFields.GrantorAddress AndAlso String.IsNullOrWhiteSpace(_newGrantor.PartyAddress.AddressLine1)) Then
                        _newGrantor.PartyAddress.AddressLine1 = If(UserSettings.SharedSettingsPage1.AllCaps, fieldValue.ToUpper(), fieldValue)
                    Else
                        _SetPropertyValueFromString(_newGrantor.PartyAddress, mappedField, fieldValue, itemProperty)
                    End If
                Else
                    If (_newGrantee Is Nothing) Then Exit Sub
                    If (_newGrantee.PartyAddress Is Nothing) Then
                        _newGrantee.PartyAddress = New PartyAddressEntity()
                    End If
                    If (mappedField.MappedMelriBexField.Field = MelriBexFields.GranteeAddress AndAlso String.IsNullOrWhiteSpace(_newGrantee.PartyAddress.AddressLine1)) Then
                        _newGrantee.PartyAddress.AddressLine1 = If(UserSettings.SharedSettingsPage1.AllCaps, fieldValue.ToUpper(), fieldValue)
                    Else
                        _SetPropertyValueFromString(_newGrantee.PartyAddress, mappedField, fieldValue, itemProperty)
                    End If
                End If
            End If

        ElseIf (mappedField.MappedMelriBexField.TableName.Equals("cities", StringComparison.OrdinalIgnoreCase)) Then
            If (Not String.IsNullOrWhiteSpace(fieldValue)) Then
                If (_newLegal Is Nothing) Then
                    _newLegal = New DataIntegrationWizardLegal
                End If
                If (_newLegal.City Is Nothing) Then
                    ' The city helper is created and validated once per pending legal, using the
                    ' whole line.
                    _newLegal.City = New DataIntegrationWizardCity(UserSettings, lineNumber, ExistingCities)
                    _newLegal.City.ValidateFieldValues(lineParts)
                End If
                ' A known city id is used directly. Otherwise a creatable city is added to the
                ' database at once, and CityAdded is published so listeners can update.
                If (_newLegal.City.CityEntity.CityId <> 0) Then
                    _newLegal.LegalEntity.CityId = _newLegal.City.CityEntity.CityId
                ElseIf (_newLegal.City.ShouldCreate) Then
                    _legalsService.AddCityEntity(_newLegal.City.CityEntity)
                    _newLegal.LegalEntity.CityId = _newLegal.City.CityEntity.CityId
                    DocuProEventAggregator.GetEvent(Of CityAdded).Publish(_newLegal.City.CityEntity)
                End If
            End If

        ElseIf (mappedField.MappedMelriBexField.TableName.Equals("subdivisions", StringComparison.OrdinalIgnoreCase)) Then
            ' Process the subdivision.
            If (Not String.IsNullOrWhiteSpace(fieldValue)) Then
                If (_newLegal Is Nothing) Then
                    _newLegal = New DataIntegrationWizardLegal()
                End If
                If (_newLegal.Subdivision Is Nothing) Then
                    ' The subdivision helper is built and validated once per pending legal,
                    ' against the shared city and subdivision lists.
                    _newLegal.Subdivision = New DataIntegrationWizardSubdivision(UserSettings, lineNumber, ExistingCities, ExistingSubdivisions)
                    _newLegal.Subdivision.ValidateFieldValues(lineParts)
                End If
                ' Add the subdivision.
                If (_newLegal.Subdivision.SubdivisionEntity.SubdivisionId <> 0) Then
                    ' An existing subdivision supplies its id. Under CitySubdivision indexing it
                    ' also supplies its city.
                    _newLegal.LegalEntity.SubdivisionId = _newLegal.Subdivision.SubdivisionEntity.SubdivisionId
                    If (UserSettings.SharedSettingsPage1.LegalIndexing = LegalIndexingOptions.CitySubdivision) Then
                        _newLegal.LegalEntity.CityId = _newLegal.Subdivision.SubdivisionEntity.CityId
                    End If
                ElseIf (_newLegal.Subdivision.ShouldCreate) Then
                    ' Save city if it has not already been saved.
                    If (UserSettings.SharedSettingsPage1.LegalIndexing = LegalIndexingOptions.CitySubdivision) Then
                        ' Under CitySubdivision indexing, a new subdivision first needs its city
                        ' resolved or added, so the subdivision is saved with the right city id.
                        If (_newLegal.City Is Nothing) Then
                            _newLegal.City = New DataIntegrationWizardCity(UserSettings, lineNumber, ExistingCities)
                            _newLegal.City.ValidateFieldValues(lineParts)
                        End If

                        If _newLegal.City.CityEntity.CityId <> 0 Then
                            _newLegal.LegalEntity.CityId = _newLegal.City.CityEntity.CityId
                            _newLegal.Subdivision.SubdivisionEntity.CityId = _newLegal.City.CityEntity.CityId
                        ElseIf _newLegal.City.ShouldCreate Then
                            _legalsService.AddCityEntity(_newLegal.City.CityEntity)
                            _newLegal.LegalEntity.CityId = _newLegal.City.CityEntity.CityId
                            _newLegal.Subdivision.SubdivisionEntity.CityId = _newLegal.City.CityEntity.CityId
                            DocuProEventAggregator.GetEvent(Of CityAdded).Publish(_newLegal.City.CityEntity)
                        End If
                    End If

                    ' The subdivision is added immediately, then published with its id, city id
                    ' and trimmed name so the UI can update.
                    _legalsService.AddSubdivisionEntity(_newLegal.Subdivision.SubdivisionEntity)
                    _newLegal.LegalEntity.SubdivisionId = _newLegal.Subdivision.SubdivisionEntity.SubdivisionId

                    ' Publish the subdivision so the UI can be updated.
                    Dim subdivision As New SubdivisionEditItem
                    subdivision.SubdivisionID = _newLegal.Subdivision.SubdivisionEntity.SubdivisionId
                    subdivision.CityId = _newLegal.Subdivision.SubdivisionEntity.CityId
                    subdivision.Name = _newLegal.Subdivision.SubdivisionEntity.Name.Trim
                    DocuProEventAggregator.GetEvent(Of SubdivisionAdded).Publish(subdivision)
                End If
            End If

        ElseIf (mappedField.MappedMelriBexField.TableName.Equals("assessorNumbers", StringComparison.OrdinalIgnoreCase)) Then
            ' Create the first assessor number, regardless if another one exists.
            If (Not String.IsNullOrWhiteSpace(fieldValue)) Then
                ' Every non-blank assessor value adds another entry; earlier entries are never
                ' replaced.
                Dim assessor As New AssessorNumberEntity
                If (DocumentEntity.AssessorNumbers Is Nothing) Then
                    DocumentEntity.AssessorNumbers = New List(Of AssessorNumberEntity)
                End If
                assessor.AssessorNumber1 = If(UserSettings.SharedSettingsPage1.AllCaps, fieldValue.ToUpper, fieldValue)
                DocumentEntity.AssessorNumbers.Add(assessor)
            End If

        ElseIf (mappedField.MappedMelriBexField.TableName.Equals("relateddocs", StringComparison.OrdinalIgnoreCase)) Then
            ' Related-document columns write onto one shared related-document entity, creating it
            ' on first use.
            If (RelatedDocument Is Nothing) Then
                RelatedDocument = New DataIntegrationWizardRelatedDocument()
            End If
            If (RelatedDocument.RelatedDocumentEntity Is Nothing) Then
                RelatedDocument.RelatedDocumentEntity = New RelatedDocumentEntity()
            End If
            _SetPropertyValueFromString(RelatedDocument.RelatedDocumentEntity, mappedField, fieldValue, itemProperty)

        ElseIf (mappedField.MappedMelriBexField.TableName.Equals("birthanddeath", StringComparison.OrdinalIgnoreCase)) Then
            ' The birth-and-death helper and entity persist across lines once created, so each
            ' line's values overwrite the same entity.
            If (BirthAndDeath Is Nothing) Then
                BirthAndDeath = New DataIntegrationWizardBirthAndDeath(UserSettings)
            End If

            If (BirthAndDeath.BirthAndDeathEntity Is Nothing) Then
                BirthAndDeath.BirthAndDeathEntity = New BirthAndDeathEntity
            End If

            _SetPropertyValueFromString(BirthAndDeath.BirthAndDeathEntity, mappedField, fieldValue, itemProperty)

        ElseIf (mappedField.MappedMelriBexField.TableName.Equals("pt55", StringComparison.OrdinalIgnoreCase)) Then
            ' A PT55 entity is created on first use and filled by the generic setter.
            If (PT55Record Is Nothing) Then
                PT55Record = New DataIntegrationWizardPT55()
            End If

            If (PT55Record.PT55Entity Is Nothing) Then
                PT55Record.PT55Entity = New Pt55Entity
            End If

            _SetPropertyValueFromString(PT55Record.PT55Entity, mappedField, fieldValue, itemProperty)

        ElseIf (mappedField.MappedMelriBexField.TableName.Equals("instruments", StringComparison.OrdinalIgnoreCase)) Then
            ' Instrument names and codes are resolved to ids by the instrument service. Other
            ' fields from the instruments table leave instrumentId empty.
            Dim instrumentId As Integer?
            If (Not String.IsNullOrWhiteSpace(fieldValue) AndAlso mappedField.MappedMelriBexField.Field = MelriBexFields.InstrumentName) Then
                instrumentId = _instrumentService.GetInstrumentIdByName(fieldValue)
            ElseIf (Not String.IsNullOrWhiteSpace(fieldValue) AndAlso mappedField.MappedMelriBexField.Field = MelriBexFields.InstrumentCode) Then
                instrumentId = _instrumentService.GetInstrumentIdByCode(fieldValue)
            End If
            If instrumentId.HasValue Then
                If (_newDocInstrument Is Nothing) Then
                    _newDocInstrument = New DocumentInstrumentEntity()
                End If
                _newDocInstrument.InstrumentId = instrumentId.Value
            Else
                If (Not String.IsNullOrWhiteSpace(fieldValue)) Then
                    ' An unknown name or code is handled by the invalid-instrument option, and
                    ' only outside analysis mode. AddAndLog adds a new instrument,
                    ' UseDefaultAndLog uses the default id, and SkipDocumentAndLog sets the id to
                    ' 0.
                    If (UserSettings.Step2Choice <> DataIntegrationWizardStep2Choice.Analysis AndAlso UserSettings.SharedSettingsPage2.InvalidMappedInstrumentOption = DataIntegrationWizardInvalidInstrumentOptions.AddAndLog) Then
                        ' The code is taken only from a code column and the name only from a name
                        ' column.
                        Dim newInstrument As New InstrumentEntity With {.Code = If(mappedField.MappedMelriBexField.Field = MelriBexFields.InstrumentCode, If(UserSettings.SharedSettingsPage1.AllCaps, fieldValue.ToUpper, fieldValue), String.Empty),
                                                                        .Name = If(mappedField.MappedMelriBexField.Field = MelriBexFields.InstrumentName, If(UserSettings.SharedSettingsPage1.AllCaps, String.Format("{0}", fieldValue.ToUpper), String.Format("{0}", fieldValue)), String.Empty)}

                        ' With only a code mapped, the name repeats the code. With AllCaps, a code
                        ' column value of wd gives Code WD and Name WD.
                        If (String.IsNullOrWhiteSpace(newInstrument.Name)) Then
                            newInstrument.Name = If(UserSettings.SharedSettingsPage1.AllCaps, String.Format("{0}", newInstrument.Code.ToUpper), String.Format("{0}", newInstrument.Code))
                        End If
                        If (UserSettings.SharedSettingsPage1.AllCaps) Then
                            newInstrument.Code = newInstrument.Code.ToUpper
                            newInstrument.Name = newInstrument.Name.ToUpper
                        End If

                        Dim mappedInstrumentTypeField = (From mf In UserSettings.MappedFieldSettings.MappedFields Where mf.MappedMelriBexField IsNot Nothing AndAlso mf.MappedMelriBexField.Field = MelriBexFields.InstrumentNameAlias).SingleOrDefault
                        If (mappedInstrumentTypeField IsNot Nothing) Then
                            Dim blnPT55 As Boolean
                            ' The new instrument is flagged PT55 only when the alias column parses
                            ' as true.
                            If (StringExtensions.TryParseBoolean(lineParts(mappedInstrumentTypeField.FieldIndex), blnPT55)) Then
                                If (blnPT55) Then
                                    newInstrument.PT55 = True
                                End If
                            End If
                        End If

                        ' The instrument is added right away so its new InstrumentId can be linked
                        ' to the pending document instrument.
                        _instrumentService.AddInstrument(newInstrument, False)

                        If (_newDocInstrument Is Nothing) Then
                            _newDocInstrument = New DocumentInstrumentEntity()
                        End If
                        _newDocInstrument.InstrumentId = newInstrument.InstrumentId
                    ElseIf (UserSettings.Step2Choice <> DataIntegrationWizardStep2Choice.Analysis AndAlso UserSettings.SharedSettingsPage2.InvalidMappedInstrumentOption = DataIntegrationWizardInvalidInstrumentOptions.UseDefaultAndLog) Then
                        If (_newDocInstrument Is Nothing) Then
                            _newDocInstrument = New DocumentInstrumentEntity()
                        End If
                        _newDocInstrument.InstrumentId = UserSettings.SharedSettingsPage1.InstrumentId
                    ElseIf (UserSettings.Step2Choice <> DataIntegrationWizardStep2Choice.Analysis AndAlso UserSettings.SharedSettingsPage2.InvalidMappedInstrumentOption = DataIntegrationWizardInvalidInstrumentOptions.SkipDocumentAndLog) Then
                        If (_newDocInstrument Is Nothing) Then
                            _newDocInstrument = New DocumentInstrumentEntity()
                        End If
                        _newDocInstrument.InstrumentId = 0
                    End If
                End If
            End If
        End If
    End Sub

    ''' <summary>
    ''' Converts text to the property's type, chosen from the mapped data type, and writes it by
    ''' reflection. Values that cannot be converted, or fall outside range, leave the property
    ''' unchanged. Only date and bit columns can clear or reset a value.
    ''' </summary>
    Private Sub _SetPropertyValueFromString(entity As Object, mappedField As DataIntegrationWizardMappedField, fieldValue As String, propertyInfo As Reflection.PropertyInfo)
        If (mappedField.MappedMelriBexField.DataType IsNot Nothing) Then
            ' Character columns, such as varchar, nvarchar or char, ignore blank values, so an
            ' earlier value is kept.
            If (mappedField.MappedMelriBexField.DataType.ToLower().Contains("char")) Then
                If (Not String.IsNullOrWhiteSpace(fieldValue)) Then
                    If (UserSettings.SharedSettingsPage1.AllCaps) Then
                        fieldValue = fieldValue.ToUpper()
                    End If

                    ' Fields that accept several source columns collect them as labeled text. For
                    ' example, A with x then B with y gives A: x, a new line, then B: y. The line
                    ' break is added only after the first entry.
                    If (mappedField.MappedMelriBexField.AllowMappingFromMultipleSourceFields) Then
                        Dim stored As String = If(propertyInfo.GetValue(entity) IsNot Nothing, propertyInfo.GetValue(entity).ToString(), String.Empty)
                        Dim newValue As New Text.StringBuilder()
                        If (Not String.IsNullOrWhiteSpace(stored)) Then
                            newValue.Append(stored)
                            newValue.Append(String.Format("{0}: {1}", mappedField.FileFieldName, fieldValue))
                            fieldValue = newValue.ToString()
                        Else
                            newValue.AppendLine(String.Format("{0}: {1}", mappedField.FileFieldName, fieldValue))
                            fieldValue = newValue.ToString()
                        End If
                        propertyInfo.SetValue(entity, If(UserSettings.SharedSettingsPage1.AllCaps, fieldValue.ToUpper, fieldValue))
                    Else
                        propertyInfo.SetValue(entity, If(UserSettings.SharedSettingsPage1.AllCaps, fieldValue.ToUpper, fieldValue))
                    End If
                End If

            ElseIf (mappedField.MappedMelriBexField.DataType.ToLower().Contains("date")) Then
                ' A date is written only strictly inside the SqlDateTime range. A blank value
                ' writes Nothing, and other text leaves the property unchanged.
                If (IsDate(fieldValue) AndAlso CDate(fieldValue) > SqlDateTime.MinValue AndAlso CDate(fieldValue) < SqlDateTime.MaxValue) Then
                    propertyInfo.SetValue(entity, CDate(fieldValue))
                ElseIf (String.IsNullOrWhiteSpace(fieldValue)) Then
                    propertyInfo.SetValue(entity, Nothing)
                End If

            ElseIf (mappedField.MappedMelriBexField.DataType.ToLower().Equals("int", StringComparison.OrdinalIgnoreCase)) Then
                ' The comparisons are strict, so exactly -2147483648 or 2147483647 is not written.
                ' Text that is not numeric is skipped.
                If (IsNumeric(fieldValue) AndAlso CLng(fieldValue) > sql_server_min_int_value AndAlso CLng(fieldValue) < sql_server_max_int_value) Then
                    Try
                        propertyInfo.SetValue(entity, CInt(fieldValue))
                    Catch oEx As OverflowException

                    End Try
                End If

            ElseIf (mappedField.MappedMelriBexField.DataType.ToLower().Equals("money", StringComparison.OrdinalIgnoreCase)) Then
                ' Money text is converted with CDec; an overflow leaves the property unchanged.
                If (IsNumeric(fieldValue)) Then
                    Try
                        propertyInfo.SetValue(entity, CDec(fieldValue))
                    Catch ex As OverflowException

                    End Try
                End If

            ElseIf (mappedField.MappedMelriBexField.DataType.ToLower().Equals("bit", StringComparison.OrdinalIgnoreCase)) Then
                Try
                    ' Only true or 1 (ignoring case and surrounding spaces) gives True. Any other
                    ' text, including a blank, writes False.
                    Dim blnFieldValue As Boolean = fieldValue.Trim().Equals("true", StringComparison.OrdinalIgnoreCase) OrElse fieldValue.Trim().Equals("1", StringComparison.OrdinalIgnoreCase)
                    propertyInfo.SetValue(entity, blnFieldValue)
                Catch oEx As OverflowException

                End Try
            End If
        End If
    End Sub

#End Region
End Class
End Namespace
