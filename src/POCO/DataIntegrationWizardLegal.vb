' Gathers the legal description for one data file line. The legal indexing setting decides whether
' a subdivision and a city are validated, and township, section and range are read from mapped
' columns into a LegalEntity. The caller builds it with the shared city and subdivision lists,
' calls ValidateFieldValues with the split line, reads the results and then calls CleanUp. The
' quarter and sixteenth section strings are set from outside and only combined when Legal is read.
Imports DocuPro.Common.Entities
Imports DocuPro.Common.POCO
Imports DocuPro.Services

Namespace POCO
    Public Class DataIntegrationWizardLegal
        Public Property City As City
        Public Property Subdivision As Subdivision
        Public Property LegalEntity As LegalEntity
        Public Property ShouldCreate As Boolean
        Public Property MappedSubdivision As String
        Public Property LineNumber As Integer

        ''' <summary>
        ''' Concatenates the quarter section and then the sixteenth section after each is
        ''' normalised, so "NE" and "SW" give "NE4SW4". A blank part contributes nothing.
        ''' </summary>
        Public ReadOnly Property Legal As String
            Get
                Return _FixSection(Me.QuarterSection) & _FixSection(Me.SixteenthSection)
            End Get
        End Property

        Private ReadOnly Property UserSettings As DataIntegrationWizardSettings
        Private Property ExistingSubdivisions As List(Of SubdivisionEditItem)
        Private Property ExistingCities As List(Of CityEntity)
        Public Property SixteenthSection As String
        Public Property QuarterSection As String

        ''' <summary>
        ''' The city and subdivision lists are passed on unchanged to each City and Subdivision
        ''' built during validation.
        ''' </summary>
        Public Sub New(wizardSettings As DataIntegrationWizardSettings, dbConnectionString As String, ByRef cities As List(Of CityEntity), subdivisions As List(Of SubdivisionEditItem), dataFileLineNumber As Integer)
            _UserSettings = wizardSettings
            ExistingCities = cities
            ExistingSubdivisions = subdivisions
            Me.LineNumber = dataFileLineNumber
            ShouldCreate = False
        End Sub

        Public Sub ValidateFieldValues(lineParts As String())
            ' Subdivision validation runs for any nonzero indexing option other than
            ' NoCitiesOrSubdivisions. The city is validated only for CityAndSubdivision. With
            ' indexing at zero, neither object is created and both stay Nothing.
            If Me.UserSettings.SharedSettingsPage1.LegalIndexing <> 0 AndAlso Me.UserSettings.SharedSettingsPage1.LegalIndexing <> Enums.LegalIndexingOptions.NoCitiesOrSubdivisions Then
                Me.Subdivision = New Subdivision(Me.UserSettings, Me.LineNumber, Me.ExistingCities, Me.ExistingSubdivisions)
                Me.Subdivision.ValidateFieldValues(lineParts)

                If Me.UserSettings.SharedSettingsPage1.LegalIndexing = Enums.LegalIndexingOptions.CityAndSubdivision Then
                    Me.City = New City(Me.UserSettings, Me.LineNumber, Me.ExistingCities)
                    Me.City.ValidateFieldValues(lineParts)
                End If
            End If

            Dim mappedTownshipField = Me.UserSettings.MappedFieldSettings.MappedFields.SingleOrDefault(Function(mf) mf.MappedMelriBexField IsNot Nothing AndAlso mf.MappedMelriBexField.Field = Enums.DataIntegrationWizardMelriBexFields.Township)
            ' Without a mapped township column no LegalEntity is created, and a blank township
            ' value also leaves it Nothing. Section and range default to empty when their columns
            ' are unmapped.
            If mappedTownshipField IsNot Nothing Then
                Dim townshipData As String = lineParts(mappedTownshipField.FieldIndex).Trim
                Dim sectionData As String = String.Empty
                Dim rangeData As String = String.Empty

                Dim mappedSectionField = Me.UserSettings.MappedFieldSettings.MappedFields.SingleOrDefault(Function(mf) mf.MappedMelriBexField IsNot Nothing AndAlso mf.MappedMelriBexField.Field = Enums.DataIntegrationWizardMelriBexFields.Section)
                Dim mappedRangeField = Me.UserSettings.MappedFieldSettings.MappedFields.SingleOrDefault(Function(mf) mf.MappedMelriBexField IsNot Nothing AndAlso mf.MappedMelriBexField.Field = Enums.DataIntegrationWizardMelriBexFields.Range)

                If Not String.IsNullOrWhiteSpace(townshipData) Then
                    If mappedRangeField IsNot Nothing Then rangeData = lineParts(mappedRangeField.FieldIndex).Trim
                    If mappedSectionField IsNot Nothing Then sectionData = lineParts(mappedSectionField.FieldIndex).Trim

                    Me.LegalEntity = New LegalEntity
                    Me.LegalEntity.Township = townshipData
                    Me.LegalEntity.Section = sectionData
                    Me.LegalEntity.Range = rangeData
                End If
            End If
        End Sub

        ''' <summary>
        ''' Appends a 4 after each NE, NW, SE or SW pair by plain text replacement, so "SWNE"
        ''' becomes "SW4NE4". Blank or null input yields an empty string.
        ''' </summary>
        Private Shared Function _FixSection(value As String) As String
            Dim fixedSection As String = String.Empty

            If Not String.IsNullOrWhiteSpace(value) Then
                fixedSection = value
                fixedSection = fixedSection.Replace("NE", "NE4")
                fixedSection = fixedSection.Replace("NW", "NW4")
                fixedSection = fixedSection.Replace("SE", "SE4")
                fixedSection = fixedSection.Replace("SW", "SW4")
            End If

            Return fixedSection
        End Function

        ''' <summary>
        ''' Clears the subdivision's own state before dropping the legal entity. The City and
        ''' Subdivision references themselves are kept.
        ''' </summary>
        Public Sub CleanUp()
            If Me.Subdivision IsNot Nothing Then
                Me.Subdivision.CleanUp()
            End If
            Me.LegalEntity = Nothing
        End Sub
    End Class
End Namespace
