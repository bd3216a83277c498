' Stand-in for the maker's data library (DocuPro), written for this project.
Imports System.Runtime.CompilerServices

Namespace DocuPro.Common.Core.Extensions

    ''' <summary>String helpers.</summary>
    Public Module StringExtensions

        ' Characters Windows does not allow in a file name.
        Private ReadOnly _invalidWindowsCharacters As Char() = {"<"c, ">"c, ":"c, """"c, "/"c, "\"c, "|"c, "?"c, "*"c}

        ''' <summary>
        ''' Replaces every character Windows does not allow in a file name (&lt; &gt; : " / \ | ? *
        ''' and control characters) with replacement (Nothing counts as String.Empty).
        ''' Nothing gives Nothing.
        ''' </summary>
        <Extension>
        Public Function ReplaceInvalidWindowsCharacters(value As String, replacement As String) As String
            If value Is Nothing Then Return Nothing
            If replacement Is Nothing Then replacement = String.Empty

            Dim builder As New System.Text.StringBuilder(value.Length)
            For Each c As Char In value
                If Char.IsControl(c) OrElse Array.IndexOf(_invalidWindowsCharacters, c) >= 0 Then
                    builder.Append(replacement)
                Else
                    builder.Append(c)
                End If
            Next
            Return builder.ToString()
        End Function

        ''' <summary>
        ''' Reads a yes/no value: "true"/"false", "yes"/"no", "y"/"n", "t"/"f", "1"/"0", in any case,
        ''' ignoring surrounding blanks. Returns True and sets result when the text is one of these;
        ''' otherwise returns False and sets result to False.
        ''' </summary>
        <Extension>
        Public Function TryParseBoolean(value As String, ByRef result As Boolean) As Boolean
            result = False
            If value Is Nothing Then Return False

            Select Case value.Trim().ToLowerInvariant()
                Case "true", "yes", "y", "t", "1"
                    result = True
                    Return True
                Case "false", "no", "n", "f", "0"
                    result = False
                    Return True
                Case Else
                    Return False
            End Select
        End Function

    End Module

End Namespace
