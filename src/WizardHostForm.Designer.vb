Partial Class WizardHostForm
    Inherits System.Windows.Forms.Form

    'NOTE: The following procedure is required by the Windows Form Designer
    'It can be modified using the Windows Form Designer.  
    'Do not modify it using the code editor.
    <System.Diagnostics.DebuggerStepThrough()> _
    Private Sub InitializeComponent()
        Me.components = New System.ComponentModel.Container()
        Dim resources As System.ComponentModel.ComponentResourceManager = New System.ComponentModel.ComponentResourceManager(GetType(WizardHostForm))
        Dim EditorButtonImageOptions2 As DevExpress.XtraEditors.Controls.EditorButtonImageOptions = New DevExpress.XtraEditors.Controls.EditorButtonImageOptions()
        Dim SerializableAppearanceObject1 As DevExpress.Utils.SerializableAppearanceObject = New DevExpress.Utils.SerializableAppearanceObject()
        Dim SerializableAppearanceObject2 As DevExpress.Utils.SerializableAppearanceObject = New DevExpress.Utils.SerializableAppearanceObject()
        Dim SerializableAppearanceObject3 As DevExpress.Utils.SerializableAppearanceObject = New DevExpress.Utils.SerializableAppearanceObject()
        Dim SerializableAppearanceObject4 As DevExpress.Utils.SerializableAppearanceObject = New DevExpress.Utils.SerializableAppearanceObject()
        Dim EditorButtonImageOptions1 As DevExpress.XtraEditors.Controls.EditorButtonImageOptions = New DevExpress.XtraEditors.Controls.EditorButtonImageOptions()
        Dim SerializableAppearanceObject5 As DevExpress.Utils.SerializableAppearanceObject = New DevExpress.Utils.SerializableAppearanceObject()
        Dim SerializableAppearanceObject6 As DevExpress.Utils.SerializableAppearanceObject = New DevExpress.Utils.SerializableAppearanceObject()
        Dim SerializableAppearanceObject7 As DevExpress.Utils.SerializableAppearanceObject = New DevExpress.Utils.SerializableAppearanceObject()
        Dim SerializableAppearanceObject8 As DevExpress.Utils.SerializableAppearanceObject = New DevExpress.Utils.SerializableAppearanceObject()
        Me.WizardControlMain = New DevExpress.XtraWizard.WizardControl()
        Me.WizardPageWelcome = New DevExpress.XtraWizard.WelcomeWizardPage()
        Me.WizardPageStep1 = New DevExpress.XtraWizard.WizardPage()
        Me.Label4 = New System.Windows.Forms.Label()
        Me.GroupBoxStep1Choices = New System.Windows.Forms.GroupBox()
        Me.RadioButtonCreateReceipts = New System.Windows.Forms.RadioButton()
        Me.RadioButtonDataWithImageMapping = New System.Windows.Forms.RadioButton()
        Me.RadioButtonCustomerImport = New System.Windows.Forms.RadioButton()
        Me.RadioButtonTRSImport = New System.Windows.Forms.RadioButton()
        Me.RadioButtonSubdivisionsImport = New System.Windows.Forms.RadioButton()
        Me.RadioButtonCitiesImport = New System.Windows.Forms.RadioButton()
        Me.RadioButtonInstrumentImport = New System.Windows.Forms.RadioButton()
        Me.RadioButtonStep1ImagesAndData = New System.Windows.Forms.RadioButton()
        Me.RadioButtonStep1DataOnly = New System.Windows.Forms.RadioButton()
        Me.RadioButtonStep1ImagesOnly = New System.Windows.Forms.RadioButton()
        Me.WizardPageCompletion = New DevExpress.XtraWizard.CompletionWizardPage()
        Me.PanelSettingsSummary = New System.Windows.Forms.Panel()
        Me.LabelControlReviewSummary = New DevExpress.XtraEditors.LabelControl()
        Me.LabelStatus = New System.Windows.Forms.Label()
        Me.ProgressBarControlFinish = New DevExpress.XtraEditors.ProgressBarControl()
        Me.ButtonCompletionProcess = New System.Windows.Forms.Button()
        Me.ButtonCompletionValidate = New System.Windows.Forms.Button()
        Me.LabelReviewConnectionInformation = New System.Windows.Forms.Label()
        Me.WizardPageStep2 = New DevExpress.XtraWizard.WizardPage()
        Me.Label10 = New System.Windows.Forms.Label()
        Me.GroupBoxImagesAndDataChoices = New System.Windows.Forms.GroupBox()
        Me.RadioButtonImagesAndDataUpdateIndexingOnExistingAndAttach = New System.Windows.Forms.RadioButton()
        Me.RadioButtonImagesAndDataCreateNew = New System.Windows.Forms.RadioButton()
        Me.RadioButtonImagesAndDataAnalyze = New System.Windows.Forms.RadioButton()
        Me.GroupBoxDataOnlyChoices = New System.Windows.Forms.GroupBox()
        Me.RadioButtonDataOnlyCreateNew = New System.Windows.Forms.RadioButton()
        Me.RadioButtonDataOnlyAnalyze = New System.Windows.Forms.RadioButton()
        Me.RadioButtonDataOnlyPermanentlyDelete = New System.Windows.Forms.RadioButton()
        Me.RadioButtonDataOnlyUpdateIndexingOnExisting = New System.Windows.Forms.RadioButton()
        Me.GroupBoxImagesOnlyChoices = New System.Windows.Forms.GroupBox()
        Me.RadioButtonImagesOnlyAnalyze = New System.Windows.Forms.RadioButton()
        Me.RadioButtonImagesOnlyDeleteExistingAndAddNew = New System.Windows.Forms.RadioButton()
        Me.RadioButtonImagesOnlyAttachToExistingDocuments = New System.Windows.Forms.RadioButton()
        Me.RadioButtonImagesOnlyCreateNew = New System.Windows.Forms.RadioButton()
        Me.WizardPageSharedSettings1 = New DevExpress.XtraWizard.WizardPage()
        Me.LabelConnection_SharedSettingsPage1 = New System.Windows.Forms.Label()
        Me.GroupBox1 = New System.Windows.Forms.GroupBox()
        Me.ButtonSelectLogFolder = New System.Windows.Forms.Button()
        Me.TextBoxOutputFileFolder = New System.Windows.Forms.TextBox()
        Me.Label8 = New System.Windows.Forms.Label()
        Me.GroupBoxGeneralOptions = New System.Windows.Forms.GroupBox()
        Me.CheckBoxRemoveChildRecords = New System.Windows.Forms.CheckBox()
        Me.CheckBoxAllCaps = New System.Windows.Forms.CheckBox()
        Me.GroupBoxDocumentDate = New System.Windows.Forms.GroupBox()
        Me.RadioButtonDocumentDateUseToday = New System.Windows.Forms.RadioButton()
        Me.RadioButtonDocumentDateBlank = New System.Windows.Forms.RadioButton()
        Me.TimeEditDefaultRecordTime = New DevExpress.XtraEditors.TimeEdit()
        Me.Label13 = New System.Windows.Forms.Label()
        Me.TextBoxNotes = New System.Windows.Forms.TextBox()
        Me.Label7 = New System.Windows.Forms.Label()
        Me.Label6 = New System.Windows.Forms.Label()
        Me.DateEditDefaultRecordDate = New DevExpress.XtraEditors.DateEdit()
        Me.ComboBoxInstrument = New System.Windows.Forms.ComboBox()
        Me.Label5 = New System.Windows.Forms.Label()
        Me.ComboBoxDepartmentSelection = New System.Windows.Forms.ComboBox()
        Me.Label1 = New System.Windows.Forms.Label()
        Me.GroupBoxImageOptions = New System.Windows.Forms.GroupBox()
        Me.Label14 = New System.Windows.Forms.Label()
        Me.CheckBoxIgnoreDocumentsWithExistingImages = New System.Windows.Forms.CheckBox()
        Me.ComboBoxFilenameFormat = New System.Windows.Forms.ComboBox()
        Me.LabelFileNameFormat = New System.Windows.Forms.Label()
        Me.TextBoxImageDirectory = New System.Windows.Forms.TextBox()
        Me.LabelImagesPath = New System.Windows.Forms.Label()
        Me.ButtonSelectImageFolder = New System.Windows.Forms.Button()
        Me.GroupBoxSharedSettingsSource = New System.Windows.Forms.GroupBox()
        Me.GroupBoxImageMapping = New System.Windows.Forms.GroupBox()
        Me.RadioButtonImageMapsToFolder = New System.Windows.Forms.RadioButton()
        Me.RadioButtonImageMappedToTifFile = New System.Windows.Forms.RadioButton()
        Me.GroupBoxLegalIndexing = New System.Windows.Forms.GroupBox()
        Me.RadioButtonLegalIndexingNoCitiesOrSubdivisions = New System.Windows.Forms.RadioButton()
        Me.RadioButtonLegalIndexingNoLegals = New System.Windows.Forms.RadioButton()
        Me.RadioButtonLegalIndexingCityAndSubdivision = New System.Windows.Forms.RadioButton()
        Me.RadioButtonLegalIndexingSubdivisionOnly = New System.Windows.Forms.RadioButton()
        Me.CheckBoxFileHasHeaders = New System.Windows.Forms.CheckBox()
        Me.GroupBoxDelimiters = New System.Windows.Forms.GroupBox()
        Me.TextBoxOtherDelimiter = New System.Windows.Forms.TextBox()
        Me.RadioButtonOtherDelimiter = New System.Windows.Forms.RadioButton()
        Me.RadioButtonPipeDelimiter = New System.Windows.Forms.RadioButton()
        Me.RadioButtonTabDelimiter = New System.Windows.Forms.RadioButton()
        Me.RadioButtonCommaDelimiter = New System.Windows.Forms.RadioButton()
        Me.TextBoxDataFile = New System.Windows.Forms.TextBox()
        Me.LabelDataFile = New System.Windows.Forms.Label()
        Me.ButtonSelectDataFile = New System.Windows.Forms.Button()
        Me.ButtonSaveSharedSettingsPage1 = New System.Windows.Forms.Button()
        Me.Label3 = New System.Windows.Forms.Label()
        Me.Label2 = New System.Windows.Forms.Label()
        Me.ComboBoxSavedSharedSettings = New System.Windows.Forms.ComboBox()
        Me.GroupBoxDatabaseSettings = New System.Windows.Forms.GroupBox()
        Me.LabelDatabaseValidation = New System.Windows.Forms.Label()
        Me.DatabaseSettingsControlMain = New DataIntegrationWizard.Controls.DatabaseSettingsControl()
        Me.WizardPageDataFileSettings = New DevExpress.XtraWizard.WizardPage()
        Me.ButtonUnmapField = New System.Windows.Forms.Button()
        Me.ButtonMapFields = New System.Windows.Forms.Button()
        Me.GridControlMelriBexFields = New DevExpress.XtraGrid.GridControl()
        Me.GridViewMelriBexFields = New DevExpress.XtraGrid.Views.Grid.GridView()
        Me.GridColumnMelriBexFieldName = New DevExpress.XtraGrid.Columns.GridColumn()
        Me.GridColumnMelriBexDataType = New DevExpress.XtraGrid.Columns.GridColumn()
        Me.GridColumnMelriBexMaxLength = New DevExpress.XtraGrid.Columns.GridColumn()
        Me.Label12 = New System.Windows.Forms.Label()
        Me.Label11 = New System.Windows.Forms.Label()
        Me.GridControlFileFields = New DevExpress.XtraGrid.GridControl()
        Me.GridViewFileFields = New DevExpress.XtraGrid.Views.Grid.GridView()
        Me.GridColumnFileFieldName = New DevExpress.XtraGrid.Columns.GridColumn()
        Me.GridColumnMappedField = New DevExpress.XtraGrid.Columns.GridColumn()
        Me.GridColumnCommands = New DevExpress.XtraGrid.Columns.GridColumn()
        Me.RepositoryItemButtonEditDisabledControls = New DevExpress.XtraEditors.Repository.RepositoryItemButtonEdit()
        Me.RepositoryItemButtonEditControls = New DevExpress.XtraEditors.Repository.RepositoryItemButtonEdit()
        Me.ButtonSaveFieldMappings = New System.Windows.Forms.Button()
        Me.ButtonResetFieldMappings = New System.Windows.Forms.Button()
        Me.Label9 = New System.Windows.Forms.Label()
        Me.ComboBoxSavedFieldMappings = New System.Windows.Forms.ComboBox()
        Me.LabelConnection_DataFileSettings = New System.Windows.Forms.Label()
        Me.WizardPageSharedSettings2 = New DevExpress.XtraWizard.WizardPage()
        Me.LabelConnection_SharedSettingsPage2 = New System.Windows.Forms.Label()
        Me.ButtonSaveSharedSettingsPage2 = New System.Windows.Forms.Button()
        Me.GroupBoxDefaultOptions = New System.Windows.Forms.GroupBox()
        Me.GroupBoxInvalidCityMapping = New System.Windows.Forms.GroupBox()
        Me.RadioButtonSkipInvalidCity = New System.Windows.Forms.RadioButton()
        Me.RadioButtonAddInvalidCity = New System.Windows.Forms.RadioButton()
        Me.GroupBoxInvalidSubdivisionMapping = New System.Windows.Forms.GroupBox()
        Me.RadioButtonSkipInvalidSubdivision = New System.Windows.Forms.RadioButton()
        Me.RadioButtonAddInvalidSubdivision = New System.Windows.Forms.RadioButton()
        Me.GroupBoxInvalidInstrumentMapping = New System.Windows.Forms.GroupBox()
        Me.RadioButtonSkipDocsWithInvalidInstrument = New System.Windows.Forms.RadioButton()
        Me.RadioButtonUseDefaultWhenInvalidInstrument = New System.Windows.Forms.RadioButton()
        Me.RadioButtonAddInvalidInstrument = New System.Windows.Forms.RadioButton()
        Me.GridColumnFieldName = New DevExpress.XtraGrid.Columns.GridColumn()
        Me.FolderBrowserDialogMain = New System.Windows.Forms.FolderBrowserDialog()
        Me.OpenFileDialogMain = New System.Windows.Forms.OpenFileDialog()
        Me.ToolTipMap = New System.Windows.Forms.ToolTip(Me.components)
        Me.ToolTipUnmap = New System.Windows.Forms.ToolTip(Me.components)
        CType(Me.WizardControlMain, System.ComponentModel.ISupportInitialize).BeginInit()
        Me.WizardControlMain.SuspendLayout()
        Me.WizardPageStep1.SuspendLayout()
        Me.GroupBoxStep1Choices.SuspendLayout()
        Me.WizardPageCompletion.SuspendLayout()
        Me.PanelSettingsSummary.SuspendLayout()
        CType(Me.ProgressBarControlFinish.Properties, System.ComponentModel.ISupportInitialize).BeginInit()
        Me.WizardPageStep2.SuspendLayout()
        Me.GroupBoxImagesAndDataChoices.SuspendLayout()
        Me.GroupBoxDataOnlyChoices.SuspendLayout()
        Me.GroupBoxImagesOnlyChoices.SuspendLayout()
        Me.WizardPageSharedSettings1.SuspendLayout()
        Me.GroupBox1.SuspendLayout()
        Me.GroupBoxGeneralOptions.SuspendLayout()
        Me.GroupBoxDocumentDate.SuspendLayout()
        CType(Me.TimeEditDefaultRecordTime.Properties, System.ComponentModel.ISupportInitialize).BeginInit()
        CType(Me.DateEditDefaultRecordDate.Properties, System.ComponentModel.ISupportInitialize).BeginInit()
        CType(Me.DateEditDefaultRecordDate.Properties.CalendarTimeProperties, System.ComponentModel.ISupportInitialize).BeginInit()
        Me.GroupBoxImageOptions.SuspendLayout()
        Me.GroupBoxSharedSettingsSource.SuspendLayout()
        Me.GroupBoxImageMapping.SuspendLayout()
        Me.GroupBoxLegalIndexing.SuspendLayout()
        Me.GroupBoxDelimiters.SuspendLayout()
        Me.GroupBoxDatabaseSettings.SuspendLayout()
        Me.WizardPageDataFileSettings.SuspendLayout()
        CType(Me.GridControlMelriBexFields, System.ComponentModel.ISupportInitialize).BeginInit()
        CType(Me.GridViewMelriBexFields, System.ComponentModel.ISupportInitialize).BeginInit()
        CType(Me.GridControlFileFields, System.ComponentModel.ISupportInitialize).BeginInit()
        CType(Me.GridViewFileFields, System.ComponentModel.ISupportInitialize).BeginInit()
        CType(Me.RepositoryItemButtonEditDisabledControls, System.ComponentModel.ISupportInitialize).BeginInit()
        CType(Me.RepositoryItemButtonEditControls, System.ComponentModel.ISupportInitialize).BeginInit()
        Me.WizardPageSharedSettings2.SuspendLayout()
        Me.GroupBoxDefaultOptions.SuspendLayout()
        Me.GroupBoxInvalidCityMapping.SuspendLayout()
        Me.GroupBoxInvalidSubdivisionMapping.SuspendLayout()
        Me.GroupBoxInvalidInstrumentMapping.SuspendLayout()
        Me.SuspendLayout()
        '
        'WizardControlMain
        '
        Me.WizardControlMain.CancelText = "Close"
        Me.WizardControlMain.Controls.Add(Me.WizardPageWelcome)
        Me.WizardControlMain.Controls.Add(Me.WizardPageStep1)
        Me.WizardControlMain.Controls.Add(Me.WizardPageCompletion)
        Me.WizardControlMain.Controls.Add(Me.WizardPageStep2)
        Me.WizardControlMain.Controls.Add(Me.WizardPageSharedSettings1)
        Me.WizardControlMain.Controls.Add(Me.WizardPageDataFileSettings)
        Me.WizardControlMain.Controls.Add(Me.WizardPageSharedSettings2)
        Me.WizardControlMain.Dock = System.Windows.Forms.DockStyle.Fill
        Me.WizardControlMain.FinishText = "Cancel"
        Me.WizardControlMain.Name = "WizardControlMain"
        Me.WizardControlMain.Pages.AddRange(New DevExpress.XtraWizard.BaseWizardPage() {Me.WizardPageWelcome, Me.WizardPageStep1, Me.WizardPageStep2, Me.WizardPageSharedSettings1, Me.WizardPageSharedSettings2, Me.WizardPageDataFileSettings, Me.WizardPageCompletion})
        Me.WizardControlMain.Size = New System.Drawing.Size(730, 661)
        Me.WizardControlMain.Text = "Data Integration Wizard"
        '
        'WizardPageWelcome
        '
        Me.WizardPageWelcome.IntroductionText = "This wizard will help you add, update, and delete documents based on image and dat" &
    "a files. You can also use this wizard to analyze your image and data files befor" &
    "e processing."
        Me.WizardPageWelcome.Name = "WizardPageWelcome"
        Me.WizardPageWelcome.Size = New System.Drawing.Size(513, 529)
        Me.WizardPageWelcome.Text = "Welcome to the Data Integration Wizard"
        '
        'WizardPageStep1
        '
        Me.WizardPageStep1.Controls.Add(Me.Label4)
        Me.WizardPageStep1.Controls.Add(Me.GroupBoxStep1Choices)
        Me.WizardPageStep1.DescriptionText = ""
        Me.WizardPageStep1.Name = "WizardPageStep1"
        Me.WizardPageStep1.Size = New System.Drawing.Size(698, 518)
        Me.WizardPageStep1.Text = "File Type Selection"
        '
        'Label4
        '
        Me.Label4.AutoSize = True
        Me.Label4.Location = New System.Drawing.Point(25, 25)
        Me.Label4.Name = "Label4"
        Me.Label4.Size = New System.Drawing.Size(217, 13)
        Me.Label4.TabIndex = 4
        Me.Label4.Text = "What type of files would you like to process?"
        '
        'GroupBoxStep1Choices
        '
        Me.GroupBoxStep1Choices.Controls.Add(Me.RadioButtonCreateReceipts)
        Me.GroupBoxStep1Choices.Controls.Add(Me.RadioButtonDataWithImageMapping)
        Me.GroupBoxStep1Choices.Controls.Add(Me.RadioButtonCustomerImport)
        Me.GroupBoxStep1Choices.Controls.Add(Me.RadioButtonTRSImport)
        Me.GroupBoxStep1Choices.Controls.Add(Me.RadioButtonSubdivisionsImport)
        Me.GroupBoxStep1Choices.Controls.Add(Me.RadioButtonCitiesImport)
        Me.GroupBoxStep1Choices.Controls.Add(Me.RadioButtonInstrumentImport)
        Me.GroupBoxStep1Choices.Controls.Add(Me.RadioButtonStep1ImagesAndData)
        Me.GroupBoxStep1Choices.Controls.Add(Me.RadioButtonStep1DataOnly)
        Me.GroupBoxStep1Choices.Controls.Add(Me.RadioButtonStep1ImagesOnly)
        Me.GroupBoxStep1Choices.Location = New System.Drawing.Point(25, 50)
        Me.GroupBoxStep1Choices.Name = "GroupBoxStep1Choices"
        Me.GroupBoxStep1Choices.Size = New System.Drawing.Size(303, 257)
        Me.GroupBoxStep1Choices.TabIndex = 0
        Me.GroupBoxStep1Choices.TabStop = False
        Me.GroupBoxStep1Choices.Text = "Select One:"
        '
        'RadioButtonCreateReceipts
        '
        Me.RadioButtonCreateReceipts.AutoSize = True
        Me.RadioButtonCreateReceipts.Location = New System.Drawing.Point(17, 217)
        Me.RadioButtonCreateReceipts.Name = "RadioButtonCreateReceipts"
        Me.RadioButtonCreateReceipts.Size = New System.Drawing.Size(181, 17)
        Me.RadioButtonCreateReceipts.TabIndex = 9
        Me.RadioButtonCreateReceipts.TabStop = True
        Me.RadioButtonCreateReceipts.Tag = "10"
        Me.RadioButtonCreateReceipts.Text = "Create Receipts from Documents"
        Me.RadioButtonCreateReceipts.UseVisualStyleBackColor = True
        '
        'RadioButtonDataWithImageMapping
        '
        Me.RadioButtonDataWithImageMapping.AutoSize = True
        Me.RadioButtonDataWithImageMapping.Enabled = False
        Me.RadioButtonDataWithImageMapping.Location = New System.Drawing.Point(17, 70)
        Me.RadioButtonDataWithImageMapping.Name = "RadioButtonDataWithImageMapping"
        Me.RadioButtonDataWithImageMapping.Size = New System.Drawing.Size(167, 17)
        Me.RadioButtonDataWithImageMapping.TabIndex = 2
        Me.RadioButtonDataWithImageMapping.TabStop = True
        Me.RadioButtonDataWithImageMapping.Tag = "4"
        Me.RadioButtonDataWithImageMapping.Text = "Data File With Image mapping"
        Me.RadioButtonDataWithImageMapping.UseVisualStyleBackColor = True
        '
        'RadioButtonCustomerImport
        '
        Me.RadioButtonCustomerImport.AutoSize = True
        Me.RadioButtonCustomerImport.Enabled = False
        Me.RadioButtonCustomerImport.Location = New System.Drawing.Point(17, 196)
        Me.RadioButtonCustomerImport.Name = "RadioButtonCustomerImport"
        Me.RadioButtonCustomerImport.Size = New System.Drawing.Size(101, 17)
        Me.RadioButtonCustomerImport.TabIndex = 8
        Me.RadioButtonCustomerImport.TabStop = True
        Me.RadioButtonCustomerImport.Tag = "9"
        Me.RadioButtonCustomerImport.Text = "Customer Import"
        Me.RadioButtonCustomerImport.UseVisualStyleBackColor = True
        '
        'RadioButtonTRSImport
        '
        Me.RadioButtonTRSImport.AutoSize = True
        Me.RadioButtonTRSImport.Enabled = False
        Me.RadioButtonTRSImport.Location = New System.Drawing.Point(17, 175)
        Me.RadioButtonTRSImport.Name = "RadioButtonTRSImport"
        Me.RadioButtonTRSImport.Size = New System.Drawing.Size(79, 17)
        Me.RadioButtonTRSImport.TabIndex = 7
        Me.RadioButtonTRSImport.TabStop = True
        Me.RadioButtonTRSImport.Tag = "8"
        Me.RadioButtonTRSImport.Text = "TRS Import"
        Me.RadioButtonTRSImport.UseVisualStyleBackColor = True
        '
        'RadioButtonSubdivisionsImport
        '
        Me.RadioButtonSubdivisionsImport.AutoSize = True
        Me.RadioButtonSubdivisionsImport.Enabled = True
        Me.RadioButtonSubdivisionsImport.Location = New System.Drawing.Point(17, 154)
        Me.RadioButtonSubdivisionsImport.Name = "RadioButtonSubdivisionsImport"
        Me.RadioButtonSubdivisionsImport.Size = New System.Drawing.Size(116, 17)
        Me.RadioButtonSubdivisionsImport.TabIndex = 6
        Me.RadioButtonSubdivisionsImport.TabStop = True
        Me.RadioButtonSubdivisionsImport.Tag = "7"
        Me.RadioButtonSubdivisionsImport.Text = "Subdivisions Import"
        Me.RadioButtonSubdivisionsImport.UseVisualStyleBackColor = True
        '
        'RadioButtonCitiesImport
        '
        Me.RadioButtonCitiesImport.AutoSize = True
        Me.RadioButtonCitiesImport.Enabled = False
        Me.RadioButtonCitiesImport.Location = New System.Drawing.Point(17, 133)
        Me.RadioButtonCitiesImport.Name = "RadioButtonCitiesImport"
        Me.RadioButtonCitiesImport.Size = New System.Drawing.Size(82, 17)
        Me.RadioButtonCitiesImport.TabIndex = 5
        Me.RadioButtonCitiesImport.TabStop = True
        Me.RadioButtonCitiesImport.Tag = "6"
        Me.RadioButtonCitiesImport.Text = "Cities Import"
        Me.RadioButtonCitiesImport.UseVisualStyleBackColor = True
        '
        'RadioButtonInstrumentImport
        '
        Me.RadioButtonInstrumentImport.AutoSize = True
        Me.RadioButtonInstrumentImport.Enabled = False
        Me.RadioButtonInstrumentImport.Location = New System.Drawing.Point(17, 112)
        Me.RadioButtonInstrumentImport.Name = "RadioButtonInstrumentImport"
        Me.RadioButtonInstrumentImport.Size = New System.Drawing.Size(106, 17)
        Me.RadioButtonInstrumentImport.TabIndex = 4
        Me.RadioButtonInstrumentImport.TabStop = True
        Me.RadioButtonInstrumentImport.Tag = "5"
        Me.RadioButtonInstrumentImport.Text = "Instrument Import"
        Me.RadioButtonInstrumentImport.UseVisualStyleBackColor = True
        '
        'RadioButtonStep1ImagesAndData
        '
        Me.RadioButtonStep1ImagesAndData.AutoSize = True
        Me.RadioButtonStep1ImagesAndData.Enabled = False
        Me.RadioButtonStep1ImagesAndData.Location = New System.Drawing.Point(17, 91)
        Me.RadioButtonStep1ImagesAndData.Name = "RadioButtonStep1ImagesAndData"
        Me.RadioButtonStep1ImagesAndData.Size = New System.Drawing.Size(125, 17)
        Me.RadioButtonStep1ImagesAndData.TabIndex = 3
        Me.RadioButtonStep1ImagesAndData.TabStop = True
        Me.RadioButtonStep1ImagesAndData.Tag = "3"
        Me.RadioButtonStep1ImagesAndData.Text = "Both (Data && Images)"
        Me.RadioButtonStep1ImagesAndData.UseVisualStyleBackColor = True
        '
        'RadioButtonStep1DataOnly
        '
        Me.RadioButtonStep1DataOnly.AutoSize = True
        Me.RadioButtonStep1DataOnly.Location = New System.Drawing.Point(17, 28)
        Me.RadioButtonStep1DataOnly.Name = "RadioButtonStep1DataOnly"
        Me.RadioButtonStep1DataOnly.Size = New System.Drawing.Size(91, 17)
        Me.RadioButtonStep1DataOnly.TabIndex = 1
        Me.RadioButtonStep1DataOnly.TabStop = True
        Me.RadioButtonStep1DataOnly.Tag = "2"
        Me.RadioButtonStep1DataOnly.Text = "Data File Only"
        Me.RadioButtonStep1DataOnly.UseVisualStyleBackColor = True
        '
        'RadioButtonStep1ImagesOnly
        '
        Me.RadioButtonStep1ImagesOnly.AutoSize = True
        Me.RadioButtonStep1ImagesOnly.Location = New System.Drawing.Point(17, 49)
        Me.RadioButtonStep1ImagesOnly.Name = "RadioButtonStep1ImagesOnly"
        Me.RadioButtonStep1ImagesOnly.Size = New System.Drawing.Size(102, 17)
        Me.RadioButtonStep1ImagesOnly.TabIndex = 0
        Me.RadioButtonStep1ImagesOnly.TabStop = True
        Me.RadioButtonStep1ImagesOnly.Tag = "1"
        Me.RadioButtonStep1ImagesOnly.Text = "Image Files Only"
        Me.RadioButtonStep1ImagesOnly.UseVisualStyleBackColor = True
        '
        'WizardPageCompletion
        '
        Me.WizardPageCompletion.Controls.Add(Me.PanelSettingsSummary)
        Me.WizardPageCompletion.Controls.Add(Me.LabelStatus)
        Me.WizardPageCompletion.Controls.Add(Me.ProgressBarControlFinish)
        Me.WizardPageCompletion.Controls.Add(Me.ButtonCompletionProcess)
        Me.WizardPageCompletion.Controls.Add(Me.ButtonCompletionValidate)
        Me.WizardPageCompletion.Controls.Add(Me.LabelReviewConnectionInformation)
        Me.WizardPageCompletion.FinishText = ""
        Me.WizardPageCompletion.Name = "WizardPageCompletion"
        Me.WizardPageCompletion.ProceedText = ""
        Me.WizardPageCompletion.Size = New System.Drawing.Size(513, 529)
        Me.WizardPageCompletion.Text = "Review & Process"
        '
        'PanelSettingsSummary
        '
        Me.PanelSettingsSummary.Anchor = CType(((System.Windows.Forms.AnchorStyles.Top Or System.Windows.Forms.AnchorStyles.Left) _
            Or System.Windows.Forms.AnchorStyles.Right), System.Windows.Forms.AnchorStyles)
        Me.PanelSettingsSummary.AutoScroll = True
        Me.PanelSettingsSummary.Controls.Add(Me.LabelControlReviewSummary)
        Me.PanelSettingsSummary.Location = New System.Drawing.Point(0, 4)
        Me.PanelSettingsSummary.Name = "PanelSettingsSummary"
        Me.PanelSettingsSummary.Size = New System.Drawing.Size(509, 379)
        Me.PanelSettingsSummary.TabIndex = 7
        '
        'LabelControlReviewSummary
        '
        Me.LabelControlReviewSummary.AllowHtmlString = True
        Me.LabelControlReviewSummary.Appearance.Options.UseTextOptions = True
        Me.LabelControlReviewSummary.Appearance.TextOptions.WordWrap = DevExpress.Utils.WordWrap.NoWrap
        Me.LabelControlReviewSummary.Location = New System.Drawing.Point(3, 3)
        Me.LabelControlReviewSummary.Name = "LabelControlReviewSummary"
        Me.LabelControlReviewSummary.Size = New System.Drawing.Size(44, 13)
        Me.LabelControlReviewSummary.TabIndex = 5
        Me.LabelControlReviewSummary.Text = "Summary"
        '
        'LabelStatus
        '
        Me.LabelStatus.Anchor = CType(((System.Windows.Forms.AnchorStyles.Bottom Or System.Windows.Forms.AnchorStyles.Left) _
            Or System.Windows.Forms.AnchorStyles.Right), System.Windows.Forms.AnchorStyles)
        Me.LabelStatus.Location = New System.Drawing.Point(3, 479)
        Me.LabelStatus.Name = "LabelStatus"
        Me.LabelStatus.Size = New System.Drawing.Size(506, 18)
        Me.LabelStatus.TabIndex = 6
        Me.LabelStatus.TextAlign = System.Drawing.ContentAlignment.MiddleCenter
        '
        'ProgressBarControlFinish
        '
        Me.ProgressBarControlFinish.Anchor = CType(((System.Windows.Forms.AnchorStyles.Bottom Or System.Windows.Forms.AnchorStyles.Left) _
            Or System.Windows.Forms.AnchorStyles.Right), System.Windows.Forms.AnchorStyles)
        Me.ProgressBarControlFinish.Location = New System.Drawing.Point(3, 506)
        Me.ProgressBarControlFinish.Name = "ProgressBarControlFinish"
        Me.ProgressBarControlFinish.Properties.PercentView = False
        Me.ProgressBarControlFinish.Properties.ShowTitle = True
        Me.ProgressBarControlFinish.Size = New System.Drawing.Size(507, 18)
        Me.ProgressBarControlFinish.TabIndex = 4
        '
        'ButtonCompletionProcess
        '
        Me.ButtonCompletionProcess.Anchor = CType(((System.Windows.Forms.AnchorStyles.Bottom Or System.Windows.Forms.AnchorStyles.Left) _
            Or System.Windows.Forms.AnchorStyles.Right), System.Windows.Forms.AnchorStyles)
        Me.ButtonCompletionProcess.Location = New System.Drawing.Point(268, 447)
        Me.ButtonCompletionProcess.Name = "ButtonCompletionProcess"
        Me.ButtonCompletionProcess.Size = New System.Drawing.Size(82, 26)
        Me.ButtonCompletionProcess.TabIndex = 3
        Me.ButtonCompletionProcess.Text = "Process"
        Me.ButtonCompletionProcess.UseVisualStyleBackColor = True
        '
        'ButtonCompletionValidate
        '
        Me.ButtonCompletionValidate.Anchor = CType(((System.Windows.Forms.AnchorStyles.Bottom Or System.Windows.Forms.AnchorStyles.Left) _
            Or System.Windows.Forms.AnchorStyles.Right), System.Windows.Forms.AnchorStyles)
        Me.ButtonCompletionValidate.Location = New System.Drawing.Point(164, 447)
        Me.ButtonCompletionValidate.Name = "ButtonCompletionValidate"
        Me.ButtonCompletionValidate.Size = New System.Drawing.Size(82, 26)
        Me.ButtonCompletionValidate.TabIndex = 2
        Me.ButtonCompletionValidate.Text = "Validate"
        Me.ButtonCompletionValidate.UseVisualStyleBackColor = True
        '
        'LabelReviewConnectionInformation
        '
        Me.LabelReviewConnectionInformation.Anchor = CType(((System.Windows.Forms.AnchorStyles.Bottom Or System.Windows.Forms.AnchorStyles.Left) _
            Or System.Windows.Forms.AnchorStyles.Right), System.Windows.Forms.AnchorStyles)
        Me.LabelReviewConnectionInformation.Location = New System.Drawing.Point(3, 417)
        Me.LabelReviewConnectionInformation.Name = "LabelReviewConnectionInformation"
        Me.LabelReviewConnectionInformation.Size = New System.Drawing.Size(507, 23)
        Me.LabelReviewConnectionInformation.TabIndex = 0
        Me.LabelReviewConnectionInformation.TextAlign = System.Drawing.ContentAlignment.BottomCenter
        '
        'WizardPageStep2
        '
        Me.WizardPageStep2.Controls.Add(Me.Label10)
        Me.WizardPageStep2.Controls.Add(Me.GroupBoxImagesAndDataChoices)
        Me.WizardPageStep2.Controls.Add(Me.GroupBoxDataOnlyChoices)
        Me.WizardPageStep2.Controls.Add(Me.GroupBoxImagesOnlyChoices)
        Me.WizardPageStep2.DescriptionText = ""
        Me.WizardPageStep2.Name = "WizardPageStep2"
        Me.WizardPageStep2.Size = New System.Drawing.Size(698, 518)
        Me.WizardPageStep2.Text = "Action Selection"
        '
        'Label10
        '
        Me.Label10.AutoSize = True
        Me.Label10.Location = New System.Drawing.Point(25, 25)
        Me.Label10.Name = "Label10"
        Me.Label10.Size = New System.Drawing.Size(127, 13)
        Me.Label10.TabIndex = 6
        Me.Label10.Text = "What do you want to do?"
        '
        'GroupBoxImagesAndDataChoices
        '
        Me.GroupBoxImagesAndDataChoices.Controls.Add(Me.RadioButtonImagesAndDataUpdateIndexingOnExistingAndAttach)
        Me.GroupBoxImagesAndDataChoices.Controls.Add(Me.RadioButtonImagesAndDataCreateNew)
        Me.GroupBoxImagesAndDataChoices.Controls.Add(Me.RadioButtonImagesAndDataAnalyze)
        Me.GroupBoxImagesAndDataChoices.Location = New System.Drawing.Point(25, 50)
        Me.GroupBoxImagesAndDataChoices.Name = "GroupBoxImagesAndDataChoices"
        Me.GroupBoxImagesAndDataChoices.Size = New System.Drawing.Size(409, 84)
        Me.GroupBoxImagesAndDataChoices.TabIndex = 5
        Me.GroupBoxImagesAndDataChoices.TabStop = False
        Me.GroupBoxImagesAndDataChoices.Text = "Select One:"
        Me.GroupBoxImagesAndDataChoices.Visible = False
        '
        'RadioButtonImagesAndDataUpdateIndexingOnExistingAndAttach
        '
        Me.RadioButtonImagesAndDataUpdateIndexingOnExistingAndAttach.AutoSize = True
        Me.RadioButtonImagesAndDataUpdateIndexingOnExistingAndAttach.Enabled = False
        Me.RadioButtonImagesAndDataUpdateIndexingOnExistingAndAttach.Location = New System.Drawing.Point(16, 39)
        Me.RadioButtonImagesAndDataUpdateIndexingOnExistingAndAttach.Name = "RadioButtonImagesAndDataUpdateIndexingOnExistingAndAttach"
        Me.RadioButtonImagesAndDataUpdateIndexingOnExistingAndAttach.Size = New System.Drawing.Size(338, 17)
        Me.RadioButtonImagesAndDataUpdateIndexingOnExistingAndAttach.TabIndex = 4
        Me.RadioButtonImagesAndDataUpdateIndexingOnExistingAndAttach.TabStop = True
        Me.RadioButtonImagesAndDataUpdateIndexingOnExistingAndAttach.Text = "Update Indexing on Existing Documents && Attach Supplied Images"
        Me.RadioButtonImagesAndDataUpdateIndexingOnExistingAndAttach.UseVisualStyleBackColor = True
        '
        'RadioButtonImagesAndDataCreateNew
        '
        Me.RadioButtonImagesAndDataCreateNew.AutoSize = True
        Me.RadioButtonImagesAndDataCreateNew.Enabled = False
        Me.RadioButtonImagesAndDataCreateNew.Location = New System.Drawing.Point(16, 19)
        Me.RadioButtonImagesAndDataCreateNew.Name = "RadioButtonImagesAndDataCreateNew"
        Me.RadioButtonImagesAndDataCreateNew.Size = New System.Drawing.Size(314, 17)
        Me.RadioButtonImagesAndDataCreateNew.TabIndex = 3
        Me.RadioButtonImagesAndDataCreateNew.TabStop = True
        Me.RadioButtonImagesAndDataCreateNew.Tag = "1"
        Me.RadioButtonImagesAndDataCreateNew.Text = "Create New Documents From Data && Attach Supplied Images"
        Me.RadioButtonImagesAndDataCreateNew.UseVisualStyleBackColor = True
        '
        'RadioButtonImagesAndDataAnalyze
        '
        Me.RadioButtonImagesAndDataAnalyze.AutoSize = True
        Me.RadioButtonImagesAndDataAnalyze.Enabled = False
        Me.RadioButtonImagesAndDataAnalyze.Location = New System.Drawing.Point(16, 59)
        Me.RadioButtonImagesAndDataAnalyze.Name = "RadioButtonImagesAndDataAnalyze"
        Me.RadioButtonImagesAndDataAnalyze.Size = New System.Drawing.Size(134, 17)
        Me.RadioButtonImagesAndDataAnalyze.TabIndex = 2
        Me.RadioButtonImagesAndDataAnalyze.TabStop = True
        Me.RadioButtonImagesAndDataAnalyze.Tag = "6"
        Me.RadioButtonImagesAndDataAnalyze.Text = "Analyze Data && Images"
        Me.RadioButtonImagesAndDataAnalyze.UseVisualStyleBackColor = True
        '
        'GroupBoxDataOnlyChoices
        '
        Me.GroupBoxDataOnlyChoices.Controls.Add(Me.RadioButtonDataOnlyCreateNew)
        Me.GroupBoxDataOnlyChoices.Controls.Add(Me.RadioButtonDataOnlyAnalyze)
        Me.GroupBoxDataOnlyChoices.Controls.Add(Me.RadioButtonDataOnlyPermanentlyDelete)
        Me.GroupBoxDataOnlyChoices.Controls.Add(Me.RadioButtonDataOnlyUpdateIndexingOnExisting)
        Me.GroupBoxDataOnlyChoices.Location = New System.Drawing.Point(25, 50)
        Me.GroupBoxDataOnlyChoices.Name = "GroupBoxDataOnlyChoices"
        Me.GroupBoxDataOnlyChoices.Size = New System.Drawing.Size(277, 128)
        Me.GroupBoxDataOnlyChoices.TabIndex = 4
        Me.GroupBoxDataOnlyChoices.TabStop = False
        Me.GroupBoxDataOnlyChoices.Text = "Select One:"
        Me.GroupBoxDataOnlyChoices.Visible = False
        '
        'RadioButtonDataOnlyCreateNew
        '
        Me.RadioButtonDataOnlyCreateNew.AutoSize = True
        Me.RadioButtonDataOnlyCreateNew.Location = New System.Drawing.Point(16, 45)
        Me.RadioButtonDataOnlyCreateNew.Name = "RadioButtonDataOnlyCreateNew"
        Me.RadioButtonDataOnlyCreateNew.Size = New System.Drawing.Size(138, 17)
        Me.RadioButtonDataOnlyCreateNew.TabIndex = 4
        Me.RadioButtonDataOnlyCreateNew.TabStop = True
        Me.RadioButtonDataOnlyCreateNew.Tag = "1"
        Me.RadioButtonDataOnlyCreateNew.Text = "Create New Documents"
        Me.RadioButtonDataOnlyCreateNew.UseVisualStyleBackColor = True
        '
        'RadioButtonDataOnlyAnalyze
        '
        Me.RadioButtonDataOnlyAnalyze.AutoSize = True
        Me.RadioButtonDataOnlyAnalyze.Location = New System.Drawing.Point(16, 22)
        Me.RadioButtonDataOnlyAnalyze.Name = "RadioButtonDataOnlyAnalyze"
        Me.RadioButtonDataOnlyAnalyze.Size = New System.Drawing.Size(88, 17)
        Me.RadioButtonDataOnlyAnalyze.TabIndex = 2
        Me.RadioButtonDataOnlyAnalyze.TabStop = True
        Me.RadioButtonDataOnlyAnalyze.Tag = "6"
        Me.RadioButtonDataOnlyAnalyze.Text = "Analyze Data"
        Me.RadioButtonDataOnlyAnalyze.UseVisualStyleBackColor = True
        '
        'RadioButtonDataOnlyPermanentlyDelete
        '
        Me.RadioButtonDataOnlyPermanentlyDelete.AutoSize = True
        Me.RadioButtonDataOnlyPermanentlyDelete.Location = New System.Drawing.Point(16, 91)
        Me.RadioButtonDataOnlyPermanentlyDelete.Name = "RadioButtonDataOnlyPermanentlyDelete"
        Me.RadioButtonDataOnlyPermanentlyDelete.Size = New System.Drawing.Size(117, 17)
        Me.RadioButtonDataOnlyPermanentlyDelete.TabIndex = 1
        Me.RadioButtonDataOnlyPermanentlyDelete.TabStop = True
        Me.RadioButtonDataOnlyPermanentlyDelete.Tag = "5"
        Me.RadioButtonDataOnlyPermanentlyDelete.Text = "Permanently Delete"
        Me.RadioButtonDataOnlyPermanentlyDelete.UseVisualStyleBackColor = True
        '
        'RadioButtonDataOnlyUpdateIndexingOnExisting
        '
        Me.RadioButtonDataOnlyUpdateIndexingOnExisting.AutoSize = True
        Me.RadioButtonDataOnlyUpdateIndexingOnExisting.Location = New System.Drawing.Point(16, 68)
        Me.RadioButtonDataOnlyUpdateIndexingOnExisting.Name = "RadioButtonDataOnlyUpdateIndexingOnExisting"
        Me.RadioButtonDataOnlyUpdateIndexingOnExisting.Size = New System.Drawing.Size(214, 17)
        Me.RadioButtonDataOnlyUpdateIndexingOnExisting.TabIndex = 0
        Me.RadioButtonDataOnlyUpdateIndexingOnExisting.TabStop = True
        Me.RadioButtonDataOnlyUpdateIndexingOnExisting.Tag = "3"
        Me.RadioButtonDataOnlyUpdateIndexingOnExisting.Text = "Update Indexing on Existing Documents"
        Me.RadioButtonDataOnlyUpdateIndexingOnExisting.UseVisualStyleBackColor = True
        '
        'GroupBoxImagesOnlyChoices
        '
        Me.GroupBoxImagesOnlyChoices.Controls.Add(Me.RadioButtonImagesOnlyAnalyze)
        Me.GroupBoxImagesOnlyChoices.Controls.Add(Me.RadioButtonImagesOnlyDeleteExistingAndAddNew)
        Me.GroupBoxImagesOnlyChoices.Controls.Add(Me.RadioButtonImagesOnlyAttachToExistingDocuments)
        Me.GroupBoxImagesOnlyChoices.Controls.Add(Me.RadioButtonImagesOnlyCreateNew)
        Me.GroupBoxImagesOnlyChoices.Location = New System.Drawing.Point(25, 50)
        Me.GroupBoxImagesOnlyChoices.Name = "GroupBoxImagesOnlyChoices"
        Me.GroupBoxImagesOnlyChoices.Size = New System.Drawing.Size(330, 108)
        Me.GroupBoxImagesOnlyChoices.TabIndex = 3
        Me.GroupBoxImagesOnlyChoices.TabStop = False
        Me.GroupBoxImagesOnlyChoices.Text = "Select One:"
        Me.GroupBoxImagesOnlyChoices.Visible = False
        '
        'RadioButtonImagesOnlyAnalyze
        '
        Me.RadioButtonImagesOnlyAnalyze.AutoSize = True
        Me.RadioButtonImagesOnlyAnalyze.Location = New System.Drawing.Point(16, 19)
        Me.RadioButtonImagesOnlyAnalyze.Name = "RadioButtonImagesOnlyAnalyze"
        Me.RadioButtonImagesOnlyAnalyze.Size = New System.Drawing.Size(99, 17)
        Me.RadioButtonImagesOnlyAnalyze.TabIndex = 4
        Me.RadioButtonImagesOnlyAnalyze.TabStop = True
        Me.RadioButtonImagesOnlyAnalyze.Tag = "6"
        Me.RadioButtonImagesOnlyAnalyze.Text = "Analyze Images"
        Me.RadioButtonImagesOnlyAnalyze.UseVisualStyleBackColor = True
        '
        'RadioButtonImagesOnlyDeleteExistingAndAddNew
        '
        Me.RadioButtonImagesOnlyDeleteExistingAndAddNew.AutoSize = True
        Me.RadioButtonImagesOnlyDeleteExistingAndAddNew.Enabled = False
        Me.RadioButtonImagesOnlyDeleteExistingAndAddNew.Location = New System.Drawing.Point(16, 79)
        Me.RadioButtonImagesOnlyDeleteExistingAndAddNew.Name = "RadioButtonImagesOnlyDeleteExistingAndAddNew"
        Me.RadioButtonImagesOnlyDeleteExistingAndAddNew.Size = New System.Drawing.Size(303, 17)
        Me.RadioButtonImagesOnlyDeleteExistingAndAddNew.TabIndex = 2
        Me.RadioButtonImagesOnlyDeleteExistingAndAddNew.TabStop = True
        Me.RadioButtonImagesOnlyDeleteExistingAndAddNew.Tag = "7"
        Me.RadioButtonImagesOnlyDeleteExistingAndAddNew.Text = "REMOVE Existing Images && Replace with Provided Images"
        Me.RadioButtonImagesOnlyDeleteExistingAndAddNew.UseVisualStyleBackColor = True
        '
        'RadioButtonImagesOnlyAttachToExistingDocuments
        '
        Me.RadioButtonImagesOnlyAttachToExistingDocuments.AutoSize = True
        Me.RadioButtonImagesOnlyAttachToExistingDocuments.Location = New System.Drawing.Point(16, 59)
        Me.RadioButtonImagesOnlyAttachToExistingDocuments.Name = "RadioButtonImagesOnlyAttachToExistingDocuments"
        Me.RadioButtonImagesOnlyAttachToExistingDocuments.Size = New System.Drawing.Size(164, 17)
        Me.RadioButtonImagesOnlyAttachToExistingDocuments.TabIndex = 1
        Me.RadioButtonImagesOnlyAttachToExistingDocuments.TabStop = True
        Me.RadioButtonImagesOnlyAttachToExistingDocuments.Tag = "2"
        Me.RadioButtonImagesOnlyAttachToExistingDocuments.Text = "Attach to Existing Documents"
        Me.RadioButtonImagesOnlyAttachToExistingDocuments.UseVisualStyleBackColor = True
        '
        'RadioButtonImagesOnlyCreateNew
        '
        Me.RadioButtonImagesOnlyCreateNew.AutoSize = True
        Me.RadioButtonImagesOnlyCreateNew.Location = New System.Drawing.Point(16, 39)
        Me.RadioButtonImagesOnlyCreateNew.Name = "RadioButtonImagesOnlyCreateNew"
        Me.RadioButtonImagesOnlyCreateNew.Size = New System.Drawing.Size(138, 17)
        Me.RadioButtonImagesOnlyCreateNew.TabIndex = 0
        Me.RadioButtonImagesOnlyCreateNew.TabStop = True
        Me.RadioButtonImagesOnlyCreateNew.Tag = "1"
        Me.RadioButtonImagesOnlyCreateNew.Text = "Create New Documents"
        Me.RadioButtonImagesOnlyCreateNew.UseVisualStyleBackColor = True
        '
        'WizardPageSharedSettings1
        '
        Me.WizardPageSharedSettings1.Controls.Add(Me.LabelConnection_SharedSettingsPage1)
        Me.WizardPageSharedSettings1.Controls.Add(Me.GroupBox1)
        Me.WizardPageSharedSettings1.Controls.Add(Me.GroupBoxGeneralOptions)
        Me.WizardPageSharedSettings1.Controls.Add(Me.GroupBoxImageOptions)
        Me.WizardPageSharedSettings1.Controls.Add(Me.GroupBoxSharedSettingsSource)
        Me.WizardPageSharedSettings1.Controls.Add(Me.ButtonSaveSharedSettingsPage1)
        Me.WizardPageSharedSettings1.Controls.Add(Me.Label3)
        Me.WizardPageSharedSettings1.Controls.Add(Me.Label2)
        Me.WizardPageSharedSettings1.Controls.Add(Me.ComboBoxSavedSharedSettings)
        Me.WizardPageSharedSettings1.Controls.Add(Me.GroupBoxDatabaseSettings)
        Me.WizardPageSharedSettings1.Name = "WizardPageSharedSettings1"
        Me.WizardPageSharedSettings1.Size = New System.Drawing.Size(698, 518)
        Me.WizardPageSharedSettings1.Text = "Settings"
        '
        'LabelConnection_SharedSettingsPage1
        '
        Me.LabelConnection_SharedSettingsPage1.Anchor = System.Windows.Forms.AnchorStyles.Bottom
        Me.LabelConnection_SharedSettingsPage1.Location = New System.Drawing.Point(4, 488)
        Me.LabelConnection_SharedSettingsPage1.Name = "LabelConnection_SharedSettingsPage1"
        Me.LabelConnection_SharedSettingsPage1.Size = New System.Drawing.Size(691, 23)
        Me.LabelConnection_SharedSettingsPage1.TabIndex = 13
        Me.LabelConnection_SharedSettingsPage1.TextAlign = System.Drawing.ContentAlignment.BottomCenter
        '
        'GroupBox1
        '
        Me.GroupBox1.Controls.Add(Me.ButtonSelectLogFolder)
        Me.GroupBox1.Controls.Add(Me.TextBoxOutputFileFolder)
        Me.GroupBox1.Controls.Add(Me.Label8)
        Me.GroupBox1.Location = New System.Drawing.Point(21, 426)
        Me.GroupBox1.Name = "GroupBox1"
        Me.GroupBox1.Size = New System.Drawing.Size(318, 65)
        Me.GroupBox1.TabIndex = 3
        Me.GroupBox1.TabStop = False
        Me.GroupBox1.Text = "Output Options"
        '
        'ButtonSelectLogFolder
        '
        Me.ButtonSelectLogFolder.Location = New System.Drawing.Point(217, 36)
        Me.ButtonSelectLogFolder.Name = "ButtonSelectLogFolder"
        Me.ButtonSelectLogFolder.Size = New System.Drawing.Size(25, 20)
        Me.ButtonSelectLogFolder.TabIndex = 1
        Me.ButtonSelectLogFolder.Text = "..."
        Me.ButtonSelectLogFolder.UseVisualStyleBackColor = True
        '
        'TextBoxOutputFileFolder
        '
        Me.TextBoxOutputFileFolder.Location = New System.Drawing.Point(12, 37)
        Me.TextBoxOutputFileFolder.Name = "TextBoxOutputFileFolder"
        Me.TextBoxOutputFileFolder.Size = New System.Drawing.Size(199, 20)
        Me.TextBoxOutputFileFolder.TabIndex = 0
        '
        'Label8
        '
        Me.Label8.AutoSize = True
        Me.Label8.Location = New System.Drawing.Point(9, 19)
        Me.Label8.Name = "Label8"
        Me.Label8.Size = New System.Drawing.Size(116, 13)
        Me.Label8.TabIndex = 18
        Me.Label8.Text = "Output/Log File Folder:"
        '
        'GroupBoxGeneralOptions
        '
        Me.GroupBoxGeneralOptions.Controls.Add(Me.CheckBoxRemoveChildRecords)
        Me.GroupBoxGeneralOptions.Controls.Add(Me.CheckBoxAllCaps)
        Me.GroupBoxGeneralOptions.Controls.Add(Me.GroupBoxDocumentDate)
        Me.GroupBoxGeneralOptions.Controls.Add(Me.TimeEditDefaultRecordTime)
        Me.GroupBoxGeneralOptions.Controls.Add(Me.Label13)
        Me.GroupBoxGeneralOptions.Controls.Add(Me.TextBoxNotes)
        Me.GroupBoxGeneralOptions.Controls.Add(Me.Label7)
        Me.GroupBoxGeneralOptions.Controls.Add(Me.Label6)
        Me.GroupBoxGeneralOptions.Controls.Add(Me.DateEditDefaultRecordDate)
        Me.GroupBoxGeneralOptions.Controls.Add(Me.ComboBoxInstrument)
        Me.GroupBoxGeneralOptions.Controls.Add(Me.Label5)
        Me.GroupBoxGeneralOptions.Controls.Add(Me.ComboBoxDepartmentSelection)
        Me.GroupBoxGeneralOptions.Controls.Add(Me.Label1)
        Me.GroupBoxGeneralOptions.Location = New System.Drawing.Point(348, 74)
        Me.GroupBoxGeneralOptions.Name = "GroupBoxGeneralOptions"
        Me.GroupBoxGeneralOptions.Size = New System.Drawing.Size(294, 283)
        Me.GroupBoxGeneralOptions.TabIndex = 4
        Me.GroupBoxGeneralOptions.TabStop = False
        Me.GroupBoxGeneralOptions.Text = "MelriBex Options"
        '
        'CheckBoxRemoveChildRecords
        '
        Me.CheckBoxRemoveChildRecords.AutoSize = True
        Me.CheckBoxRemoveChildRecords.Checked = True
        Me.CheckBoxRemoveChildRecords.CheckState = System.Windows.Forms.CheckState.Checked
        Me.CheckBoxRemoveChildRecords.Enabled = False
        Me.CheckBoxRemoveChildRecords.Location = New System.Drawing.Point(123, 254)
        Me.CheckBoxRemoveChildRecords.Name = "CheckBoxRemoveChildRecords"
        Me.CheckBoxRemoveChildRecords.Size = New System.Drawing.Size(135, 17)
        Me.CheckBoxRemoveChildRecords.TabIndex = 7
        Me.CheckBoxRemoveChildRecords.Text = "Remove Child Records"
        Me.CheckBoxRemoveChildRecords.UseVisualStyleBackColor = True
        '
        'CheckBoxAllCaps
        '
        Me.CheckBoxAllCaps.AutoSize = True
        Me.CheckBoxAllCaps.Location = New System.Drawing.Point(10, 254)
        Me.CheckBoxAllCaps.Name = "CheckBoxAllCaps"
        Me.CheckBoxAllCaps.Size = New System.Drawing.Size(107, 17)
        Me.CheckBoxAllCaps.TabIndex = 6
        Me.CheckBoxAllCaps.Text = "Insert in all CAPS"
        Me.CheckBoxAllCaps.UseVisualStyleBackColor = True
        '
        'GroupBoxDocumentDate
        '
        Me.GroupBoxDocumentDate.Controls.Add(Me.RadioButtonDocumentDateUseToday)
        Me.GroupBoxDocumentDate.Controls.Add(Me.RadioButtonDocumentDateBlank)
        Me.GroupBoxDocumentDate.Location = New System.Drawing.Point(13, 145)
        Me.GroupBoxDocumentDate.Name = "GroupBoxDocumentDate"
        Me.GroupBoxDocumentDate.Size = New System.Drawing.Size(272, 49)
        Me.GroupBoxDocumentDate.TabIndex = 4
        Me.GroupBoxDocumentDate.TabStop = False
        Me.GroupBoxDocumentDate.Text = "Default Document Date"
        '
        'RadioButtonDocumentDateUseToday
        '
        Me.RadioButtonDocumentDateUseToday.AutoSize = True
        Me.RadioButtonDocumentDateUseToday.Location = New System.Drawing.Point(98, 19)
        Me.RadioButtonDocumentDateUseToday.Name = "RadioButtonDocumentDateUseToday"
        Me.RadioButtonDocumentDateUseToday.Size = New System.Drawing.Size(107, 17)
        Me.RadioButtonDocumentDateUseToday.TabIndex = 1
        Me.RadioButtonDocumentDateUseToday.Text = "Use Current Date"
        Me.RadioButtonDocumentDateUseToday.UseVisualStyleBackColor = True
        '
        'RadioButtonDocumentDateBlank
        '
        Me.RadioButtonDocumentDateBlank.AutoSize = True
        Me.RadioButtonDocumentDateBlank.Checked = True
        Me.RadioButtonDocumentDateBlank.Location = New System.Drawing.Point(10, 19)
        Me.RadioButtonDocumentDateBlank.Name = "RadioButtonDocumentDateBlank"
        Me.RadioButtonDocumentDateBlank.Size = New System.Drawing.Size(85, 17)
        Me.RadioButtonDocumentDateBlank.TabIndex = 0
        Me.RadioButtonDocumentDateBlank.TabStop = True
        Me.RadioButtonDocumentDateBlank.Text = "Leave Blank"
        Me.RadioButtonDocumentDateBlank.UseVisualStyleBackColor = True
        '
        'TimeEditDefaultRecordTime
        '
        Me.TimeEditDefaultRecordTime.EditValue = New Date(2021, 11, 1, 0, 0, 0, 0)
        Me.TimeEditDefaultRecordTime.Location = New System.Drawing.Point(168, 119)
        Me.TimeEditDefaultRecordTime.Name = "TimeEditDefaultRecordTime"
        Me.TimeEditDefaultRecordTime.Properties.Buttons.AddRange(New DevExpress.XtraEditors.Controls.EditorButton() {New DevExpress.XtraEditors.Controls.EditorButton(DevExpress.XtraEditors.Controls.ButtonPredefines.Combo)})
        Me.TimeEditDefaultRecordTime.Size = New System.Drawing.Size(120, 20)
        Me.TimeEditDefaultRecordTime.TabIndex = 3
        '
        'Label13
        '
        Me.Label13.AutoSize = True
        Me.Label13.Location = New System.Drawing.Point(165, 102)
        Me.Label13.Name = "Label13"
        Me.Label13.Size = New System.Drawing.Size(108, 13)
        Me.Label13.TabIndex = 11
        Me.Label13.Text = "Default Record Time:"
        '
        'TextBoxNotes
        '
        Me.TextBoxNotes.Location = New System.Drawing.Point(10, 221)
        Me.TextBoxNotes.Name = "TextBoxNotes"
        Me.TextBoxNotes.Size = New System.Drawing.Size(276, 20)
        Me.TextBoxNotes.TabIndex = 5
        '
        'Label7
        '
        Me.Label7.AutoSize = True
        Me.Label7.Location = New System.Drawing.Point(9, 203)
        Me.Label7.Name = "Label7"
        Me.Label7.Size = New System.Drawing.Size(38, 13)
        Me.Label7.TabIndex = 9
        Me.Label7.Text = "Notes:"
        '
        'Label6
        '
        Me.Label6.AutoSize = True
        Me.Label6.Location = New System.Drawing.Point(9, 102)
        Me.Label6.Name = "Label6"
        Me.Label6.Size = New System.Drawing.Size(108, 13)
        Me.Label6.TabIndex = 5
        Me.Label6.Text = "Default Record Date:"
        '
        'DateEditDefaultRecordDate
        '
        Me.DateEditDefaultRecordDate.EditValue = Nothing
        Me.DateEditDefaultRecordDate.Location = New System.Drawing.Point(12, 119)
        Me.DateEditDefaultRecordDate.Name = "DateEditDefaultRecordDate"
        Me.DateEditDefaultRecordDate.Properties.AllowNullInput = DevExpress.Utils.DefaultBoolean.[True]
        Me.DateEditDefaultRecordDate.Properties.Appearance.Font = New System.Drawing.Font("Microsoft Sans Serif", 8.25!, System.Drawing.FontStyle.Regular, System.Drawing.GraphicsUnit.Point, CType(0, Byte))
        Me.DateEditDefaultRecordDate.Properties.Appearance.Options.UseFont = True
        Me.DateEditDefaultRecordDate.Properties.CalendarTimeProperties.Buttons.AddRange(New DevExpress.XtraEditors.Controls.EditorButton() {New DevExpress.XtraEditors.Controls.EditorButton(DevExpress.XtraEditors.Controls.ButtonPredefines.Combo)})
        Me.DateEditDefaultRecordDate.Size = New System.Drawing.Size(150, 20)
        Me.DateEditDefaultRecordDate.TabIndex = 2
        '
        'ComboBoxInstrument
        '
        Me.ComboBoxInstrument.AutoCompleteMode = System.Windows.Forms.AutoCompleteMode.SuggestAppend
        Me.ComboBoxInstrument.AutoCompleteSource = System.Windows.Forms.AutoCompleteSource.ListItems
        Me.ComboBoxInstrument.FormattingEnabled = True
        Me.ComboBoxInstrument.Location = New System.Drawing.Point(12, 76)
        Me.ComboBoxInstrument.Name = "ComboBoxInstrument"
        Me.ComboBoxInstrument.Size = New System.Drawing.Size(276, 21)
        Me.ComboBoxInstrument.TabIndex = 1
        '
        'Label5
        '
        Me.Label5.AutoSize = True
        Me.Label5.Location = New System.Drawing.Point(9, 58)
        Me.Label5.Name = "Label5"
        Me.Label5.Size = New System.Drawing.Size(59, 13)
        Me.Label5.TabIndex = 3
        Me.Label5.Text = "Instrument:"
        '
        'ComboBoxDepartmentSelection
        '
        Me.ComboBoxDepartmentSelection.AutoCompleteMode = System.Windows.Forms.AutoCompleteMode.SuggestAppend
        Me.ComboBoxDepartmentSelection.AutoCompleteSource = System.Windows.Forms.AutoCompleteSource.ListItems
        Me.ComboBoxDepartmentSelection.DropDownStyle = System.Windows.Forms.ComboBoxStyle.DropDownList
        Me.ComboBoxDepartmentSelection.FormattingEnabled = True
        Me.ComboBoxDepartmentSelection.Location = New System.Drawing.Point(12, 35)
        Me.ComboBoxDepartmentSelection.Name = "ComboBoxDepartmentSelection"
        Me.ComboBoxDepartmentSelection.Size = New System.Drawing.Size(276, 21)
        Me.ComboBoxDepartmentSelection.TabIndex = 0
        '
        'Label1
        '
        Me.Label1.AutoSize = True
        Me.Label1.Location = New System.Drawing.Point(9, 17)
        Me.Label1.Name = "Label1"
        Me.Label1.Size = New System.Drawing.Size(65, 13)
        Me.Label1.TabIndex = 1
        Me.Label1.Text = "Department:"
        '
        'GroupBoxImageOptions
        '
        Me.GroupBoxImageOptions.Controls.Add(Me.Label14)
        Me.GroupBoxImageOptions.Controls.Add(Me.CheckBoxIgnoreDocumentsWithExistingImages)
        Me.GroupBoxImageOptions.Controls.Add(Me.ComboBoxFilenameFormat)
        Me.GroupBoxImageOptions.Controls.Add(Me.LabelFileNameFormat)
        Me.GroupBoxImageOptions.Controls.Add(Me.TextBoxImageDirectory)
        Me.GroupBoxImageOptions.Controls.Add(Me.LabelImagesPath)
        Me.GroupBoxImageOptions.Controls.Add(Me.ButtonSelectImageFolder)
        Me.GroupBoxImageOptions.Location = New System.Drawing.Point(348, 362)
        Me.GroupBoxImageOptions.Name = "GroupBoxImageOptions"
        Me.GroupBoxImageOptions.Size = New System.Drawing.Size(294, 132)
        Me.GroupBoxImageOptions.TabIndex = 5
        Me.GroupBoxImageOptions.TabStop = False
        Me.GroupBoxImageOptions.Text = "Image Options"
        '
        'Label14
        '
        Me.Label14.Location = New System.Drawing.Point(204, 69)
        Me.Label14.Name = "Label14"
        Me.Label14.Size = New System.Drawing.Size(74, 53)
        Me.Label14.TabIndex = 13
        Me.Label14.Text = "Ignore Documents with Existing Images"
        '
        'CheckBoxIgnoreDocumentsWithExistingImages
        '
        Me.CheckBoxIgnoreDocumentsWithExistingImages.AutoSize = True
        Me.CheckBoxIgnoreDocumentsWithExistingImages.Location = New System.Drawing.Point(186, 88)
        Me.CheckBoxIgnoreDocumentsWithExistingImages.Name = "CheckBoxIgnoreDocumentsWithExistingImages"
        Me.CheckBoxIgnoreDocumentsWithExistingImages.Size = New System.Drawing.Size(15, 14)
        Me.CheckBoxIgnoreDocumentsWithExistingImages.TabIndex = 2
        Me.CheckBoxIgnoreDocumentsWithExistingImages.UseVisualStyleBackColor = True
        '
        'ComboBoxFilenameFormat
        '
        Me.ComboBoxFilenameFormat.AutoCompleteMode = System.Windows.Forms.AutoCompleteMode.SuggestAppend
        Me.ComboBoxFilenameFormat.AutoCompleteSource = System.Windows.Forms.AutoCompleteSource.ListItems
        Me.ComboBoxFilenameFormat.DropDownStyle = System.Windows.Forms.ComboBoxStyle.DropDownList
        Me.ComboBoxFilenameFormat.FormattingEnabled = True
        Me.ComboBoxFilenameFormat.Location = New System.Drawing.Point(10, 88)
        Me.ComboBoxFilenameFormat.Name = "ComboBoxFilenameFormat"
        Me.ComboBoxFilenameFormat.Size = New System.Drawing.Size(167, 21)
        Me.ComboBoxFilenameFormat.TabIndex = 1
        '
        'LabelFileNameFormat
        '
        Me.LabelFileNameFormat.AutoSize = True
        Me.LabelFileNameFormat.Location = New System.Drawing.Point(7, 70)
        Me.LabelFileNameFormat.Name = "LabelFileNameFormat"
        Me.LabelFileNameFormat.Size = New System.Drawing.Size(87, 13)
        Me.LabelFileNameFormat.TabIndex = 11
        Me.LabelFileNameFormat.Text = "Filename Format:"
        '
        'TextBoxImageDirectory
        '
        Me.TextBoxImageDirectory.Location = New System.Drawing.Point(10, 39)
        Me.TextBoxImageDirectory.Name = "TextBoxImageDirectory"
        Me.TextBoxImageDirectory.Size = New System.Drawing.Size(237, 20)
        Me.TextBoxImageDirectory.TabIndex = 0
        '
        'LabelImagesPath
        '
        Me.LabelImagesPath.AutoSize = True
        Me.LabelImagesPath.Location = New System.Drawing.Point(7, 21)
        Me.LabelImagesPath.Name = "LabelImagesPath"
        Me.LabelImagesPath.Size = New System.Drawing.Size(76, 13)
        Me.LabelImagesPath.TabIndex = 7
        Me.LabelImagesPath.Text = "Images Folder:"
        '
        'ButtonSelectImageFolder
        '
        Me.ButtonSelectImageFolder.Location = New System.Drawing.Point(253, 40)
        Me.ButtonSelectImageFolder.Name = "ButtonSelectImageFolder"
        Me.ButtonSelectImageFolder.Size = New System.Drawing.Size(25, 20)
        Me.ButtonSelectImageFolder.TabIndex = 1
        Me.ButtonSelectImageFolder.Text = "..."
        Me.ButtonSelectImageFolder.UseVisualStyleBackColor = True
        '
        'GroupBoxSharedSettingsSource
        '
        Me.GroupBoxSharedSettingsSource.Controls.Add(Me.GroupBoxImageMapping)
        Me.GroupBoxSharedSettingsSource.Controls.Add(Me.GroupBoxLegalIndexing)
        Me.GroupBoxSharedSettingsSource.Controls.Add(Me.CheckBoxFileHasHeaders)
        Me.GroupBoxSharedSettingsSource.Controls.Add(Me.GroupBoxDelimiters)
        Me.GroupBoxSharedSettingsSource.Controls.Add(Me.TextBoxDataFile)
        Me.GroupBoxSharedSettingsSource.Controls.Add(Me.LabelDataFile)
        Me.GroupBoxSharedSettingsSource.Controls.Add(Me.ButtonSelectDataFile)
        Me.GroupBoxSharedSettingsSource.Location = New System.Drawing.Point(21, 74)
        Me.GroupBoxSharedSettingsSource.Name = "GroupBoxSharedSettingsSource"
        Me.GroupBoxSharedSettingsSource.Size = New System.Drawing.Size(318, 271)
        Me.GroupBoxSharedSettingsSource.TabIndex = 1
        Me.GroupBoxSharedSettingsSource.TabStop = False
        Me.GroupBoxSharedSettingsSource.Text = "Data Options"
        '
        'GroupBoxImageMapping
        '
        Me.GroupBoxImageMapping.Controls.Add(Me.RadioButtonImageMapsToFolder)
        Me.GroupBoxImageMapping.Controls.Add(Me.RadioButtonImageMappedToTifFile)
        Me.GroupBoxImageMapping.Location = New System.Drawing.Point(10, 195)
        Me.GroupBoxImageMapping.Name = "GroupBoxImageMapping"
        Me.GroupBoxImageMapping.Size = New System.Drawing.Size(295, 52)
        Me.GroupBoxImageMapping.TabIndex = 5
        Me.GroupBoxImageMapping.TabStop = False
        Me.GroupBoxImageMapping.Text = "Image Mapping"
        '
        'RadioButtonImageMapsToFolder
        '
        Me.RadioButtonImageMapsToFolder.AutoSize = True
        Me.RadioButtonImageMapsToFolder.Location = New System.Drawing.Point(7, 33)
        Me.RadioButtonImageMapsToFolder.Name = "RadioButtonImageMapsToFolder"
        Me.RadioButtonImageMapsToFolder.Size = New System.Drawing.Size(163, 17)
        Me.RadioButtonImageMapsToFolder.TabIndex = 1
        Me.RadioButtonImageMapsToFolder.TabStop = True
        Me.RadioButtonImageMapsToFolder.Text = "Image maps to folder location"
        Me.RadioButtonImageMapsToFolder.UseVisualStyleBackColor = True
        '
        'RadioButtonImageMappedToTifFile
        '
        Me.RadioButtonImageMappedToTifFile.AutoSize = True
        Me.RadioButtonImageMappedToTifFile.Location = New System.Drawing.Point(7, 17)
        Me.RadioButtonImageMappedToTifFile.Name = "RadioButtonImageMappedToTifFile"
        Me.RadioButtonImageMappedToTifFile.Size = New System.Drawing.Size(129, 17)
        Me.RadioButtonImageMappedToTifFile.TabIndex = 0
        Me.RadioButtonImageMappedToTifFile.TabStop = True
        Me.RadioButtonImageMappedToTifFile.Text = "Image maps to TIF file"
        Me.RadioButtonImageMappedToTifFile.UseVisualStyleBackColor = True
        '
        'GroupBoxLegalIndexing
        '
        Me.GroupBoxLegalIndexing.Controls.Add(Me.RadioButtonLegalIndexingNoCitiesOrSubdivisions)
        Me.GroupBoxLegalIndexing.Controls.Add(Me.RadioButtonLegalIndexingNoLegals)
        Me.GroupBoxLegalIndexing.Controls.Add(Me.RadioButtonLegalIndexingCityAndSubdivision)
        Me.GroupBoxLegalIndexing.Controls.Add(Me.RadioButtonLegalIndexingSubdivisionOnly)
        Me.GroupBoxLegalIndexing.Location = New System.Drawing.Point(158, 76)
        Me.GroupBoxLegalIndexing.Name = "GroupBoxLegalIndexing"
        Me.GroupBoxLegalIndexing.Size = New System.Drawing.Size(147, 113)
        Me.GroupBoxLegalIndexing.TabIndex = 4
        Me.GroupBoxLegalIndexing.TabStop = False
        Me.GroupBoxLegalIndexing.Text = "Legal Indexing"
        '
        'RadioButtonLegalIndexingNoCitiesOrSubdivisions
        '
        Me.RadioButtonLegalIndexingNoCitiesOrSubdivisions.AutoSize = True
        Me.RadioButtonLegalIndexingNoCitiesOrSubdivisions.Location = New System.Drawing.Point(10, 59)
        Me.RadioButtonLegalIndexingNoCitiesOrSubdivisions.Name = "RadioButtonLegalIndexingNoCitiesOrSubdivisions"
        Me.RadioButtonLegalIndexingNoCitiesOrSubdivisions.Size = New System.Drawing.Size(131, 17)
        Me.RadioButtonLegalIndexingNoCitiesOrSubdivisions.TabIndex = 2
        Me.RadioButtonLegalIndexingNoCitiesOrSubdivisions.TabStop = True
        Me.RadioButtonLegalIndexingNoCitiesOrSubdivisions.Tag = "3"
        Me.RadioButtonLegalIndexingNoCitiesOrSubdivisions.Text = "No Citeis/Subdivisions"
        Me.RadioButtonLegalIndexingNoCitiesOrSubdivisions.UseVisualStyleBackColor = True
        '
        'RadioButtonLegalIndexingNoLegals
        '
        Me.RadioButtonLegalIndexingNoLegals.AutoSize = True
        Me.RadioButtonLegalIndexingNoLegals.Location = New System.Drawing.Point(10, 79)
        Me.RadioButtonLegalIndexingNoLegals.Name = "RadioButtonLegalIndexingNoLegals"
        Me.RadioButtonLegalIndexingNoLegals.Size = New System.Drawing.Size(73, 17)
        Me.RadioButtonLegalIndexingNoLegals.TabIndex = 3
        Me.RadioButtonLegalIndexingNoLegals.TabStop = True
        Me.RadioButtonLegalIndexingNoLegals.Text = "No Legals"
        Me.RadioButtonLegalIndexingNoLegals.UseVisualStyleBackColor = True
        '
        'RadioButtonLegalIndexingCityAndSubdivision
        '
        Me.RadioButtonLegalIndexingCityAndSubdivision.AutoSize = True
        Me.RadioButtonLegalIndexingCityAndSubdivision.Location = New System.Drawing.Point(10, 39)
        Me.RadioButtonLegalIndexingCityAndSubdivision.Name = "RadioButtonLegalIndexingCityAndSubdivision"
        Me.RadioButtonLegalIndexingCityAndSubdivision.Size = New System.Drawing.Size(96, 17)
        Me.RadioButtonLegalIndexingCityAndSubdivision.TabIndex = 1
        Me.RadioButtonLegalIndexingCityAndSubdivision.TabStop = True
        Me.RadioButtonLegalIndexingCityAndSubdivision.Text = "CitySubdivision"
        Me.RadioButtonLegalIndexingCityAndSubdivision.UseVisualStyleBackColor = True
        '
        'RadioButtonLegalIndexingSubdivisionOnly
        '
        Me.RadioButtonLegalIndexingSubdivisionOnly.AutoSize = True
        Me.RadioButtonLegalIndexingSubdivisionOnly.Location = New System.Drawing.Point(10, 19)
        Me.RadioButtonLegalIndexingSubdivisionOnly.Name = "RadioButtonLegalIndexingSubdivisionOnly"
        Me.RadioButtonLegalIndexingSubdivisionOnly.Size = New System.Drawing.Size(79, 17)
        Me.RadioButtonLegalIndexingSubdivisionOnly.TabIndex = 0
        Me.RadioButtonLegalIndexingSubdivisionOnly.TabStop = True
        Me.RadioButtonLegalIndexingSubdivisionOnly.Text = "Subdivision"
        Me.RadioButtonLegalIndexingSubdivisionOnly.UseVisualStyleBackColor = True
        '
        'CheckBoxFileHasHeaders
        '
        Me.CheckBoxFileHasHeaders.AutoSize = True
        Me.CheckBoxFileHasHeaders.Location = New System.Drawing.Point(91, 16)
        Me.CheckBoxFileHasHeaders.Name = "CheckBoxFileHasHeaders"
        Me.CheckBoxFileHasHeaders.Size = New System.Drawing.Size(107, 17)
        Me.CheckBoxFileHasHeaders.TabIndex = 0
        Me.CheckBoxFileHasHeaders.Text = "File Has Headers"
        Me.CheckBoxFileHasHeaders.UseVisualStyleBackColor = True
        '
        'GroupBoxDelimiters
        '
        Me.GroupBoxDelimiters.Controls.Add(Me.TextBoxOtherDelimiter)
        Me.GroupBoxDelimiters.Controls.Add(Me.RadioButtonOtherDelimiter)
        Me.GroupBoxDelimiters.Controls.Add(Me.RadioButtonPipeDelimiter)
        Me.GroupBoxDelimiters.Controls.Add(Me.RadioButtonTabDelimiter)
        Me.GroupBoxDelimiters.Controls.Add(Me.RadioButtonCommaDelimiter)
        Me.GroupBoxDelimiters.Location = New System.Drawing.Point(10, 68)
        Me.GroupBoxDelimiters.Name = "GroupBoxDelimiters"
        Me.GroupBoxDelimiters.Size = New System.Drawing.Size(125, 120)
        Me.GroupBoxDelimiters.TabIndex = 3
        Me.GroupBoxDelimiters.TabStop = False
        Me.GroupBoxDelimiters.Text = "Delimiter"
        '
        'TextBoxOtherDelimiter
        '
        Me.TextBoxOtherDelimiter.Location = New System.Drawing.Point(68, 86)
        Me.TextBoxOtherDelimiter.MaxLength = 1
        Me.TextBoxOtherDelimiter.Name = "TextBoxOtherDelimiter"
        Me.TextBoxOtherDelimiter.Size = New System.Drawing.Size(44, 20)
        Me.TextBoxOtherDelimiter.TabIndex = 4
        '
        'RadioButtonOtherDelimiter
        '
        Me.RadioButtonOtherDelimiter.AutoSize = True
        Me.RadioButtonOtherDelimiter.Location = New System.Drawing.Point(10, 88)
        Me.RadioButtonOtherDelimiter.Name = "RadioButtonOtherDelimiter"
        Me.RadioButtonOtherDelimiter.Size = New System.Drawing.Size(51, 17)
        Me.RadioButtonOtherDelimiter.TabIndex = 3
        Me.RadioButtonOtherDelimiter.TabStop = True
        Me.RadioButtonOtherDelimiter.Text = "Other"
        Me.RadioButtonOtherDelimiter.UseVisualStyleBackColor = True
        '
        'RadioButtonPipeDelimiter
        '
        Me.RadioButtonPipeDelimiter.AutoSize = True
        Me.RadioButtonPipeDelimiter.Location = New System.Drawing.Point(10, 65)
        Me.RadioButtonPipeDelimiter.Name = "RadioButtonPipeDelimiter"
        Me.RadioButtonPipeDelimiter.Size = New System.Drawing.Size(46, 17)
        Me.RadioButtonPipeDelimiter.TabIndex = 2
        Me.RadioButtonPipeDelimiter.TabStop = True
        Me.RadioButtonPipeDelimiter.Text = "Pipe"
        Me.RadioButtonPipeDelimiter.UseVisualStyleBackColor = True
        '
        'RadioButtonTabDelimiter
        '
        Me.RadioButtonTabDelimiter.AutoSize = True
        Me.RadioButtonTabDelimiter.Location = New System.Drawing.Point(10, 42)
        Me.RadioButtonTabDelimiter.Name = "RadioButtonTabDelimiter"
        Me.RadioButtonTabDelimiter.Size = New System.Drawing.Size(44, 17)
        Me.RadioButtonTabDelimiter.TabIndex = 1
        Me.RadioButtonTabDelimiter.TabStop = True
        Me.RadioButtonTabDelimiter.Text = "Tab"
        Me.RadioButtonTabDelimiter.UseVisualStyleBackColor = True
        '
        'RadioButtonCommaDelimiter
        '
        Me.RadioButtonCommaDelimiter.AutoSize = True
        Me.RadioButtonCommaDelimiter.Location = New System.Drawing.Point(10, 19)
        Me.RadioButtonCommaDelimiter.Name = "RadioButtonCommaDelimiter"
        Me.RadioButtonCommaDelimiter.Size = New System.Drawing.Size(60, 17)
        Me.RadioButtonCommaDelimiter.TabIndex = 0
        Me.RadioButtonCommaDelimiter.TabStop = True
        Me.RadioButtonCommaDelimiter.Text = "Comma"
        Me.RadioButtonCommaDelimiter.UseVisualStyleBackColor = True
        '
        'TextBoxDataFile
        '
        Me.TextBoxDataFile.Location = New System.Drawing.Point(8, 40)
        Me.TextBoxDataFile.Name = "TextBoxDataFile"
        Me.TextBoxDataFile.Size = New System.Drawing.Size(266, 20)
        Me.TextBoxDataFile.TabIndex = 1
        '
        'LabelDataFile
        '
        Me.LabelDataFile.AutoSize = True
        Me.LabelDataFile.Location = New System.Drawing.Point(7, 22)
        Me.LabelDataFile.Name = "LabelDataFile"
        Me.LabelDataFile.Size = New System.Drawing.Size(52, 13)
        Me.LabelDataFile.TabIndex = 7
        Me.LabelDataFile.Text = "Data File:"
        '
        'ButtonSelectDataFile
        '
        Me.ButtonSelectDataFile.Location = New System.Drawing.Point(280, 40)
        Me.ButtonSelectDataFile.Name = "ButtonSelectDataFile"
        Me.ButtonSelectDataFile.Size = New System.Drawing.Size(25, 20)
        Me.ButtonSelectDataFile.TabIndex = 2
        Me.ButtonSelectDataFile.Text = "..."
        Me.ButtonSelectDataFile.UseVisualStyleBackColor = True
        '
        'ButtonSaveSharedSettingsPage1
        '
        Me.ButtonSaveSharedSettingsPage1.Location = New System.Drawing.Point(557, 31)
        Me.ButtonSaveSharedSettingsPage1.Name = "ButtonSaveSharedSettingsPage1"
        Me.ButtonSaveSharedSettingsPage1.Size = New System.Drawing.Size(95, 23)
        Me.ButtonSaveSharedSettingsPage1.TabIndex = 6
        Me.ButtonSaveSharedSettingsPage1.Text = "Save Settings"
        Me.ButtonSaveSharedSettingsPage1.UseVisualStyleBackColor = True
        '
        'Label3
        '
        Me.Label3.AutoSize = True
        Me.Label3.Location = New System.Drawing.Point(21, 57)
        Me.Label3.Name = "Label3"
        Me.Label3.Size = New System.Drawing.Size(637, 13)
        Me.Label3.TabIndex = 12
        Me.Label3.Text = resources.GetString("Label3.Text")
        '
        'Label2
        '
        Me.Label2.AutoSize = True
        Me.Label2.Location = New System.Drawing.Point(18, 10)
        Me.Label2.Name = "Label2"
        Me.Label2.Size = New System.Drawing.Size(109, 13)
        Me.Label2.TabIndex = 11
        Me.Label2.Text = "Load Saved Settings:"
        '
        'ComboBoxSavedSharedSettings
        '
        Me.ComboBoxSavedSharedSettings.DropDownStyle = System.Windows.Forms.ComboBoxStyle.DropDownList
        Me.ComboBoxSavedSharedSettings.FormattingEnabled = True
        Me.ComboBoxSavedSharedSettings.Location = New System.Drawing.Point(21, 29)
        Me.ComboBoxSavedSharedSettings.Name = "ComboBoxSavedSharedSettings"
        Me.ComboBoxSavedSharedSettings.Size = New System.Drawing.Size(336, 21)
        Me.ComboBoxSavedSharedSettings.TabIndex = 0
        '
        'GroupBoxDatabaseSettings
        '
        Me.GroupBoxDatabaseSettings.Controls.Add(Me.LabelDatabaseValidation)
        Me.GroupBoxDatabaseSettings.Controls.Add(Me.DatabaseSettingsControlMain)
        Me.GroupBoxDatabaseSettings.Location = New System.Drawing.Point(21, 352)
        Me.GroupBoxDatabaseSettings.Name = "GroupBoxDatabaseSettings"
        Me.GroupBoxDatabaseSettings.Size = New System.Drawing.Size(318, 69)
        Me.GroupBoxDatabaseSettings.TabIndex = 2
        Me.GroupBoxDatabaseSettings.TabStop = False
        Me.GroupBoxDatabaseSettings.Text = "Database Settings:"
        '
        'LabelDatabaseValidation
        '
        Me.LabelDatabaseValidation.AutoSize = True
        Me.LabelDatabaseValidation.ForeColor = System.Drawing.Color.Red
        Me.LabelDatabaseValidation.Location = New System.Drawing.Point(10, 75)
        Me.LabelDatabaseValidation.Name = "LabelDatabaseValidation"
        Me.LabelDatabaseValidation.Size = New System.Drawing.Size(0, 13)
        Me.LabelDatabaseValidation.TabIndex = 2
        '
        'DatabaseSettingsControlMain
        '
        Me.DatabaseSettingsControlMain.Location = New System.Drawing.Point(6, 10)
        Me.DatabaseSettingsControlMain.Name = "DatabaseSettingsControlMain"
        Me.DatabaseSettingsControlMain.SelectedDatabase = Nothing
        Me.DatabaseSettingsControlMain.Size = New System.Drawing.Size(306, 50)
        Me.DatabaseSettingsControlMain.TabIndex = 0
        '
        'WizardPageDataFileSettings
        '
        Me.WizardPageDataFileSettings.Controls.Add(Me.ButtonUnmapField)
        Me.WizardPageDataFileSettings.Controls.Add(Me.ButtonMapFields)
        Me.WizardPageDataFileSettings.Controls.Add(Me.GridControlMelriBexFields)
        Me.WizardPageDataFileSettings.Controls.Add(Me.Label12)
        Me.WizardPageDataFileSettings.Controls.Add(Me.Label11)
        Me.WizardPageDataFileSettings.Controls.Add(Me.GridControlFileFields)
        Me.WizardPageDataFileSettings.Controls.Add(Me.ButtonSaveFieldMappings)
        Me.WizardPageDataFileSettings.Controls.Add(Me.ButtonResetFieldMappings)
        Me.WizardPageDataFileSettings.Controls.Add(Me.Label9)
        Me.WizardPageDataFileSettings.Controls.Add(Me.ComboBoxSavedFieldMappings)
        Me.WizardPageDataFileSettings.Controls.Add(Me.LabelConnection_DataFileSettings)
        Me.WizardPageDataFileSettings.Name = "WizardPageDataFileSettings"
        Me.WizardPageDataFileSettings.Size = New System.Drawing.Size(698, 518)
        '
        'ButtonUnmapField
        '
        Me.ButtonUnmapField.Image = My.Resources.Resources.no_icon
        Me.ButtonUnmapField.Location = New System.Drawing.Point(327, 238)
        Me.ButtonUnmapField.Name = "ButtonUnmapField"
        Me.ButtonUnmapField.Size = New System.Drawing.Size(43, 34)
        Me.ButtonUnmapField.TabIndex = 21
        Me.ButtonUnmapField.TextImageRelation = System.Windows.Forms.TextImageRelation.ImageAboveText
        Me.ButtonUnmapField.UseVisualStyleBackColor = True
        '
        'ButtonMapFields
        '
        Me.ButtonMapFields.Image = CType(resources.GetObject("ButtonMapFields.Image"), System.Drawing.Image)
        Me.ButtonMapFields.Location = New System.Drawing.Point(326, 198)
        Me.ButtonMapFields.Name = "ButtonMapFields"
        Me.ButtonMapFields.Size = New System.Drawing.Size(43, 34)
        Me.ButtonMapFields.TabIndex = 20
        Me.ButtonMapFields.TextImageRelation = System.Windows.Forms.TextImageRelation.ImageAboveText
        Me.ButtonMapFields.UseVisualStyleBackColor = True
        '
        'GridControlMelriBexFields
        '
        Me.GridControlMelriBexFields.Anchor = CType(((System.Windows.Forms.AnchorStyles.Top Or System.Windows.Forms.AnchorStyles.Bottom) _
            Or System.Windows.Forms.AnchorStyles.Left) _
            Or System.Windows.Forms.AnchorStyles.Right, System.Windows.Forms.AnchorStyles)
        Me.GridControlMelriBexFields.Location = New System.Drawing.Point(375, 80)
        Me.GridControlMelriBexFields.MainView = Me.GridViewMelriBexFields
        Me.GridControlMelriBexFields.Name = "GridControlMelriBexFields"
        Me.GridControlMelriBexFields.Size = New System.Drawing.Size(307, 412)
        Me.GridControlMelriBexFields.TabIndex = 19
        Me.GridControlMelriBexFields.ViewCollection.AddRange(New DevExpress.XtraGrid.Views.Base.BaseView() {Me.GridViewMelriBexFields})
        '
        'GridViewMelriBexFields
        '
        Me.GridViewMelriBexFields.Appearance.FocusedCell.BackColor = System.Drawing.Color.Yellow
        Me.GridViewMelriBexFields.Appearance.FocusedCell.Font = New System.Drawing.Font("Tahoma", 8.25!, System.Drawing.FontStyle.Bold)
        Me.GridViewMelriBexFields.Appearance.FocusedCell.Options.UseBackColor = True
        Me.GridViewMelriBexFields.Appearance.FocusedCell.Options.UseFont = True
        Me.GridViewMelriBexFields.Appearance.FocusedRow.BackColor = System.Drawing.Color.Yellow
        Me.GridViewMelriBexFields.Appearance.FocusedRow.Font = New System.Drawing.Font("Tahoma", 8.25!, System.Drawing.FontStyle.Bold)
        Me.GridViewMelriBexFields.Appearance.FocusedRow.Options.UseBackColor = True
        Me.GridViewMelriBexFields.Appearance.FocusedRow.Options.UseFont = True
        Me.GridViewMelriBexFields.Appearance.SelectedRow.BackColor = System.Drawing.Color.Yellow
        Me.GridViewMelriBexFields.Appearance.SelectedRow.Font = New System.Drawing.Font("Tahoma", 8.25!, System.Drawing.FontStyle.Bold)
        Me.GridViewMelriBexFields.Columns.AddRange(New DevExpress.XtraGrid.Columns.GridColumn() {Me.GridColumnMelriBexFieldName, Me.GridColumnMelriBexDataType, Me.GridColumnMelriBexMaxLength})
        Me.GridViewMelriBexFields.GridControl = Me.GridControlMelriBexFields
        Me.GridViewMelriBexFields.Name = "GridViewMelriBexFields"
        Me.GridViewMelriBexFields.OptionsBehavior.AlignGroupSummaryInGroupRow = DevExpress.Utils.DefaultBoolean.[False]
        Me.GridViewMelriBexFields.OptionsBehavior.AllowAddRows = DevExpress.Utils.DefaultBoolean.[False]
        Me.GridViewMelriBexFields.OptionsBehavior.AllowDeleteRows = DevExpress.Utils.DefaultBoolean.[False]
        Me.GridViewMelriBexFields.OptionsBehavior.AllowFixedGroups = DevExpress.Utils.DefaultBoolean.[False]
        Me.GridViewMelriBexFields.OptionsBehavior.AllowGroupExpandAnimation = DevExpress.Utils.DefaultBoolean.[False]
        Me.GridViewMelriBexFields.OptionsBehavior.AllowPartialGroups = DevExpress.Utils.DefaultBoolean.[False]
        Me.GridViewMelriBexFields.OptionsBehavior.Editable = False
        Me.GridViewMelriBexFields.OptionsBehavior.ReadOnly = True
        Me.GridViewMelriBexFields.OptionsCustomization.AllowColumnMoving = False
        Me.GridViewMelriBexFields.OptionsCustomization.AllowFilter = False
        Me.GridViewMelriBexFields.OptionsCustomization.AllowGroup = False
        Me.GridViewMelriBexFields.OptionsCustomization.AllowQuickHideColumns = False
        Me.GridViewMelriBexFields.OptionsFilter.AllowColumnMRUFilterList = False
        Me.GridViewMelriBexFields.OptionsFilter.AllowFilterEditor = False
        Me.GridViewMelriBexFields.OptionsFilter.AllowMRUFilterList = False
        Me.GridViewMelriBexFields.OptionsFind.AllowFindPanel = False
        Me.GridViewMelriBexFields.OptionsMenu.EnableGroupPanelMenu = False
        Me.GridViewMelriBexFields.OptionsMenu.ShowAddNewSummaryItem = DevExpress.Utils.DefaultBoolean.[False]
        Me.GridViewMelriBexFields.OptionsMenu.ShowAutoFilterRowItem = False
        Me.GridViewMelriBexFields.OptionsMenu.ShowGroupSortSummaryItems = False
        Me.GridViewMelriBexFields.OptionsMenu.ShowSplitItem = False
        Me.GridViewMelriBexFields.OptionsView.ShowGroupPanel = False
        Me.GridViewMelriBexFields.OptionsView.ShowIndicator = False
        Me.GridViewMelriBexFields.RowHeight = 25
        '
        'GridColumnMelriBexFieldName
        '
        Me.GridColumnMelriBexFieldName.Caption = "Field"
        Me.GridColumnMelriBexFieldName.FieldName = "FieldName"
        Me.GridColumnMelriBexFieldName.Name = "GridColumnMelriBexFieldName"
        Me.GridColumnMelriBexFieldName.Visible = True
        Me.GridColumnMelriBexFieldName.VisibleIndex = 0
        '
        'GridColumnMelriBexDataType
        '
        Me.GridColumnMelriBexDataType.Caption = "DataType"
        Me.GridColumnMelriBexDataType.FieldName = "DataType"
        Me.GridColumnMelriBexDataType.Name = "GridColumnMelriBexDataType"
        Me.GridColumnMelriBexDataType.Visible = True
        Me.GridColumnMelriBexDataType.VisibleIndex = 1
        '
        'GridColumnMelriBexMaxLength
        '
        Me.GridColumnMelriBexMaxLength.Caption = "Max Length"
        Me.GridColumnMelriBexMaxLength.FieldName = "MaxLength"
        Me.GridColumnMelriBexMaxLength.Name = "GridColumnMelriBexMaxLength"
        Me.GridColumnMelriBexMaxLength.Visible = True
        Me.GridColumnMelriBexMaxLength.VisibleIndex = 2
        '
        'Label12
        '
        Me.Label12.Font = New System.Drawing.Font("Microsoft Sans Serif", 10.0!, System.Drawing.FontStyle.Bold, System.Drawing.GraphicsUnit.Point, CType(0, Byte))
        Me.Label12.Location = New System.Drawing.Point(370, 61)
        Me.Label12.Name = "Label12"
        Me.Label12.Size = New System.Drawing.Size(306, 16)
        Me.Label12.TabIndex = 18
        Me.Label12.Text = "Fields from MelriBex"
        Me.Label12.TextAlign = System.Drawing.ContentAlignment.TopCenter
        '
        'Label11
        '
        Me.Label11.Font = New System.Drawing.Font("Microsoft Sans Serif", 10.0!, System.Drawing.FontStyle.Bold, System.Drawing.GraphicsUnit.Point, CType(0, Byte))
        Me.Label11.Location = New System.Drawing.Point(21, 61)
        Me.Label11.Name = "Label11"
        Me.Label11.Size = New System.Drawing.Size(306, 16)
        Me.Label11.TabIndex = 17
        Me.Label11.Text = "Fields from File"
        Me.Label11.TextAlign = System.Drawing.ContentAlignment.TopCenter
        '
        'GridControlFileFields
        '
        Me.GridControlFileFields.Anchor = CType(((System.Windows.Forms.AnchorStyles.Top Or System.Windows.Forms.AnchorStyles.Bottom) _
            Or System.Windows.Forms.AnchorStyles.Left) _
            Or System.Windows.Forms.AnchorStyles.Right, System.Windows.Forms.AnchorStyles)
        Me.GridControlFileFields.Location = New System.Drawing.Point(15, 80)
        Me.GridControlFileFields.MainView = Me.GridViewFileFields
        Me.GridControlFileFields.Name = "GridControlFileFields"
        Me.GridControlFileFields.RepositoryItems.AddRange(New DevExpress.XtraEditors.Repository.RepositoryItem() {Me.RepositoryItemButtonEditDisabledControls, Me.RepositoryItemButtonEditControls})
        Me.GridControlFileFields.Size = New System.Drawing.Size(307, 412)
        Me.GridControlFileFields.TabIndex = 15
        Me.GridControlFileFields.ViewCollection.AddRange(New DevExpress.XtraGrid.Views.Base.BaseView() {Me.GridViewFileFields})
        '
        'GridViewFileFields
        '
        Me.GridViewFileFields.Appearance.FocusedCell.BackColor = System.Drawing.Color.Yellow
        Me.GridViewFileFields.Appearance.FocusedCell.Font = New System.Drawing.Font("Tahoma", 8.25!, System.Drawing.FontStyle.Bold)
        Me.GridViewFileFields.Appearance.FocusedCell.Options.UseBackColor = True
        Me.GridViewFileFields.Appearance.FocusedCell.Options.UseFont = True
        Me.GridViewFileFields.Appearance.FocusedRow.BackColor = System.Drawing.Color.Yellow
        Me.GridViewFileFields.Appearance.FocusedRow.Font = New System.Drawing.Font("Tahoma", 8.25!, System.Drawing.FontStyle.Bold)
        Me.GridViewFileFields.Appearance.FocusedRow.Options.UseBackColor = True
        Me.GridViewFileFields.Appearance.FocusedRow.Options.UseFont = True
        Me.GridViewFileFields.Appearance.SelectedRow.BackColor = System.Drawing.Color.Yellow
        Me.GridViewFileFields.Appearance.SelectedRow.Font = New System.Drawing.Font("Tahoma", 8.25!, System.Drawing.FontStyle.Bold)
        Me.GridViewFileFields.Columns.AddRange(New DevExpress.XtraGrid.Columns.GridColumn() {Me.GridColumnFileFieldName, Me.GridColumnMappedField, Me.GridColumnCommands})
        Me.GridViewFileFields.GridControl = Me.GridControlFileFields
        Me.GridViewFileFields.Name = "GridViewFileFields"
        Me.GridViewFileFields.OptionsBehavior.AlignGroupSummaryInGroupRow = DevExpress.Utils.DefaultBoolean.[False]
        Me.GridViewFileFields.OptionsBehavior.AllowAddRows = DevExpress.Utils.DefaultBoolean.[False]
        Me.GridViewFileFields.OptionsBehavior.AllowDeleteRows = DevExpress.Utils.DefaultBoolean.[False]
        Me.GridViewFileFields.OptionsBehavior.AllowFixedGroups = DevExpress.Utils.DefaultBoolean.[False]
        Me.GridViewFileFields.OptionsBehavior.AllowGroupExpandAnimation = DevExpress.Utils.DefaultBoolean.[False]
        Me.GridViewFileFields.OptionsBehavior.AllowPartialGroups = DevExpress.Utils.DefaultBoolean.[False]
        Me.GridViewFileFields.OptionsCustomization.AllowColumnMoving = False
        Me.GridViewFileFields.OptionsCustomization.AllowFilter = False
        Me.GridViewFileFields.OptionsCustomization.AllowGroup = False
        Me.GridViewFileFields.OptionsCustomization.AllowQuickHideColumns = False
        Me.GridViewFileFields.OptionsFilter.AllowColumnMRUFilterList = False
        Me.GridViewFileFields.OptionsFilter.AllowFilterEditor = False
        Me.GridViewFileFields.OptionsFilter.AllowMRUFilterList = False
        Me.GridViewFileFields.OptionsFind.AllowFindPanel = False
        Me.GridViewFileFields.OptionsMenu.EnableGroupPanelMenu = False
        Me.GridViewFileFields.OptionsMenu.ShowAddNewSummaryItem = DevExpress.Utils.DefaultBoolean.[False]
        Me.GridViewFileFields.OptionsMenu.ShowAutoFilterRowItem = False
        Me.GridViewFileFields.OptionsMenu.ShowGroupSortSummaryItems = False
        Me.GridViewFileFields.OptionsMenu.ShowSplitItem = False
        Me.GridViewFileFields.OptionsView.ShowGroupPanel = False
        Me.GridViewFileFields.OptionsView.ShowIndicator = False
        Me.GridViewFileFields.RowHeight = 25
        '
        'GridColumnFileFieldName
        '
        Me.GridColumnFileFieldName.Caption = "File Field"
        Me.GridColumnFileFieldName.FieldName = "FileFieldName"
        Me.GridColumnFileFieldName.Name = "GridColumnFileFieldName"
        Me.GridColumnFileFieldName.OptionsColumn.AllowEdit = False
        Me.GridColumnFileFieldName.Visible = True
        Me.GridColumnFileFieldName.VisibleIndex = 0
        Me.GridColumnFileFieldName.Width = 121
        '
        'GridColumnMappedField
        '
        Me.GridColumnMappedField.Caption = "Mapped Field"
        Me.GridColumnMappedField.FieldName = "FieldName"
        Me.GridColumnMappedField.Name = "GridColumnMappedField"
        Me.GridColumnMappedField.OptionsColumn.AllowEdit = False
        Me.GridColumnMappedField.Visible = True
        Me.GridColumnMappedField.VisibleIndex = 1
        Me.GridColumnMappedField.Width = 133
        '
        'GridColumnCommands
        '
        Me.GridColumnCommands.ColumnEdit = Me.RepositoryItemButtonEditDisabledControls
        Me.GridColumnCommands.MaxWidth = 30
        Me.GridColumnCommands.MinWidth = 30
        Me.GridColumnCommands.Name = "GridColumnCommands"
        Me.GridColumnCommands.Visible = True
        Me.GridColumnCommands.VisibleIndex = 2
        Me.GridColumnCommands.Width = 30
        '
        'RepositoryItemButtonEditDisabledControls
        '
        Me.RepositoryItemButtonEditDisabledControls.AutoHeight = False
        Me.RepositoryItemButtonEditDisabledControls.Buttons.AddRange(New DevExpress.XtraEditors.Controls.EditorButton() {New DevExpress.XtraEditors.Controls.EditorButton(DevExpress.XtraEditors.Controls.ButtonPredefines.Glyph, "", -1, False, True, False, EditorButtonImageOptions2, New DevExpress.Utils.KeyShortcut(System.Windows.Forms.Keys.None), SerializableAppearanceObject1, SerializableAppearanceObject2, SerializableAppearanceObject3, SerializableAppearanceObject4, "Remove Mapping", Nothing, Nothing, DevExpress.Utils.ToolTipAnchor.Default)})
        Me.RepositoryItemButtonEditDisabledControls.Name = "RepositoryItemButtonEditDisabledControls"
        Me.RepositoryItemButtonEditDisabledControls.TextEditStyle = DevExpress.XtraEditors.Controls.TextEditStyles.DisableTextEditor
        '
        'RepositoryItemButtonEditControls
        '
        Me.RepositoryItemButtonEditControls.AutoHeight = False
        Me.RepositoryItemButtonEditControls.Buttons.AddRange(New DevExpress.XtraEditors.Controls.EditorButton() {New DevExpress.XtraEditors.Controls.EditorButton(DevExpress.XtraEditors.Controls.ButtonPredefines.Glyph, "", -1, True, True, False, EditorButtonImageOptions1, New DevExpress.Utils.KeyShortcut(System.Windows.Forms.Keys.None), SerializableAppearanceObject5, SerializableAppearanceObject6, SerializableAppearanceObject7, SerializableAppearanceObject8, "Remove Mapping", Nothing, Nothing, DevExpress.Utils.ToolTipAnchor.Default)})
        Me.RepositoryItemButtonEditControls.Name = "RepositoryItemButtonEditControls"
        Me.RepositoryItemButtonEditControls.TextEditStyle = DevExpress.XtraEditors.Controls.TextEditStyles.DisableTextEditor
        '
        'ButtonSaveFieldMappings
        '
        Me.ButtonSaveFieldMappings.Location = New System.Drawing.Point(373, 24)
        Me.ButtonSaveFieldMappings.Name = "ButtonSaveFieldMappings"
        Me.ButtonSaveFieldMappings.Size = New System.Drawing.Size(99, 23)
        Me.ButtonSaveFieldMappings.TabIndex = 11
        Me.ButtonSaveFieldMappings.Text = "Save Mappings"
        Me.ButtonSaveFieldMappings.UseVisualStyleBackColor = True
        '
        'ButtonResetFieldMappings
        '
        Me.ButtonResetFieldMappings.Location = New System.Drawing.Point(478, 24)
        Me.ButtonResetFieldMappings.Name = "ButtonResetFieldMappings"
        Me.ButtonResetFieldMappings.Size = New System.Drawing.Size(75, 23)
        Me.ButtonResetFieldMappings.TabIndex = 10
        Me.ButtonResetFieldMappings.Text = "Reset"
        Me.ButtonResetFieldMappings.UseVisualStyleBackColor = True
        '
        'Label9
        '
        Me.Label9.AutoSize = True
        Me.Label9.Location = New System.Drawing.Point(21, 8)
        Me.Label9.Name = "Label9"
        Me.Label9.Size = New System.Drawing.Size(112, 13)
        Me.Label9.TabIndex = 9
        Me.Label9.Text = "Load Saved Mapping:"
        '
        'ComboBoxSavedFieldMappings
        '
        Me.ComboBoxSavedFieldMappings.DropDownStyle = System.Windows.Forms.ComboBoxStyle.DropDownList
        Me.ComboBoxSavedFieldMappings.FormattingEnabled = True
        Me.ComboBoxSavedFieldMappings.Location = New System.Drawing.Point(21, 24)
        Me.ComboBoxSavedFieldMappings.Name = "ComboBoxSavedFieldMappings"
        Me.ComboBoxSavedFieldMappings.Size = New System.Drawing.Size(346, 21)
        Me.ComboBoxSavedFieldMappings.TabIndex = 8
        '
        'LabelConnection_DataFileSettings
        '
        Me.LabelConnection_DataFileSettings.Anchor = CType(((System.Windows.Forms.AnchorStyles.Bottom Or System.Windows.Forms.AnchorStyles.Left) _
            Or System.Windows.Forms.AnchorStyles.Right), System.Windows.Forms.AnchorStyles)
        Me.LabelConnection_DataFileSettings.Location = New System.Drawing.Point(3, 495)
        Me.LabelConnection_DataFileSettings.Name = "LabelConnection_DataFileSettings"
        Me.LabelConnection_DataFileSettings.Size = New System.Drawing.Size(692, 23)
        Me.LabelConnection_DataFileSettings.TabIndex = 1
        Me.LabelConnection_DataFileSettings.TextAlign = System.Drawing.ContentAlignment.BottomCenter
        '
        'WizardPageSharedSettings2
        '
        Me.WizardPageSharedSettings2.Controls.Add(Me.LabelConnection_SharedSettingsPage2)
        Me.WizardPageSharedSettings2.Controls.Add(Me.ButtonSaveSharedSettingsPage2)
        Me.WizardPageSharedSettings2.Controls.Add(Me.GroupBoxDefaultOptions)
        Me.WizardPageSharedSettings2.Name = "WizardPageSharedSettings2"
        Me.WizardPageSharedSettings2.Size = New System.Drawing.Size(698, 518)
        '
        'LabelConnection_SharedSettingsPage2
        '
        Me.LabelConnection_SharedSettingsPage2.Anchor = System.Windows.Forms.AnchorStyles.Bottom
        Me.LabelConnection_SharedSettingsPage2.Location = New System.Drawing.Point(4, 495)
        Me.LabelConnection_SharedSettingsPage2.Name = "LabelConnection_SharedSettingsPage2"
        Me.LabelConnection_SharedSettingsPage2.Size = New System.Drawing.Size(691, 23)
        Me.LabelConnection_SharedSettingsPage2.TabIndex = 14
        Me.LabelConnection_SharedSettingsPage2.TextAlign = System.Drawing.ContentAlignment.BottomCenter
        '
        'ButtonSaveSharedSettingsPage2
        '
        Me.ButtonSaveSharedSettingsPage2.Location = New System.Drawing.Point(20, 18)
        Me.ButtonSaveSharedSettingsPage2.Name = "ButtonSaveSharedSettingsPage2"
        Me.ButtonSaveSharedSettingsPage2.Size = New System.Drawing.Size(95, 23)
        Me.ButtonSaveSharedSettingsPage2.TabIndex = 7
        Me.ButtonSaveSharedSettingsPage2.Text = "Save Settings"
        Me.ButtonSaveSharedSettingsPage2.UseVisualStyleBackColor = True
        '
        'GroupBoxDefaultOptions
        '
        Me.GroupBoxDefaultOptions.Controls.Add(Me.GroupBoxInvalidCityMapping)
        Me.GroupBoxDefaultOptions.Controls.Add(Me.GroupBoxInvalidSubdivisionMapping)
        Me.GroupBoxDefaultOptions.Controls.Add(Me.GroupBoxInvalidInstrumentMapping)
        Me.GroupBoxDefaultOptions.Location = New System.Drawing.Point(20, 51)
        Me.GroupBoxDefaultOptions.Name = "GroupBoxDefaultOptions"
        Me.GroupBoxDefaultOptions.Size = New System.Drawing.Size(294, 193)
        Me.GroupBoxDefaultOptions.TabIndex = 5
        Me.GroupBoxDefaultOptions.TabStop = False
        Me.GroupBoxDefaultOptions.Text = "Invalid Field Mapping Options"
        '
        'GroupBoxInvalidCityMapping
        '
        Me.GroupBoxInvalidCityMapping.Controls.Add(Me.RadioButtonSkipInvalidCity)
        Me.GroupBoxInvalidCityMapping.Controls.Add(Me.RadioButtonAddInvalidCity)
        Me.GroupBoxInvalidCityMapping.Location = New System.Drawing.Point(12, 77)
        Me.GroupBoxInvalidCityMapping.Name = "GroupBoxInvalidCityMapping"
        Me.GroupBoxInvalidCityMapping.Size = New System.Drawing.Size(272, 49)
        Me.GroupBoxInvalidCityMapping.TabIndex = 6
        Me.GroupBoxInvalidCityMapping.TabStop = False
        Me.GroupBoxInvalidCityMapping.Text = "Invalid City Mapping"
        '
        'RadioButtonSkipInvalidCity
        '
        Me.RadioButtonSkipInvalidCity.AutoSize = True
        Me.RadioButtonSkipInvalidCity.Location = New System.Drawing.Point(58, 19)
        Me.RadioButtonSkipInvalidCity.Name = "RadioButtonSkipInvalidCity"
        Me.RadioButtonSkipInvalidCity.Size = New System.Drawing.Size(71, 17)
        Me.RadioButtonSkipInvalidCity.TabIndex = 1
        Me.RadioButtonSkipInvalidCity.Tag = "2"
        Me.RadioButtonSkipInvalidCity.Text = "Skip Field"
        Me.RadioButtonSkipInvalidCity.UseVisualStyleBackColor = True
        '
        'RadioButtonAddInvalidCity
        '
        Me.RadioButtonAddInvalidCity.AutoSize = True
        Me.RadioButtonAddInvalidCity.Checked = True
        Me.RadioButtonAddInvalidCity.Location = New System.Drawing.Point(10, 19)
        Me.RadioButtonAddInvalidCity.Name = "RadioButtonAddInvalidCity"
        Me.RadioButtonAddInvalidCity.Size = New System.Drawing.Size(44, 17)
        Me.RadioButtonAddInvalidCity.TabIndex = 0
        Me.RadioButtonAddInvalidCity.TabStop = True
        Me.RadioButtonAddInvalidCity.Tag = "1"
        Me.RadioButtonAddInvalidCity.Text = "Add"
        Me.RadioButtonAddInvalidCity.UseVisualStyleBackColor = True
        '
        'GroupBoxInvalidSubdivisionMapping
        '
        Me.GroupBoxInvalidSubdivisionMapping.Controls.Add(Me.RadioButtonSkipInvalidSubdivision)
        Me.GroupBoxInvalidSubdivisionMapping.Controls.Add(Me.RadioButtonAddInvalidSubdivision)
        Me.GroupBoxInvalidSubdivisionMapping.Location = New System.Drawing.Point(11, 129)
        Me.GroupBoxInvalidSubdivisionMapping.Name = "GroupBoxInvalidSubdivisionMapping"
        Me.GroupBoxInvalidSubdivisionMapping.Size = New System.Drawing.Size(272, 49)
        Me.GroupBoxInvalidSubdivisionMapping.TabIndex = 7
        Me.GroupBoxInvalidSubdivisionMapping.TabStop = False
        Me.GroupBoxInvalidSubdivisionMapping.Text = "Invalid Subdivision Mapping"
        '
        'RadioButtonSkipInvalidSubdivision
        '
        Me.RadioButtonSkipInvalidSubdivision.AutoSize = True
        Me.RadioButtonSkipInvalidSubdivision.Location = New System.Drawing.Point(58, 19)
        Me.RadioButtonSkipInvalidSubdivision.Name = "RadioButtonSkipInvalidSubdivision"
        Me.RadioButtonSkipInvalidSubdivision.Size = New System.Drawing.Size(71, 17)
        Me.RadioButtonSkipInvalidSubdivision.TabIndex = 1
        Me.RadioButtonSkipInvalidSubdivision.Tag = "2"
        Me.RadioButtonSkipInvalidSubdivision.Text = "Skip Field"
        Me.RadioButtonSkipInvalidSubdivision.UseVisualStyleBackColor = True
        '
        'RadioButtonAddInvalidSubdivision
        '
        Me.RadioButtonAddInvalidSubdivision.AutoSize = True
        Me.RadioButtonAddInvalidSubdivision.Checked = True
        Me.RadioButtonAddInvalidSubdivision.Location = New System.Drawing.Point(10, 19)
        Me.RadioButtonAddInvalidSubdivision.Name = "RadioButtonAddInvalidSubdivision"
        Me.RadioButtonAddInvalidSubdivision.Size = New System.Drawing.Size(44, 17)
        Me.RadioButtonAddInvalidSubdivision.TabIndex = 0
        Me.RadioButtonAddInvalidSubdivision.TabStop = True
        Me.RadioButtonAddInvalidSubdivision.Tag = "1"
        Me.RadioButtonAddInvalidSubdivision.Text = "Add"
        Me.RadioButtonAddInvalidSubdivision.UseVisualStyleBackColor = True
        '
        'GroupBoxInvalidInstrumentMapping
        '
        Me.GroupBoxInvalidInstrumentMapping.Controls.Add(Me.RadioButtonSkipDocsWithInvalidInstrument)
        Me.GroupBoxInvalidInstrumentMapping.Controls.Add(Me.RadioButtonUseDefaultWhenInvalidInstrument)
        Me.GroupBoxInvalidInstrumentMapping.Controls.Add(Me.RadioButtonAddInvalidInstrument)
        Me.GroupBoxInvalidInstrumentMapping.Location = New System.Drawing.Point(12, 25)
        Me.GroupBoxInvalidInstrumentMapping.Name = "GroupBoxInvalidInstrumentMapping"
        Me.GroupBoxInvalidInstrumentMapping.Size = New System.Drawing.Size(272, 49)
        Me.GroupBoxInvalidInstrumentMapping.TabIndex = 5
        Me.GroupBoxInvalidInstrumentMapping.TabStop = False
        Me.GroupBoxInvalidInstrumentMapping.Text = "Invalid Instrument Mapping"
        '
        'RadioButtonSkipDocsWithInvalidInstrument
        '
        Me.RadioButtonSkipDocsWithInvalidInstrument.AutoSize = True
        Me.RadioButtonSkipDocsWithInvalidInstrument.Location = New System.Drawing.Point(143, 19)
        Me.RadioButtonSkipDocsWithInvalidInstrument.Name = "RadioButtonSkipDocsWithInvalidInstrument"
        Me.RadioButtonSkipDocsWithInvalidInstrument.Size = New System.Drawing.Size(98, 17)
        Me.RadioButtonSkipDocsWithInvalidInstrument.TabIndex = 2
        Me.RadioButtonSkipDocsWithInvalidInstrument.Tag = "2"
        Me.RadioButtonSkipDocsWithInvalidInstrument.Text = "Skip Document"
        Me.RadioButtonSkipDocsWithInvalidInstrument.UseVisualStyleBackColor = True
        '
        'RadioButtonUseDefaultWhenInvalidInstrument
        '
        Me.RadioButtonUseDefaultWhenInvalidInstrument.AutoSize = True
        Me.RadioButtonUseDefaultWhenInvalidInstrument.Location = New System.Drawing.Point(58, 19)
        Me.RadioButtonUseDefaultWhenInvalidInstrument.Name = "RadioButtonUseDefaultWhenInvalidInstrument"
        Me.RadioButtonUseDefaultWhenInvalidInstrument.Size = New System.Drawing.Size(81, 17)
        Me.RadioButtonUseDefaultWhenInvalidInstrument.TabIndex = 1
        Me.RadioButtonUseDefaultWhenInvalidInstrument.Tag = "2"
        Me.RadioButtonUseDefaultWhenInvalidInstrument.Text = "Use Default"
        Me.RadioButtonUseDefaultWhenInvalidInstrument.UseVisualStyleBackColor = True
        '
        'RadioButtonAddInvalidInstrument
        '
        Me.RadioButtonAddInvalidInstrument.AutoSize = True
        Me.RadioButtonAddInvalidInstrument.Checked = True
        Me.RadioButtonAddInvalidInstrument.Location = New System.Drawing.Point(10, 19)
        Me.RadioButtonAddInvalidInstrument.Name = "RadioButtonAddInvalidInstrument"
        Me.RadioButtonAddInvalidInstrument.Size = New System.Drawing.Size(44, 17)
        Me.RadioButtonAddInvalidInstrument.TabIndex = 0
        Me.RadioButtonAddInvalidInstrument.TabStop = True
        Me.RadioButtonAddInvalidInstrument.Tag = "1"
        Me.RadioButtonAddInvalidInstrument.Text = "Add"
        Me.RadioButtonAddInvalidInstrument.UseVisualStyleBackColor = True
        '
        'GridColumnFieldName
        '
        Me.GridColumnFieldName.Caption = "Field"
        Me.GridColumnFieldName.FieldName = "FieldName"
        Me.GridColumnFieldName.Name = "GridColumnFieldName"
        Me.GridColumnFieldName.Visible = True
        Me.GridColumnFieldName.VisibleIndex = 0
        '
        'FolderBrowserDialogMain
        '
        Me.FolderBrowserDialogMain.ShowNewFolderButton = False
        '
        'WizardHostForm
        '
        Me.AutoScaleDimensions = New System.Drawing.SizeF(6.0!, 13.0!)
        Me.AutoScaleMode = System.Windows.Forms.AutoScaleMode.Font
        Me.ClientSize = New System.Drawing.Size(730, 661)
        Me.Controls.Add(Me.WizardControlMain)
        Me.FormBorderStyle = System.Windows.Forms.FormBorderStyle.FixedSingle
        Me.Icon = CType(resources.GetObject("$this.Icon"), System.Drawing.Icon)
        Me.MaximizeBox = False
        Me.Name = "WizardHostForm"
        Me.StartPosition = System.Windows.Forms.FormStartPosition.CenterScreen
        CType(Me.WizardControlMain, System.ComponentModel.ISupportInitialize).EndInit()
        Me.WizardControlMain.ResumeLayout(False)
        Me.WizardPageStep1.ResumeLayout(False)
        Me.WizardPageStep1.PerformLayout()
        Me.GroupBoxStep1Choices.ResumeLayout(False)
        Me.GroupBoxStep1Choices.PerformLayout()
        Me.WizardPageCompletion.ResumeLayout(False)
        Me.PanelSettingsSummary.ResumeLayout(False)
        Me.PanelSettingsSummary.PerformLayout()
        CType(Me.ProgressBarControlFinish.Properties, System.ComponentModel.ISupportInitialize).EndInit()
        Me.WizardPageStep2.ResumeLayout(False)
        Me.WizardPageStep2.PerformLayout()
        Me.GroupBoxImagesAndDataChoices.ResumeLayout(False)
        Me.GroupBoxImagesAndDataChoices.PerformLayout()
        Me.GroupBoxDataOnlyChoices.ResumeLayout(False)
        Me.GroupBoxDataOnlyChoices.PerformLayout()
        Me.GroupBoxImagesOnlyChoices.ResumeLayout(False)
        Me.GroupBoxImagesOnlyChoices.PerformLayout()
        Me.WizardPageSharedSettings1.ResumeLayout(False)
        Me.WizardPageSharedSettings1.PerformLayout()
        Me.GroupBox1.ResumeLayout(False)
        Me.GroupBox1.PerformLayout()
        Me.GroupBoxGeneralOptions.ResumeLayout(False)
        Me.GroupBoxGeneralOptions.PerformLayout()
        Me.GroupBoxDocumentDate.ResumeLayout(False)
        Me.GroupBoxDocumentDate.PerformLayout()
        CType(Me.TimeEditDefaultRecordTime.Properties, System.ComponentModel.ISupportInitialize).EndInit()
        CType(Me.DateEditDefaultRecordDate.Properties.CalendarTimeProperties, System.ComponentModel.ISupportInitialize).EndInit()
        CType(Me.DateEditDefaultRecordDate.Properties, System.ComponentModel.ISupportInitialize).EndInit()
        Me.GroupBoxImageOptions.ResumeLayout(False)
        Me.GroupBoxImageOptions.PerformLayout()
        Me.GroupBoxSharedSettingsSource.ResumeLayout(False)
        Me.GroupBoxSharedSettingsSource.PerformLayout()
        Me.GroupBoxImageMapping.ResumeLayout(False)
        Me.GroupBoxImageMapping.PerformLayout()
        Me.GroupBoxLegalIndexing.ResumeLayout(False)
        Me.GroupBoxLegalIndexing.PerformLayout()
        Me.GroupBoxDelimiters.ResumeLayout(False)
        Me.GroupBoxDelimiters.PerformLayout()
        Me.GroupBoxDatabaseSettings.ResumeLayout(False)
        Me.GroupBoxDatabaseSettings.PerformLayout()
        Me.WizardPageDataFileSettings.ResumeLayout(False)
        Me.WizardPageDataFileSettings.PerformLayout()
        CType(Me.GridControlMelriBexFields, System.ComponentModel.ISupportInitialize).EndInit()
        CType(Me.GridViewMelriBexFields, System.ComponentModel.ISupportInitialize).EndInit()
        CType(Me.GridControlFileFields, System.ComponentModel.ISupportInitialize).EndInit()
        CType(Me.GridViewFileFields, System.ComponentModel.ISupportInitialize).EndInit()
        CType(Me.RepositoryItemButtonEditDisabledControls, System.ComponentModel.ISupportInitialize).EndInit()
        CType(Me.RepositoryItemButtonEditControls, System.ComponentModel.ISupportInitialize).EndInit()
        Me.WizardPageSharedSettings2.ResumeLayout(False)
        Me.GroupBoxDefaultOptions.ResumeLayout(False)
        Me.GroupBoxInvalidCityMapping.ResumeLayout(False)
        Me.GroupBoxInvalidCityMapping.PerformLayout()
        Me.GroupBoxInvalidSubdivisionMapping.ResumeLayout(False)
        Me.GroupBoxInvalidSubdivisionMapping.PerformLayout()
        Me.GroupBoxInvalidInstrumentMapping.ResumeLayout(False)
        Me.GroupBoxInvalidInstrumentMapping.PerformLayout()
        Me.ResumeLayout(False)

    End Sub

End Class
