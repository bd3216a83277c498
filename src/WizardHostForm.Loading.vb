' Fills the wizard's pick lists and restores saved choices into the form. The field-name function
' turns a wizard target field into the property name it stands for, and the answer sometimes
' depends on the step-1 choice kept in PersistedData. The mapping loader checks a saved field
' mapping against the file fields bound to GridControlFileFields. If the mapping passes, it
' becomes the persisted mapping, and its targets are removed from the available-field grid. The
' two saved-list loaders scan the data directory for files by name prefix and fill their combo
' boxes, with a loading flag raised while they do so. The other loaders bind combo boxes to an
' enum and to the instruments of the selected database.
Imports System.IO
Imports System.Xml.Serialization
Imports DataIntegrationWizard.Enums
Imports DataIntegrationWizard.POCO
Imports DevExpress.XtraEditors
Imports DevExpress.XtraEditors.DXErrorProvider
Imports DevExpress.XtraWizard
Imports DocuPro.Common.Enums
Imports DocuPro.Common.POCO
Imports DocuPro.Common.POCO.Lookups
Imports DocuPro.Services
Imports DevExpress.XtraGrid.Views.Grid
Imports DocuPro.Common.Criteria

Partial Public Class WizardHostForm
    Inherits System.Windows.Forms.Form

#Region "Constants"

#End Region
#Region "Controls"

#End Region
#Region "Methods"

    ''' <summary>
    ''' Maps each wizard field to a property-name string. Most fields are fixed, but ReturnTo,
    ''' CustomerName and the customer address, city, state and zip fields depend on
    ''' PersistedData.Step1Choice. The function returns String.Empty for any field not listed, and
    ''' for CustomerCity, CustomerState or CustomerZip when Step1Choice is neither CustomerImport
    ''' nor CreateReceipsFromDocuments, so callers must expect an empty result.
    ''' </summary>
    Private Function _GetPropertyFieldName(ByVal field As DataIntegrationWizardMelriBexFields) As String
        Dim propertyFieldName As String = String.Empty

        Select Case field

            ' The combined, date-only and time-only variants all resolve to the single
            ' DateRecorded property, so any of the three source columns writes to the same place.
            Case DataIntegrationWizardMelriBexFields.RecordDateTime, DataIntegrationWizardMelriBexFields.RecordDate, DataIntegrationWizardMelriBexFields.RecordTime

                propertyFieldName = "DateRecorded"

            Case DataIntegrationWizardMelriBexFields.DocNumber
                propertyFieldName = "DocumentNumber"
            Case DataIntegrationWizardMelriBexFields.DocID
                propertyFieldName = "DocumentId"
            ' For these fields the enum member name is the property name, so ToString is used
            ' directly; for example Township gives "Township" and ChargeTotal gives "ChargeTotal".
            ' Renaming a member in this list changes the property name that is produced.
            Case DataIntegrationWizardMelriBexFields.Book, DataIntegrationWizardMelriBexFields.Page, DataIntegrationWizardMelriBexFields.VolCert, DataIntegrationWizardMelriBexFields.Section, DataIntegrationWizardMelriBexFields.Township, DataIntegrationWizardMelriBexFields.Range, DataIntegrationWizardMelriBexFields.Lot, DataIntegrationWizardMelriBexFields.Block, DataIntegrationWizardMelriBexFields.AbstractNumber, DataIntegrationWizardMelriBexFields.SurveyName, DataIntegrationWizardMelriBexFields.Custom1, DataIntegrationWizardMelriBexFields.Custom2, DataIntegrationWizardMelriBexFields.Custom3, DataIntegrationWizardMelriBexFields.DocumentDate, DataIntegrationWizardMelriBexFields.Consideration, DataIntegrationWizardMelriBexFields.MortgageAmount, DataIntegrationWizardMelriBexFields.BookTypeID, DataIntegrationWizardMelriBexFields.InstrumentId, DataIntegrationWizardMelriBexFields.CityId, DataIntegrationWizardMelriBexFields.CityName, DataIntegrationWizardMelriBexFields.SubdivisionId, DataIntegrationWizardMelriBexFields.Condo, DataIntegrationWizardMelriBexFields.ExpirationDate, DataIntegrationWizardMelriBexFields.TownshipDirection, DataIntegrationWizardMelriBexFields.RangeDirection, DataIntegrationWizardMelriBexFields.CustomerId, DataIntegrationWizardMelriBexFields.ReturnCity, DataIntegrationWizardMelriBexFields.ReturnState, DataIntegrationWizardMelriBexFields.ReturnZip, DataIntegrationWizardMelriBexFields.DateReturned, DataIntegrationWizardMelriBexFields.ReceivedFrom, DataIntegrationWizardMelriBexFields.IsDocumentType, DataIntegrationWizardMelriBexFields.CanRelease, DataIntegrationWizardMelriBexFields.Restricted, DataIntegrationWizardMelriBexFields.Active, DataIntegrationWizardMelriBexFields.ShowMainTab, DataIntegrationWizardMelriBexFields.ShowFeeTab, DataIntegrationWizardMelriBexFields.ShowRelatingTab, DataIntegrationWizardMelriBexFields.ShowLegalsTab, DataIntegrationWizardMelriBexFields.ShowExtendedTab, DataIntegrationWizardMelriBexFields.ShowAssessorTab, DataIntegrationWizardMelriBexFields.ShowCollateralTab, DataIntegrationWizardMelriBexFields.Doclabel, DataIntegrationWizardMelriBexFields.DocumentLabel2, DataIntegrationWizardMelriBexFields.SalesReport, DataIntegrationWizardMelriBexFields.ERecord, DataIntegrationWizardMelriBexFields.MortgageRegistration, DataIntegrationWizardMelriBexFields.PT55, DataIntegrationWizardMelriBexFields.HasLabelsDefined, DataIntegrationWizardMelriBexFields.ExportToiDoc, DataIntegrationWizardMelriBexFields.ShowBirthTab, DataIntegrationWizardMelriBexFields.ShowDeathTab, DataIntegrationWizardMelriBexFields.ShowBusinessRegistrationTab, DataIntegrationWizardMelriBexFields.ShowNotesTab, DataIntegrationWizardMelriBexFields.LienSearch, DataIntegrationWizardMelriBexFields.FileNumber, DataIntegrationWizardMelriBexFields.AssessorNumber, DataIntegrationWizardMelriBexFields.RelatedBook, DataIntegrationWizardMelriBexFields.RelatedPage, DataIntegrationWizardMelriBexFields.ChargeTotal, DataIntegrationWizardMelriBexFields.DeathDate

                propertyFieldName = field.ToString

            Case DataIntegrationWizardMelriBexFields.ReturnTo

                ' When creating receipts from documents, ReturnTo becomes "ReturnName". Under any
                ' other step-1 choice it falls back to the member name "ReturnTo".
                If Me.PersistedData.Step1Choice = DataIntegrationWizardStep1Choice.CreateReceipsFromDocuments Then
                    propertyFieldName = "ReturnName"
                Else
                    propertyFieldName = field.ToString
                End If

            ' Three different notes fields collapse to the same "Notes" name, so the returned
            ' string alone cannot tell them apart.
            Case DataIntegrationWizardMelriBexFields.LegalNotes, DataIntegrationWizardMelriBexFields.DocumentNotes, DataIntegrationWizardMelriBexFields.SubdivisionNotes

                propertyFieldName = "Notes"

            Case DataIntegrationWizardMelriBexFields.City

                propertyFieldName = "CityName"

            ' Grantor and Grantee share "PartyName", just as their city, state, zip and address
            ' parts share one name each further down; the string does not say which party it
            ' belongs to.
            Case DataIntegrationWizardMelriBexFields.Grantor, DataIntegrationWizardMelriBexFields.Grantee

                propertyFieldName = "PartyName"

            Case DataIntegrationWizardMelriBexFields.InstrumentName

                propertyFieldName = "Name"

            Case DataIntegrationWizardMelriBexFields.CustomerName

                ' CustomerName keeps its own name for receipts and becomes the generic "Name"
                ' otherwise. InstrumentName and SubdivisionName also map to "Name".
                If Me.PersistedData.Step1Choice = DataIntegrationWizardStep1Choice.CreateReceipsFromDocuments Then
                    propertyFieldName = "CustomerName"
                Else
                    propertyFieldName = "Name"
                End If

            Case DataIntegrationWizardMelriBexFields.InstrumentCode, DataIntegrationWizardMelriBexFields.SubdivisionCode

                propertyFieldName = "Code"
            Case DataIntegrationWizardMelriBexFields.SubdivisionName

                propertyFieldName = "Name"

            Case DataIntegrationWizardMelriBexFields.SubdivisionDescription

                propertyFieldName = "Description"

            Case DataIntegrationWizardMelriBexFields.TRSId

                propertyFieldName = "TownshipRangeSectionID"

            Case DataIntegrationWizardMelriBexFields.GrantorCity, DataIntegrationWizardMelriBexFields.GranteeCity

                propertyFieldName = "City"

            Case DataIntegrationWizardMelriBexFields.GrantorState, DataIntegrationWizardMelriBexFields.GranteeState

                propertyFieldName = "State"

            Case DataIntegrationWizardMelriBexFields.GrantorZip, DataIntegrationWizardMelriBexFields.GranteeZip

                propertyFieldName = "ZipCode"

            Case DataIntegrationWizardMelriBexFields.CustomerAddress1, DataIntegrationWizardMelriBexFields.GrantorAddress1, DataIntegrationWizardMelriBexFields.GranteeAddress1

                If Me.PersistedData.Step1Choice = DataIntegrationWizardStep1Choice.CreateReceipsFromDocuments Then
                    propertyFieldName = "CustomerAddressLine1"
                Else
                    propertyFieldName = "AddressLine1"
                End If

            Case DataIntegrationWizardMelriBexFields.CustomerAddress2, DataIntegrationWizardMelriBexFields.GrantorAddress2, DataIntegrationWizardMelriBexFields.GranteeAddress2

                If Me.PersistedData.Step1Choice = DataIntegrationWizardStep1Choice.CreateReceipsFromDocuments Then
                    propertyFieldName = "CustomerAddressLine2"
                Else
                    propertyFieldName = "AddressLine2"
                End If

            Case DataIntegrationWizardMelriBexFields.ReturnAdd1

                propertyFieldName = "ReturnAddressLine1"

            Case DataIntegrationWizardMelriBexFields.ReturnAdd2

                propertyFieldName = "ReturnAddressLine2"

            Case DataIntegrationWizardMelriBexFields.CustomerCity

                ' Only two step-1 choices are handled here: CustomerImport gives "City" and
                ' receipts gives "CustomerCity". With any other choice the name stays
                ' String.Empty, and state and zip behave the same way.
                If Me.PersistedData.Step1Choice = DataIntegrationWizardStep1Choice.CustomerImport Then
                    propertyFieldName = "City"
                ElseIf Me.PersistedData.Step1Choice = DataIntegrationWizardStep1Choice.CreateReceipsFromDocuments Then
                    propertyFieldName = "CustomerCity"
                End If

            Case DataIntegrationWizardMelriBexFields.CustomerState

                If Me.PersistedData.Step1Choice = DataIntegrationWizardStep1Choice.CustomerImport Then
                    propertyFieldName = "State"
                ElseIf Me.PersistedData.Step1Choice = DataIntegrationWizardStep1Choice.CreateReceipsFromDocuments Then
                    propertyFieldName = "CustomerState"
                End If

            Case DataIntegrationWizardMelriBexFields.CustomerZip

                If Me.PersistedData.Step1Choice = DataIntegrationWizardStep1Choice.CustomerImport Then
                    propertyFieldName = "Zip"
                ElseIf Me.PersistedData.Step1Choice = DataIntegrationWizardStep1Choice.CreateReceipsFromDocuments Then
                    propertyFieldName = "CustomerZip"
                End If

            Case DataIntegrationWizardMelriBexFields.CustomerPhone

                propertyFieldName = "Phone"

            Case DataIntegrationWizardMelriBexFields.CustomerFax

                propertyFieldName = "Fax"

            Case DataIntegrationWizardMelriBexFields.CustomerActiveFlag

                propertyFieldName = "IsActive"

            Case DataIntegrationWizardMelriBexFields.RelatedDocNumber

                propertyFieldName = "RelatedDocumentNumber"

            Case DataIntegrationWizardMelriBexFields.BirthCity

                propertyFieldName = "CityBirth"

            Case DataIntegrationWizardMelriBexFields.BirthCounty

                propertyFieldName = "CountyBirth"

            Case DataIntegrationWizardMelriBexFields.BirthFathersName, DataIntegrationWizardMelriBexFields.DeathFathersName

                propertyFieldName = "Father"

            Case DataIntegrationWizardMelriBexFields.BirthGender, DataIntegrationWizardMelriBexFields.DeathGender

                propertyFieldName = "Gender"

            Case DataIntegrationWizardMelriBexFields.BirthDate, DataIntegrationWizardMelriBexFields.DeathBirthDate

                propertyFieldName = "BirthDate"

            Case DataIntegrationWizardMelriBexFields.BirthMothersName, DataIntegrationWizardMelriBexFields.DeathMothersName

                propertyFieldName = "Mother"

            Case DataIntegrationWizardMelriBexFields.BirthFirstName, DataIntegrationWizardMelriBexFields.DeathFirstName

                propertyFieldName = "FirstName"

            Case DataIntegrationWizardMelriBexFields.BirthLastName, DataIntegrationWizardMelriBexFields.DeathLastName

                propertyFieldName = "LastName"

            Case DataIntegrationWizardMelriBexFields.BirthMiddleName, DataIntegrationWizardMelriBexFields.DeathMiddleName

                propertyFieldName = "MiddleName"

            Case DataIntegrationWizardMelriBexFields.BirthAndDeathSuffix

                propertyFieldName = "Suffix"

            Case DataIntegrationWizardMelriBexFields.DeathSSN

                propertyFieldName = "SSN"

            Case DataIntegrationWizardMelriBexFields.DeathMaritalStatus

                propertyFieldName = "MaritalStatusID"

            Case DataIntegrationWizardMelriBexFields.DeathSurvivingSpouse

                propertyFieldName = "SurvivingSpouseName"

            Case DataIntegrationWizardMelriBexFields.DeathPlaceOfDeath

                propertyFieldName = "PlaceOfDeath"

            Case DataIntegrationWizardMelriBexFields.DeathInformant

                propertyFieldName = "Informant"

            Case DataIntegrationWizardMelriBexFields.DeathCemetery

                propertyFieldName = "Cemetery"

            Case DataIntegrationWizardMelriBexFields.DeathPlot

                propertyFieldName = "Plot"

            Case DataIntegrationWizardMelriBexFields.PT55SequenceNumber

                ' The PT55 fields map to abbreviated names that differ from their enum members:
                ' SeqNumber here and ExemptionNo below.
                propertyFieldName = "SeqNumber"

            Case DataIntegrationWizardMelriBexFields.PT55ExemptionNumber

                propertyFieldName = "ExemptionNo"

        End Select

        ' Fields left unmatched by every Case, or unmatched by an inner If, return String.Empty.
        Return propertyFieldName

    End Function

    ''' <summary>
    ''' Applies a saved mapping to the current file in three checks, and any failure stops the load.
    ''' The checks are delete-mode target restrictions, an equal field count, and every current file
    ''' field name being present in the saved set. Each failure shows a message and resets the
    ''' saved-mapping combo to index 0, the blank entry that _LoadSavedMappings puts first. If the
    ''' file-field grid has no data source, nothing happens.
    ''' </summary>
    Private Sub _LoadSelectedMappedFields(ByVal savedSettings As MappedFieldSettings)
        Dim currFileFields As List(Of DataIntegrationWizardMappedField) = CType(GridControlFileFields.DataSource, List(Of DataIntegrationWizardMappedField))
        Dim canContinue As Boolean = True

        If (currFileFields IsNot Nothing) Then
            ' These four targets are the only ones a mapping may use when the step-2 choice is
            ' PermanentlyDelete.
            Dim allowedDeleteFields As New List(Of DataIntegrationWizardMelriBexFields)
            allowedDeleteFields.Add(DataIntegrationWizardMelriBexFields.Book)
            allowedDeleteFields.Add(DataIntegrationWizardMelriBexFields.DocNumber)
            allowedDeleteFields.Add(DataIntegrationWizardMelriBexFields.Page)
            allowedDeleteFields.Add(DataIntegrationWizardMelriBexFields.VolCert)

            If Me.PersistedData.Step2Choice = DataIntegrationWizardStep2Choice.PermanentlyDelete Then
                ' Saved items with no mapped target are skipped. The first item mapped to any
                ' target outside the allowed four aborts the whole load, before the count and name
                ' checks run.
                For Each item As DataIntegrationWizardMappedField In savedSettings.MappedFields
                    If item.MappedMelriBexField IsNot Nothing Then
                        If Not allowedDeleteFields.Contains(CType(item.MappedMelriBexField.Field, DataIntegrationWizardMelriBexFields)) Then
                            MessageBox.Show(Me, "Unable to load saved mappings because the file contains mappings that are not allowed when processing a delete file. Please create and save a mapping specifically for processing delete files.", "Unable To Load", MessageBoxButtons.OK, MessageBoxIcon.Information)
                            ComboBoxSavedFieldMappings.SelectedIndex = 0
                            Exit Sub
                        End If
                    End If
                Next
            End If

            ' The counts must match first; for example, a file with 12 columns against a saved
            ' mapping of 11 goes straight to the message in the Else branch.
            If currFileFields.Count = savedSettings.MappedFields.Count Then
                For Each currItem As DataIntegrationWizardMappedField In currFileFields
                    Dim foundMatch As Boolean = False

                    For Each savedItem As DataIntegrationWizardMappedField In savedSettings.MappedFields
                        ' Names are compared case-insensitively, so a file column "DocNum" matches
                        ' a saved "DOCNUM". Only presence is checked, not position, and the grid
                        ' then takes the saved list in the saved order.
                        If savedItem.FileFieldName.Equals(currItem.FileFieldName, StringComparison.OrdinalIgnoreCase) Then
                            foundMatch = True
                            Exit For
                        End If
                    Next

                    If Not foundMatch Then
                        MessageBox.Show(Me, "Unable to load saved mappings because the file contains different fields than the saved mapping.", "Unable To Load", MessageBoxButtons.OK, MessageBoxIcon.Information)
                        ComboBoxSavedFieldMappings.SelectedIndex = 0
                        canContinue = False
                        Exit For
                    End If
                Next

                If canContinue Then
                    ' The saved settings object becomes the persisted mapping, and its
                    ' MappedFields list is bound directly as the file-field grid's data source, so
                    ' both refer to the same list instance.
                    Me.PersistedData.MappedFieldSettings = savedSettings

                    GridControlFileFields.DataSource = savedSettings.MappedFields
                    GridViewFileFields.BestFitColumns()
                    GridViewFileFields.Focus()
                    GridViewFileFields.MoveFirst()

                    ' The available-target grid's list is edited in place. Each target already
                    ' used by the saved mapping is removed, unless it allows mapping from multiple
                    ' source fields, so single-source targets cannot be picked a second time.
                    Dim currMelriBexFields As List(Of MelriBexField) = CType(GridControlMelriBexFields.DataSource, List(Of MelriBexField))

                    For Each mapping As DataIntegrationWizardMappedField In savedSettings.MappedFields
                        If mapping.MappedMelriBexField IsNot Nothing Then
                            ' The predicate already excludes multi-source targets. SingleOrDefault
                            ' returns Nothing when the target is absent, for example when it was
                            ' removed earlier in this loop, and in that case nothing is removed.
                            ' It throws if the list holds two matching single-source entries.
                            Dim docuProField As MelriBexField = currMelriBexFields.SingleOrDefault(Function(m) Not m.AllowMappingFromMultipleSourceFields AndAlso m.Field = mapping.MappedMelriBexField.Field)

                            If docuProField IsNot Nothing AndAlso Not docuProField.AllowMappingFromMultipleSourceFields Then
                                currMelriBexFields.Remove(docuProField)
                            End If
                        End If
                    Next

                    ' The edited list is assigned back as the data source after the removals, and
                    ' then both grids are refitted and moved to their first row.
                    GridControlMelriBexFields.DataSource = currMelriBexFields
                    GridViewMelriBexFields.BestFitColumns()
                    GridViewMelriBexFields.MoveFirst()
                    GridViewMelriBexFields.Focus()
                End If
            Else
                MessageBox.Show(Me, "Unable to load saved mappings because there are a different number of fields in your file than in the saved mapping.", "Unable To Load", MessageBoxButtons.OK, MessageBoxIcon.Information)
                ComboBoxSavedFieldMappings.SelectedIndex = 0
            End If
        End If
    End Sub

    ''' <summary>
    ''' Lists every ImageFileNameFormat value. Each item holds the enum value as Value and the
    ''' enum's description text, from EnumHelpers, as DisplayText; the DisplayMember and ValueMember
    ''' names below refer to those two members.
    ''' </summary>
    Private Sub _LoadFileNameFormats()
        ComboBoxFilenameFormat.Items.Clear()

        Dim comboItems As New List(Of StandardComboBoxItem)

        For Each eValue As ImageFileNameFormat In [Enum].GetValues(GetType(ImageFileNameFormat))

            comboItems.Add(New StandardComboBoxItem(eValue, DocuPro.Common.Core.EnumHelpers.GetEnumDescription(eValue)))

        Next

        ComboBoxFilenameFormat.DataSource = comboItems
        ComboBoxFilenameFormat.DisplayMember = "DisplayText"
        ComboBoxFilenameFormat.ValueMember = "Value"
    End Sub

    ''' <summary>
    ''' Runs only when a database is selected in DatabaseSettingsControlMain; otherwise the
    ''' instrument combo keeps whatever it was bound to before. The service is built from that
    ''' database's connection string, so the list reflects the current selection.
    ''' </summary>
    Private Sub _LoadInstruments()
        If DatabaseSettingsControlMain.SelectedDatabase IsNot Nothing Then
            Dim instrumentService As New InstrumentService(DatabaseSettingsControlMain.SelectedDatabase.ConnectionString)
            Dim criteria As New InstrumentCriteria
            criteria.IncludeAdditionalItemFirst = True
            criteria.AdditionalItemFirstText = String.Empty
            Dim instrumentList As List(Of StandardComboBoxItem) = instrumentService.GetInstrumentsForSelection(criteria)
            ComboBoxInstrument.DataSource = instrumentList
            ComboBoxInstrument.DisplayMember = "DisplayText"
            ComboBoxInstrument.ValueMember = "Value"
        End If
    End Sub

    ''' <summary>
    ''' Rebuilds the saved-mapping list from files in the data directory. IsLoadingFieldMappingsList
    ''' is True for the whole rebuild and set back to False at the end. The optional selectedSetting
    ''' is applied afterwards, so a caller can reselect a mapping it has just saved.
    ''' </summary>
    Private Sub _LoadSavedMappings(Optional ByVal selectedSetting As String = "")
        Me.IsLoadingFieldMappingsList = True

        Dim dataDirectory As String = _GetDataDirectory()

        ' If the data directory does not exist, the combo is not cleared and keeps its previous
        ' items, but selectedSetting is still applied below.
        If Directory.Exists(dataDirectory) Then
            ComboBoxSavedFieldMappings.Items.Clear()
            ' The blank first item is index 0, which _LoadSelectedMappedFields selects whenever a
            ' load is refused.
            ComboBoxSavedFieldMappings.Items.Add(String.Empty)
            Dim dataDirectoryInfo As New DirectoryInfo(dataDirectory)
            Dim settingSuffix As String = String.Empty

            ' Any file whose name starts with field_mappings_prefix counts as a saved mapping.
            ' _GetFieldMappingNameFromFile turns the file name into the text shown, and entries
            ' appear in the order GetFiles returns them.
            For Each settingFile As FileInfo In dataDirectoryInfo.GetFiles(String.Format("{0}*", field_mappings_prefix))
                settingSuffix = _GetFieldMappingNameFromFile(settingFile.Name)
                ComboBoxSavedFieldMappings.Items.Add(settingSuffix)
            Next
        End If

        If Not String.IsNullOrWhiteSpace(selectedSetting) Then
            ' Setting Text to a name that matches an item selects that item.
            ComboBoxSavedFieldMappings.Text = selectedSetting
        End If

        Me.IsLoadingFieldMappingsList = False
    End Sub

    ''' <summary>
    ''' Builds the shared-settings list in two passes over the data directory. The first pass takes
    ''' page-1 files. The second takes files with the old prefix, but skips any whose name contains
    ''' either page prefix, and adds a name only if it is not already listed. A setting present in
    ''' both the page-1 and old formats therefore appears once.
    ''' </summary>
    Private Sub _LoadSharedSettings(Optional ByVal selectedSetting As String = "")
        Me.IsLoadingSharedSettingsList = True

        Dim dataDirectory As String = _GetDataDirectory()

        If Directory.Exists(dataDirectory) Then
            ComboBoxSavedSharedSettings.Items.Clear()
            ComboBoxSavedSharedSettings.Items.Add(String.Empty)

            Dim dataDirectoryInfo As New DirectoryInfo(dataDirectory)
            Dim settingSuffix As String = String.Empty
            Dim settingList As New List(Of String)

            ' Each page-1 file adds its display name, derived by stripping
            ' shared_settings_page_1_prefix. The file name is also recorded in settingList.
            For Each settingFile As FileInfo In dataDirectoryInfo.GetFiles(String.Format("{0}*", shared_settings_page_1_prefix))
                settingSuffix = _GetSharedSettingNameFromFile(settingFile.Name, shared_settings_page_1_prefix)
                ComboBoxSavedSharedSettings.Items.Add(settingSuffix)
                settingList.Add(settingFile.Name)
            Next

            For Each settingFile As FileInfo In dataDirectoryInfo.GetFiles(String.Format("{0}*", shared_settings_old_prefix))
                ' This skip keeps page-1 and page-2 files that also match the old-prefix pattern
                ' from being listed a second time. Page-2 files never produce an entry of their
                ' own.
                If Not settingFile.Name.Contains(shared_settings_page_1_prefix) AndAlso Not settingFile.Name.Contains(shared_settings_page_2_prefix) Then
                    settingSuffix = _GetSharedSettingNameFromFile(settingFile.Name, shared_settings_old_prefix)
                    ' Items are strings, so Contains compares by value. For example, a name
                    ' already added from its page-1 file is not added again when an old-format
                    ' file gives the same name.
                    If Not ComboBoxSavedSharedSettings.Items.Contains(settingSuffix) Then
                        If Not ComboBoxSavedSharedSettings.Items.Contains(settingSuffix) Then
                            ComboBoxSavedSharedSettings.Items.Add(settingSuffix)
                        End If
                    End If
                End If
            Next
        End If

        If Not String.IsNullOrWhiteSpace(selectedSetting) Then
            ComboBoxSavedSharedSettings.Text = selectedSetting
        End If

        ' The flag is cleared only after the list and the optional selection are both in place.
        Me.IsLoadingSharedSettingsList = False
    End Sub

#End Region

End Class
