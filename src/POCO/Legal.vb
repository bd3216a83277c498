Namespace POCO
''' <summary>
''' Holds one legal description. DocumentId is not nullable, so it reads 0 until assigned.
''' </summary>
Public Class Legal
#Region "Field Definitions"
    Public Property QuarterSection As String
    Public Property SixteenthSection As String
    Public Property CityId As Integer?
    Public Property SubdivisionId As Integer?
    Public Property Block As String
    Public Property Lot As String
    Public Property Township As String
    Public Property Section As String
    Public Property Range As String
    Public Property Notes As String
    Public Property SortOrder As Integer?
    Public Property AbstractNumber As Integer?
    Public Property SurveyName As String
    Public Property Custom1 As String
    Public Property Custom2 As String
    Public Property Custom3 As String
    Public Property DocumentId As Integer
    Public Property SubdivisionName As String
    Public Property CityName As String
    ''' <summary>
    ''' Joins quarter then sixteenth after each gets its 4 suffix, e.g. QuarterSection "NE" and
    ''' SixteenthSection "SW" give "NE4SW4". A blank part adds nothing, so this is never Nothing.
    ''' </summary>
    Public ReadOnly Property aog As String
        Get
            ' Note: We utilize a function to resolve issues with display of
            ' non-standard paramenters.
            Return _FixSection(Me.QuarterSection) & _FixSection(Me.SixteenthSection)
        End Get
    End Property
    ''' <summary>
    ''' Returns an empty string for Nothing or whitespace. Replace is ordinal and case-sensitive, so
    ''' "ne" passes through unchanged.
    ''' </summary>
    Private Shared Function _FixSection(ByVal value As String) As String
        Dim result As String = String.Empty
        If Not String.IsNullOrWhiteSpace(value) Then
            result = value

            ' Every occurrence gains a 4, so "NESW" becomes "NE4SW4".
            result = result.Replace("NE", "NE4")
            result = result.Replace("NW", "NW4")
            result = result.Replace("SE", "SE4")
            result = result.Replace("SW", "SW4")
        End If
        Return result
    End Function

    ''' <summary>
    ''' Used to help with general processing by holding a conversion of the source data into which
    ''' subdivision we think this legal has been mapped to. We need to do this because today we can
    ''' know for sure but later we might not. When we first validate the legals (or parties), the
    ''' data source fields are still mapped. Now, imagine that one of your subdivision names is
    ''' something like "Test Map Subdivision Name". Later, when we import our parties and legals,
    ''' we set the subdivision name to that value. Therefore, later as we are going through the
    ''' legal records when we check for invalid subdivisions, we can't just rely on this action being
    ''' mapped to subdivisions because now "Test Map Subdivision Name" exists as an actual legitimate
    ''' subdivision name. In other words, we may be relying on data that we set as part of the import.
    ''' THIS IS NOT ALLOWED. There are ramifications that may not be obvious to you on first examination.
    ''' For example, this could potentially impact legals impact the NOTES field. Since we also run these
    ''' same legals through a Live Data configuration later, it is possible to cause a loss of that data.
    ''' </summary>
    Public Property MappedSubdivision As String
    ''' <summary>
    ''' Kept apart from HasInvalidCitySubdivisionCombination, whose default False would otherwise
    ''' look like a passed check.
    ''' </summary>
    Public Property CitySubdivisionValidityChecked As Boolean
    Public Property HasInvalidCitySubdivisionCombination As Boolean
#End Region 'Field Definitions
End Class
End Namespace
