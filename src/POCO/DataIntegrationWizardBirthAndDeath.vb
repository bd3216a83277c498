' Checks the gender value in one split data-file line and decides whether a birth or death record
' is created or the line is skipped. The constructor looks up the birth and death gender columns
' once from the wizard's field mappings. ValidateFieldValues then reads the mapped column for the
' line. It accepts only f, female, m or male, ignoring case, and sets flags that say why a line is
' skipped. An entity is made only when validation passes. Its RecordType is uppercase or mixed
' case depending on the AllCaps setting.
Imports DocuPro.Common.Entities

Namespace POCO
    Public Class DataIntegrationWizardBirthAndDeath
        Private ReadOnly Property UserSettings As DataIntegrationWizardData
        Private ReadOnly Property DeathGenderField As DataIntegrationWizardMappedField
        Private ReadOnly Property BirthGenderField As DataIntegrationWizardMappedField

        Public Property BirthAndDeathEntity As BirthAndDeathEntity
        Public Property ShouldCreate As Boolean
        Public Property ShouldSkip As Boolean
        Public Property RecordType As String
        Public Property DeathRecordHasInvalidGender As Boolean
        Public Property BirthRecordHasInvalidGender As Boolean
        Public Property IsDeathRecordMissingGender As Boolean
        Public Property IsBirthRecordMissingGender As Boolean
        Public Property LineNumber As Integer
        Public Property MappedGender As String


        Public Sub New(wizardSettings As DataIntegrationWizardData)
            UserSettings = wizardSettings
            ShouldCreate = True
            ShouldSkip = False
            ' SingleOrDefault gives Nothing when no mapping targets this field, and throws when
            ' more than one does.
            BirthGenderField = UserSettings.MappedFieldSettings.MappedFields.Where(Function(mf) mf.MappedMelriBexField IsNot Nothing AndAlso mf.MappedMelriBexField.Field = Enums.DataIntegrationWizardMelriBexFields.BirthGender).SingleOrDefault()
            DeathGenderField = UserSettings.MappedFieldSettings.MappedFields.Where(Function(mf) mf.MappedMelriBexField IsNot Nothing AndAlso mf.MappedMelriBexField.Field = Enums.DataIntegrationWizardMelriBexFields.DeathGender).SingleOrDefault()
        End Sub

        ''' <summary>
        ''' lineParts must have an entry at the mapped FieldIndex, or indexing throws. Nothing here
        ''' resets ShouldCreate to True, so a failed validation stays failed on repeated calls.
        ''' </summary>
        Public Sub ValidateFieldValues(lineParts() As String, dataFileLineNumber As Integer)
            LineNumber = dataFileLineNumber
            ' The birth mapping wins. When both gender fields are mapped, the line is treated as a
            ' birth record and the death column is never read.
            If BirthGenderField IsNot Nothing Then
                'This will be treated as a birth record
                RecordType = "Birth"
                Dim gender = lineParts(BirthGenderField.FieldIndex).Trim
                ' Keeps the trimmed raw text, so " Male " is stored as "Male", not normalized to
                ' "M".
                MappedGender = gender
                If String.IsNullOrWhiteSpace(gender) Then
                    ShouldCreate = False
                    ShouldSkip = True
                    IsBirthRecordMissingGender = True
                Else
                    'F, female, M, male
                    If gender.Equals("f", StringComparison.OrdinalIgnoreCase) OrElse gender.Equals("female", StringComparison.OrdinalIgnoreCase) OrElse gender.Equals("m", StringComparison.OrdinalIgnoreCase) OrElse gender.Equals("male", StringComparison.OrdinalIgnoreCase) Then
                    Else
                        ' Any other text, such as "U" or "fem", marks the line as skipped with an
                        ' invalid gender.
                        ShouldCreate = False
                        ShouldSkip = True
                        BirthRecordHasInvalidGender = True
                    End If
                End If

                ' An entity is created only if validation passed and none was assigned earlier. An
                ' entity already set by a caller is kept.
                If ShouldCreate AndAlso BirthAndDeathEntity Is Nothing Then
                    BirthAndDeathEntity = New BirthAndDeathEntity
                End If

                ' This also runs for an entity assigned earlier, even when this line failed
                ' validation.
                If BirthAndDeathEntity IsNot Nothing Then
                    BirthAndDeathEntity.RecordType = If(UserSettings.SharedSettingsPage1.AllCaps, "BIRTH", "Birth")
                End If
            ElseIf DeathGenderField IsNot Nothing Then
                'This will be treated as a death record
                RecordType = "Death"
                ' Reached only when no birth gender column is mapped.
                Dim gender = lineParts(DeathGenderField.FieldIndex).Trim
                MappedGender = gender
                If String.IsNullOrWhiteSpace(gender) Then
                    ShouldCreate = False
                    ShouldSkip = True
                    IsDeathRecordMissingGender = True
                Else
                    'F, female, M, male
                    If gender.Equals("f", StringComparison.OrdinalIgnoreCase) OrElse gender.Equals("female", StringComparison.OrdinalIgnoreCase) OrElse gender.Equals("m", StringComparison.OrdinalIgnoreCase) OrElse gender.Equals("male", StringComparison.OrdinalIgnoreCase) Then
                    Else
                        ShouldCreate = False
                        ShouldSkip = True
                        DeathRecordHasInvalidGender = True
                    End If
                End If

                ' Same rule as the birth branch: build the entity only after a valid gender.
                If ShouldCreate AndAlso BirthAndDeathEntity Is Nothing Then
                    BirthAndDeathEntity = New BirthAndDeathEntity
                End If
                If BirthAndDeathEntity IsNot Nothing Then
                    ' With AllCaps on, the stored type is "DEATH"; otherwise it is "Death".
                    BirthAndDeathEntity.RecordType = If(UserSettings.SharedSettingsPage1.AllCaps, "DEATH", "Death")
                End If
            End If
        End Sub

    End Class
End Namespace
