' Validates the gender column of one data file line as either a birth or a death record, depending
' on which gender field the wizard settings map. The constructor looks up the birth and death
' gender mappings once. ValidateFieldValues then reads the mapped column, records missing or
' unrecognised values in flags, and stamps the entity's record type, cased by the AllCaps setting.
' CleanUp drops the entity, the settings and both field references.
Imports DataIntegrationWizard.Entities
Imports DocuPro.Common.Entities

Namespace POCO
    Public Class BirthAndDeath
        Public Property BirthAndDeathEntity As BirthAndDeathEntity
        Public Property RecordType As String
        Public Property DeathRecordHasInvalidGender As Boolean
        Public Property BirthRecordHasInvalidGender As Boolean
        Public Property IsDeathRecordMissingGender As Boolean
        Public Property IsBirthRecordMissingGender As Boolean
        Public Property LineNumber As Integer
        Public Property MappedGender As String
        Public Property IsValid As Boolean
        Private Property UserSettings As DataIntegrationWizardSettings
        Private Property DeathGenderField As DataIntegrationWizardMappedField
        Private Property BirthGenderField As DataIntegrationWizardMappedField

        Public Sub New(wizardSettings As DataIntegrationWizardSettings)
            UserSettings = wizardSettings
            IsValid = True
            ' SingleOrDefault gives Nothing when no mapping targets the field and throws if more
            ' than one does.
            BirthGenderField = UserSettings.MappedFieldSettings.MappedFields.Where(Function(mf) mf.MappedMelriBexField IsNot Nothing AndAlso mf.MappedMelriBexField.Field = Enums.DataIntegrationWizardMelriBexFields.BirthGender).SingleOrDefault()
            DeathGenderField = UserSettings.MappedFieldSettings.MappedFields.Where(Function(mf) mf.MappedMelriBexField IsNot Nothing AndAlso mf.MappedMelriBexField.Field = Enums.DataIntegrationWizardMelriBexFields.DeathGender).SingleOrDefault()
        End Sub
        Public Sub ValidateFieldValues(lineParts() As String, dataFileLineNumber As Integer)
            LineNumber = dataFileLineNumber
            ' Birth takes precedence: when both gender fields are mapped, the death branch never
            ' runs, and when neither is mapped only LineNumber changes.
            If BirthGenderField IsNot Nothing Then
                ' Check Birth entity
                RecordType = "Birth"
                ' FieldIndex must fall inside lineParts, or the indexer throws.
                Dim gender = lineParts(BirthGenderField.FieldIndex).Trim()
                MappedGender = gender
                ' A blank value only sets the missing flag and leaves IsValid alone, while any
                ' other value outside f, female, m and male clears it; for example " F " trims to
                ' "F" and passes, but "x" fails.
                If String.IsNullOrWhiteSpace(gender) Then
                    IsBirthRecordMissingGender = True
                Else
                    If Not (gender.Equals("f", StringComparison.OrdinalIgnoreCase) OrElse gender.Equals("female", StringComparison.OrdinalIgnoreCase) OrElse gender.Equals("m", StringComparison.OrdinalIgnoreCase) OrElse gender.Equals("male", StringComparison.OrdinalIgnoreCase)) Then
                        ' Nothing here sets IsValid back to True, so once a call clears it, it
                        ' stays False for later calls on the same object.
                        IsValid = False
                        BirthRecordHasInvalidGender = True
                    End If
                End If
                ' An existing entity is reused across calls, and only its RecordType is
                ' overwritten.
                If BirthAndDeathEntity Is Nothing Then
                    BirthAndDeathEntity = New BirthAndDeathEntity
                End If
                BirthAndDeathEntity.RecordType = If(UserSettings.SharedSettingsPage1.AllCaps, "BIRTH", "Birth")
            ElseIf DeathGenderField IsNot Nothing Then
                ' Check death entity
                RecordType = "Death"
                Dim gender = lineParts(DeathGenderField.FieldIndex).Trim()
                MappedGender = gender
                If String.IsNullOrWhiteSpace(gender) Then
                    IsDeathRecordMissingGender = True
                Else
                    If Not (gender.Equals("f", StringComparison.OrdinalIgnoreCase) OrElse gender.Equals("female", StringComparison.OrdinalIgnoreCase) OrElse gender.Equals("m", StringComparison.OrdinalIgnoreCase) OrElse gender.Equals("male", StringComparison.OrdinalIgnoreCase)) Then
                        IsValid = False
                        DeathRecordHasInvalidGender = True
                    End If
                End If
                If BirthAndDeathEntity Is Nothing Then
                    BirthAndDeathEntity = New BirthAndDeathEntity
                End If
                BirthAndDeathEntity.RecordType = If(UserSettings.SharedSettingsPage1.AllCaps, "DEATH", "Death")
            End If
        End Sub
        ''' <summary>
        ''' With both gender fields cleared, a later ValidateFieldValues call only sets LineNumber.
        ''' </summary>
        Public Sub CleanUp()
            BirthAndDeathEntity = Nothing
            UserSettings = Nothing
            DeathGenderField = Nothing
            BirthGenderField = Nothing
        End Sub
    End Class
End Namespace
