' Gathers the input lines it is given for one document number into a single document, checks it,
' and saves it with its parties, legals, instruments, related document, PT55 and birth/death
' records. The constructor reads the field mapping and a few options once. For each line,
' AnalyzeFieldValues records length, range, type and future-date problems, and ParseFieldValues
' maps each mapped column through _PreProcessField and reflection onto per-row holders, which
' _PostProcessObjects then appends to the document's collections. The Validate methods then decide
' ShouldCreate or ShouldUpdate. The _line1Processed flag, set only by the Validate methods, limits
' document-level work such as the existence check, instrument and customer lookup and record date
' to the first line, and SaveToDatabase fills defaults and sort orders before handing everything
' to DocumentService in one call.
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
Imports DocuProSecUtil
Imports Utilities.Classes.Core

Namespace POCO
''' <summary>
''' Mutable state for one document across all of its input lines, so an instance belongs to one
''' document number. Grantor, grantee, legal, document instrument and assessor holders are reset at
''' the start of each ParseFieldValues call. Parties, Legals, AssessorNumbers and DocumentEntity
''' keep growing until SaveToDatabase.
''' </summary>
Public Class Document

    ''' <summary>
    ''' Bounds of a SQL Server int, held as Long so that values read with CLng beyond the Integer
    ''' range can still be compared. _AnalyzeIntegerField treats both bounds as allowed, while
    ''' _SetPropertyValueFromString compares strictly, so a value equal to either bound passes
    ''' analysis but is not assigned there.
    ''' </summary>
    Private Const sql_server_min_int_value As Long = -2147483648
    Private Const sql_server_max_int_value As Long = 2147483647

    ''' <summary>
    ''' Keeps references to the wizard settings and to the shared city and subdivision lists.
    ''' Assigning a List only copies the reference, so entries that other code adds to those lists
    ''' are seen by the legals built here. It reads the mapping flags and three options before
    ''' creating the services, and starts DocumentEntity with only the number and department.
    ''' </summary>
    Sub New(documentNumberFromLine As String, ByRef wizardSettings As DataIntegrationWizardSettings, ByRef dbConnectionString As String, ByRef cities As List(Of CityEntity), ByRef subdivisions As List(Of SubdivisionEditItem))
        UserSettings = wizardSettings
        ConnectionString = dbConnectionString
        ExistingCities = cities
        ExistingSubdivisions = subdivisions
        ' Starts True so that a document without a mapped or populated customer is not rejected
        ' for its customer; only _ValidateMappedCustomer and ParseFieldValues lower it, and only
        ' after a non-blank customer value fails to match.
        HasValidCustomer = True
        HasMappedCustomerPopulated = False
        ' These flags are fixed from the mapping at construction. SingleOrDefault throws if one
        ' MelriBex field is mapped twice.
        AreLegalFieldsMapped = UserSettings.MappedFieldSettings.MappedFields.Any(Function(mf) mf.MappedMelriBexField IsNot Nothing AndAlso mf.MappedMelriBexField.TableName.Equals("legals", StringComparison.OrdinalIgnoreCase))
        ArePartyFieldsMapped = UserSettings.MappedFieldSettings.MappedFields.Any(Function(mf) mf.MappedMelriBexField IsNot Nothing AndAlso mf.MappedMelriBexField.TableName.Equals("parties", StringComparison.OrdinalIgnoreCase))
        AreBirthAndDeathFieldsMapped = UserSettings.MappedFieldSettings.MappedFields.Any(Function(mf) mf.MappedMelriBexField IsNot Nothing AndAlso mf.MappedMelriBexField.TableName.Equals("birthanddeath", StringComparison.OrdinalIgnoreCase))
        ' Only whether these mappings exist is kept. For the customer, the column index is looked
        ' up again in _SetMappedCustomerName and ParseFieldValues when the value is read.
        Dim instrumentNameField = UserSettings.MappedFieldSettings.MappedFields.Where(Function(mf) mf.MappedMelriBexField IsNot Nothing AndAlso mf.MappedMelriBexField?.Field = DataIntegrationWizardMelriBexFields.InstrumentName).SingleOrDefault
        Dim instrumentCodeField = UserSettings.MappedFieldSettings.MappedFields.Where(Function(mf) mf.MappedMelriBexField IsNot Nothing AndAlso mf.MappedMelriBexField?.Field = DataIntegrationWizardMelriBexFields.InstrumentCode).SingleOrDefault
        IsInstrumentNameFieldMapped = instrumentNameField IsNot Nothing
        IsInstrumentCodeFieldMapped = instrumentCodeField IsNot Nothing
        Dim customerNameField = UserSettings.MappedFieldSettings.MappedFields.Where(Function(mf) mf.MappedMelriBexField IsNot Nothing AndAlso mf.MappedMelriBexField?.Field = DataIntegrationWizardMelriBexFields.CustomerName).SingleOrDefault
        IsCustomerNameFieldMapped = customerNameField IsNot Nothing

        ' Built with the _ConnectionString backing field, which the ConnectionString assignment
        ' above has already set, so the option lookups use the same database as the services
        ' created below.
        Dim us As New UtilitiesService(_ConnectionString)
        ' The option names say max while the fields say minimum. The values become PadLeft widths
        ' in _PreProcessField, so they act as the minimum digit count of township and range
        ' values.
        Dim minimumTownshipDigits = us.GetOption(New OptionCriteria("max_twp_digits"))
        Dim minimumRangeDigits = us.GetOption(New OptionCriteria("max_rge_digits"))
        _ResourcePath = us.GetOption(New OptionCriteria("resource_path")).TrimEnd("\"c)
        ' A missing or non-numeric option gives 0, which turns padding off. A numeric option goes
        ' through CInt, which rounds: "3" gives 3 and "2.5" gives 2 under banker's rounding.
        _MinimumTownshipDigits = If(IsNumeric(minimumTownshipDigits), CInt(minimumTownshipDigits), 0)
        _MinimumRangeDigits = If(IsNumeric(minimumRangeDigits), CInt(minimumRangeDigits), 0)

        ' DocumentEntity collects the document-level columns from every line; its DocumentId is
        ' only filled once _CheckIfDocumentExistsInMelriBex finds an existing document.
        DocumentEntity = New DocumentEntity() With {
            .DocumentNumber = documentNumberFromLine,
            .DepartmentId = UserSettings.SharedSettingsPage1.DepartmentId
        }
        DocumentNumber = documentNumberFromLine

        ' One instance of each of these services serves the whole document, while the customer
        ' lookup and the existence checks create their own short-lived services.
        _documentService = New DocumentService(ConnectionString)
        _instrumentService = New InstrumentService(ConnectionString)
        _legalsService = New LegalsService(ConnectionString)
    End Sub

#Region "Properties"
    Public Property BirthAndDeath As BirthAndDeath
    Public Property DocumentEntity As DocumentEntity
    ''' <summary>
    ''' Grantors and grantees appended by _PostProcessObjects, at most one of each per line. Every
    ''' entry is passed to the save, and _PostProcessNewEntities renumbers their sort orders first.
    ''' </summary>
    Public Property Parties As List(Of DataIntegrationWizardParty) = New List(Of DataIntegrationWizardParty)
    Public Property Instrument As DataIntegrationWizardInstrument
    Public Property RelatedDocument As DataIntegrationWizardRelatedDocument
    Public Property PT55Record As DataIntegrationWizardPT55
    ''' <summary>
    ''' Legals appended per line by _PostProcessObjects; only those with ShouldCreate set reach the
    ''' save.
    ''' </summary>
    Public Property Legals As List(Of DataIntegrationWizardLegal) = New List(Of DataIntegrationWizardLegal)
    ''' <summary>
    ''' Set by ParseFieldValues on the first line and by _CheckIfDocumentExistsInMelriBex; in update
    ''' mode that check runs again on every line.
    ''' </summary>
    Public Property ExistsInMelriBex As Boolean
    Public Property HasValidCustomer As Boolean
    ''' <summary>
    ''' Becomes True once a non-blank customer value has been read from the first line, whether or
    ''' not it matched a customer.
    ''' </summary>
    Public Property HasMappedCustomerPopulated As Boolean
    Public Property MappedCustomerName As String
    ''' <summary>
    ''' The four lists below are filled only by AnalyzeFieldValues and its helpers. Each entry
    ''' carries the MelriBex field, the line number and the raw value, so findings can be reported
    ''' per line.
    ''' </summary>
    Public Property FieldsThatExceedMaxLength As List(Of DataIntegrationWizardFieldThatExceedsMaxLength) =
            New List(Of DataIntegrationWizardFieldThatExceedsMaxLength)
    Public Property FieldsWithValueOutOfRange As List(Of DataIntegrationWizardValueOutOfRangeFields) =
            New List(Of DataIntegrationWizardValueOutOfRangeFields)
    Public Property FieldsWithInvalidDataTypes As List(Of DataIntegrationWizardFieldWithInvalidDataType) =
            New List(Of DataIntegrationWizardFieldWithInvalidDataType)
    Public Property FieldsContainingFutureDates As List(Of DataIntegrationWizardFutureDateField) =
            New List(Of DataIntegrationWizardFutureDateField)
    ''' <summary>
    ''' Both flags start True. The Validate methods only ever lower their own flag, ParseFieldValues
    ''' recomputes them on the first line, and SaveToDatabase finally sets ShouldCreate from whether
    ''' the save returned an error.
    ''' </summary>
    Public Property ShouldCreate As Boolean = True
    Public Property ShouldUpdate As Boolean = True
    ''' <summary>
    ''' Error text returned by DocumentService; empty or whitespace means the save succeeded.
    ''' </summary>
    Public Property SaveError As String
    ''' <summary>
    ''' Full exception text from a failed ParseFieldValues call, with the line number added to the
    ''' exception's Data.
    ''' </summary>
    Public Property ProcessingError As String
    Public Property AreBirthAndDeathFieldsMapped As Boolean
    Public Property ConnectionString As String
    Public Property DocumentNumber As String
    ''' <summary>
    ''' Assessor numbers already attached to DocumentEntity, so _ValidateAssessorNumberField can
    ''' skip values that ParseFieldValues has already added.
    ''' </summary>
    Public Property AssessorNumbers As List(Of String) = New List(Of String)
    ''' <summary>
    ''' These mapping flags are set in the constructor and not changed by any other member.
    ''' </summary>
    Private Property AreLegalFieldsMapped As Boolean
    Private Property ArePartyFieldsMapped As Boolean
    Private Property UserSettings As DataIntegrationWizardSettings
    Private Property ExistingSubdivisions As List(Of SubdivisionEditItem)
    Private Property ExistingCities As List(Of CityEntity)
    Private Property IsInstrumentNameFieldMapped As Boolean
    Private Property IsInstrumentCodeFieldMapped As Boolean
    Private Property IsCustomerNameFieldMapped As Boolean
    Private ReadOnly Property ResourcePath As String
        Get
            Return _ResourcePath
        End Get
    End Property
    ''' <summary>
    ''' MinimumRangeDigits and MinimumTownshipDigits only expose the values set once in the
    ''' constructor. _PreProcessField reads both these properties and their backing fields.
    ''' </summary>
    Private ReadOnly Property MinimumRangeDigits As Integer
        Get
            Return _MinimumRangeDigits
        End Get
    End Property
    Private ReadOnly Property MinimumTownshipDigits As Integer
        Get
            Return _MinimumTownshipDigits
        End Get
    End Property
#End Region

#Region "Object Global Variables"
    ''' <summary>
    ''' Document service
    ''' </summary>
    Private ReadOnly _documentService As DocumentService
    ''' <summary>
    ''' Instrument service
    ''' </summary>
    Private ReadOnly _instrumentService As InstrumentService
    ''' <summary>
    ''' Legals service
    ''' </summary>
    Private ReadOnly _legalsService As LegalsService
    ''' <summary>
    ''' New Grantor made from name(s) in the line (if party mapped and populated)
    ''' </summary>
    Private _newGrantor As DataIntegrationWizardParty
    ''' <summary>
    ''' New Grantee made from name(s) in the line (if party mapped and populated)
    ''' </summary>
    Private _newGrantee As DataIntegrationWizardParty
    ''' <summary>
    ''' legal to work with
    ''' </summary>
    Private _newLegal As DataIntegrationWizardLegal
    ''' <summary>
    ''' Doc instrument
    ''' </summary>
    Private _newDocInstrument As DocumentInstrumentEntity
    ''' <summary>
    ''' New Assessor Number
    ''' </summary>
    Private _newAssessorNumberEntity As AssessorNumberEntity
    ''' <summary>
    ''' False until the first Validate call for this document returns, and only the two Validate
    ''' methods set it. ParseFieldValues, _ProcessEntity, _PreProcessField and _PostProcessObjects
    ''' read it to run first-line-only work. For that reason ParseFieldValues must run on a line
    ''' before that line's Validate call.
    ''' </summary>
    Private _line1Processed As Boolean
    ''' <summary>
    ''' _ResourcePath and the two digit counts are written only in the constructor.
    ''' </summary>
    Private _ResourcePath As String
    Private _MinimumRangeDigits As Integer
    Private _MinimumTownshipDigits As Integer
#End Region

#Region "Public Methods"
    ''' <summary>
    ''' Checks one line's raw values against the MelriBex column types without changing any entity;
    ''' findings go into the four problem lists. The type is matched by text: "varchar" also matches
    ''' "nvarchar"; "int" must match exactly, so "bigint" and "smallint" are not checked; any type
    ''' containing "date" goes to the date check. Blank values are not checked.
    ''' </summary>
    Public Sub AnalyzeFieldValues(lineParts As String(), lineNumber As Integer)
        ' Fields with no MelriBex mapping, or the empty placeholder (None), are skipped.
        For Each mappedField In UserSettings.MappedFieldSettings.MappedFields.Where(Function(item) item.MappedMelriBexField IsNot Nothing AndAlso item.MappedMelriBexField.Field <> DataIntegrationWizardMelriBexFields.None)
            ' FieldIndex must lie within lineParts; a line with too few columns throws
            ' IndexOutOfRangeException here, and this method does not catch it.
            Dim fieldValue = lineParts(mappedField.FieldIndex).Trim
            If Not String.IsNullOrWhiteSpace(fieldValue) AndAlso mappedField.MappedMelriBexField?.DataType IsNot Nothing Then
                ' A varchar field whose MaxLength is not numeric, such as "max", matches none of
                ' the branches below and is not checked.
                If mappedField.MappedMelriBexField.DataType.ToLower().Contains("varchar") AndAlso IsNumeric(mappedField.MappedMelriBexField.MaxLength) Then
                    ' The default notes from the first settings page are applied the same way
                    ' _PreProcessField applies them, so the length check sees the notes value that
                    ' would be saved.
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
    ''' Runs in create mode for each line of the document and only narrows ShouldCreate. The
    ''' existence, instrument and customer checks look only at the first line. The birth/death,
    ''' related document, legal, assessor, grantor, grantee and PT55 checks run on every line while
    ''' ShouldCreate stays True. They validate holders that ParseFieldValues built for the same
    ''' line, so that call comes first.
    ''' </summary>
    Public Sub ValidateFieldValuesForCreate(lineParts As String(), lineNumber As Integer, ByRef alreadyProcessedDocuments As List(Of String))
        If ShouldCreate Then
            'If using CREATE NEW mode... determine whether document already exists
            '(on its first line only: a later line may find the document that this run saved)
            '--------------------------------------------------------------------------------------
            If Not _line1Processed Then _CheckIfDocumentExistsInMelriBex()

            'If document exists, record down to skip when saving at the end
            '--------------------------------------------------------------------------------------
            ShouldCreate = Not ExistsInMelriBex

            'Get the INSTRUMENT mapped field and if it is mapped, validate & verify the 
            'instrument
            '------------------------------------------------------------------------------------
            Dim instrumentField = UserSettings.MappedFieldSettings.MappedFields.Where(Function(mf) mf.MappedMelriBexField IsNot Nothing AndAlso mf.MappedMelriBexField?.Field = DataIntegrationWizardMelriBexFields.PT55).SingleOrDefault '<-- PT55 indicator field
            ' Despite its name, instrumentField above is the PT55 indicator mapping; it is handed
            ' to the grantor, grantee and PT55 checks. The instrument itself is resolved once per
            ' document, and an instrument that ParseFieldValues already built on the first line is
            ' reused.
            If (IsInstrumentNameFieldMapped OrElse IsInstrumentCodeFieldMapped) AndAlso Not _line1Processed Then
                If Instrument Is Nothing Then
                    _CreateAndValidateInstrument(lineNumber, lineParts) 'Get the instrument from the line
                End If

                'If option is ADD INVALID INSTRUMENT, do not process the document
                '------------------------------------------------------------------------------------
                If Instrument.IsMappedInstrumentMissing AndAlso UserSettings.SharedSettingsPage2.InvalidMappedInstrumentOption = DataIntegrationWizardInvalidInstrumentOptions.AddAndLog Then
                    ' There are three outcomes. With AddAndLog, a missing instrument stops
                    ' creation. With SkipDocumentAndLog, a missing or unknown instrument makes
                    ' ShouldCreate follow Instrument.ShouldCreate. With any other option, such as
                    ' UseDefaultAndLog, ShouldCreate is left unchanged here.
                    ShouldCreate = False
                ElseIf UserSettings.SharedSettingsPage2.InvalidMappedInstrumentOption = DataIntegrationWizardInvalidInstrumentOptions.SkipDocumentAndLog Then
                    If ShouldCreate AndAlso (Instrument.IsMappedInstrumentMissing OrElse Not Instrument.MappedInstrumentExistsInMelriBex) Then
                        ShouldCreate = Instrument.ShouldCreate 'If not, do not process the doc further
                    End If
                End If
            End If

            If ShouldCreate Then
                'If document does not exist, check if there is a mapped customer value and if so, validate it
                '------------------------------------------------------------------------------------
                If IsCustomerNameFieldMapped AndAlso Not _line1Processed Then
                    ' The customer is read and looked up on the first line only. A blank value
                    ' leaves HasValidCustomer True, so a document without a customer is still
                    ' created.
                    _SetMappedCustomerName(lineParts)

                    If Not String.IsNullOrWhiteSpace(MappedCustomerName) Then
                        Dim customerId As Integer?
                        ' customerId is filled ByRef, and the returned service is reused so that
                        ' the follow-up GetCustomer call runs on the same CustomerService.
                        Dim customerSvc = _ValidateMappedCustomer(customerId)

                        If HasValidCustomer = False Then
                            ShouldCreate = False
                        Else
                            ' Reached only for a valid customer; copies the customer's selection
                            ' name onto DocumentEntity.ReturnToSelectionName.
                            _SetCustomerReturnToSelectionName(customerId, customerSvc)
                        End If
                    End If
                End If


                If ShouldCreate Then
                    'Process any Birth/Death Data
                    '--------------------------------------------------------------------------------------
                    If AreBirthAndDeathFieldsMapped AndAlso _DoesLineContainBirthAndDeath(lineParts) Then
                        ' Birth/death data is checked only when the line has a non-blank
                        ' birthanddeath column. One BirthAndDeath object serves all lines, and its
                        ' IsValid after this line decides ShouldCreate, so one invalid line stops
                        ' creation of the whole document.
                        If BirthAndDeath Is Nothing Then BirthAndDeath = New BirthAndDeath(UserSettings)
                        _BirthAndDeath.ValidateFieldValues(lineParts, lineNumber)
                        ShouldCreate = _BirthAndDeath.IsValid
                    End If

                    'Validate Related Document if it exists
                    '--------------------------------------------------------------------------------------
                    _ValidateRelatedDocument(lineParts, alreadyProcessedDocuments)

                    'Validate Legal Data if we have a value
                    '--------------------------------------------------------------------------------------
                    _ValidateLegal(lineParts)

                    'Validate Assessor Number Field if we have a value
                    '--------------------------------------------------------------------------------------
                    _ValidateAssessorNumberField(lineParts)

                    'Validate GRANTOR Field if mapped
                    '--------------------------------------------------------------------------------------
                    _ValidateGrantor(lineNumber, lineParts, instrumentField)

                    'Validate GRANTEE Field if mapped
                    '--------------------------------------------------------------------------------------
                    _ValidateGrantee(lineNumber, lineParts, instrumentField)

                    'Validate any PT55 data
                    '--------------------------------------------------------------------------------------
                    _ValidatePT55Record(lineNumber, lineParts, instrumentField)
                End If
            End If
        End If
        ' Set even when ShouldCreate is False, so every later line of this document is treated as
        ' a follow-up line.
        _line1Processed = True
    End Sub
    ''' <summary>
    ''' Update-mode counterpart of ValidateFieldValuesForCreate, with the same order of checks,
    ''' narrowing ShouldUpdate. There are two differences: the existence check runs on every line,
    ''' and under SkipDocumentAndLog a missing or unknown instrument sets ShouldUpdate to False
    ''' outright instead of following Instrument.ShouldCreate.
    ''' </summary>
    Public Sub ValidateFieldValuesForUpdate(lineParts As String(), lineNumber As Integer, ByRef alreadyProcessedDocuments As List(Of String))
        If ShouldUpdate Then
            'If using UPDATE mode... determine whether document exists
            '--------------------------------------------------------------------------------------
            _CheckIfDocumentExistsInMelriBex()

            'If document does not exist, record down to skip when saving at the end
            '--------------------------------------------------------------------------------------
            ShouldUpdate = ExistsInMelriBex

            'Get the INSTRUMENT mapped field and if it is mapped, validate & verify the
            'instrument
            '------------------------------------------------------------------------------------
            Dim instrumentField = UserSettings.MappedFieldSettings.MappedFields.Where(Function(mf) mf.MappedMelriBexField IsNot Nothing AndAlso mf.MappedMelriBexField?.Field = DataIntegrationWizardMelriBexFields.PT55).SingleOrDefault '<-- PT55 indicator field
            If (IsInstrumentNameFieldMapped OrElse IsInstrumentCodeFieldMapped) AndAlso Not _line1Processed Then
                If Instrument Is Nothing Then
                    _CreateAndValidateInstrument(lineNumber, lineParts) 'Get the instrument from the line
                End If

                'If option is ADD INVALID INSTRUMENT, do not process the document
                '------------------------------------------------------------------------------------
                If Instrument.IsMappedInstrumentMissing AndAlso UserSettings.SharedSettingsPage2.InvalidMappedInstrumentOption = DataIntegrationWizardInvalidInstrumentOptions.AddAndLog Then
                    ShouldUpdate = False
                ElseIf UserSettings.SharedSettingsPage2.InvalidMappedInstrumentOption = DataIntegrationWizardInvalidInstrumentOptions.SkipDocumentAndLog Then
                    If ShouldUpdate AndAlso (Instrument.IsMappedInstrumentMissing OrElse Not Instrument.MappedInstrumentExistsInMelriBex) Then
                        ShouldUpdate = False 'If not, do not process the doc further
                    End If
                End If
            End If

            If ShouldUpdate Then
                ' As in create mode, a blank customer value changes nothing, while a value that
                ' matches no customer stops the update.
                If IsCustomerNameFieldMapped AndAlso Not _line1Processed Then
                    _SetMappedCustomerName(lineParts)

                    If Not String.IsNullOrWhiteSpace(MappedCustomerName) Then
                        Dim customerId As Integer?
                        Dim customerSvc = _ValidateMappedCustomer(customerId)

                        If HasValidCustomer = False Then
                            ShouldUpdate = False
                        Else
                            _SetCustomerReturnToSelectionName(customerId, customerSvc)
                        End If
                    End If
                End If

                If ShouldUpdate Then
                    'Process any Birth/Death Date
                    '--------------------------------------------------------------------------------------
                    If AreBirthAndDeathFieldsMapped AndAlso _DoesLineContainBirthAndDeath(lineParts) Then
                        If BirthAndDeath Is Nothing Then BirthAndDeath = New BirthAndDeath(UserSettings)
                        _BirthAndDeath.ValidateFieldValues(lineParts, lineNumber)
                        ' As in create mode, one invalid birth/death line stops the update of the
                        ' whole document.
                        ShouldUpdate = _BirthAndDeath.IsValid
                    End If

                    'Validate Related Document if it exists
                    '--------------------------------------------------------------------------------------
                    _ValidateRelatedDocument(lineParts, alreadyProcessedDocuments)

                    'Validate Legal Data if we have a value
                    '--------------------------------------------------------------------------------------
                    _ValidateLegal(lineParts)

                    'Validate Assessor Number Field if we have a value
                    '--------------------------------------------------------------------------------------
                    _ValidateAssessorNumberField(lineParts)

                    'Validate GRANTOR Field if mapped
                    '--------------------------------------------------------------------------------------
                    _ValidateGrantor(lineNumber, lineParts, instrumentField)

                    'Validate GRANTEE Field if mapped
                    '--------------------------------------------------------------------------------------
                    _ValidateGrantee(lineNumber, lineParts, instrumentField)

                    'Validate any PT55 data
                    '--------------------------------------------------------------------------------------
                    _ValidatePT55Record(lineNumber, lineParts, instrumentField)
                End If
            End If
        End If
        ' Marks the first line as done for the following lines of this document, whatever
        ' ShouldUpdate now holds.
        _line1Processed = True
    End Sub

    ''' <summary>
    ''' Releases the child objects once the document is finished. It sets DocumentEntity to Nothing,
    ''' which SaveToDatabase and its post-processing read, so it must run after the save.
    ''' </summary>
    Public Sub CleanUp()
        If BirthAndDeath IsNot Nothing Then BirthAndDeath.CleanUp()
        DocumentEntity = Nothing
        If Parties.Any Then
            For Each party In Parties
                party.CleanUp()
            Next
        End If
        If Instrument IsNot Nothing Then Instrument.CleanUp()
        If RelatedDocument IsNot Nothing Then RelatedDocument.CleanUp()
        If PT55Record IsNot Nothing Then PT55Record.CleanUp()
        If Legals.Any Then
            For Each legal In Legals
                legal.CleanUp()
            Next
        End If
        ConnectionString = String.Empty
    End Sub
    ''' <summary>
    ''' Converts one row into entities. The per-row holders are cleared first, so each row adds at
    ''' most one grantor, one grantee, one legal, one instrument and one assessor number. Values
    ''' from earlier rows stay in Parties, Legals and DocumentEntity.
    ''' </summary>
    Public Sub ParseFieldValues(lineParts As String(), lineNumber As Integer, isValidating As Boolean)
        ' The previous row's holders were already appended to Parties, Legals and DocumentEntity
        ' by _PostProcessObjects where its checks allowed. Clearing them here keeps one row's
        ' values out of the next.
        _newGrantor = Nothing
        _newGrantee = Nothing
        _newDocInstrument = Nothing
        _newLegal = Nothing
        _newAssessorNumberEntity = Nothing
        ' In a run that uses only one mode, the other flag keeps its starting True unless a branch
        ' below lowers both flags. This test can therefore pass even after the mode's own flag has
        ' gone False.
        If ShouldCreate OrElse ShouldUpdate Then
            If Not _line1Processed Then
                'If using CREATE NEW mode... determine whether document already exists
                '--------------------------------------------------------------------------------------
                Dim docService As New DocumentService(ConnectionString)
                ' DoesDocumentExist only yields the flag; DocumentEntity.DocumentId is filled by
                ' _CheckIfDocumentExistsInMelriBex in the Validate methods.
                ExistsInMelriBex = docService.DoesDocumentExist(DocumentNumber, UserSettings.SharedSettingsPage1.DepartmentId)

                'If document exists, record down to skip when saving at the end
                '--------------------------------------------------------------------------------------
                If UserSettings.Step2Choice = DataIntegrationWizardStep2Choice.CreateNew Then
                    ' Only the flag of the chosen Step2Choice is changed; in any other mode, such
                    ' as Analysis, neither flag is touched here.
                    ShouldCreate = Not ExistsInMelriBex

                    'Otherwise... if using UPDATE mode... determine whether document exists
                    '--------------------------------------------------------------------------------------
                ElseIf UserSettings.Step2Choice = DataIntegrationWizardStep2Choice.UpdateIndexingOnExisting Then
                    ShouldUpdate = ExistsInMelriBex
                End If
            End If

            ' On the first line the instrument is rebuilt from the line, replacing any earlier
            ' one, whereas the Validate methods only build it while it is still Nothing.
            If Not _line1Processed AndAlso (IsInstrumentNameFieldMapped OrElse IsInstrumentCodeFieldMapped) Then
                'Get the mapped instrument field and if it is mapped...
                '---------------
                'Validate & verify the instrument
                '------------------------------------------------------------------------------------
                Instrument = New DataIntegrationWizardInstrument(UserSettings, ConnectionString, lineNumber)
                Instrument.ValidateFieldValues(lineParts)

                'If option is ADD INVALID INSTRUMENT, do not process the document
                '------------------------------------------------------------------------------------
                If Instrument.IsMappedInstrumentMissing AndAlso UserSettings.SharedSettingsPage2.InvalidMappedInstrumentOption = DataIntegrationWizardInvalidInstrumentOptions.AddAndLog Then
                    ShouldCreate = False
                    ShouldUpdate = False
                ElseIf UserSettings.SharedSettingsPage2.InvalidMappedInstrumentOption = DataIntegrationWizardInvalidInstrumentOptions.SkipDocumentAndLog Then
                    If (ShouldCreate OrElse ShouldUpdate) AndAlso (Instrument.IsMappedInstrumentMissing OrElse Not Instrument.MappedInstrumentExistsInMelriBex) Then
                        ShouldCreate = Instrument.ShouldCreate
                        ShouldUpdate = False
                    End If
                End If
            End If

            ' Repeats the customer lookup of the Validate methods without setting
            ' ReturnToSelectionName. The raw column is used untrimmed, and a customer id of
            ' Nothing, or one not above zero, stops both create and update.
            If Not _line1Processed AndAlso IsCustomerNameFieldMapped Then
                Dim customerField = UserSettings.MappedFieldSettings.MappedFields.Where(Function(mf) mf.MappedMelriBexField IsNot Nothing AndAlso mf.MappedMelriBexField?.Field = DataIntegrationWizardMelriBexFields.CustomerName).SingleOrDefault

                'Field is mapped - so set type & value of the mapped customer from the line
                '===================================================================================
                MappedCustomerName = lineParts(customerField.FieldIndex)
                If Not String.IsNullOrWhiteSpace(MappedCustomerName) Then
                    HasMappedCustomerPopulated = True
                    Dim customerSvc = New CustomerService(ConnectionString)
                    Dim customerId = customerSvc.GetCustomerIdBySelectionNameOrName(_MappedCustomerName)

                    'Determine whether valid customer found
                    '-----------------------------------------------------------------
                    HasValidCustomer = customerId.HasValue AndAlso customerId.Value > 0

                    If HasValidCustomer = False Then
                        ShouldCreate = False
                        ShouldUpdate = False
                    End If
                End If
            End If

            ' CleanUp sets DocumentEntity to Nothing; since the mapping below writes into it, the
            ' mapping is skipped in that case.
            If (ShouldCreate OrElse ShouldUpdate) AndAlso DocumentEntity IsNot Nothing Then
                Try
                    ' Unlike AnalyzeFieldValues, this loop also skips mappings without a
                    ' FieldName. Fields are handled in MappedFields order, and holders are created
                    ' as fields are visited. A field handled by _ProcessNonStandardField, such as
                    ' SortOrder, therefore only reaches holders made by fields earlier in the
                    ' list.
                    For Each item In UserSettings.MappedFieldSettings.MappedFields.Where(Function(mf As DataIntegrationWizardMappedField) Not String.IsNullOrWhiteSpace(mf.FieldName) AndAlso mf.MappedMelriBexField IsNot Nothing AndAlso mf.MappedMelriBexField?.Field <> DataIntegrationWizardMelriBexFields.None)
                        Dim fieldValue = lineParts(item.FieldIndex).Trim
                        ' The trimmed value is normalised first (truncation, padding, defaults),
                        ' and only then is its target type chosen.
                        Dim preProcessedValue As String = _PreProcessField(item, fieldValue)

                        Dim objectType As Type = _GetObjectType(item)

                        ' A known table name yields an entity type and goes through
                        ' _ProcessEntity; any other table falls to _ProcessNonStandardField.
                        If objectType IsNot Nothing Then
                            _ProcessEntity(item, objectType, preProcessedValue, lineNumber, lineParts, isValidating)
                        Else
                            ' Handle non-standard mapped fields, such as PT55 indicators, etc.
                            _ProcessNonStandardField(item, preProcessedValue, lineParts, lineNumber)
                        End If
                    Next
                    ' Runs once per line after all fields, moving this line's holders into the
                    ' document's collections.
                    _PostProcessObjects(lineParts, lineNumber)
                Catch ex As Exception
                    ' Any exception from this line's fields, including index and overflow errors,
                    ' stops both create and update for the whole document; the text is kept in
                    ' ProcessingError.
                    ex.Data.Add("Line Number", lineNumber)
                    ProcessingError = ex.ToString
                    ShouldCreate = False
                    ShouldUpdate = False
                End Try

            End If
        End If
    End Sub
    ''' <summary>
    ''' Runs the final defaults and renumbering, then sends the document and its gathered children
    ''' to DocumentService in one call. Legals without ShouldCreate, a PT55 record without
    ''' ShouldCreate, invalid birth/death data and an invalid related document are left out, while
    ''' every party is sent. _PostProcessNewEntities encrypts the SSN in place, so a second call
    ''' would work on the encrypted value.
    ''' </summary>
    Public Sub SaveToDatabase()
        If (ShouldCreate OrElse ShouldUpdate) Then
            _PostProcessNewEntities()

            Dim partiesToSave = New List(Of PartyWithAddressAndPt55Party)
            ' A legal's ShouldCreate is set by _SetEntityProperties once any legals field on its
            ' line is non-blank.
            Dim legalsToSave = Me.Legals.Where(Function(l) l.ShouldCreate).Select(Function(l) l.LegalEntity).ToList
            Dim pt55 = If(PT55Record IsNot Nothing AndAlso PT55Record.ShouldCreate AndAlso PT55Record.PT55Entity IsNot Nothing, PT55Record.PT55Entity, Nothing)
            Dim birthAndDeathToSave = If(BirthAndDeath IsNot Nothing AndAlso BirthAndDeath.IsValid AndAlso BirthAndDeath.BirthAndDeathEntity IsNot Nothing, BirthAndDeath.BirthAndDeathEntity, Nothing)
            ' Each party is sent with its address and PT55 name entity, whichever of these exist.
            For Each party In Me.Parties
                partiesToSave.Add(New PartyWithAddressAndPt55Party() With {
                            .Party = party.Party,
                            .PartyAddress = party.PartyAddress,
                            .PT55PartyNameEntity = party.Pt55Party
                        })
            Next
            ' Clearing the entity of an invalid related document makes the next line pass Nothing,
            ' while the RelatedDocument wrapper itself stays.
            If RelatedDocument IsNot Nothing AndAlso Not RelatedDocument.IsValid Then RelatedDocument.RelatedDocumentEntity = Nothing
            Dim relatedDocumentToSave = If(RelatedDocument IsNot Nothing, RelatedDocument.RelatedDocumentEntity, Nothing)
            ' RemoveChildRecords from the first settings page is passed through to the service;
            ' the returned text is the error, if any.
            SaveError = _documentService.SaveDataIntegrationWizardDocument(DocumentEntity, partiesToSave, legalsToSave, relatedDocumentToSave, pt55, birthAndDeathToSave, UserSettings.SharedSettingsPage1.RemoveChildRecords)
            ' ShouldCreate now means the save succeeded, in update mode as well; ShouldUpdate is
            ' not touched.
            ShouldCreate = String.IsNullOrWhiteSpace(SaveError)
        End If
    End Sub
#End Region

#Region "Private Methods"
    ''' <summary>
    ''' Handles mapped fields whose table name has no entity type. Select Case True takes the first
    ''' case whose condition holds, so each field hits at most one branch, and a blank value (or a
    ''' non-numeric one for SortOrder) changes nothing. Each branch writes onto holders that already
    ''' exist for this line.
    ''' </summary>
    Private Sub _ProcessNonStandardField(mappedField As DataIntegrationWizardMappedField, fieldValue As String, lineParts As String(), lineNumber As Integer)

        Select Case True
            ' The number goes to every holder present on this line. CInt rounds, so "2.5" gives 2
            ' and "3.5" gives 4, and a value beyond the Integer range throws OverflowException,
            ' which ParseFieldValues catches.
            Case IsNumeric(fieldValue) AndAlso mappedField.MappedMelriBexField.Field = DataIntegrationWizardMelriBexFields.SortOrder
                If _newGrantor IsNot Nothing AndAlso _newGrantor.Party IsNot Nothing Then
                    _newGrantor.Party.SortOrder = CInt(fieldValue)
                End If
                If _newGrantee IsNot Nothing AndAlso _newGrantee.Party IsNot Nothing Then
                    _newGrantee.Party.SortOrder = CInt(fieldValue)
                End If
                If _newLegal IsNot Nothing AndAlso _newLegal.LegalEntity IsNot Nothing Then
                    _newLegal.LegalEntity.SortOrder = CInt(fieldValue)
                End If
                If _newAssessorNumberEntity IsNot Nothing Then
                    _newAssessorNumberEntity.Sort = CInt(fieldValue)
                End If

            ' Quarter and sixteenth sections are kept on the legal wrapper, not on its
            ' LegalEntity, and are not stored when no legal holder exists yet on this line.
            Case Not String.IsNullOrWhiteSpace(fieldValue) AndAlso mappedField.MappedMelriBexField.Field = DataIntegrationWizardMelriBexFields.QuarterSection
                If _newLegal IsNot Nothing Then
                    _newLegal.QuarterSection = fieldValue
                End If

            Case Not String.IsNullOrWhiteSpace(fieldValue) AndAlso mappedField.MappedMelriBexField.Field = DataIntegrationWizardMelriBexFields.SixteenthSection
                If _newLegal IsNot Nothing Then
                    _newLegal.SixteenthSection = fieldValue
                End If

                'Get the PT55 code indicator and if mapped, set the PT55 record accordingly
                '-------------------------------------------------------------------------------
            Case Not String.IsNullOrWhiteSpace(fieldValue) AndAlso mappedField.MappedMelriBexField.Field = DataIntegrationWizardMelriBexFields.PT55
                ' The lookup finds this same mapping again, because mappedField is the PT55 field.
                ' Here any parseable indicator, true or false, builds and validates the record,
                ' whereas _ValidatePT55Record also requires the parsed value to be True.
                Dim pt55IndicatorField = UserSettings.MappedFieldSettings.MappedFields.Where(Function(mf) mf.MappedMelriBexField IsNot Nothing AndAlso mf.MappedMelriBexField.Field = DataIntegrationWizardMelriBexFields.PT55).SingleOrDefault
                Dim pt55Indicator As Boolean
                If pt55IndicatorField IsNot Nothing Then
                    If lineParts(pt55IndicatorField.FieldIndex).TryParseBoolean(pt55Indicator) Then

                        'Process and validate any PT55 data
                        '--------------------------------------------------------------------------------------
                        If PT55Record Is Nothing Then
                            ' The instrument name is read from Instrument.InstrumentEntity, so
                            ' Instrument must already exist. Without an instrument mapping it is
                            ' Nothing, and the resulting exception is caught by ParseFieldValues.
                            PT55Record = New DataIntegrationWizardPT55(UserSettings, lineNumber, ConnectionString, Instrument.InstrumentEntity.Name, DocumentEntity.DocumentNumber)
                        Else
                            ' An existing record is reused across lines, and only its context is
                            ' refreshed so that it carries the current line number, settings and
                            ' document number.
                            PT55Record.UserSettings = UserSettings
                            PT55Record.LineNumber = lineNumber
                            PT55Record.ConnectionString = ConnectionString
                            PT55Record.InstrumentName = Instrument.InstrumentEntity.Name
                            PT55Record.DocumentNumber = DocumentEntity.DocumentNumber
                        End If


                        PT55Record.ValidatePT55Record()
                        ' Grantor and grantee PT55 names are processed only when the record passed
                        ' validation.
                        If PT55Record.ShouldCreate Then
                            _newGrantee?.ProcessPT55PartyName()
                            _newGrantor?.ProcessPT55PartyName()
                        End If
                    End If
                End If


        End Select

    End Sub
    ''' <summary>
    ''' Sorts a non-blank date value into one of three findings: outside the SqlDateTime range
    ''' (1753-01-01 to 9999-12-31), later than now, or not a date. Record time gets its own branch
    ''' because it holds only a time of day. IsDate and CDate parse according to the current
    ''' culture.
    ''' </summary>
    Private Sub _AnalyzeDateField(mappedField As DataIntegrationWizardMappedField, fieldValue As String, lineNumber As Integer)
        Try
            If mappedField.MappedMelriBexField.Field <> DataIntegrationWizardMelriBexFields.RecordTime AndAlso IsDate(fieldValue) Then
                Dim dateFieldValue As Date = CDate(fieldValue)

                ' A date can be valid for .NET yet outside the SQL Server datetime range. For
                ' example, "1/1/1700" parses but is earlier than 1753, so it is recorded as out of
                ' range.
                If dateFieldValue < SqlDateTime.MinValue.Value OrElse dateFieldValue > SqlDateTime.MaxValue.Value Then
                    FieldsWithValueOutOfRange.Add(New DataIntegrationWizardValueOutOfRangeFields() With {
                                 .MelriBexField = mappedField.MappedMelriBexField.Field,
                                 .LineNumber = lineNumber,
                                 .FieldValue = fieldValue,
                                 .MinimumAllowedValue = SqlDateTime.MinValue.ToString,
                                 .MaximumAllowedValue = SqlDateTime.MaxValue.ToString
                             })
                End If
                ' Compared with the current local date and time, so today's date without a time is
                ' not in the future, while a date and time later today is.
                If dateFieldValue > Now Then
                    FieldsContainingFutureDates.Add(New DataIntegrationWizardFutureDateField() With {
                                 .MelriBexField = mappedField.MappedMelriBexField.Field,
                                 .LineNumber = lineNumber,
                                 .FieldValue = fieldValue
                             })
                End If

            ElseIf mappedField.MappedMelriBexField.Field = DataIntegrationWizardMelriBexFields.RecordTime Then
                ' A time alone such as "14:30" is not a date, so it is appended to the minimum SQL
                ' date (giving "1/1/1753 14:30" in US culture) and the combined text is tested
                ' instead.
                Dim dateWithFieldValue As String = $"{SqlDateTime.MinValue.Value.ToShortDateString} {fieldValue}"
                If Not IsDate(dateWithFieldValue) Then
                    FieldsWithInvalidDataTypes.Add(New DataIntegrationWizardFieldWithInvalidDataType() With {
                                 .MelriBexField = mappedField.MappedMelriBexField.Field,
                                 .LineNumber = lineNumber,
                                 .FieldValue = fieldValue,
                                 .DataType = mappedField.MappedMelriBexField.DataType
                             })
                End If
            Else
                ' Any other value that IsDate rejects is recorded as an invalid type.
                FieldsWithInvalidDataTypes.Add(New DataIntegrationWizardFieldWithInvalidDataType() With {
                             .MelriBexField = mappedField.MappedMelriBexField.Field,
                             .LineNumber = lineNumber,
                             .FieldValue = fieldValue,
                             .DataType = mappedField.MappedMelriBexField.DataType
                         })
            End If
        Catch ex As Exception
            ' A conversion failure is also recorded as an invalid type instead of stopping the
            ' analysis of the line.
            FieldsWithInvalidDataTypes.Add(New DataIntegrationWizardFieldWithInvalidDataType() With {
                            .MelriBexField = mappedField.MappedMelriBexField.Field,
                            .LineNumber = lineNumber,
                            .FieldValue = fieldValue,
                            .DataType = mappedField.MappedMelriBexField.DataType
                        })
        End Try
    End Sub
    ''' <summary>
    ''' CLng parses the text. "3000000000" is recorded as out of range, "abc" throws
    ''' InvalidCastException and is recorded as an invalid type, and "12.7" is rounded to 13 and
    ''' passes without a finding.
    ''' </summary>
    Private Sub _AnalyzeIntegerField(mappedField As DataIntegrationWizardMappedField, fieldValue As String, lineNumber As Integer)
        Try
            Dim intFieldValue As Long = CLng(fieldValue)
            If intFieldValue < sql_server_min_int_value OrElse intFieldValue > sql_server_max_int_value Then
                FieldsWithValueOutOfRange.Add(New DataIntegrationWizardValueOutOfRangeFields() With {
                                 .MelriBexField = mappedField.MappedMelriBexField.Field,
                                 .LineNumber = lineNumber,
                                 .FieldValue = fieldValue,
                                 .MinimumAllowedValue = sql_server_min_int_value.ToString,
                                 .MaximumAllowedValue = sql_server_max_int_value.ToString
                             })
            End If
        Catch ex As Exception
            FieldsWithInvalidDataTypes.Add(New DataIntegrationWizardFieldWithInvalidDataType() With {
                            .MelriBexField = mappedField.MappedMelriBexField.Field,
                            .LineNumber = lineNumber,
                            .FieldValue = fieldValue,
                            .DataType = mappedField.MappedMelriBexField.DataType
                        })
        End Try
    End Sub
    ''' <summary>
    ''' Length check for varchar fields, applied to the value as _PreProcessField would build it.
    ''' For example, notes "Lien" with default notes "See deed" become "Lien", a line break and "See
    ''' deed", 14 characters in all. With MaxLength 10 they are recorded with TruncatedValue holding
    ''' the first 10.
    ''' </summary>
    Private Sub _AnalyzeStringField(mappedField As DataIntegrationWizardMappedField, fieldValue As String, defaultNotes As String, lineNumber As Integer)
        'If field is NOTES (30), only add default notes to the value on FIRST line of data
        '-------------------------------------------------------------------------------
        If mappedField.MappedMelriBexField.Field = DataIntegrationWizardMelriBexFields.DocumentNotes AndAlso Not _line1Processed AndAlso Not String.IsNullOrWhiteSpace(defaultNotes) Then
            fieldValue = $"{fieldValue}{Environment.NewLine}{defaultNotes.Trim}"
            fieldValue = fieldValue.TrimStart(Environment.NewLine)

        ElseIf mappedField.MappedMelriBexField.Field = DataIntegrationWizardMelriBexFields.DocumentNotes AndAlso _line1Processed Then
            ' Later lines contribute nothing to the document notes, so their notes values count as
            ' empty and are not flagged.
            fieldValue = String.Empty
        End If

        If fieldValue.Length > CInt(mappedField.MappedMelriBexField.MaxLength) Then
            FieldsThatExceedMaxLength.Add(New DataIntegrationWizardFieldThatExceedsMaxLength() With {
                                 .MelriBexField = mappedField.MappedMelriBexField.Field,
                                 .LineNumber = lineNumber,
                                 .FieldValue = fieldValue,
                                 .TruncatedValue = fieldValue.Substring(0, CInt(mappedField.MappedMelriBexField.MaxLength)),
                                 .MaxLength = CInt(mappedField.MappedMelriBexField.MaxLength)
                             })
        End If
    End Sub
    ''' <summary>
    ''' Builds or refreshes the PT55 record and validates it only when the indicator column parses
    ''' to True; a false or unparseable indicator leaves any existing record untouched. Like
    ''' _ProcessNonStandardField, it needs Instrument.InstrumentEntity to be set.
    ''' </summary>
    Private Sub _ValidatePT55Record(lineNumber As Integer, lineParts As String(), pt55IndicatorField As DataIntegrationWizardMappedField)
        Dim pt55Indicator As Boolean

        If pt55IndicatorField IsNot Nothing Then
            If lineParts(pt55IndicatorField.FieldIndex).TryParseBoolean(pt55Indicator) Then
                If pt55Indicator = True Then
                    If PT55Record Is Nothing Then
                        PT55Record = New DataIntegrationWizardPT55(UserSettings, lineNumber, ConnectionString, Instrument.InstrumentEntity.Name, DocumentEntity.DocumentNumber)
                    Else
                        PT55Record.UserSettings = UserSettings
                        PT55Record.LineNumber = lineNumber
                        PT55Record.ConnectionString = ConnectionString
                        PT55Record.InstrumentName = Instrument.InstrumentEntity.Name
                        PT55Record.DocumentNumber = DocumentEntity.DocumentNumber
                    End If

                    PT55Record.ValidatePT55Record()
                End If
            End If
        End If
    End Sub
    ''' <summary>
    ''' Each call appends a number that ParseFieldValues has not already added to both the entity's
    ''' list and AssessorNumbers.
    ''' </summary>
    Private Sub _ValidateAssessorNumberField(lineParts As String())

        ' Only one mapping may target AssessorNumber, or SingleOrDefault throws.
        Dim assessorNumberField = UserSettings.MappedFieldSettings.MappedFields.Where(Function(mf) mf.MappedMelriBexField IsNot Nothing AndAlso mf.MappedMelriBexField?.Field = DataIntegrationWizardMelriBexFields.AssessorNumber).SingleOrDefault '<-- Assessor Number field
        If assessorNumberField IsNot Nothing Then
            Dim assessorNumber = lineParts(assessorNumberField.FieldIndex).Trim
            ' The comparison ignores case, so "ab-12" matches "AB-12" already stored by
            ' ParseFieldValues with AllCaps on. A new number is added to both lists so that they
            ' stay in step.
            If Not String.IsNullOrWhiteSpace(assessorNumber) AndAlso Not AssessorNumbers.Contains(assessorNumber, StringComparer.OrdinalIgnoreCase) Then
                If DocumentEntity.AssessorNumbers Is Nothing Then DocumentEntity.AssessorNumbers = New List(Of AssessorNumberEntity)
                DocumentEntity.AssessorNumbers.Add(New AssessorNumberEntity() With {.AssessorNumber1 = assessorNumber})
                AssessorNumbers.Add(assessorNumber)
            End If
        End If
    End Sub
    ''' <summary>
    ''' Returns True as soon as one legals column on the line is non-blank. This filter reads
    ''' MappedMelriBexField.TableName directly, so, unlike the constructor's checks, it expects
    ''' every mapped field to have a MelriBex field.
    ''' </summary>
    Private Function _DoesLineContainLegal(lineParts As String()) As Boolean
        Dim lineContainsLegals As Boolean

        For Each mappedField In UserSettings.MappedFieldSettings.MappedFields.Where(Function(mf) mf.MappedMelriBexField.TableName.Equals("legals", StringComparison.OrdinalIgnoreCase))
            Dim fieldValue = lineParts(mappedField.FieldIndex).Trim

            If Not String.IsNullOrWhiteSpace(fieldValue) Then
                lineContainsLegals = True
                Exit For
            End If
        Next

        Return lineContainsLegals
    End Function
    ''' <summary>
    ''' Same test for birthanddeath columns, with the same expectation about MappedMelriBexField; it
    ''' lets the Validate methods skip birth/death checks on lines that carry no such data.
    ''' </summary>
    Private Function _DoesLineContainBirthAndDeath(lineParts As String()) As Boolean
        Dim lineContainsBirthAndDeathInfo As Boolean

        For Each mappedField In UserSettings.MappedFieldSettings.MappedFields.Where(Function(mf) mf.MappedMelriBexField.TableName.Equals("birthanddeath", StringComparison.OrdinalIgnoreCase))
            Dim fieldValue = lineParts(mappedField.FieldIndex).Trim

            If Not String.IsNullOrWhiteSpace(fieldValue) Then
                lineContainsBirthAndDeathInfo = True
                Exit For
            End If
        Next

        Return lineContainsBirthAndDeathInfo
    End Function
    ''' <summary>
    ''' A lookup result of Nothing, 0 or a negative id counts as no match. The customer is marked as
    ''' populated before the lookup, and the service is returned so the caller can fetch the found
    ''' customer with it.
    ''' </summary>
    Private Function _ValidateMappedCustomer(ByRef customerId As Integer?) As CustomerService
        HasMappedCustomerPopulated = True
        Dim customerSvc = New CustomerService(ConnectionString)
        customerId = customerSvc.GetCustomerIdBySelectionNameOrName(MappedCustomerName)

        'Determine whether valid customer found
        '-----------------------------------------------------------------
        HasValidCustomer = customerId.HasValue AndAlso customerId.Value > 0
        Return customerSvc
    End Function
    ''' <summary>
    ''' Validates only the legal that ParseFieldValues built for this same line; when that call made
    ''' no legal holder, there is nothing to check.
    ''' </summary>
    Private Sub _ValidateLegal(lineParts As String())
        If AreLegalFieldsMapped AndAlso _DoesLineContainLegal(lineParts) Then
            If _newLegal IsNot Nothing Then _newLegal.ValidateFieldValues(lineParts)
        End If
    End Sub
    ''' <summary>
    ''' When the related document number is mapped, RelatedDocument must already have been created
    ''' by ParseFieldValues for this document.
    ''' </summary>
    Private Sub _ValidateRelatedDocument(lineParts As String(), ByRef alreadyProcessedDocuments As List(Of String))
        Dim relatedDocField = UserSettings.MappedFieldSettings.MappedFields.Where(Function(mf) mf.MappedMelriBexField IsNot Nothing AndAlso mf.MappedMelriBexField?.Field = DataIntegrationWizardMelriBexFields.RelatedDocNumber).SingleOrDefault '<-- Related Document Number
        If relatedDocField IsNot Nothing Then _RelatedDocument.ValidateFieldValues(lineParts, alreadyProcessedDocuments)
    End Sub
    ''' <summary>
    ''' Reads the raw column without trimming. Callers test it with IsNullOrWhiteSpace, so
    ''' surrounding spaces only affect the lookup text.
    ''' </summary>
    Private Sub _SetMappedCustomerName(lineParts As String())
        Dim customerNameField = UserSettings.MappedFieldSettings.MappedFields.Where(Function(mf) mf.MappedMelriBexField IsNot Nothing AndAlso mf.MappedMelriBexField?.Field = DataIntegrationWizardMelriBexFields.CustomerName).SingleOrDefault
        MappedCustomerName = lineParts(customerNameField.FieldIndex)
    End Sub
    ''' <summary>
    ''' Replaces Instrument with one built from this line, which then validates the mapped
    ''' instrument columns.
    ''' </summary>
    Private Sub _CreateAndValidateInstrument(lineNumber As Integer, lineParts As String())
        Instrument = New DataIntegrationWizardInstrument(UserSettings, ConnectionString, lineNumber)
        Instrument.ValidateFieldValues(lineParts)
    End Sub
    ''' <summary>
    ''' An id above zero means the document exists; that id is then stored on DocumentEntity for the
    ''' save.
    ''' </summary>
    Private Sub _CheckIfDocumentExistsInMelriBex()
        Dim docService As New DocumentService(ConnectionString)
        Dim documentId = docService.GetDocumentIdByNumberAndDepartment(DocumentNumber, UserSettings.SharedSettingsPage1.DepartmentId)
        ExistsInMelriBex = documentId > 0
        If ExistsInMelriBex AndAlso DocumentEntity IsNot Nothing Then DocumentEntity.DocumentId = CInt(documentId)
    End Sub
    ''' <summary>
    ''' _newGrantee comes from ParseFieldValues for this line, which creates it from a non-blank
    ''' grantee column, and it is used here without a Nothing test. PT55 party names are processed
    ''' whenever the indicator column parses, whether true or false.
    ''' </summary>
    Private Sub _ValidateGrantee(lineNumber As Integer, lineParts As String(), pt55IndicatorField As DataIntegrationWizardMappedField)
        Dim granteeField = UserSettings.MappedFieldSettings.MappedFields.Where(Function(mf) mf.MappedMelriBexField IsNot Nothing AndAlso mf.MappedMelriBexField?.Field = DataIntegrationWizardMelriBexFields.Grantee).SingleOrDefault '<-- Grantee Field
        If granteeField IsNot Nothing Then
            Dim grantee = lineParts(granteeField.FieldIndex).Trim
            If Not String.IsNullOrWhiteSpace(grantee) Then
                _newGrantee.ValidatePartyAddress(lineParts, lineNumber)

                'Finally... process any PT55 details
                '----------------------------------------------------------------
                Dim pt55Indicator As Boolean
                If pt55IndicatorField IsNot Nothing Then
                    If lineParts(pt55IndicatorField.FieldIndex).TryParseBoolean(pt55Indicator) Then
                        _newGrantee.ProcessPT55PartyName()
                    End If
                End If
            End If
        End If
    End Sub
    ''' <summary>
    ''' Grantor counterpart of _ValidateGrantee, with the same reliance on _newGrantor having been
    ''' built by ParseFieldValues for this line.
    ''' </summary>
    Private Sub _ValidateGrantor(lineNumber As Integer, lineParts As String(), pt55IndicatorField As DataIntegrationWizardMappedField)
        Dim grantorField = UserSettings.MappedFieldSettings.MappedFields.Where(Function(mf) mf.MappedMelriBexField IsNot Nothing AndAlso mf.MappedMelriBexField?.Field = DataIntegrationWizardMelriBexFields.Grantor).SingleOrDefault '<-- Grantor Field
        If grantorField IsNot Nothing Then
            Dim grantor = lineParts(grantorField.FieldIndex).Trim
            If Not String.IsNullOrWhiteSpace(grantor) Then
                _newGrantor.ValidatePartyAddress(lineParts, lineNumber)

                'Finally... process any PT55 details
                '----------------------------------------------------------------
                Dim pt55Indicator As Boolean
                If pt55IndicatorField IsNot Nothing Then
                    If lineParts(pt55IndicatorField.FieldIndex).TryParseBoolean(pt55Indicator) Then
                        _newGrantor.ProcessPT55PartyName()
                    End If
                End If
            End If
        End If
    End Sub
    ''' <summary>
    ''' Fetches the full customer by the id found earlier and copies its selection name onto the
    ''' document.
    ''' </summary>
    Private Sub _SetCustomerReturnToSelectionName(customerId As Integer?, customerSvc As CustomerService)
        Dim foundCustomer = customerSvc.GetCustomer(customerId)
        DocumentEntity.ReturnToSelectionName = foundCustomer.SelectionName
    End Sub
    ''' <summary>
    ''' Final pass before saving: fills document defaults and audit fields, renumbers legal and
    ''' party sort orders, marks a primary instrument and encrypts the SSN. It changes the gathered
    ''' entities in place and is called only from SaveToDatabase.
    ''' </summary>
    Private Sub _PostProcessNewEntities()

        'Set sort order for all LEGALS using existing sort order of the mapped
        'sort field...
        'no sort field mapped? ...sort by legal line number then step thru 
        'and assign incremental numbers...
        '-----------------------------------------------------------------------------------------------------
        Dim legalSortOrder As Integer = 1

        'Default pages set to 0 when not mapped to avoid save error
        If Not DocumentEntity.Pages.HasValue Then DocumentEntity.Pages = 0
        ' Audit fields are set to the current time and user id 1 on every saved document, whether
        ' it is created or updated.
        DocumentEntity.CreateDateTime = Now
        DocumentEntity.CreatorId = 1
        DocumentEntity.LastModificationId = 1
        DocumentEntity.LastModifiedDateTime = Now
        ' Padded with zeros to 20 characters, so "1234" becomes sixteen zeros followed by "1234";
        ' a number of 20 or more characters is left as it is.
        DocumentEntity.DocumentNumberPadded = DocumentEntity.DocumentNumber.PadLeft(20, "0"c)
        DocumentEntity.Source = "PAPER"
        DocumentEntity.ReceiptId = 0

        'Add default notes to doc notes if document notes field is blank and
        'default notes contain a value...
        '--------------------------------------------------------------------------------------------
        If String.IsNullOrWhiteSpace(DocumentEntity.Notes) AndAlso Not String.IsNullOrWhiteSpace(UserSettings.SharedSettingsPage1.Notes) Then
            ' Covers documents whose notes column is unmapped or stayed blank; a mapped notes
            ' value already had the defaults appended in _PreProcessField.
            DocumentEntity.Notes = UserSettings.SharedSettingsPage1.Notes
        End If

        'Apply default value for date based on user selection
        '-------------------------------------------------------------------------------------------
        If Not DocumentEntity.DocumentDate.HasValue AndAlso UserSettings.SharedSettingsPage1.DefaultDocumentDateOption = DocumentDateDefaultOptions.CurrentDate Then
            ' Only the CurrentDate option fills a missing document date; otherwise the date stays
            ' empty.
            DocumentEntity.DocumentDate = Now
        End If

        'Apply default value for date recorded 
        '-------------------------------------------------------------------------------------------
        If Not DocumentEntity.DateRecorded.HasValue Then
            ' A missing record date takes the default record date setting, which may itself be
            ' Nothing.
            DocumentEntity.DateRecorded = UserSettings.SharedSettingsPage1.DefaultRecordDate
        End If

        'Set sort order for all LEGALS using existing sort order or incremental
        'numbers...
        '-----------------------------------------------------------------------------------------------------
        Dim legalsWithSortNumbers =
                Me.Legals.Where(Function(l) l.LegalEntity IsNot Nothing AndAlso l.ShouldCreate).OrderBy(Function(l) l.LegalEntity.SortOrder).ThenBy(Function(l) l.LineNumber).ToList
        For Each legal In legalsWithSortNumbers
            legal.LegalEntity.SortOrder = legalSortOrder
            legal.LegalEntity.Legal = legal.Legal
            legalSortOrder += 1
        Next

        'SET SORT ORDER FIRST ON THE GRANTORS...
        '----------------------------------------------------------------------------------------------------
        Dim grantorSortOrder As Integer = 1
        ' Grantors and grantees are numbered separately, each from 1, with the same ordering as
        ' legals: current SortOrder first, then input line.
        For Each grantorParty In Parties.Where(Function(p) p.Party IsNot Nothing AndAlso p.Party.PartyType = PartyTypes.Grantor).OrderBy(Function(p) p.Party.SortOrder).ThenBy(Function(p) p.LineNumber).ToList()
            grantorParty.Party.SortOrder = grantorSortOrder
            grantorSortOrder = grantorSortOrder + 1
        Next

        'THEN SORT THE GRANTEES...WHICH
        'WILL PLACE THEM AT THE TOP OF THE LIST...
        '----------------------------------------------------------------------------------------------------
        Dim granteeSortOrder As Integer = 1
        For Each granteeParty In Parties.Where(Function(p) p.Party IsNot Nothing AndAlso p.Party.PartyType = PartyTypes.Grantee).OrderBy(Function(p) p.Party.SortOrder).ThenBy(Function(p) p.LineNumber).ToList()
            granteeParty.Party.SortOrder = granteeSortOrder
            granteeSortOrder = granteeSortOrder + 1
        Next

        'Clear out all document instrument primary flags and have just
        'the first instrument available as primary
        '-----------------------------------------------------------------------------------------------------
        If DocumentEntity.DocumentInstruments.Any Then DocumentEntity.DocumentInstruments(0).IsPrimary = True

        'Encrypt SSN if present
        '-----------------------------------------------------------------------------------------------------
        If BirthAndDeath IsNot Nothing AndAlso BirthAndDeath.BirthAndDeathEntity IsNot Nothing Then
            If Not String.IsNullOrWhiteSpace(BirthAndDeath.BirthAndDeathEntity.SSN) Then
                Dim securityMachine As New DocuProSecUtil.Security()
                BirthAndDeath.BirthAndDeathEntity.SSN = securityMachine.Encrypt(_BirthAndDeath.BirthAndDeathEntity.SSN.Trim(), "<ssn-encryption-key>")
            End If
        End If
    End Sub
    ''' <summary>
    ''' Moves this line's holders into the document's collections and finishes line-level work: the
    ''' document instrument on the first line, birth/death revalidation, and the related document's
    ''' book and page. It does nothing once both flags are False.
    ''' </summary>
    Private Sub _PostProcessObjects(lineParts As String(), lineNumber As Integer)
        If (ShouldCreate OrElse ShouldUpdate) Then
            'Add new grantor to parties collection
            '-------------------------------------------------------------------------------
            If _newGrantor IsNot Nothing Then Parties.Add(_newGrantor)

            'Add new grantee to parties collection
            '-------------------------------------------------------------------------------
            If _newGrantee IsNot Nothing Then Parties.Add(_newGrantee)

            'Add new legal to legals collection
            '-------------------------------------------------------------------------------
            If _newLegal IsNot Nothing Then Legals.Add(_newLegal)

            'Add new document instrument to document instrument collection
            '-------------------------------------------------------------------------------
            If _newDocInstrument IsNot Nothing AndAlso Not _line1Processed Then
                ' Only the first line adds an instrument, and only when no existing entry has the
                ' same Book and Page. If two entries already share them, SingleOrDefault throws
                ' and ParseFieldValues catches the exception.
                Dim docInstrument = DocumentEntity.DocumentInstruments.Where(Function(di) di.Book = _newDocInstrument.Book AndAlso di.Page = _newDocInstrument.Page).SingleOrDefault

                'The below line was setting instrument to default. If not mapped then it will
                'assign the default instrument. If mapped, and an entry cannot be found to match,
                'it will end up with an instrument id of 0. 
                '--------------------------------------------------------------------------------

                If docInstrument Is Nothing Then
                    ' The settings' default instrument is used only when neither instrument name
                    ' nor code is mapped; with either one mapped, an unresolved instrument keeps
                    ' id 0.
                    If _newDocInstrument.InstrumentId = 0 AndAlso Not IsInstrumentCodeFieldMapped AndAlso Not IsInstrumentNameFieldMapped Then _newDocInstrument.InstrumentId = UserSettings.SharedSettingsPage1.InstrumentId
                    _newDocInstrument.IsPrimary = True
                    DocumentEntity.DocumentInstruments.Add(_newDocInstrument)
                End If

            End If

            'Validate any Birth & Death data being imported...
            '--------------------------------------------------------------------------------------------
            If BirthAndDeath IsNot Nothing Then _BirthAndDeath.ValidateFieldValues(lineParts, lineNumber)

            'Fill in the related document book/page from its primary instrument when they are empty...
            '---------------------------------------------------------------------------------------------------------
            If RelatedDocument IsNot Nothing AndAlso RelatedDocument.RelatedDocumentEntity IsNot Nothing AndAlso RelatedDocument.RelatedDocumentEntity.RelatedDocumentId <> 0 AndAlso (
                String.IsNullOrWhiteSpace(RelatedDocument.RelatedDocumentEntity.RelatedBook) OrElse String.IsNullOrWhiteSpace(RelatedDocument.RelatedDocumentEntity.RelatedPage)) Then
                ' Reached when the related document was found in MelriBex but its book or page is
                ' blank; both are then filled from that document's primary instrument.
                Dim di = _documentService.GetPrimaryDocumentInstrumentEntity(RelatedDocument.RelatedDocumentEntity.RelatedDocumentId, False)
                If di IsNot Nothing Then
                    RelatedDocument.RelatedDocumentEntity.RelatedBook = di.Book
                    RelatedDocument.RelatedDocumentEntity.RelatedPage = di.Page
                End If
            End If
        End If
    End Sub
    ''' <summary>
    ''' Routes one mapped field to its target. On the first line, the related document number is
    ''' looked up, record date and time are combined into DocumentEntity.DateRecorded, and every
    ''' other field goes to _SetEntityProperties. On later lines, document-level fields such as
    ''' notes, record date and time, document date and instrument code or name are ignored, so the
    ''' first line's values stand.
    ''' </summary>
    Private Sub _ProcessEntity(mappedField As DataIntegrationWizardMappedField, objectType As Type, preProcessedValue As String, lineNumber As Integer, lineParts As String(), isValidating As Boolean)
        If Not _line1Processed AndAlso mappedField.MappedMelriBexField.Field = DataIntegrationWizardMelriBexFields.RelatedDocNumber AndAlso Not String.IsNullOrWhiteSpace(preProcessedValue) Then
            If RelatedDocument Is Nothing Then
                RelatedDocument = New DataIntegrationWizardRelatedDocument(UserSettings, ConnectionString, lineNumber)
                RelatedDocument.IsValid = True
            End If
            If RelatedDocument.RelatedDocumentEntity Is Nothing Then
                RelatedDocument.RelatedDocumentEntity = New RelatedDocumentEntity
            End If

            ' A match stores the document's id; otherwise the number itself is kept with id 0.
            ' Clearing preProcessedValue makes the _SetEntityProperties call further down receive
            ' an empty value, which a text column ignores, so this lookup result is not
            ' overwritten.
            Dim relatedDoc = _documentService.GetDocument(preProcessedValue, UserSettings.SharedSettingsPage1.DepartmentId)
            If relatedDoc IsNot Nothing Then
                RelatedDocument.RelatedDocumentEntity.RelatedDocumentId = relatedDoc.DocumentId
                preProcessedValue = String.Empty
            Else
                RelatedDocument.RelatedDocumentEntity.RelatedDocumentNumber = preProcessedValue
                RelatedDocument.RelatedDocumentEntity.RelatedDocumentId = 0
                preProcessedValue = String.Empty

            End If
        End If

        ' Record date and record time are handled only on the first line and never go through
        ' _SetEntityProperties, so later lines skip them entirely.
        If Not _line1Processed AndAlso mappedField.MappedMelriBexField.Field = DataIntegrationWizardMelriBexFields.RecordDate Then
            If DocumentEntity IsNot Nothing Then
                Dim dateTimeFieldValue As DateTime
                ' A parseable date, with or without a time, is used directly; otherwise the
                ' default record date is used at midnight.
                If DateTime.TryParse(preProcessedValue, dateTimeFieldValue) Then
                    'The user passed us a date but no time, so we will build the date recorded via the date field itself
                    DocumentEntity.DateRecorded = dateTimeFieldValue
                Else
                    'Otherwise, use the recorded date picked and the recorded time picked. 
                    'Should the user not pick a time, then no time is passed across and the default time is 00:00:00
                    DocumentEntity.DateRecorded = New Date(UserSettings.SharedSettingsPage1.DefaultRecordDate.Value.Year, UserSettings.SharedSettingsPage1.DefaultRecordDate.Value.Month, UserSettings.SharedSettingsPage1.DefaultRecordDate.Value.Day)
                End If
                ' Without a RecordTime mapping, the default record time is applied here and
                ' replaces any time that came with the date; with one, the RecordTime field sets
                ' the time instead.
                If Not UserSettings.MappedFieldSettings.MappedFields.Any(Function(f) f.MappedMelriBexField IsNot Nothing AndAlso f.MappedMelriBexField.Field = DataIntegrationWizardMelriBexFields.RecordTime) Then
                    DocumentEntity.DateRecorded = New DateTime(DocumentEntity.DateRecorded.Value.Year, DocumentEntity.DateRecorded.Value.Month, DocumentEntity.DateRecorded.Value.Day, UserSettings.SharedSettingsPage1.DefaultRecordTime.Hour, UserSettings.SharedSettingsPage1.DefaultRecordTime.Minute, UserSettings.SharedSettingsPage1.DefaultRecordTime.Second, UserSettings.SharedSettingsPage1.DefaultRecordTime.Millisecond)
                End If
            End If
        ElseIf Not _line1Processed AndAlso mappedField.MappedMelriBexField.Field = DataIntegrationWizardMelriBexFields.RecordTime Then
            ' DateRecorded must already be set, for example by a RecordDate field earlier in the
            ' mapping order; otherwise this field is ignored.
            If DocumentEntity IsNot Nothing AndAlso DocumentEntity.DateRecorded IsNot Nothing Then
                Dim timeFieldValue As Date
                ' For example, DateRecorded 3/4/2021 and "14:30:15" give 3/4/2021 14:30:15; an
                ' unparseable time falls back to the default record time.
                If Date.TryParse(preProcessedValue, timeFieldValue) Then
                    DocumentEntity.DateRecorded = New DateTime(DocumentEntity.DateRecorded.Value.Year, DocumentEntity.DateRecorded.Value.Month, DocumentEntity.DateRecorded.Value.Day, timeFieldValue.Hour, timeFieldValue.Minute, timeFieldValue.Second, timeFieldValue.Millisecond)
                Else
                    DocumentEntity.DateRecorded = New DateTime(DocumentEntity.DateRecorded.Value.Year, DocumentEntity.DateRecorded.Value.Month, DocumentEntity.DateRecorded.Value.Day, UserSettings.SharedSettingsPage1.DefaultRecordTime.Hour, UserSettings.SharedSettingsPage1.DefaultRecordTime.Minute, UserSettings.SharedSettingsPage1.DefaultRecordTime.Second, UserSettings.SharedSettingsPage1.DefaultRecordTime.Millisecond)
                End If
            End If
        ElseIf Not _line1Processed OrElse
               (mappedField.MappedMelriBexField.Field <> DataIntegrationWizardMelriBexFields.DocumentNotes AndAlso
                mappedField.MappedMelriBexField.Field <> DataIntegrationWizardMelriBexFields.RecordDate AndAlso
                mappedField.MappedMelriBexField.Field <> DataIntegrationWizardMelriBexFields.RecordTime AndAlso
                mappedField.MappedMelriBexField.Field <> DataIntegrationWizardMelriBexFields.RecordDateTime AndAlso
                mappedField.MappedMelriBexField.Field <> DataIntegrationWizardMelriBexFields.DocumentDate AndAlso
                mappedField.MappedMelriBexField.Field <> DataIntegrationWizardMelriBexFields.InstrumentCode AndAlso
                mappedField.MappedMelriBexField.Field <> DataIntegrationWizardMelriBexFields.InstrumentName) Then
            '+-----------------------------------------------------+
            '|  Finally set the property based on this fields
            '|  FieldType...
            '+-----------------------------------------------------+
            _SetEntityProperties(mappedField, preProcessedValue, objectType, lineNumber, lineParts, isValidating)
        End If
    End Sub
    ''' <summary>
    ''' Handles pre-processing of field data prior to parsing into the appropriate data entity
    ''' </summary>
    ''' <returns></returns>
    Private Function _PreProcessField(mappedField As DataIntegrationWizardMappedField, fieldValue As String) As String
        'Varchar only testing and application for truncate
        '---------------------------------------------------
        If mappedField.MappedMelriBexField?.DataType IsNot Nothing AndAlso mappedField.MappedMelriBexField.DataType.ToLower().Contains("varchar") AndAlso IsNumeric(mappedField.MappedMelriBexField.MaxLength) Then
            'If field is NOTES (30), add default notes to the field value if
            'default notes contain a value...only adds on line 1
            '-------------------------------------------------------------------------------
            If mappedField.MappedMelriBexField.Field = DataIntegrationWizardMelriBexFields.DocumentNotes AndAlso Not _line1Processed AndAlso Not String.IsNullOrWhiteSpace(UserSettings.SharedSettingsPage1.Notes) Then
                ' Default notes are appended after a line break on the document's first line only,
                ' and later lines clear the notes value, so only the first line's notes are kept.
                fieldValue = $"{fieldValue}{Environment.NewLine}{UserSettings.SharedSettingsPage1.Notes.Trim}"
                ' Removes the leading line break left when the notes column is blank, so the
                ' result is just the default notes.
                fieldValue = fieldValue.TrimStart(Environment.NewLine)
            ElseIf mappedField.MappedMelriBexField.Field = DataIntegrationWizardMelriBexFields.DocumentNotes AndAlso _line1Processed Then
                fieldValue = String.Empty
            End If

            ' Values longer than MaxLength are cut down to it, so 60 characters with MaxLength 50
            ' keep the first 50. A map name containing a comma is left at full length.
            If fieldValue.Length > CInt(mappedField.MappedMelriBexField.MaxLength) Then
                If mappedField.MappedMelriBexField.Field <> DataIntegrationWizardMelriBexFields.MapName Then
                    fieldValue = fieldValue.Substring(0, CInt(mappedField.MappedMelriBexField.MaxLength))
                Else 'MAP Name Special Processing
                    'Only truncate if the value does not contain commas
                    '------------------------------------------------------------------------------------------
                    If Not fieldValue.Contains(",") Then fieldValue = fieldValue.Substring(0, CInt(mappedField.MappedMelriBexField.MaxLength))

                End If
            End If

        End If
        ' Map names lose their surrounding double quotes, whether or not they were truncated.
        If mappedField.MappedMelriBexField.Field = DataIntegrationWizardMelriBexFields.MapName Then fieldValue = fieldValue.TrimStart(New Char() {Chr(34), String.Empty}).TrimEnd(New Char() {Chr(34), String.Empty})

        'Add leading 0 to township digits
        '-------------------------------------------------------------------------------
        If mappedField.MappedMelriBexField.Field = DataIntegrationWizardMelriBexFields.Township AndAlso _MinimumTownshipDigits > 0 AndAlso Not String.IsNullOrWhiteSpace(fieldValue) Then
            ' Pads with leading zeros to the configured width, so width 3 turns "7" into "007".
            ' Longer values are unchanged, and a width of 0 skips padding. Range values are padded
            ' the same way below.
            fieldValue = fieldValue.PadLeft(MinimumTownshipDigits, "0"c)
        End If

        'Add leading 0 to range digits
        '-------------------------------------------------------------------------------
        If mappedField.MappedMelriBexField.Field = DataIntegrationWizardMelriBexFields.Range AndAlso _MinimumRangeDigits > 0 AndAlso Not String.IsNullOrWhiteSpace(fieldValue) Then
            fieldValue = fieldValue.PadLeft(MinimumRangeDigits, "0"c)
        End If

        'Add leading 0 to Section digits
        '-------------------------------------------------------------------------------
        If mappedField.MappedMelriBexField.Field = DataIntegrationWizardMelriBexFields.Section AndAlso Not String.IsNullOrWhiteSpace(fieldValue) Then
            ' Sections are always padded to two digits, so "5" becomes "05".
            fieldValue = fieldValue.PadLeft(2, "0"c)
        End If

        'Remove leading 0's from PAGES value
        '-------------------------------------------------------------------------------
        If mappedField.MappedMelriBexField.Field = DataIntegrationWizardMelriBexFields.Pages Then
            ' Leading zeros are removed, so "007" becomes "7" and "0" becomes empty.
            fieldValue = fieldValue.TrimStart("0"c)
        End If

        'Determine whether we should set a record default time
        'even when the date is mapped. If a time field is not
        'mapped, we will process the recorded date using the
        'default time
        '--------------------------------------------------------
        If mappedField.MappedMelriBexField.Field = DataIntegrationWizardMelriBexFields.RecordDateTime AndAlso Not IsDate(fieldValue) AndAlso UserSettings.Step2Choice <> DataIntegrationWizardStep2Choice.Analysis Then
            ' Outside analysis mode, a RecordDateTime value that is not a date is replaced with
            ' the default record date and time from _GetRecordDate.
            Dim recordDate = _GetRecordDate()
            fieldValue = recordDate.ToString
        Else 'If multiple fields map to a date with no time, assign the default time
            ' A date whose time is midnight, which is how a date without a time parses, gets the
            ' default record time. With a 9:15 AM default, "3/4/2021" becomes 3/4/2021 9:15 AM.
            ' The ToShortTimeString text is compared with "12:00 AM", which matches only in
            ' cultures that format midnight that way.
            If mappedField.MappedMelriBexField.Field = DataIntegrationWizardMelriBexFields.RecordDateTime AndAlso
                IsDate(fieldValue) AndAlso
                CDate(fieldValue).ToShortTimeString.Equals("12:00 AM", StringComparison.OrdinalIgnoreCase) AndAlso
                UserSettings.Step2Choice <> DataIntegrationWizardStep2Choice.Analysis Then
                Dim dateTimeFieldValue = CDate(fieldValue)
                Dim recordTime = New DateTime(dateTimeFieldValue.Year, dateTimeFieldValue.Month, dateTimeFieldValue.Day, UserSettings.SharedSettingsPage1.DefaultRecordTime.Hour, UserSettings.SharedSettingsPage1.DefaultRecordTime.Minute, UserSettings.SharedSettingsPage1.DefaultRecordTime.Second, UserSettings.SharedSettingsPage1.DefaultRecordTime.Millisecond)
                fieldValue = recordTime.ToString
            End If
        End If

        If mappedField.MappedMelriBexField.Field = DataIntegrationWizardMelriBexFields.RecordTime AndAlso String.IsNullOrWhiteSpace(fieldValue) Then
            ' A blank record time becomes the default record time as a long time string, such as
            ' "9:15:00 AM" in US culture.
            fieldValue = UserSettings.SharedSettingsPage1.DefaultRecordTime.ToLongTimeString()
        End If

        'Apply default value for date based on user selection
        '-------------------------------------------------------------------------------------------
        If mappedField.MappedMelriBexField.Field = DataIntegrationWizardMelriBexFields.DocumentDate AndAlso Not IsDate(fieldValue) Then
            ' An unparseable document date becomes the current date and time under the CurrentDate
            ' option; with any other option it becomes empty.
            If UserSettings.SharedSettingsPage1.DefaultDocumentDateOption = DocumentDateDefaultOptions.CurrentDate Then
                fieldValue = Now.ToString
            Else
                fieldValue = String.Empty
            End If
        End If

        'Clear ACRES value if field value is 0
        '-------------------------------------------------------------------------------
        If mappedField.MappedMelriBexField.Field = DataIntegrationWizardMelriBexFields.PTAcres AndAlso fieldValue.Trim() = "0" Then
            ' A zero acres value, like a zero district value below, is treated as not given.
            fieldValue = String.Empty
        End If

        'Clear DISTRICT value if field value is 0
        '-------------------------------------------------------------------------------
        If mappedField.MappedMelriBexField.Field = DataIntegrationWizardMelriBexFields.PTDistrict AndAlso fieldValue.Trim() = "0" Then
            fieldValue = String.Empty
        End If

        'Clean up female/f AND male/m designations
        '-------------------------------------------------------------------------------------
        If mappedField.MappedMelriBexField.Field = DataIntegrationWizardMelriBexFields.BirthGender OrElse mappedField.MappedMelriBexField.Field = DataIntegrationWizardMelriBexFields.DeathGender Then
            ' Single-letter genders are expanded regardless of case; any other value passes
            ' through unchanged.
            If fieldValue.Trim.Equals("f", StringComparison.OrdinalIgnoreCase) Then
                fieldValue = "female"
            ElseIf fieldValue.Trim.Equals("m", StringComparison.OrdinalIgnoreCase) Then
                fieldValue = "male"
            End If
        End If

        Return fieldValue
    End Function
    ''' <summary>
    ''' Get object type from melribex field matching the SELECTED MAPPED FIELD's melribex field
    ''' </summary>
    ''' <returns></returns>
    Private Function _GetObjectType(mappedField As DataIntegrationWizardMappedField) As Type
        ' Matches the table name, ignoring case, to the entity type whose property will receive
        ' the value. The instruments table maps to DocumentInstrumentEntity, and cities and
        ' subdivisions map to LegalEntity. Any other table returns Nothing, which sends the field
        ' to _ProcessNonStandardField.
        Dim objectType As Type
        If mappedField.MappedMelriBexField.TableName.Equals("documents", StringComparison.OrdinalIgnoreCase) Then
            Dim processDocument As DocumentEntity = New DocumentEntity
            objectType = processDocument.GetType
        ElseIf mappedField.MappedMelriBexField.TableName.Equals("docinstruments", StringComparison.OrdinalIgnoreCase) OrElse mappedField.MappedMelriBexField.TableName.Equals("instruments", StringComparison.OrdinalIgnoreCase) Then
            Dim instrumentTable As DocumentInstrumentEntity = New DocumentInstrumentEntity
            objectType = instrumentTable.GetType
        ElseIf mappedField.MappedMelriBexField.TableName.Equals("legals", StringComparison.OrdinalIgnoreCase) OrElse
                mappedField.MappedMelriBexField.TableName.Equals("cities", StringComparison.OrdinalIgnoreCase) OrElse
                mappedField.MappedMelriBexField.TableName.Equals("subdivisions", StringComparison.OrdinalIgnoreCase) Then
            Dim legalTable As LegalEntity = New LegalEntity
            objectType = legalTable.GetType
        ElseIf mappedField.MappedMelriBexField.TableName.Equals("parties", StringComparison.OrdinalIgnoreCase) Then
            Dim partyTable As PartyEntity = New PartyEntity
            objectType = partyTable.GetType

        ElseIf mappedField.MappedMelriBexField.TableName.Equals("partyaddresses", StringComparison.OrdinalIgnoreCase) Then
            Dim addressTable As PartyAddressEntity = New PartyAddressEntity
            objectType = addressTable.GetType

        ElseIf mappedField.MappedMelriBexField.TableName.Equals("assessorNumbers", StringComparison.OrdinalIgnoreCase) Then
            Dim assessorTable As AssessorNumberEntity = New AssessorNumberEntity
            objectType = assessorTable.GetType
        ElseIf mappedField.MappedMelriBexField.TableName.Equals("relateddocs", StringComparison.OrdinalIgnoreCase) Then
            Dim RelatedDoc As RelatedDocumentEntity = New RelatedDocumentEntity
            objectType = RelatedDoc.GetType
        ElseIf mappedField.MappedMelriBexField.TableName.Equals("birthanddeath", StringComparison.OrdinalIgnoreCase) Then
            Dim BirthAndDeathTable As BirthAndDeathEntity = New BirthAndDeathEntity
            objectType = BirthAndDeathTable.GetType
        ElseIf mappedField.MappedMelriBexField.TableName.Equals("pt55", StringComparison.OrdinalIgnoreCase) Then
            Dim PT55Table As Pt55Entity = New Pt55Entity
            objectType = PT55Table.GetType
        End If

        Return objectType
    End Function
    ''' <summary>
    ''' Get the default record date whether you have a time or not
    ''' </summary>
    ''' <returns></returns>
    Private Function _GetRecordDate() As DateTime

        Dim dateRecordedToSet As DateTime
        ' Combines the default record date with the default record time. Without a default date,
        ' the SQL Server minimum date, 1753-01-01 at midnight, is used.
        If UserSettings.SharedSettingsPage1.DefaultRecordDate IsNot Nothing AndAlso UserSettings.SharedSettingsPage1.DefaultRecordDate > Date.MinValue Then
            dateRecordedToSet = New Date(UserSettings.SharedSettingsPage1.DefaultRecordDate.Value.Year, UserSettings.SharedSettingsPage1.DefaultRecordDate.Value.Month, UserSettings.SharedSettingsPage1.DefaultRecordDate.Value.Day, UserSettings.SharedSettingsPage1.DefaultRecordTime.Hour, UserSettings.SharedSettingsPage1.DefaultRecordTime.Minute, UserSettings.SharedSettingsPage1.DefaultRecordTime.Second, UserSettings.SharedSettingsPage1.DefaultRecordTime.Millisecond)
        Else
            dateRecordedToSet = SqlDateTime.MinValue.Value
        End If
        Return dateRecordedToSet
    End Function
    Private Sub _SetEntityProperties(mappedField As DataIntegrationWizardMappedField, fieldValue As String, objectType As Type, lineNumber As Integer, lineParts As String(), isValidating As Boolean)
        ' PropertyFieldName is looked up on the type from _GetObjectType, so cities and
        ' subdivisions properties are searched on LegalEntity; a name missing from that type gives
        ' Nothing.
        Dim reflectionProperty As Reflection.PropertyInfo = objectType.GetProperty(mappedField.MappedMelriBexField.PropertyFieldName)

        If Parties Is Nothing Then
            Parties = New List(Of DataIntegrationWizardParty)
        End If

        ' Created here when empty because _PostProcessObjects and _PostProcessNewEntities read the
        ' instrument list.
        If DocumentEntity.DocumentInstruments Is Nothing Then
            DocumentEntity.DocumentInstruments = New List(Of DocumentInstrumentEntity)
        End If

        If mappedField.MappedMelriBexField.TableName.Equals("documents", StringComparison.OrdinalIgnoreCase) Then
            _SetPropertyValueFromString(DocumentEntity, mappedField, fieldValue, reflectionProperty)
        ElseIf mappedField.MappedMelriBexField.TableName.Equals("docinstruments", StringComparison.OrdinalIgnoreCase) Then
            ' A numeric instrument id is checked against the instrument table. Under
            ' UseDefaultAndLog, an unknown or non-numeric id is replaced with the default
            ' instrument; under other options, no document instrument is made from it.
            If mappedField.MappedMelriBexField.Field = DataIntegrationWizardMelriBexFields.InstrumentId Then
                If Not String.IsNullOrWhiteSpace(fieldValue) AndAlso IsNumeric(fieldValue) Then
                    Dim foundInstrument As InstrumentEntity = _instrumentService.GetInstrumentEntity(CInt(fieldValue), False)
                    If foundInstrument IsNot Nothing Then
                        If _newDocInstrument Is Nothing Then
                            _newDocInstrument = New DocumentInstrumentEntity
                        End If
                        _newDocInstrument.InstrumentId = foundInstrument.InstrumentId
                    Else
                        If UserSettings.SharedSettingsPage2.InvalidMappedInstrumentOption = DataIntegrationWizardInvalidInstrumentOptions.UseDefaultAndLog Then
                            If _newDocInstrument Is Nothing Then
                                _newDocInstrument = New DocumentInstrumentEntity
                            End If
                            _newDocInstrument.InstrumentId = UserSettings.SharedSettingsPage1.InstrumentId
                        End If
                    End If
                Else
                    If UserSettings.SharedSettingsPage2.InvalidMappedInstrumentOption = DataIntegrationWizardInvalidInstrumentOptions.UseDefaultAndLog Then
                        If _newDocInstrument Is Nothing Then
                            _newDocInstrument = New DocumentInstrumentEntity
                        End If
                        _newDocInstrument.InstrumentId = UserSettings.SharedSettingsPage1.InstrumentId
                    End If
                End If
            Else
                If _newDocInstrument Is Nothing Then
                    _newDocInstrument = New DocumentInstrumentEntity
                End If
                _SetPropertyValueFromString(_newDocInstrument, mappedField, fieldValue, reflectionProperty)
            End If
        ElseIf mappedField.MappedMelriBexField.TableName.Equals("legals", StringComparison.OrdinalIgnoreCase) Then
            If _newLegal Is Nothing Then
                ' The first legals, cities or subdivisions field visited on this line creates the
                ' legal holder, and the other such fields share it.
                _newLegal = New DataIntegrationWizardLegal(UserSettings, _ConnectionString, ExistingCities, ExistingSubdivisions, lineNumber)
                _newLegal.LegalEntity = New LegalEntity
            End If

            If Legals Is Nothing Then Legals = New List(Of DataIntegrationWizardLegal)

            'Set flag indicating to save the legal if
            'we have a value...this prevents an error
            'that was coming up on the grid about no
            'legal being mapped...
            '-----------------------------------------------------
            If Not _newLegal.ShouldCreate Then _newLegal.ShouldCreate = Not String.IsNullOrWhiteSpace(fieldValue)

            ' City and subdivision ids are looked up by name or code only while no id is set, so
            ' the first column that resolves wins. The raw value is then also written to the
            ' mapped property below.
            If mappedField.MappedMelriBexField.Field = DataIntegrationWizardMelriBexFields.CityName AndAlso (Not _newLegal.LegalEntity.CityId.HasValue OrElse _newLegal.LegalEntity.CityId.Value = 0) Then
                If Not String.IsNullOrWhiteSpace(fieldValue) Then
                    Dim cityId As Integer? = _legalsService.GetCityId(fieldValue)
                    If cityId.HasValue Then _newLegal.LegalEntity.CityId = CInt(cityId)
                End If
            ElseIf mappedField.MappedMelriBexField.Field = DataIntegrationWizardMelriBexFields.SubdivisionName AndAlso (Not _newLegal.LegalEntity.SubdivisionId.HasValue OrElse _newLegal.LegalEntity.SubdivisionId.Value = 0) Then
                If Not String.IsNullOrWhiteSpace(fieldValue) Then
                    Dim subdivisionId = _legalsService.GetSubdivisionId(fieldValue, False)
                    If subdivisionId.HasValue Then _newLegal.LegalEntity.SubdivisionId = CInt(subdivisionId)
                End If
            ElseIf mappedField.MappedMelriBexField.Field = DataIntegrationWizardMelriBexFields.SubdivisionCode AndAlso (Not _newLegal.LegalEntity.SubdivisionId.HasValue OrElse _newLegal.LegalEntity.SubdivisionId.Value = 0) Then
                If Not String.IsNullOrWhiteSpace(fieldValue) Then
                    Dim subdivisionId = _legalsService.GetSubdivisionIdByCode(fieldValue)
                    If subdivisionId.HasValue Then _newLegal.LegalEntity.SubdivisionId = CInt(subdivisionId)
                End If
            End If

            _SetPropertyValueFromString(_newLegal.LegalEntity, mappedField, fieldValue, reflectionProperty)
            ' The raw subdivision text is kept on the wrapper for both name and id mappings.
            If reflectionProperty.Name.Equals("SubdivisionName", StringComparison.OrdinalIgnoreCase) OrElse
                reflectionProperty.Name.Equals("SubdivisionId", StringComparison.OrdinalIgnoreCase) Then
                _newLegal.MappedSubdivision = fieldValue
            End If
        ElseIf mappedField.MappedMelriBexField.TableName.Equals("parties", StringComparison.OrdinalIgnoreCase) Then

            ' Only the Grantor and Grantee name fields create parties; any other column of the
            ' parties table falls through without effect.
            If Not String.IsNullOrWhiteSpace(fieldValue) Then
                'GET THE MAPPED FIELD FOR THE GRANTOR FIELD...
                'JUST TO MAKE SURE THERE IS A MAPPED GRANTOR...
                If mappedField.MappedMelriBexField.Field = DataIntegrationWizardMelriBexFields.Grantor Then
                    ' If an address column already created the grantor on this line, the holder
                    ' exists and this name column sets nothing on it; the grantee branch below
                    ' behaves the same way.
                    If _newGrantor Is Nothing Then
                        Dim grantorField = UserSettings.MappedFieldSettings.MappedFields.Where(Function(mf) mf.MappedMelriBexField IsNot Nothing AndAlso mf.MappedMelriBexField.Field = DataIntegrationWizardMelriBexFields.Grantor).SingleOrDefault
                        If grantorField IsNot Nothing Then
                            Dim grantorName = lineParts(grantorField.FieldIndex).Trim
                            If Not String.IsNullOrWhiteSpace(grantorName) Then
                                'CREATE THE NEW GRANTOR OBJECT...
                                '---------------------------------
                                _newGrantor = New DataIntegrationWizardParty(grantorName, PartyTypes.Grantor, UserSettings)
                                _newGrantor.Party = New PartyEntity() With {.PartyType = PartyTypes.Grantor}
                                'Set all of the properties in the PARTIES table...
                                '-------------------------------------------------
                                _SetPropertyValueFromString(_newGrantor.Party, mappedField, fieldValue, reflectionProperty)
                            End If
                        End If

                    End If

                    'IF WE HEAVE A MAPPED FIELD RECORD FOR THE GRANTEE AND
                    'THE FIELD HAS A NAME, WE CAN GO AHEAD AND CREATE A
                    'NEW GRANTEE OBJECT...
                ElseIf mappedField.MappedMelriBexField.Field = DataIntegrationWizardMelriBexFields.Grantee Then
                    If _newGrantee Is Nothing Then
                        Dim granteeField = UserSettings.MappedFieldSettings.MappedFields.Where(Function(mf) mf.MappedMelriBexField IsNot Nothing AndAlso mf.MappedMelriBexField.Field = DataIntegrationWizardMelriBexFields.Grantee).SingleOrDefault
                        If granteeField IsNot Nothing Then
                            Dim granteeName = lineParts(granteeField.FieldIndex).Trim
                            If Not String.IsNullOrWhiteSpace(granteeName) Then
                                'CREATE THE NEW GRANTEE OBJECT...
                                '---------------------------------
                                _newGrantee = New DataIntegrationWizardParty(granteeName, PartyTypes.Grantee, UserSettings)
                                _newGrantee.Party = New PartyEntity() With {.PartyType = PartyTypes.Grantee}
                                'Set all of the properties in the PARTIES table...
                                '-------------------------------------------------
                                _SetPropertyValueFromString(_newGrantee.Party, mappedField, fieldValue, reflectionProperty)
                            End If
                        End If

                    End If
                End If
            End If

        ElseIf mappedField.MappedMelriBexField.TableName.Equals("partyaddresses", StringComparison.OrdinalIgnoreCase) Then

            If Not String.IsNullOrWhiteSpace(fieldValue) Then
                ' The party is chosen by the source column name: a FieldName containing "grantor"
                ' in any case goes to the grantor, and every other address column goes to the
                ' grantee. An address visited before the name creates a party with an empty name.
                If mappedField.FieldName.ToLower().Contains("grantor") Then
                    If _newGrantor Is Nothing Then
                        _newGrantor = New DataIntegrationWizardParty(String.Empty, PartyTypes.Grantor, UserSettings)
                        _newGrantor.Party = New PartyEntity() With {.PartyType = PartyTypes.Grantor}
                    End If

                    If _newGrantor.PartyAddress Is Nothing Then _newGrantor.PartyAddress = New PartyAddressEntity

                    ' The first Address1 value is stored directly. Later values go through
                    ' _SetPropertyValueFromString, which appends them for fields allowing several
                    ' source columns and overwrites otherwise.
                    If mappedField.MappedMelriBexField.Field = DataIntegrationWizardMelriBexFields.GrantorAddress1 AndAlso String.IsNullOrWhiteSpace(_newGrantor.PartyAddress.AddressLine1) Then
                        _newGrantor.PartyAddress.AddressLine1 = If(UserSettings.SharedSettingsPage1.AllCaps, fieldValue.ToUpper, fieldValue)
                    Else
                        _SetPropertyValueFromString(_newGrantor.PartyAddress, mappedField, fieldValue, reflectionProperty)
                    End If
                Else
                    If _newGrantee Is Nothing Then
                        _newGrantee = New DataIntegrationWizardParty(String.Empty, PartyTypes.Grantee, UserSettings)
                        _newGrantee.Party = New PartyEntity() With {.PartyType = PartyTypes.Grantee}
                    End If
                    If _newGrantee.PartyAddress Is Nothing Then _newGrantee.PartyAddress = New PartyAddressEntity

                    If mappedField.MappedMelriBexField.Field = DataIntegrationWizardMelriBexFields.GranteeAddress1 AndAlso String.IsNullOrWhiteSpace(_newGrantee.PartyAddress.AddressLine1) Then
                        _newGrantee.PartyAddress.AddressLine1 = If(UserSettings.SharedSettingsPage1.AllCaps, fieldValue.ToUpper, fieldValue)
                    Else
                        _SetPropertyValueFromString(_newGrantee.PartyAddress, mappedField, fieldValue, reflectionProperty)
                    End If
                End If
            End If

        ElseIf mappedField.MappedMelriBexField.TableName.Equals("cities", StringComparison.OrdinalIgnoreCase) Then

            If Not String.IsNullOrWhiteSpace(fieldValue) Then
                ' A cities column also creates the line's legal. The city is built once per legal
                ' with the shared city list and validated against this line.
                If _newLegal Is Nothing Then
                    _newLegal = New DataIntegrationWizardLegal(UserSettings, _ConnectionString, ExistingCities, ExistingSubdivisions, lineNumber)
                    _newLegal.LegalEntity = New LegalEntity
                End If

                If _newLegal.City Is Nothing Then
                    _newLegal.City = New City(UserSettings, lineNumber, ExistingCities)
                    _newLegal.City.ValidateFieldValues(lineParts)
                End If

                ' A known city id is used directly. An unknown city is inserted only outside
                ' validation, and CityAdded is then published with the new entity.
                If _newLegal.City.CityEntity.CityId <> 0 Then
                    _newLegal.LegalEntity.CityId = _newLegal.City.CityEntity.CityId
                ElseIf _newLegal.City.ShouldCreate AndAlso Not isValidating Then
                    _legalsService.AddCityEntity(_newLegal.City.CityEntity)
                    _newLegal.LegalEntity.CityId = _newLegal.City.CityEntity.CityId
                    AppEvents.DocuProEventAggregator.GetEvent(Of CityAdded).Publish(_newLegal.City.CityEntity)
                End If
            End If

        ElseIf mappedField.MappedMelriBexField.TableName.Equals("subdivisions", StringComparison.OrdinalIgnoreCase) Then
            If Not String.IsNullOrWhiteSpace(fieldValue) Then
                If _newLegal Is Nothing Then
                    _newLegal = New DataIntegrationWizardLegal(UserSettings, _ConnectionString, ExistingCities, ExistingSubdivisions, lineNumber)
                    _newLegal.LegalEntity = New LegalEntity
                End If

                If _newLegal.Subdivision Is Nothing Then
                    _newLegal.Subdivision = New Subdivision(UserSettings, lineNumber, ExistingCities, ExistingSubdivisions)
                    _newLegal.Subdivision.ValidateFieldValues(lineParts)
                End If

                If _newLegal.Subdivision.SubdivisionEntity.SubdivisionId <> 0 Then
                    _newLegal.LegalEntity.SubdivisionId = _newLegal.Subdivision.SubdivisionEntity.SubdivisionId
                    ' With CityAndSubdivision indexing, the legal also takes the subdivision's
                    ' city.
                    If UserSettings.SharedSettingsPage1.LegalIndexing = LegalIndexingOptions.CityAndSubdivision Then _newLegal.LegalEntity.CityId = _newLegal.Subdivision.SubdivisionEntity.CityId

                ElseIf _newLegal.Subdivision.ShouldCreate Then
                    ' A new subdivision under CityAndSubdivision indexing first needs a city id,
                    ' which is resolved or inserted the same way as in the cities branch.
                    If UserSettings.SharedSettingsPage1.LegalIndexing = LegalIndexingOptions.CityAndSubdivision Then
                        If _newLegal.City Is Nothing Then
                            _newLegal.City = New City(UserSettings, lineNumber, ExistingCities)
                            _newLegal.City.ValidateFieldValues(lineParts)
                        End If

                        If _newLegal.City.CityEntity.CityId <> 0 Then
                            _newLegal.LegalEntity.CityId = _newLegal.City.CityEntity.CityId
                            _newLegal.Subdivision.SubdivisionEntity.CityId = _newLegal.City.CityEntity.CityId
                        ElseIf _newLegal.City.ShouldCreate AndAlso Not isValidating Then
                            _legalsService.AddCityEntity(_newLegal.City.CityEntity)
                            _newLegal.LegalEntity.CityId = _newLegal.City.CityEntity.CityId
                            _newLegal.Subdivision.SubdivisionEntity.CityId = _newLegal.City.CityEntity.CityId
                            AppEvents.DocuProEventAggregator.GetEvent(Of CityAdded).Publish(_newLegal.City.CityEntity)
                        End If
                    End If

                    If Not isValidating Then
                        Dim processSubdivisionName = If(Not String.IsNullOrWhiteSpace(_newLegal.Subdivision.SubdivisionEntity.Name), _newLegal.Subdivision.SubdivisionEntity.Name, String.Empty)

                        'Truncate Subdivision if mapped subdivision name is longer than 70 characters and is imported
                        '----------------------------------------------------------------------------------------------
                        If processSubdivisionName.Length > 70 Then _newLegal.Subdivision.SubdivisionEntity.Name = _newLegal.Subdivision.SubdivisionEntity.Name.Substring(0, 70)

                        'Create the subdivision record and set it's id from the database...
                        '-------------------------------------------------------------------------------------
                        _legalsService.AddSubdivisionEntity(_newLegal.Subdivision.SubdivisionEntity)
                        _newLegal.LegalEntity.SubdivisionId = _newLegal.Subdivision.SubdivisionEntity.SubdivisionId

                        Dim newSubdivision = New SubdivisionEditItem() With {
                            .SubdivisionID = _newLegal.Subdivision.SubdivisionEntity.SubdivisionId,
                            .CityId = _newLegal.Subdivision.SubdivisionEntity.CityId,
                            .Name = processSubdivisionName.Trim()
                        }
                        AppEvents.DocuProEventAggregator.GetEvent(Of SubdivisionAdded).Publish(newSubdivision)
                    End If

                End If

            End If
        ElseIf mappedField.MappedMelriBexField.TableName.Equals("assessorNumbers", StringComparison.OrdinalIgnoreCase) Then
            If Not String.IsNullOrWhiteSpace(fieldValue) Then
                If _newAssessorNumberEntity Is Nothing Then
                    _newAssessorNumberEntity = New AssessorNumberEntity
                End If

                If DocumentEntity.AssessorNumbers Is Nothing Then
                    DocumentEntity.AssessorNumbers = New List(Of AssessorNumberEntity)
                End If

                ' Every non-blank value adds a new entry without a duplicate check. The matching
                ' entry in AssessorNumbers lets _ValidateAssessorNumberField skip the value later.
                _newAssessorNumberEntity.AssessorNumber1 = If(UserSettings.SharedSettingsPage1.AllCaps, fieldValue.ToUpper, fieldValue)
                DocumentEntity.AssessorNumbers.Add(_newAssessorNumberEntity)
                AssessorNumbers.Add(_newAssessorNumberEntity.AssessorNumber1)
            End If

        ElseIf mappedField.MappedMelriBexField.TableName.Equals("relateddocs", StringComparison.OrdinalIgnoreCase) Then
            ' The holder lives across lines. IsValid turns True with the first non-blank
            ' related-document value and then stays True.
            If RelatedDocument Is Nothing Then
                RelatedDocument = New DataIntegrationWizardRelatedDocument(UserSettings, _ConnectionString, lineNumber)
            End If
            If RelatedDocument.RelatedDocumentEntity Is Nothing Then
                RelatedDocument.RelatedDocumentEntity = New RelatedDocumentEntity
            End If
            If Not RelatedDocument.IsValid Then RelatedDocument.IsValid = Not String.IsNullOrWhiteSpace(fieldValue)

            _SetPropertyValueFromString(RelatedDocument.RelatedDocumentEntity, mappedField, fieldValue, reflectionProperty)
        ElseIf mappedField.MappedMelriBexField.TableName.Equals("birthanddeath", StringComparison.OrdinalIgnoreCase) Then
            ' One birth/death entity gathers values from every line of the document.
            If BirthAndDeath Is Nothing Then BirthAndDeath = New BirthAndDeath(UserSettings)
            If BirthAndDeath.BirthAndDeathEntity Is Nothing Then BirthAndDeath.BirthAndDeathEntity = New BirthAndDeathEntity

            _SetPropertyValueFromString(BirthAndDeath.BirthAndDeathEntity, mappedField, fieldValue, reflectionProperty)
        ElseIf mappedField.MappedMelriBexField.TableName.Equals("pt55", StringComparison.OrdinalIgnoreCase) Then
            'Get the PT55 code indicator and if mapped, set the PT55 record accordingly
            '-------------------------------------------------------------------------------
            Dim pt55IndicatorField = UserSettings.MappedFieldSettings.MappedFields.Where(Function(mf) mf.MappedMelriBexField IsNot Nothing AndAlso mf.MappedMelriBexField.Field = DataIntegrationWizardMelriBexFields.PT55).SingleOrDefault
            Dim pt55Indicator As Boolean
            If pt55IndicatorField IsNot Nothing Then
                ' PT55 columns are written only when the indicator column parses as a boolean,
                ' true or false.
                If lineParts(pt55IndicatorField.FieldIndex).TryParseBoolean(pt55Indicator) Then

                    'Process and validate any PT55 data
                    '--------------------------------------------------------------------------------------
                    If PT55Record Is Nothing Then PT55Record = New DataIntegrationWizardPT55(UserSettings, lineNumber, _ConnectionString, Instrument.InstrumentEntity.Name, DocumentEntity.DocumentNumber)
                    If PT55Record.PT55Entity Is Nothing Then PT55Record.PT55Entity = New Pt55Entity
                    _SetPropertyValueFromString(PT55Record.PT55Entity, mappedField, fieldValue, reflectionProperty)
                End If
            End If

        ElseIf mappedField.MappedMelriBexField.TableName.Equals("instruments", StringComparison.OrdinalIgnoreCase) Then
            Dim instrumentId As Integer?
            ' Looks up the instrument by name or code; a match becomes the line's document
            ' instrument.
            If Not String.IsNullOrWhiteSpace(fieldValue) AndAlso mappedField.MappedMelriBexField.Field = DataIntegrationWizardMelriBexFields.InstrumentName Then
                instrumentId = _instrumentService.GetInstrumentIdByName(fieldValue)
            ElseIf Not String.IsNullOrWhiteSpace(fieldValue) AndAlso mappedField.MappedMelriBexField.Field = DataIntegrationWizardMelriBexFields.InstrumentCode Then
                instrumentId = _instrumentService.GetInstrumentIdByCode(fieldValue)
            ElseIf Not String.IsNullOrWhiteSpace(fieldValue) AndAlso mappedField.MappedMelriBexField.Field = DataIntegrationWizardMelriBexFields.InstrumentCode Then
                instrumentId = _instrumentService.GetInstrumentIdByCode(fieldValue)
            End If
            If instrumentId IsNot Nothing Then
                'Set document instrument's instrument id to the looked-up
                'instrument valur...
                '-----------------------------------------------------------------
                If _newDocInstrument Is Nothing Then
                    _newDocInstrument = New DocumentInstrumentEntity
                End If
                _newDocInstrument.InstrumentId = CInt(instrumentId)
            ElseIf Not String.IsNullOrWhiteSpace(fieldValue) Then
                'Test whether we should translate code or save a default instrument...
                '---------------------------------------------------------------------
                If UserSettings.Step2Choice <> DataIntegrationWizardStep2Choice.Analysis AndAlso UserSettings.SharedSettingsPage2.InvalidMappedInstrumentOption = DataIntegrationWizardInvalidInstrumentOptions.AddAndLog Then
                    Dim ins As InstrumentEntity = New InstrumentEntity
                    ins.Code = If(mappedField.MappedMelriBexField.Field = DataIntegrationWizardMelriBexFields.InstrumentCode, If(UserSettings.SharedSettingsPage1.AllCaps, fieldValue.ToUpper, fieldValue), String.Empty)
                    ins.Name = If(mappedField.MappedMelriBexField.Field = DataIntegrationWizardMelriBexFields.InstrumentName, If(UserSettings.SharedSettingsPage1.AllCaps, String.Format("{0}", fieldValue.ToUpper), String.Format("{0}", fieldValue)), String.Empty)
                    If String.IsNullOrWhiteSpace(ins.Name) Then ins.Name = If(UserSettings.SharedSettingsPage1.AllCaps, String.Format("{0}", ins.Code.ToUpper), String.Format("{0}", ins.Code))
                    If UserSettings.SharedSettingsPage1.AllCaps Then
                        ins.Code = ins.Code.ToUpper
                        ins.Name = ins.Name.ToUpper
                    End If

                    Dim pt55IndicatorField = UserSettings.MappedFieldSettings.MappedFields.Where(Function(mf) mf.MappedMelriBexField IsNot Nothing AndAlso mf.MappedMelriBexField?.Field = DataIntegrationWizardMelriBexFields.PT55).SingleOrDefault
                    If pt55IndicatorField IsNot Nothing Then
                        Dim pt55Indicator As Boolean

                        If lineParts(pt55IndicatorField.FieldIndex).TryParseBoolean(pt55Indicator) Then
                            If pt55Indicator Then
                                ins.PT55 = True
                            End If
                        End If

                    End If
                    ' During validation the instrument is built but neither inserted nor attached
                    ' to the document.
                    If Not isValidating Then
                        _instrumentService.AddInstrument(ins, False)

                        If _newDocInstrument Is Nothing Then
                            _newDocInstrument = New DocumentInstrumentEntity
                        End If
                        _newDocInstrument.InstrumentId = ins.InstrumentId
                    End If
                ElseIf UserSettings.Step2Choice <> DataIntegrationWizardStep2Choice.Analysis AndAlso UserSettings.SharedSettingsPage2.InvalidMappedInstrumentOption = DataIntegrationWizardInvalidInstrumentOptions.UseDefaultAndLog Then
                    If _newDocInstrument Is Nothing Then
                        _newDocInstrument = New DocumentInstrumentEntity
                    End If
                    _newDocInstrument.InstrumentId = UserSettings.SharedSettingsPage1.InstrumentId
                ElseIf UserSettings.Step2Choice <> DataIntegrationWizardStep2Choice.Analysis AndAlso UserSettings.SharedSettingsPage2.InvalidMappedInstrumentOption = DataIntegrationWizardInvalidInstrumentOptions.SkipDocumentAndLog Then
                    If _newDocInstrument Is Nothing Then
                        _newDocInstrument = New DocumentInstrumentEntity
                    End If
                    _newDocInstrument.InstrumentId = 0
                End If

            End If
        End If
    End Sub
    ''' <summary>
    ''' Converts text to the property's type, chosen from the MelriBex DataType: any type containing
    ''' "char" is text, and any type containing "date" is a date; exact "int", "money" and "bit"
    ''' give Integer, Decimal and Boolean. A value that does not fit leaves the property as it was.
    ''' Blank values also leave text, int and money alone, but clear a date and set a bit to False.
    ''' </summary>
    Private Sub _SetPropertyValueFromString(entity As Object, mappedField As DataIntegrationWizardMappedField, fieldValue As String, propertyInfo As Reflection.PropertyInfo)
        If mappedField.MappedMelriBexField.DataType IsNot Nothing AndAlso mappedField.MappedMelriBexField.DataType.ToLower.Contains("char") Then
            If Not String.IsNullOrWhiteSpace(fieldValue) Then
                If UserSettings.SharedSettingsPage1.AllCaps Then fieldValue = fieldValue.ToUpper
                ' Fields allowing several source columns collect one "FileFieldName: value" line
                ' per column. For example, columns Book = "12" and Page = "40" mapped to one field
                ' give "Book: 12" and "Page: 40" on separate lines, each ending with a line break.
                If mappedField.MappedMelriBexField.AllowMappingFromMultipleSourceFields Then
                    Dim existingFieldValue = If(propertyInfo.GetValue(entity) IsNot Nothing, propertyInfo.GetValue(entity).ToString, String.Empty)
                    Dim stringBuilder As New Text.StringBuilder

                    If Not String.IsNullOrWhiteSpace(existingFieldValue) Then
                        stringBuilder.Append(existingFieldValue)
                        stringBuilder.AppendLine($"{mappedField.FileFieldName}: {fieldValue}")
                        fieldValue = stringBuilder.ToString
                    Else
                        stringBuilder.AppendLine($"{mappedField.FileFieldName}: {fieldValue}")
                        fieldValue = stringBuilder.ToString
                    End If

                    propertyInfo.SetValue(entity, If(UserSettings.SharedSettingsPage1.AllCaps, fieldValue.ToUpper, fieldValue))
                Else
                    propertyInfo.SetValue(entity, If(UserSettings.SharedSettingsPage1.AllCaps, fieldValue.ToUpper, fieldValue))
                End If

            End If
        ElseIf mappedField.MappedMelriBexField.DataType IsNot Nothing AndAlso mappedField.MappedMelriBexField.DataType.ToLower.Contains("date") Then
            ' Only dates strictly inside the SQL Server datetime range are stored. An out-of-range
            ' date leaves the property unchanged, and a blank value clears it.
            If IsDate(fieldValue) AndAlso CDate(fieldValue) > SqlDateTime.MinValue AndAlso CDate(fieldValue) < SqlDateTime.MaxValue Then
                propertyInfo.SetValue(entity, CDate(fieldValue))
            ElseIf String.IsNullOrWhiteSpace(fieldValue) Then
                propertyInfo.SetValue(entity, Nothing)
            End If
        ElseIf mappedField.MappedMelriBexField.DataType IsNot Nothing AndAlso mappedField.MappedMelriBexField.DataType.ToLower.Equals("int", StringComparison.OrdinalIgnoreCase) Then
            ' The value must be numeric and strictly between the int bounds; CInt then rounds, so
            ' "7.5" stores 8.
            If IsNumeric(fieldValue) AndAlso CLng(fieldValue) > sql_server_min_int_value AndAlso CLng(fieldValue) < sql_server_max_int_value Then
                Try
                    propertyInfo.SetValue(entity, CInt(fieldValue))
                Catch ex As OverflowException
                End Try
            End If
        ElseIf mappedField.MappedMelriBexField.DataType IsNot Nothing AndAlso mappedField.MappedMelriBexField.DataType.ToLower.Equals("money", StringComparison.OrdinalIgnoreCase) Then
            ' Any numeric text becomes a Decimal, so "1,250.50" in US culture gives 1250.5.
            If IsNumeric(fieldValue) Then
                Try
                    propertyInfo.SetValue(entity, CDec(fieldValue))
                Catch ex As OverflowException
                End Try
            End If
        ElseIf mappedField.MappedMelriBexField.DataType IsNot Nothing AndAlso mappedField.MappedMelriBexField.DataType.ToLower.Equals("bit", StringComparison.OrdinalIgnoreCase) Then
            Try
                ' Only "true" or "1", in any case, give True; anything else, including blank,
                ' gives False.
                Dim bitFlag = (fieldValue.Trim.Equals("true", StringComparison.OrdinalIgnoreCase) OrElse fieldValue.Trim.Equals("1", StringComparison.OrdinalIgnoreCase))
                propertyInfo.SetValue(entity, bitFlag)
            Catch ex As OverflowException
            End Try
        End If
    End Sub
#End Region

End Class
End Namespace
