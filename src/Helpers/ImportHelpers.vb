Namespace Helpers
''' <summary>
'''     Provides a central, shared library of static helper methods for use during the import process.
''' </summary>
Public Module ImportHelpers
    ''' <summary>
    '''     Normalizes a string for a case-insensitive comparison (trims whitespace and converts to uppercase).
    ''' </summary>
    Public Function NormalizeForComparison(value As String) As String
        ' Nothing, empty and whitespace-only values all normalize to the same empty string. The
        ' invariant culture keeps case folding identical on every machine.
        If value Is Nothing Then Return String.Empty
        Return value.Trim().ToUpperInvariant()
    End Function

    ''' <summary>
    '''     Safely gets a trimmed string from a fields array at a given index, returning an empty string if the field is missing
    '''     or empty.
    ''' </summary>
    Public Function GetStringField(fields As String(), index As Integer) As String
        ' An index past the end reads as blank, so a line with missing trailing fields does not
        ' throw.
        If fields Is Nothing OrElse index < 0 OrElse index >= fields.Length Then Return String.Empty
        Dim value As String = fields(index)
        If String.IsNullOrWhiteSpace(value) Then Return String.Empty
        Return value.Trim()
    End Function

    ''' <summary>
    '''     Safely parses an integer from a fields array at a given index, returning 0 on failure.
    ''' </summary>
    Public Function GetIntegerField(fields As String(), index As Integer) As Integer
        If fields Is Nothing OrElse index < 0 OrElse index >= fields.Length Then Return 0
        Dim value As String = fields(index)
        If String.IsNullOrWhiteSpace(value) Then Return 0

        Dim result As Integer
        ' A value that is not a whole number or overflows Int32, such as "12.5", returns 0, just
        ' like a literal "0".
        If Integer.TryParse(value.Trim(), result) Then
            Return result
        End If
        Return 0
    End Function

    ''' <summary>
    '''     Safely parses a decimal from a fields array at a given index, returning 0.0 on failure.
    ''' </summary>
    Public Function GetDecimalField(fields As String(), index As Integer) As Decimal
        If fields Is Nothing OrElse index < 0 OrElse index >= fields.Length Then Return 0D
        Dim value As String = fields(index)
        If String.IsNullOrWhiteSpace(value) Then Return 0D

        Dim result As Decimal
        ' This parses with the current culture, so "1,5" may read differently on each machine. A
        ' failed parse returns 0D, which looks the same as a real zero.
        If Decimal.TryParse(value.Trim(), result) Then
            Return result
        End If
        Return 0D
    End Function

    ''' <summary>
    '''     Safely parses a DateTime from a fields array at a given index, returning Nothing on failure.
    ''' </summary>
    Public Function GetDateTimeField(fields As String(), index As Integer) As DateTime?
        If fields Is Nothing OrElse index < 0 OrElse index >= fields.Length Then Return Nothing
        Dim value As String = fields(index)
        If String.IsNullOrWhiteSpace(value) Then Return Nothing

        Dim result As DateTime
        ' This parses with the current culture, so the day and month order of "03/04/2020" depends
        ' on the machine. Failure returns Nothing rather than a default date.
        If DateTime.TryParse(value.Trim(), result) Then
            Return result
        End If
        Return Nothing
    End Function

    ''' <summary>
    '''     Splits a delimited line into its constituent fields.
    ''' </summary>
    Public Function SplitDelimitedLine(line As String, delimiter As String) As String()
        ' An empty line gives zero fields. StringSplitOptions.None keeps empty fields, so "a,,b"
        ' yields three and indexes still match columns.
        If String.IsNullOrEmpty(line) Then Return New String() {}
        ' The settings store a tab delimiter as the text "vbTab"; any other text splits on its
        ' first character.
        Dim separator As Char = If(String.Equals(delimiter, "vbtab", StringComparison.OrdinalIgnoreCase), ControlChars.Tab, delimiter(0))
        ' Note: This basic implementation does not handle qualifier characters (e.g., quotes).
        Return line.Split(New Char() {separator}, StringSplitOptions.None)
    End Function
End Module
End Namespace
