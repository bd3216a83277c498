' Stand-in for the NameParser library, written for this project.
Imports System.Text.RegularExpressions

Namespace NameParser

    ''' <summary>
    ''' Splits a person's name into first, middle and last name.
    ''' Accepts "Last, First Middle" and "First Middle Last"; leading titles (Mr, Mrs, Dr, ...) and
    ''' trailing suffixes (Jr, Sr, II, III, Esq, ...) are left out of First/Middle/Last, and
    ''' last-name particles (van, von, de, ...) stay with the last name. Missing parts are
    ''' String.Empty, never Nothing.
    ''' </summary>
    Public Class HumanName

        Private Shared ReadOnly Titles As New HashSet(Of String)(StringComparer.OrdinalIgnoreCase) From {
            "mr", "mrs", "ms", "miss", "mx", "dr", "prof", "professor", "rev", "reverend", "fr", "father",
            "sr", "sister", "br", "brother", "hon", "honorable", "sir", "dame", "lord", "lady", "judge",
            "capt", "captain", "col", "colonel", "gen", "general", "lt", "maj", "major", "sgt", "pastor"}

        Private Shared ReadOnly Suffixes As New HashSet(Of String)(StringComparer.OrdinalIgnoreCase) From {
            "jr", "jnr", "sr", "snr", "ii", "iii", "iv", "v", "vi", "vii", "viii", "2nd", "3rd", "4th",
            "esq", "esquire", "phd", "md", "dds", "dvm", "cpa", "rn", "jd", "ret"}

        Private Shared ReadOnly LastNameParticles As New HashSet(Of String)(StringComparer.OrdinalIgnoreCase) From {
            "van", "von", "der", "den", "de", "del", "della", "di", "da", "du", "la", "le", "st", "ste", "bin", "ibn", "al", "ter", "ten"}

        Public Sub New(fullName As String, preference As Prefer)
            Me.FullName = If(fullName Is Nothing, String.Empty, Regex.Replace(fullName.Trim(), "\s+", " "))
            Me.First = String.Empty
            Me.Middle = String.Empty
            Me.Last = String.Empty
            _Parse(Me.FullName)
        End Sub

        ''' <summary>The whole name as given, trimmed, runs of blanks made single.</summary>
        Public ReadOnly Property FullName As String
        Public Property First As String
        Public Property Middle As String
        Public Property Last As String

        Private Sub _Parse(name As String)
            If name.Length = 0 Then Return

            Dim commaAt = name.IndexOf(","c)
            If commaAt >= 0 Then
                Dim before = _Tokens(name.Substring(0, commaAt))
                Dim after = _Tokens(name.Substring(commaAt + 1).Replace(",", " "))

                If after.Count > 0 AndAlso after.All(Function(t) _IsSuffix(t)) Then
                    ' "John Smith, Jr." - the comma only sets off the suffix.
                    _ParseFirstMiddleLast(before)
                    Return
                End If

                ' "Smith, John A." / "Smith Jr., John"
                _StripSuffixes(before)
                _StripTitles(before)
                _StripTitles(after)
                _StripSuffixes(after)
                If before.Count = 0 Then
                    _ParseFirstMiddleLast(after)
                    Return
                End If
                Last = String.Join(" ", before)
                If after.Count > 0 Then
                    First = after(0)
                    Middle = String.Join(" ", after.Skip(1))
                End If
            Else
                _ParseFirstMiddleLast(_Tokens(name))
            End If
        End Sub

        Private Sub _ParseFirstMiddleLast(tokens As List(Of String))
            Dim hadTitle = tokens.Count > 1 AndAlso Titles.Contains(_Bare(tokens(0)))
            _StripTitles(tokens)
            _StripSuffixes(tokens)
            If tokens.Count = 0 Then Return

            If tokens.Count = 1 Then
                ' "Dr. Smith" names the family; a lone word without a title is taken as the first name.
                If hadTitle Then Last = tokens(0) Else First = tokens(0)
                Return
            End If

            ' The last name is the final word plus any particles right before it (never the first word).
            Dim lastStart = tokens.Count - 1
            While lastStart > 1 AndAlso LastNameParticles.Contains(_Bare(tokens(lastStart - 1)))
                lastStart -= 1
            End While

            First = tokens(0)
            Middle = String.Join(" ", tokens.Skip(1).Take(lastStart - 1))
            Last = String.Join(" ", tokens.Skip(lastStart))
        End Sub

        Private Shared Function _Tokens(text As String) As List(Of String)
            Return text.Split({" "c}, StringSplitOptions.RemoveEmptyEntries).Select(Function(t) t.Trim()).Where(Function(t) t.Length > 0).ToList()
        End Function

        ''' <summary>The word without dots, e.g. "Jr." -> "Jr", "Ph.D." -> "PhD".</summary>
        Private Shared Function _Bare(token As String) As String
            Return token.Replace(".", String.Empty)
        End Function

        Private Shared Function _IsSuffix(token As String) As Boolean
            Return Suffixes.Contains(_Bare(token))
        End Function

        ''' <summary>Drops leading titles, keeping at least one word.</summary>
        Private Shared Sub _StripTitles(tokens As List(Of String))
            While tokens.Count > 1 AndAlso Titles.Contains(_Bare(tokens(0)))
                tokens.RemoveAt(0)
            End While
        End Sub

        ''' <summary>Drops trailing suffixes, keeping at least one word.</summary>
        Private Shared Sub _StripSuffixes(tokens As List(Of String))
            While tokens.Count > 1 AndAlso _IsSuffix(tokens(tokens.Count - 1))
                tokens.RemoveAt(tokens.Count - 1)
            End While
        End Sub

    End Class

End Namespace
