' Holds one party, with its name and type, read from a data file line, and derives its address and
' PT55 name record. The constructor builds the PartyEntity. ValidatePartyAddress picks the address
' columns by party type and builds the address once some part is present. ProcessPT55PartyName
' splits the name into first and last for a Pt55PartyNameEntity. ShouldAdd and
' ShouldCreatePT55PartyName tell the caller what to keep, and CleanUp drops the references.
Imports DataIntegrationWizard.Entities
Imports DocuPro.Common
Imports DocuPro.Common.Entities
Imports DocuPro.Common.Enums
Imports NameParser
Imports System.Text.RegularExpressions

Namespace POCO
    Public Class DataIntegrationWizardParty
        Public Property Party As PartyEntity
        Public Property PartyAddress As PartyAddressEntity
        Public Property LineNumber As Integer
        Public Property Pt55Party As Pt55PartyNameEntity
        Public Property PartyType As Integer
        Public Property ShouldAdd As Boolean
        Public Property ShouldCreatePT55PartyName As Boolean
        Private Property UserSettings As DataIntegrationWizardSettings

        Public Sub New(currentPartyName As String, partyTypeFromFile As PartyTypes, diwSettings As DataIntegrationWizardSettings)
            UserSettings = diwSettings
            Party = New PartyEntity
            Party.PartyName = currentPartyName
            Party.PartyType = CInt(partyTypeFromFile)
            PartyType = CInt(partyTypeFromFile)
        End Sub
        Public Sub ValidatePartyAddress(lineParts() As String, currentLineNumber As Integer)
            LineNumber = currentLineNumber
            ' Party type 1 looks up codes 901, 902, 907, 908 and 909, and every other type uses
            ' 904, 905, 910, 911 and 912; SingleOrDefault throws if two mappings share a code.
            Dim street1Field = UserSettings.MappedFieldSettings.MappedFields.Where(Function(mf) mf.MappedMelriBexField IsNot Nothing AndAlso mf.MappedMelriBexField.Field = (If(Party.PartyType = 1, 901, 904))).SingleOrDefault()
            Dim street2Field = UserSettings.MappedFieldSettings.MappedFields.Where(Function(mf) mf.MappedMelriBexField IsNot Nothing AndAlso mf.MappedMelriBexField.Field = (If(Party.PartyType = 1, 902, 905))).SingleOrDefault()
            Dim cityField = UserSettings.MappedFieldSettings.MappedFields.Where(Function(mf) mf.MappedMelriBexField IsNot Nothing AndAlso mf.MappedMelriBexField.Field = (If(Party.PartyType = 1, 907, 910))).SingleOrDefault()
            Dim stateField = UserSettings.MappedFieldSettings.MappedFields.Where(Function(mf) mf.MappedMelriBexField IsNot Nothing AndAlso mf.MappedMelriBexField.Field = (If(Party.PartyType = 1, 908, 911))).SingleOrDefault()
            Dim zipField = UserSettings.MappedFieldSettings.MappedFields.Where(Function(mf) mf.MappedMelriBexField IsNot Nothing AndAlso mf.MappedMelriBexField.Field = (If(Party.PartyType = 1, 909, 912))).SingleOrDefault()

            ' An unmapped column yields an empty string, while a mapped index beyond lineParts
            ' throws.
            Dim street1 = If(street1Field IsNot Nothing, lineParts(street1Field.FieldIndex).Trim(), String.Empty)
            Dim street2 = If(street2Field IsNot Nothing, lineParts(street2Field.FieldIndex).Trim(), String.Empty)
            Dim city = If(cityField IsNot Nothing, lineParts(cityField.FieldIndex).Trim(), String.Empty)
            Dim state = If(stateField IsNot Nothing, lineParts(stateField.FieldIndex).Trim(), String.Empty)
            Dim zip = If(zipField IsNot Nothing, lineParts(zipField.FieldIndex).Trim(), String.Empty)

            ' The address is built only on the first call that finds content, and later calls
            ' never overwrite it.
            If PartyAddress Is Nothing Then
                ' The address is built when any of the five parts is non-blank; for example, a
                ' line with only zip "12345" gives an address whose other parts are empty strings.
                If Not (String.IsNullOrWhiteSpace(street1) AndAlso String.IsNullOrWhiteSpace(street2) AndAlso String.IsNullOrWhiteSpace(city) AndAlso String.IsNullOrWhiteSpace(state)) OrElse Not String.IsNullOrWhiteSpace(zip) Then
                    PartyAddress = New PartyAddressEntity
                    PartyAddress.AddressLine1 = street1
                    PartyAddress.AddressLine2 = street2
                    PartyAddress.City = city
                    PartyAddress.State = state
                    PartyAddress.ZipCode = zip
                    ShouldAdd = True
                End If
            ElseIf Not (String.IsNullOrWhiteSpace(street1) AndAlso String.IsNullOrWhiteSpace(street2) AndAlso String.IsNullOrWhiteSpace(city) AndAlso String.IsNullOrWhiteSpace(state)) OrElse Not String.IsNullOrWhiteSpace(zip) Then
                ShouldAdd = True
            End If
        End Sub

        Public Sub ProcessPT55PartyName()
            If Party IsNot Nothing AndAlso Not String.IsNullOrWhiteSpace(Party.PartyName) Then
                ' The NameParser library's HumanName splits the raw name into parts that both
                ' branches below read.
                Dim parser = New HumanName(Party.PartyName, Prefer.Default)
                ' Each call replaces any earlier Pt55Party with a new entity.
                Pt55Party = New Pt55PartyNameEntity
                ' This is a whole-word test on the name, ignoring case, so a name that only
                ' contains these letters, such as "Lincoln", does not take the company branch.
                If Regex.IsMatch(Party.PartyName, "\b(inc|incorporated|corporation|llc|corp|llp)\b", RegexOptions.IgnoreCase) Then
                    ' A company keeps the parser's full name as its last name with a blank first
                    ' name, upper-cased when AllCaps is set.
                    Pt55Party.LastName = If(UserSettings.SharedSettingsPage1.AllCaps, parser.FullName.ToUpper(), parser.FullName)
                    Pt55Party.FirstName = String.Empty
                    ShouldCreatePT55PartyName = True
                Else
                    ' A person keeps only the parser's first and last parts, so middle names,
                    ' titles and suffixes are not stored.
                    Pt55Party.FirstName = If(UserSettings.SharedSettingsPage1.AllCaps, parser.First.ToUpper(), parser.First)
                    Pt55Party.LastName = If(UserSettings.SharedSettingsPage1.AllCaps, parser.Last.ToUpper(), parser.Last)
                    ShouldCreatePT55PartyName = True
                End If
            Else
                ' A missing or blank name clears ShouldAdd and leaves Pt55Party and
                ' ShouldCreatePT55PartyName as they were.
                ShouldAdd = False
            End If
        End Sub
        Public Sub CleanUp()
            UserSettings = Nothing
            Party = Nothing
            PartyAddress = Nothing
            Pt55Party = Nothing
        End Sub

    End Class
End Namespace
