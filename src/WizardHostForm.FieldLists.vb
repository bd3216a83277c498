Imports System.ComponentModel
Imports DataIntegrationWizard.CsvImportHelper
Imports DataIntegrationWizard.MelriBexDBImportHelper
Imports DataIntegrationWizard.Enums
Imports DataIntegrationWizard.Extensions
Imports DataIntegrationWizard.POCO
Imports DataIntegrationWizard.POCO.ApplicationData
Imports DevExpress.XtraEditors
Imports DevExpress.XtraGrid.Views.Base
Imports DevExpress.XtraGrid.Views.Grid
Imports DocuPro.Common.Core
Imports DocuPro.Common.POCO
Imports DocuPro.Common.POCO.Lookups
Imports DocuPro.Services
Imports DocuProSecUtil
Imports System.IO

Partial Public Class WizardHostForm
    Inherits System.Windows.Forms.Form

    ''' <summary>
    ''' Returns NullChar when no option is checked. For Other, only the first character of the text
    ''' box is used. Example: "||" gives "|".
    ''' </summary>
    Private Function _GetDelimiter() As Char
        Dim retVal As Char = ControlChars.NullChar

        ' Starting from NullChar lets the If chain below run without an Else branch. When none of
        ' the four options is checked, the chain falls through and this value is returned
        ' unchanged.
        If RadioButtonCommaDelimiter.Checked Then
            retVal = ","
        ElseIf RadioButtonPipeDelimiter.Checked Then
            retVal = "|"
        ElseIf RadioButtonTabDelimiter.Checked Then
            ' vbTab is a one-character string constant, so assigning it to a Char keeps exactly
            ' the tab character.
            retVal = vbTab
        ElseIf RadioButtonOtherDelimiter.Checked Then
            ' The Other text box is read when this runs, not when the radio button was checked.
            ' The delimiter therefore reflects whatever the box holds at the moment a caller asks
            ' for it.
            retVal = CChar(TextBoxOtherDelimiter.Text)
        End If

        Return retVal
    End Function

    ''' <summary>
    ''' Replace removes every occurrence, not just a leading prefix or trailing extension. ".xml"
    ''' matches case-sensitively, so ".XML" stays. Example: "Field_Mappings_Deeds.xml" gives
    ''' "Deeds".
    ''' </summary>
    Private Function _GetFieldMappingNameFromFile(filename As String) As String
        ' The input is treated as a bare file name. Only the prefix and ".xml" are removed, so any
        ' directory part in the argument would stay in the returned name.
        Dim retVal As String = filename.Replace(field_mappings_prefix, String.Empty) _
                                       .Replace(".xml", String.Empty)

        Return retVal
    End Function

    ''' <summary>
    ''' Example: "Page1_Deeds.xml" with prefix "Page1" gives "_Deeds". TrimStart then drops every
    ''' leading underscore, giving "Deeds".
    ''' </summary>
    Private Function _GetSharedSettingNameFromFile(filename As String, filePrefix As String) As String
        ' Unlike _GetFieldMappingNameFromFile, the prefix is passed in, so one helper serves every
        ' settings page. TrimStart only touches the front, so underscores inside the name remain.
        ' Example: "Page1_My_Deeds.xml" with prefix "Page1" becomes "_My_Deeds.xml", then
        ' "_My_Deeds", then "My_Deeds".
        Dim retVal As String = filename.Replace(filePrefix, String.Empty) _
                                       .Replace(".xml", String.Empty) _
                                       .TrimStart("_")
        Return retVal
    End Function

    ''' <summary>
    ''' Progress and cancellation are both enabled. Calling this again makes a new worker, and the
    ''' old worker keeps its own handlers.
    ''' </summary>
    Private Sub _InitializeIntegrationWorker()
        ' Assigning a new instance to _integrationWorker gives a worker that is not busy.
        ' RunWorkerAsync on a worker that is still busy throws InvalidOperationException, so a
        ' fresh worker avoids that on a rerun.
        _integrationWorker = New BackgroundWorker()
        ' ReportProgress throws InvalidOperationException unless this flag is True. The
        ' ProgressChanged handler wired below only fires through ReportProgress calls.
        _integrationWorker.WorkerReportsProgress = True
        ' CancelAsync throws InvalidOperationException unless this flag is True. Cancellation is
        ' only a request: the DoWork handler has to notice it through CancellationPending and stop
        ' on its own.
        _integrationWorker.WorkerSupportsCancellation = True
        ' When RunWorkerAsync is called from the UI thread, ProgressChanged and RunWorkerCompleted
        ' are raised back on that thread, so those handlers may update controls such as
        ' ProgressBarControlFinish. DoWork runs on a thread-pool thread and must not touch
        ' controls directly.
        AddHandler _integrationWorker.ProgressChanged, AddressOf IntegrationWorker_ProgressChanged
        AddHandler _integrationWorker.DoWork, AddressOf IntegrationWorker_DoWork
        ' The three handlers are attached once to each new instance. Calling this method again
        ' therefore never subscribes the same worker twice.
        AddHandler _integrationWorker.RunWorkerCompleted, AddressOf IntegrationWorker_RunWorkerCompleted
    End Sub

    ''' <summary>
    ''' Sets Maximum so that each Step of 1 matches one file or one data row, starting from 0. A
    ''' choice not listed below leaves Maximum unchanged.
    ''' </summary>
    Private Sub _InitializeProgressBar()
        ' EditValue is reset before any branch runs. A rerun therefore starts the bar empty, even
        ' in the paths below that leave Maximum as it was.
        ProgressBarControlFinish.EditValue = 0
        ProgressBarControlFinish.Properties.Step = 1

        ' Only the Step 1 choice decides how the total is counted: image files alone, data lines
        ' alone, or both added together. Each branch reads its paths from SharedSettingsPage1, so
        ' those settings must be filled in before this runs.
        If PersistedData.Step1Choice = DataIntegrationWizardStep1Choice.ImagesOnly Then
            ' Creating a DirectoryInfo does not check that the folder exists. A missing or
            ' unreadable folder only surfaces when GetFiles runs on the next statement.
            Dim di As New IO.DirectoryInfo(PersistedData.SharedSettingsPage1.ImagesFolder)
            ' Counts every file of any extension in all subfolders, except hidden ones. GetFiles
            ' throws if ImagesFolder does not exist.
            Dim aryFi As IO.FileInfo() = di.GetFiles("*.*", IO.SearchOption.AllDirectories)
            ' Count with a predicate walks the array once and tests each file's own attributes. A
            ' visible file inside a hidden subfolder is therefore still counted.
            Dim fileCount As Integer = aryFi.Count(Function([file]) Not [file].Attributes.HasFlag(FileAttributes.Hidden))
            ' An images folder with no visible files sets Maximum to 0.
            ProgressBarControlFinish.Properties.Maximum = fileCount
        ElseIf PersistedData.Step1Choice = DataIntegrationWizardStep1Choice.DataOnly OrElse
               PersistedData.Step1Choice = DataIntegrationWizardStep1Choice.DataFileWithMappedImages OrElse
               PersistedData.Step1Choice = DataIntegrationWizardStep1Choice.InstrumentImport OrElse
               PersistedData.Step1Choice = DataIntegrationWizardStep1Choice.CitiesImport OrElse
               PersistedData.Step1Choice = DataIntegrationWizardStep1Choice.SubdivisionsImport OrElse
               PersistedData.Step1Choice = DataIntegrationWizardStep1Choice.TRSImport OrElse
               PersistedData.Step1Choice = DataIntegrationWizardStep1Choice.CustomerImport OrElse
               PersistedData.Step1Choice = DataIntegrationWizardStep1Choice.CreateReceipsFromDocuments Then
            ' When the data file is missing, a warning is shown and Maximum keeps its previous
            ' value.
            If IO.File.Exists(PersistedData.SharedSettingsPage1.DataFile) Then
                ' ReadLines counts every line, blank ones included. Example: a 101-line file with
                ' headers gives a Maximum of 100.
                Dim rowCount As Integer = File.ReadLines(PersistedData.SharedSettingsPage1.DataFile).Count
                ' The line count above streams the file through ReadLines without keeping the
                ' lines. The header flag tested here is the page 1 setting, not something detected
                ' from the file's content.
                If PersistedData.SharedSettingsPage1.DataFileHasHeaders Then
                    'Subtract the header row.
                    rowCount -= 1
                End If

                ' For DataOnly and every other row-based choice listed above, the bar expects one
                ' Step per counted line. Any blank line in the file counts as one step.
                ProgressBarControlFinish.Properties.Maximum = rowCount
            Else
                ' The warning is shown with this form as owner, and the method then simply returns
                ' without stopping the wizard. EditValue stays at 0 and Maximum keeps its old
                ' value.
                MessageBox.Show(Me, "Data file does not exist. Please go back and select a valid data file.", "Missing Data File", MessageBoxButtons.OK, MessageBoxIcon.Warning)
            End If
        ElseIf PersistedData.Step1Choice = DataIntegrationWizardStep1Choice.ImagesAndData Then
            ' Only the data file is checked here; a missing images folder still makes GetFiles
            ' throw.
            If IO.File.Exists(PersistedData.SharedSettingsPage1.DataFile) Then
                Dim di As New IO.DirectoryInfo(PersistedData.SharedSettingsPage1.ImagesFolder)
                ' Only .Tif files count here, unlike in the ImagesOnly branch. A three-letter
                ' extension pattern also matches longer extensions such as .tiff.
                Dim aryFi As IO.FileInfo() = di.GetFiles("*.Tif", IO.SearchOption.AllDirectories)
                ' Hidden image files are left out here the same way as in the ImagesOnly branch.
                Dim imageFileCount As Integer = aryFi.Count(Function([file]) Not [file].Attributes.HasFlag(FileAttributes.Hidden))
                ' The data file is counted separately so its lines can be added to the image
                ' count. Blank lines are included, just as in the row-based branch.
                Dim dataFileRowCount As Integer = File _
                    .ReadLines(PersistedData.SharedSettingsPage1.DataFile).Count

                ' Example: 40 images and a 101-line data file with headers give 140. Only one
                ' header row is subtracted.
                Dim totalRowCount As Integer = imageFileCount + dataFileRowCount

                If PersistedData.SharedSettingsPage1.DataFileHasHeaders Then
                    'Subtract the number of headers.
                    totalRowCount -= 1
                End If

                ' One bar now covers both kinds of work. With Step at 1, it reaches Maximum only
                ' after one step per counted image plus one per counted data line.
                ProgressBarControlFinish.Properties.Maximum = totalRowCount
            Else
                ' This is the same warning as in the row-based branch. When the data file is
                ' missing, the images folder is not counted at all.
                MessageBox.Show(Me, "Data file does not exist. Please go back and select a valid data file.", "Missing Data File", MessageBoxButtons.OK, MessageBoxIcon.Warning)
            End If
        End If
    End Sub

    ''' <summary>
    ''' Does nothing when no database is selected, so the previous list stays in place.
    ''' </summary>
    Private Sub _LoadDepartments()
        ' SelectedDatabase comes from the database settings control on this form. This call has an
        ' effect only after the user has picked a database there.
        If DatabaseSettingsControlMain.SelectedDatabase IsNot Nothing Then
            ' A new DepartmentService is built from the chosen database's connection string on
            ' every call. Switching databases and calling again therefore loads that database's
            ' departments.
            Dim svc As New DepartmentService(DatabaseSettingsControlMain.SelectedDatabase.ConnectionString)
            ' The criteria ask the service for an extra first item whose text is empty.
            Dim criteria As New DocuPro.Common.Criteria.DepartmentCriteria() With {
                .IncludeAdditionalItemFirst = True,
                .AdditionalFirstItemText = String.Empty
            }
            ' The service returns items already shaped as StandardComboBoxItem objects, which the
            ' member names set below refer to.
            Dim departments As List(Of StandardComboBoxItem) = svc.GetDepartmentsForSelection(criteria)
            ' Assigning DataSource replaces whatever list was bound before, so a second call swaps
            ' the departments in place rather than appending to them.
            ComboBoxDepartmentSelection.DataSource = departments
            ' These member names are matched by string against StandardComboBoxItem properties, so
            ' renaming those properties breaks the display without a compile error.
            ComboBoxDepartmentSelection.DisplayMember = "DisplayText"
            ' With ValueMember set, SelectedValue returns the chosen item's Value property rather
            ' than the item itself. The blank first item carries whatever Value the service gave
            ' it.
            ComboBoxDepartmentSelection.ValueMember = "Value"
        End If
    End Sub

    ''' <summary>
    ''' Builds one mappable target field from the enum value: table, column name and property name.
    ''' Column type details come from the database only when a table name is known.
    ''' </summary>
    Private Function _GetMelriBexField(field As DataIntegrationWizardMelriBexFields) As MelriBexField
        ' A fresh object is filled from three separate lookups keyed on the same enum value. Only
        ' the table name then decides whether the database is asked for more.
        Dim proField As New MelriBexField()
        ' An empty or whitespace table name skips the database load and sends the field down the
        ' ElseIf branch below.
        proField.TableName = _GetMelriBexTableNameForField(field)
        ' The column name can depend on PersistedData.Step1Choice. The same enum value can
        ' therefore produce a different column when the wizard's first choice changes, and this
        ' should be reloaded after that choice changes.
        proField.MelriBexFieldName = _GetMelriBexFieldName(field)
        proField.PropertyFieldName = _GetPropertyFieldName(field)
        ' Field is set before the database load so LoadMelriBexField receives it. The description
        ' lookup further down reads Field from whichever object proField holds by then.
        proField.Field = field
        ' Only LegalNotes and DocumentNotes accept several source columns; both map to the Notes
        ' column in _GetMelriBexFieldName.
        proField.AllowMappingFromMultipleSourceFields = field = DataIntegrationWizardMelriBexFields.LegalNotes _
            Or field = DataIntegrationWizardMelriBexFields.DocumentNotes

        ' A field with a table name is reloaded through UtilitiesService, which needs
        ' SelectedDatabase to be set. The object the service returns replaces proField.
        If Not String.IsNullOrWhiteSpace(proField.TableName) Then
            ' A new UtilitiesService is created for every field that has a table. Building the
            ' full list therefore makes one service and one load call per such field.
            Dim svc As New UtilitiesService(DatabaseSettingsControlMain.SelectedDatabase.ConnectionString)
            proField = svc.LoadMelriBexField(proField)
        ElseIf proField.Field = 26 OrElse
                proField.Field = 27 Then
            ' Fields 26 and 27 have no table but get fixed type values instead of a database
            ' lookup. Other table-less fields keep the defaults of a new MelriBexField.
            proField.DataType = "varchar"
            proField.MaxLength = "n/a"
        End If

        ' This runs after the database load, so the enum description always wins over any
        ' FieldName the service returned.
        If proField.Field <> 0 Then
            ' The value is cast back to the enum so the helper receives the enum type rather than
            ' a bare number. If the returned object's Field were 0, FieldName would keep whatever
            ' the service set.
            proField.FieldName = EnumHelpers.GetEnumDescription(CType(proField.Field, DataIntegrationWizardMelriBexFields))
        End If

        Return proField
    End Function

    ''' <summary>
    ''' Maps a wizard field to its column name in the target table. Some names depend on
    ''' Step1Choice. Fields not listed return an empty string.
    ''' </summary>
    Private Function _GetMelriBexFieldName(field As DataIntegrationWizardMelriBexFields) As String
        Dim retVal As String = String.Empty

        ' Select Case runs only the first Case that matches. If an enum member appeared in two
        ' Case lists, it would take the earlier mapping.
        Select Case field
            ' Adding a member to this first group is the simplest way to map it when the column
            ' and the enum member share a name.
            Case DataIntegrationWizardMelriBexFields.DocNumber,
                 DataIntegrationWizardMelriBexFields.Book,
                 DataIntegrationWizardMelriBexFields.Page,
                 DataIntegrationWizardMelriBexFields.VolCert,
                 DataIntegrationWizardMelriBexFields.RecordDateTime,
                 DataIntegrationWizardMelriBexFields.SubdivisionName,
                 DataIntegrationWizardMelriBexFields.Lot,
                 DataIntegrationWizardMelriBexFields.Block,
                 DataIntegrationWizardMelriBexFields.AbstractNumber,
                 DataIntegrationWizardMelriBexFields.SurveyName,
                 DataIntegrationWizardMelriBexFields.Custom1,
                 DataIntegrationWizardMelriBexFields.Custom2,
                 DataIntegrationWizardMelriBexFields.Custom3,
                 DataIntegrationWizardMelriBexFields.DocumentDate,
                 DataIntegrationWizardMelriBexFields.Consideration,
                 DataIntegrationWizardMelriBexFields.MortgageAmount,
                 DataIntegrationWizardMelriBexFields.BookTypeID,
                 DataIntegrationWizardMelriBexFields.InstrumentId,
                 DataIntegrationWizardMelriBexFields.CityId,
                 DataIntegrationWizardMelriBexFields.CityName,
                 DataIntegrationWizardMelriBexFields.SubdivisionId,
                 DataIntegrationWizardMelriBexFields.Condo,
                 DataIntegrationWizardMelriBexFields.ExpirationDate,
                 DataIntegrationWizardMelriBexFields.CustomerId,
                 DataIntegrationWizardMelriBexFields.ReturnAdd1,
                 DataIntegrationWizardMelriBexFields.ReturnAdd2,
                 DataIntegrationWizardMelriBexFields.ReturnCity,
                 DataIntegrationWizardMelriBexFields.ReturnState,
                 DataIntegrationWizardMelriBexFields.ReturnZip,
                 DataIntegrationWizardMelriBexFields.DateReturned,
                 DataIntegrationWizardMelriBexFields.ReceivedFrom,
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
                 DataIntegrationWizardMelriBexFields.SalesReport,
                 DataIntegrationWizardMelriBexFields.ERecord,
                 DataIntegrationWizardMelriBexFields.MortgageRegistration,
                 DataIntegrationWizardMelriBexFields.PT55,
                 DataIntegrationWizardMelriBexFields.HasLabelsDefined,
                 DataIntegrationWizardMelriBexFields.ExportToiDoc,
                 DataIntegrationWizardMelriBexFields.ShowBirthTab,
                 DataIntegrationWizardMelriBexFields.ShowDeathTab,
                 DataIntegrationWizardMelriBexFields.ShowBusinessRegistrationTab,
                 DataIntegrationWizardMelriBexFields.ShowNotesTab,
                 DataIntegrationWizardMelriBexFields.LienSearch,
                 DataIntegrationWizardMelriBexFields.DocID,
                 DataIntegrationWizardMelriBexFields.FileNumber,
                 DataIntegrationWizardMelriBexFields.AssessorNumber,
                 DataIntegrationWizardMelriBexFields.RelatedDocNumber,
                 DataIntegrationWizardMelriBexFields.RelatedBook,
                 DataIntegrationWizardMelriBexFields.RelatedPage,
                 DataIntegrationWizardMelriBexFields.ChargeTotal,
                 DataIntegrationWizardMelriBexFields.DeathDate
                ' These use the enum member name as the column name, so renaming a member changes
                ' the column it maps to.
                retVal = field.ToString()
            ' For receipts, the column is ReturnName; for any other Step 1 choice, ReturnTo falls
            ' back to its member name like the first group. Example: with DataOnly this returns
            ' "ReturnTo".
            Case DataIntegrationWizardMelriBexFields.ReturnTo
                If PersistedData.Step1Choice = DataIntegrationWizardStep1Choice.CreateReceipsFromDocuments Then
                    retVal = "ReturnName"
                Else
                    retVal = field.ToString()
                End If
            ' TRSImport uses Township, Range and Section; every other choice uses Twp, Rge and
            ' Sec.
            Case DataIntegrationWizardMelriBexFields.Township
                If PersistedData.Step1Choice = DataIntegrationWizardStep1Choice.TRSImport Then
                    retVal = "Township"
                Else
                    retVal = "Twp"
                End If
            Case DataIntegrationWizardMelriBexFields.Range
                If PersistedData.Step1Choice = DataIntegrationWizardStep1Choice.TRSImport Then
                    retVal = "Range"
                Else
                    retVal = "Rge"
                End If
            Case DataIntegrationWizardMelriBexFields.Section
                If PersistedData.Step1Choice = DataIntegrationWizardStep1Choice.TRSImport Then
                    retVal = "Section"
                Else
                    retVal = "Sec"
                End If
            Case DataIntegrationWizardMelriBexFields.LegalNotes,
                 DataIntegrationWizardMelriBexFields.DocumentNotes,
                 DataIntegrationWizardMelriBexFields.SubdivisionNotes
                ' SubdivisionNotes also maps to Notes here. Unlike LegalNotes and DocumentNotes,
                ' it is not flagged in _GetMelriBexField as accepting several source columns.
                retVal = "Notes"
            Case DataIntegrationWizardMelriBexFields.City
                ' City and the CityName member end up with the same column name, CityName; the
                ' latter gets it through ToString in the first group.
                retVal = "CityName"
            ' Grantor and Grantee share PartyName, so the column name alone does not tell the two
            ' roles apart.
            Case DataIntegrationWizardMelriBexFields.Grantor,
                DataIntegrationWizardMelriBexFields.Grantee
                retVal = "PartyName"
            Case DataIntegrationWizardMelriBexFields.CustomerName
                If PersistedData.Step1Choice = DataIntegrationWizardStep1Choice.CreateReceipsFromDocuments Then
                    retVal = "CustomerName"
                Else
                    retVal = "Name"
                End If
            Case DataIntegrationWizardMelriBexFields.InstrumentName
                ' Name is returned both here and, outside receipts, for CustomerName. Only the
                ' TableName set beside it in _GetMelriBexField can tell such fields apart.
                retVal = "Name"
            Case DataIntegrationWizardMelriBexFields.InstrumentCode
                retVal = "Code"
            Case DataIntegrationWizardMelriBexFields.SubdivisionCode
                retVal = "SubCode"
            Case DataIntegrationWizardMelriBexFields.SubdivisionDescription
                retVal = "Description"
            Case DataIntegrationWizardMelriBexFields.TownshipDirection
                ' The direction fields keep their abbreviated names under every choice. They do
                ' not switch for TRSImport the way Township, Range and Section do.
                retVal = "TwpDir"
            Case DataIntegrationWizardMelriBexFields.RangeDirection
                retVal = "RgeDir"
            Case DataIntegrationWizardMelriBexFields.GrantorCity,
                 DataIntegrationWizardMelriBexFields.GranteeCity
                ' Grantor and grantee city, state and zip map to the same plain names that the
                ' customer city, state and zip fields use outside receipts.
                retVal = "City"
            Case DataIntegrationWizardMelriBexFields.GrantorState,
                 DataIntegrationWizardMelriBexFields.GranteeState
                retVal = "State"
            Case DataIntegrationWizardMelriBexFields.GrantorZip,
                 DataIntegrationWizardMelriBexFields.GranteeZip
                retVal = "Zip"
            Case DataIntegrationWizardMelriBexFields.CustomerAddress1,
                 DataIntegrationWizardMelriBexFields.GrantorAddress1,
                 DataIntegrationWizardMelriBexFields.GranteeAddress1
                ' Customer, grantor and grantee address lines share a name, except for receipts,
                ' where the Customer prefix is used.
                If PersistedData.Step1Choice = DataIntegrationWizardStep1Choice.CreateReceipsFromDocuments Then
                    retVal = "CustomerAdd1"
                Else
                    retVal = "Address1"
                End If
            Case DataIntegrationWizardMelriBexFields.CustomerAddress2,
                DataIntegrationWizardMelriBexFields.GrantorAddress2,
                DataIntegrationWizardMelriBexFields.GranteeAddress2
                If PersistedData.Step1Choice = DataIntegrationWizardStep1Choice.CreateReceipsFromDocuments Then
                    retVal = "CustomerAdd2"
                Else
                    retVal = "Address2"
                End If
            Case DataIntegrationWizardMelriBexFields.CustomerCity
                If PersistedData.Step1Choice = DataIntegrationWizardStep1Choice.CreateReceipsFromDocuments Then
                    ' Example: CustomerCity gives "CustomerCity" for CreateReceipsFromDocuments
                    ' and "City" for CustomerImport or any other choice.
                    retVal = "CustomerCity"
                Else
                    retVal = "City"
                End If
            Case DataIntegrationWizardMelriBexFields.CustomerState
                If PersistedData.Step1Choice = DataIntegrationWizardStep1Choice.CreateReceipsFromDocuments Then
                    retVal = "CustomerState"
                Else
                    retVal = "State"
                End If
            Case DataIntegrationWizardMelriBexFields.CustomerZip
                If PersistedData.Step1Choice = DataIntegrationWizardStep1Choice.CreateReceipsFromDocuments Then
                    retVal = "CustomerZip"
                Else
                    retVal = "Zip"
                End If
            Case DataIntegrationWizardMelriBexFields.CustomerPhone
                ' Phone, fax and the active flag have no receipts variant and keep one name under
                ' every Step 1 choice.
                retVal = "Phone"
            Case DataIntegrationWizardMelriBexFields.CustomerFax
                retVal = "Fax"
            Case DataIntegrationWizardMelriBexFields.CustomerActiveFlag
                ' CustomerActiveFlag gets the same column name, Active, that the Active member
                ' gets from ToString in the first group.
                retVal = "Active"
            Case DataIntegrationWizardMelriBexFields.DocumentLabel2
                ' DocLabel2 uses a capital L, unlike the Doclabel member's own name that the first
                ' group returns for Doclabel.
                retVal = "DocLabel2"
            ' RecordDate and RecordTime both map to the single RecordDateTime column.
            Case DataIntegrationWizardMelriBexFields.RecordDate,
                 DataIntegrationWizardMelriBexFields.RecordTime
                retVal = "RecordDateTime"
            Case DataIntegrationWizardMelriBexFields.BirthCity
                ' Birth and death fields drop their Birth or Death prefix. Paired members such as
                ' BirthFirstName and DeathFirstName therefore share one column name.
                retVal = "CityBirth"
            Case DataIntegrationWizardMelriBexFields.BirthCounty
                retVal = "CountyBirth"
            Case DataIntegrationWizardMelriBexFields.BirthFathersName,
                 DataIntegrationWizardMelriBexFields.DeathFathersName
                retVal = "Father"
            Case DataIntegrationWizardMelriBexFields.BirthGender,
                 DataIntegrationWizardMelriBexFields.DeathGender
                retVal = "Gender"
            Case DataIntegrationWizardMelriBexFields.BirthDate,
                 DataIntegrationWizardMelriBexFields.DeathBirthDate
                ' DeathBirthDate also maps to BirthDate, so a death record's birth date uses the
                ' same column name as a birth record's.
                retVal = "BirthDate"
            Case DataIntegrationWizardMelriBexFields.BirthMothersName,
                 DataIntegrationWizardMelriBexFields.DeathMothersName
                retVal = "Mother"
            Case DataIntegrationWizardMelriBexFields.BirthFirstName,
                 DataIntegrationWizardMelriBexFields.DeathFirstName
                retVal = "FirstName"
            Case DataIntegrationWizardMelriBexFields.BirthLastName,
                 DataIntegrationWizardMelriBexFields.DeathLastName
                retVal = "LastName"
            Case DataIntegrationWizardMelriBexFields.BirthMiddleName,
                 DataIntegrationWizardMelriBexFields.DeathMiddleName
                retVal = "MiddleName"
            Case DataIntegrationWizardMelriBexFields.BirthAndDeathSuffix
                ' BirthAndDeathSuffix is a single member serving both record kinds, unlike the
                ' paired name fields above.
                retVal = "Suffix"
            Case DataIntegrationWizardMelriBexFields.DeathSSN
                retVal = "SSN"
            Case DataIntegrationWizardMelriBexFields.DeathMaritalStatus
                ' The marital status column name ends in ID, although the field itself is not
                ' named as an identifier.
                retVal = "MaritalStatusID"
            Case DataIntegrationWizardMelriBexFields.DeathSurvivingSpouse
                retVal = "SurvivingSpouseName"
            Case DataIntegrationWizardMelriBexFields.DeathPlaceOfDeath
                retVal = "PlaceOfDeath"
            Case DataIntegrationWizardMelriBexFields.DeathInformant
                retVal = "Informant"
            Case DataIntegrationWizardMelriBexFields.DeathCemetery
                retVal = "Cemetery"
            Case DataIntegrationWizardMelriBexFields.DeathPlot
                retVal = "Plot"
            Case DataIntegrationWizardMelriBexFields.PT55SequenceNumber
                ' The PT55 sub-fields get short column names, while the PT55 member itself maps
                ' through ToString in the first group.
                retVal = "SeqNumber"
            Case DataIntegrationWizardMelriBexFields.PT55ExemptionNumber
                retVal = "ExemptionNo"
        End Select

        ' Every path reaches this single return and no Case throws. An unmapped member only ever
        ' yields the empty default.
        Return retVal
    End Function

    ''' <summary>
    ''' Fills the target-field grid. Every non-zero enum member becomes a MelriBexField, one filter
    ''' chosen from the Step 2 and Step 1 choices keeps or drops it, and the kept rows are sorted by
    ''' name and bound to GridControlMelriBexFields.
    ''' </summary>
    Private Sub _LoadMelriBexFields()
        ' A plain list is built first, so filtering and sorting finish before the grid sees any
        ' data.
        Dim melriBexFields As New List(Of MelriBexField)
        ' GetValues walks every member of the enum, so a new member reaches the branches below
        ' automatically. 0 is skipped, and _GetMelriBexField leaves FieldName unset for 0
        ' anyway.
        For Each fieldValue In [Enum].GetValues(GetType(DataIntegrationWizardMelriBexFields))
            ' GetValues returns boxed values, so each one is cast back to the enum before it is
            ' compared.
            Dim field = CType(fieldValue, DataIntegrationWizardMelriBexFields)

            If field <> 0 Then
                ' The field is fully built, including any database load, before the filters below
                ' decide whether to keep it. Members that end up hidden still cost a lookup.
                Dim melriBexFieldInstance As MelriBexField = _GetMelriBexField(field)

                ' Only the first matching branch of this ElseIf chain applies. The filters never
                ' combine, and a Step 1 choice without its own branch uses the default list at the
                ' end.
                If PersistedData.Step2Choice = DataIntegrationWizardStep2Choice.PermanentlyDelete Then

                    ' Kept only when Field is 1, 2, 3 or 4. This test runs before any Step 1
                    ' branch, so PermanentlyDelete shows this short list whatever the Step 1
                    ' choice is.
                    If (Not(melriBexFieldInstance.Field <> DataIntegrationWizardMelriBexFields.Book AndAlso
                        melriBexFieldInstance.Field <> DataIntegrationWizardMelriBexFields.DocNumber AndAlso
                        melriBexFieldInstance.Field <> DataIntegrationWizardMelriBexFields.Page) OrElse
                        melriBexFieldInstance.Field = DataIntegrationWizardMelriBexFields.VolCert) Then

                        melriBexFields.Add(melriBexFieldInstance)
                    End If
                ElseIf PersistedData.Step1Choice = DataIntegrationWizardStep1Choice.InstrumentImport Then
                    ' Kept only when Field is 5, 33, 34, 35 or anywhere from 500 to 523. 512 is
                    ' missing from the negated list but is added back by the OrElse, so the range
                    ' has no gap.
                    If (Not(melriBexFieldInstance.Field <> DataIntegrationWizardMelriBexFields.InstrumentCode AndAlso
                        melriBexFieldInstance.Field <> DataIntegrationWizardMelriBexFields.InstrumentName AndAlso
                        melriBexFieldInstance.Field <> DataIntegrationWizardMelriBexFields.BookTypeID AndAlso
                        melriBexFieldInstance.Field <> DataIntegrationWizardMelriBexFields.InstrumentId AndAlso
                        melriBexFieldInstance.Field <> DataIntegrationWizardMelriBexFields.CanRelease AndAlso
                        melriBexFieldInstance.Field <> DataIntegrationWizardMelriBexFields.IsDocumentType AndAlso
                        melriBexFieldInstance.Field <> DataIntegrationWizardMelriBexFields.Restricted AndAlso
                        melriBexFieldInstance.Field <> DataIntegrationWizardMelriBexFields.Active AndAlso
                        melriBexFieldInstance.Field <> DataIntegrationWizardMelriBexFields.ShowMainTab AndAlso
                        melriBexFieldInstance.Field <> DataIntegrationWizardMelriBexFields.ShowFeeTab AndAlso
                        melriBexFieldInstance.Field <> DataIntegrationWizardMelriBexFields.ShowRelatingTab AndAlso
                        melriBexFieldInstance.Field <> DataIntegrationWizardMelriBexFields.ShowLegalsTab AndAlso
                        melriBexFieldInstance.Field <> DataIntegrationWizardMelriBexFields.ShowExtendedTab AndAlso
                        melriBexFieldInstance.Field <> DataIntegrationWizardMelriBexFields.ShowAssessorTab AndAlso
                        melriBexFieldInstance.Field <> DataIntegrationWizardMelriBexFields.ShowCollateralTab AndAlso
                        melriBexFieldInstance.Field <> DataIntegrationWizardMelriBexFields.Doclabel AndAlso
                        melriBexFieldInstance.Field <> DataIntegrationWizardMelriBexFields.LienSearch AndAlso
                        melriBexFieldInstance.Field <> DataIntegrationWizardMelriBexFields.SalesReport AndAlso
                        melriBexFieldInstance.Field <> DataIntegrationWizardMelriBexFields.ERecord AndAlso
                        melriBexFieldInstance.Field <> DataIntegrationWizardMelriBexFields.MortgageRegistration AndAlso
                        melriBexFieldInstance.Field <> DataIntegrationWizardMelriBexFields.PT55 AndAlso
                        melriBexFieldInstance.Field <> DataIntegrationWizardMelriBexFields.HasLabelsDefined AndAlso
                        melriBexFieldInstance.Field <> DataIntegrationWizardMelriBexFields.ExportToiDoc AndAlso
                        melriBexFieldInstance.Field <> DataIntegrationWizardMelriBexFields.ShowBirthTab AndAlso
                        melriBexFieldInstance.Field <> DataIntegrationWizardMelriBexFields.ShowDeathTab AndAlso
                        melriBexFieldInstance.Field <> DataIntegrationWizardMelriBexFields.ShowBusinessRegistrationTab AndAlso
                        melriBexFieldInstance.Field <> DataIntegrationWizardMelriBexFields.ShowNotesTab) OrElse
                        melriBexFieldInstance.Field = DataIntegrationWizardMelriBexFields.DocumentLabel2) Then

                        melriBexFields.Add(melriBexFieldInstance)
                    End If

                ElseIf PersistedData.Step1Choice = DataIntegrationWizardStep1Choice.CitiesImport Then
                    ' A cities import shows exactly two fields, CityId and CityName, and nothing
                    ' else.
                    If melriBexFieldInstance.Field = DataIntegrationWizardMelriBexFields.CityId OrElse melriBexFieldInstance.Field = DataIntegrationWizardMelriBexFields.CityName Then
                        melriBexFields.Add(melriBexFieldInstance)
                    End If
                ElseIf PersistedData.Step1Choice = DataIntegrationWizardStep1Choice.SubdivisionsImport Then

                    ' Kept only when Field is 9, 10, 11, 13, 39, 40, 41 or 1400.
                    If (Not(melriBexFieldInstance.Field <> DataIntegrationWizardMelriBexFields.SubdivisionName AndAlso
                        melriBexFieldInstance.Field <> DataIntegrationWizardMelriBexFields.SubdivisionCode AndAlso
                        melriBexFieldInstance.Field <> DataIntegrationWizardMelriBexFields.SubdivisionDescription AndAlso
                        melriBexFieldInstance.Field <> DataIntegrationWizardMelriBexFields.Township AndAlso
                        melriBexFieldInstance.Field <> DataIntegrationWizardMelriBexFields.Range AndAlso
                        melriBexFieldInstance.Field <> DataIntegrationWizardMelriBexFields.Section AndAlso
                        melriBexFieldInstance.Field <> DataIntegrationWizardMelriBexFields.Condo) OrElse
                        melriBexFieldInstance.Field = DataIntegrationWizardMelriBexFields.SubdivisionNotes) Then

                        ' FieldName holds the enum description here. Replace strips these prefixes
                        ' anywhere in the text, not only at the start. This changes only the
                        ' grid's display names and their sort order.
                        melriBexFieldInstance.FieldName = melriBexFieldInstance.FieldName.Replace("Legal: ", String.Empty)
                        melriBexFieldInstance.FieldName = melriBexFieldInstance.FieldName.Replace("Subdivisions: ", String.Empty)

                        melriBexFields.Add(melriBexFieldInstance)
                    End If
                ElseIf PersistedData.Step1Choice = DataIntegrationWizardStep1Choice.TRSImport Then
                    ' Kept only when Field is 9, 10, 11, 200, 201 or 202.
                    If (Not(melriBexFieldInstance.Field <> DataIntegrationWizardMelriBexFields.Township AndAlso
                        melriBexFieldInstance.Field <> DataIntegrationWizardMelriBexFields.TownshipDirection AndAlso
                        melriBexFieldInstance.Field <> DataIntegrationWizardMelriBexFields.Range AndAlso
                        melriBexFieldInstance.Field <> DataIntegrationWizardMelriBexFields.RangeDirection AndAlso
                        melriBexFieldInstance.Field <> DataIntegrationWizardMelriBexFields.Section) OrElse
                        melriBexFieldInstance.Field = DataIntegrationWizardMelriBexFields.TRSId) Then
                        melriBexFields.Add(melriBexFieldInstance)
                    End If
                ElseIf PersistedData.Step1Choice = DataIntegrationWizardStep1Choice.CustomerImport Then
                    ' Kept only when Field is 300 through 310.
                    If (Not(melriBexFieldInstance.Field <> DataIntegrationWizardMelriBexFields.CustomerId AndAlso
                        melriBexFieldInstance.Field <> DataIntegrationWizardMelriBexFields.CustomerName AndAlso
                        melriBexFieldInstance.Field <> DataIntegrationWizardMelriBexFields.CustomerAddress1 AndAlso
                        melriBexFieldInstance.Field <> DataIntegrationWizardMelriBexFields.CustomerAddress2 AndAlso
                        melriBexFieldInstance.Field <> DataIntegrationWizardMelriBexFields.CustomerCity AndAlso
                        melriBexFieldInstance.Field <> DataIntegrationWizardMelriBexFields.CustomerCityStateZip AndAlso
                        melriBexFieldInstance.Field <> DataIntegrationWizardMelriBexFields.CustomerState AndAlso
                        melriBexFieldInstance.Field <> DataIntegrationWizardMelriBexFields.CustomerZip AndAlso
                        melriBexFieldInstance.Field <> DataIntegrationWizardMelriBexFields.CustomerPhone AndAlso
                        melriBexFieldInstance.Field <> DataIntegrationWizardMelriBexFields.CustomerFax) OrElse
                        melriBexFieldInstance.Field = DataIntegrationWizardMelriBexFields.CustomerActiveFlag) Then
                        melriBexFields.Add(melriBexFieldInstance)
                    End If
                ElseIf PersistedData.Step1Choice = DataIntegrationWizardStep1Choice.CreateReceipsFromDocuments Then
                    ' Kept only when Field is 1, 5, 33, 301 or 1000.
                    If (Not(melriBexFieldInstance.Field <> DataIntegrationWizardMelriBexFields.DocNumber AndAlso
                        melriBexFieldInstance.Field <> DataIntegrationWizardMelriBexFields.CustomerName AndAlso
                        melriBexFieldInstance.Field <> DataIntegrationWizardMelriBexFields.InstrumentName AndAlso
                        melriBexFieldInstance.Field <> DataIntegrationWizardMelriBexFields.InstrumentCode) OrElse
                        melriBexFieldInstance.Field = DataIntegrationWizardMelriBexFields.ChargeTotal) Then
                        melriBexFields.Add(melriBexFieldInstance)
                    End If
                Else
                    ' This is the default list. Every field shows unless it is named in this chain
                    ' or is 906. An enum member added later appears here unless it is added to the
                    ' chain.
                    If (melriBexFieldInstance.Field <> DataIntegrationWizardMelriBexFields.TownshipDirection AndAlso
                        melriBexFieldInstance.Field <> DataIntegrationWizardMelriBexFields.RangeDirection AndAlso
                        melriBexFieldInstance.Field <> DataIntegrationWizardMelriBexFields.TRSId AndAlso
                        melriBexFieldInstance.Field <> DataIntegrationWizardMelriBexFields.SubdivisionDescription AndAlso
                        melriBexFieldInstance.Field <> DataIntegrationWizardMelriBexFields.Condo AndAlso
                        melriBexFieldInstance.Field <> DataIntegrationWizardMelriBexFields.CityName AndAlso
                        melriBexFieldInstance.Field <> DataIntegrationWizardMelriBexFields.BookTypeID AndAlso
                        melriBexFieldInstance.Field <> DataIntegrationWizardMelriBexFields.CustomerId AndAlso
                        melriBexFieldInstance.Field <> DataIntegrationWizardMelriBexFields.CustomerAddress1 AndAlso
                        melriBexFieldInstance.Field <> DataIntegrationWizardMelriBexFields.CustomerAddress2 AndAlso
                        melriBexFieldInstance.Field <> DataIntegrationWizardMelriBexFields.CustomerCity AndAlso
                        melriBexFieldInstance.Field <> DataIntegrationWizardMelriBexFields.CustomerState AndAlso
                        melriBexFieldInstance.Field <> DataIntegrationWizardMelriBexFields.CustomerZip AndAlso
                        melriBexFieldInstance.Field <> DataIntegrationWizardMelriBexFields.CustomerPhone AndAlso
                        melriBexFieldInstance.Field <> DataIntegrationWizardMelriBexFields.CustomerFax AndAlso
                        melriBexFieldInstance.Field <> DataIntegrationWizardMelriBexFields.CustomerActiveFlag AndAlso
                        melriBexFieldInstance.Field <> DataIntegrationWizardMelriBexFields.CustomerCityStateZip AndAlso
                        melriBexFieldInstance.Field <> DataIntegrationWizardMelriBexFields.CanRelease AndAlso
                        melriBexFieldInstance.Field <> DataIntegrationWizardMelriBexFields.IsDocumentType AndAlso
                        melriBexFieldInstance.Field <> DataIntegrationWizardMelriBexFields.Restricted AndAlso
                        melriBexFieldInstance.Field <> DataIntegrationWizardMelriBexFields.Active AndAlso
                        melriBexFieldInstance.Field <> DataIntegrationWizardMelriBexFields.ShowMainTab AndAlso
                        melriBexFieldInstance.Field <> DataIntegrationWizardMelriBexFields.ShowFeeTab AndAlso
                        melriBexFieldInstance.Field <> DataIntegrationWizardMelriBexFields.ShowRelatingTab AndAlso
                        melriBexFieldInstance.Field <> DataIntegrationWizardMelriBexFields.ShowLegalsTab AndAlso
                        melriBexFieldInstance.Field <> DataIntegrationWizardMelriBexFields.ShowExtendedTab AndAlso
                        melriBexFieldInstance.Field <> DataIntegrationWizardMelriBexFields.ShowAssessorTab AndAlso
                        melriBexFieldInstance.Field <> DataIntegrationWizardMelriBexFields.ShowCollateralTab AndAlso
                        melriBexFieldInstance.Field <> DataIntegrationWizardMelriBexFields.Doclabel AndAlso
                        melriBexFieldInstance.Field <> DataIntegrationWizardMelriBexFields.LienSearch AndAlso
                        melriBexFieldInstance.Field <> DataIntegrationWizardMelriBexFields.SalesReport AndAlso
                        melriBexFieldInstance.Field <> DataIntegrationWizardMelriBexFields.ERecord AndAlso
                        melriBexFieldInstance.Field <> DataIntegrationWizardMelriBexFields.MortgageRegistration AndAlso
                        melriBexFieldInstance.Field <> DataIntegrationWizardMelriBexFields.HasLabelsDefined AndAlso
                        melriBexFieldInstance.Field <> DataIntegrationWizardMelriBexFields.ExportToiDoc AndAlso
                        melriBexFieldInstance.Field <> DataIntegrationWizardMelriBexFields.ShowBirthTab AndAlso
                        melriBexFieldInstance.Field <> DataIntegrationWizardMelriBexFields.ShowDeathTab AndAlso
                        melriBexFieldInstance.Field <> DataIntegrationWizardMelriBexFields.ShowBusinessRegistrationTab AndAlso
                        melriBexFieldInstance.Field <> DataIntegrationWizardMelriBexFields.ShowNotesTab AndAlso
                        melriBexFieldInstance.Field <> DataIntegrationWizardMelriBexFields.DocumentLabel2 AndAlso
                        melriBexFieldInstance.Field <> DataIntegrationWizardMelriBexFields.ChargeTotal AndAlso
                        melriBexFieldInstance.Field <> DataIntegrationWizardMelriBexFields.CityId AndAlso
                        melriBexFieldInstance.Field <> DataIntegrationWizardMelriBexFields.DocID AndAlso
                        melriBexFieldInstance.Field <> DataIntegrationWizardMelriBexFields.ImagePath AndAlso
                        melriBexFieldInstance.Field <> DataIntegrationWizardMelriBexFields.InstrumentId AndAlso
                        melriBexFieldInstance.Field <> DataIntegrationWizardMelriBexFields.SubdivisionCode AndAlso
                        melriBexFieldInstance.Field <> DataIntegrationWizardMelriBexFields.SubdivisionId AndAlso
                        melriBexFieldInstance.Field <> DataIntegrationWizardMelriBexFields.ReturnCityStateZip AndAlso
                        melriBexFieldInstance.Field <> DataIntegrationWizardMelriBexFields.CustomerCityStateZip AndAlso
                        melriBexFieldInstance.Field <> DataIntegrationWizardMelriBexFields.MapName AndAlso
                        melriBexFieldInstance.Field <> DataIntegrationWizardMelriBexFields.Pages AndAlso
                        melriBexFieldInstance.Field <> DataIntegrationWizardMelriBexFields.PTAcres AndAlso
                        melriBexFieldInstance.Field <> DataIntegrationWizardMelriBexFields.PTDistrict AndAlso
                        melriBexFieldInstance.Field <> DataIntegrationWizardMelriBexFields.GrantorCityStateZip) AndAlso
                        Not melriBexFieldInstance.Field = DataIntegrationWizardMelriBexFields.GranteeCityStateZip Then

                        If melriBexFieldInstance.Field = DataIntegrationWizardMelriBexFields.DocID AndAlso
                            Not PersistedData.Step2Choice = DataIntegrationWizardStep2Choice.CreateNew Then
                            melriBexFields.Add(melriBexFieldInstance)
                        Else
                            melriBexFields.Add(melriBexFieldInstance)
                        End If
                    End If
                End If
            End If
        Next

        ' Rows are sorted by display name after any prefix stripping, not by enum order. ToList
        ' hands the grid a fixed list rather than a deferred query.
        GridControlMelriBexFields.DataSource = melriBexFields.OrderBy(Function(item) item.FieldName).ToList()
        ' Column widths are fitted after DataSource is set so they match the loaded rows.
        GridViewMelriBexFields.BestFitColumns()
        ' MoveFirst focuses the first row of the sorted list, so the grid opens at the top after
        ' every reload.
        GridViewMelriBexFields.MoveFirst()
        ' Focus moves input focus to the grid, so keyboard navigation works without a click.
        GridViewMelriBexFields.Focus()
    End Sub

End Class
