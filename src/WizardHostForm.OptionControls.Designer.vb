Partial Class WizardHostForm
    Inherits System.Windows.Forms.Form

    Friend WithEvents RadioButtonSkipInvalidSubdivision As System.Windows.Forms.RadioButton
    Friend WithEvents RadioButtonAddInvalidSubdivision As System.Windows.Forms.RadioButton
    Friend WithEvents GroupBoxInvalidInstrumentMapping As System.Windows.Forms.GroupBox
    Friend WithEvents RadioButtonSkipDocsWithInvalidInstrument As System.Windows.Forms.RadioButton
    Friend WithEvents RadioButtonUseDefaultWhenInvalidInstrument As System.Windows.Forms.RadioButton
    Friend WithEvents RadioButtonAddInvalidInstrument As System.Windows.Forms.RadioButton
    Friend WithEvents LabelConnection_SharedSettingsPage2 As System.Windows.Forms.Label
    Friend WithEvents PanelSettingsSummary As System.Windows.Forms.Panel
    Friend WithEvents RadioButtonInstrumentImport As System.Windows.Forms.RadioButton
    Friend WithEvents RadioButtonCitiesImport As System.Windows.Forms.RadioButton
    Friend WithEvents RadioButtonSubdivisionsImport As System.Windows.Forms.RadioButton
    Friend WithEvents RadioButtonTRSImport As System.Windows.Forms.RadioButton
    Friend WithEvents RadioButtonCustomerImport As System.Windows.Forms.RadioButton
    Friend WithEvents CheckBoxAllCaps As System.Windows.Forms.CheckBox
    Friend WithEvents GroupBoxImageMapping As GroupBox
    Friend WithEvents RadioButtonImageMapsToFolder As RadioButton
    Friend WithEvents RadioButtonImageMappedToTifFile As RadioButton
    Friend WithEvents RadioButtonCreateReceipts As RadioButton
    Friend WithEvents Label14 As Label
    Friend WithEvents CheckBoxIgnoreDocumentsWithExistingImages As CheckBox
    Friend WithEvents RadioButtonDataWithImageMapping As RadioButton
    Friend WithEvents RadioButtonImagesOnlyAnalyze As RadioButton
    Friend WithEvents RadioButtonLegalIndexingNoLegals As RadioButton
    Friend WithEvents RadioButtonLegalIndexingNoCitiesOrSubdivisions As RadioButton
    Friend WithEvents CheckBoxRemoveChildRecords As CheckBox
End Class
