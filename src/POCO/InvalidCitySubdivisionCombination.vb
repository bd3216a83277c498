' Describes one combination of city, subdivision and legal description fields. Equality covers all
' seven text fields, compared without regard to case, so two records match only when every field
' matches.
Namespace POCO
   Public Class InvalidCitySubdivisionCombination
      Implements IEquatable(Of InvalidCitySubdivisionCombination)
      ''' <summary>
      ''' Every field starts as an empty string, so Equals on fresh instances compares values
      ''' instead of calling a method on Nothing.
      ''' </summary>
      Public Sub New()
         City = String.Empty
         Subdivision = String.Empty
         Lot = String.Empty
         Block = String.Empty
         Section = String.Empty
         Township = String.Empty
         Range = String.Empty
      End Sub
      Public Property City As String
      Public Property Subdivision As String
      Public Property Lot As String
      Public Property Block As String
      Public Property Section As String
      Public Property Township As String
      Public Property Range As String
      ''' <summary>
      ''' Uses ordinal case-insensitive comparison, so "Lot 5" and "LOT 5" match but "Lot 5" and
      ''' "Lot 05" do not, and any single differing field makes the result False.
      ''' </summary>
      Public Overloads Function Equals(other As InvalidCitySubdivisionCombination) As Boolean Implements IEquatable(Of InvalidCitySubdivisionCombination).Equals
         Return other.City.Equals(Me.City, StringComparison.OrdinalIgnoreCase) AndAlso
                other.Subdivision.Equals(Me.Subdivision, StringComparison.OrdinalIgnoreCase) AndAlso
                other.Lot.Equals(Me.Lot, StringComparison.OrdinalIgnoreCase) AndAlso
                other.Block.Equals(Me.Block, StringComparison.OrdinalIgnoreCase) AndAlso
                other.Section.Equals(Me.Section, StringComparison.OrdinalIgnoreCase) AndAlso
                other.Township.Equals(Me.Township, StringComparison.OrdinalIgnoreCase) AndAlso
                other.Range.Equals(Me.Range, StringComparison.OrdinalIgnoreCase)
      End Function
   End Class
End Namespace
