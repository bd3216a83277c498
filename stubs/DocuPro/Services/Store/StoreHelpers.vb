' Stand-in for the maker's data library (DocuPro), written for this project.
Imports System.Reflection

Namespace DocuPro.Services.Store

    ''' <summary>Row copying, id numbering and text matching shared by the services.</summary>
    Friend Module StoreHelpers

        ''' <summary>
        ''' A new row with the same public property values (lists are shared, not copied). Rows
        ''' go into and come out of the store as copies, so callers never hold the stored rows.
        ''' </summary>
        Friend Function Copy(Of T As {Class, New})(source As T) As T
            If source Is Nothing Then Return Nothing
            Dim target As New T()
            For Each prop In _Properties(GetType(T))
                prop.SetValue(target, prop.GetValue(source))
            Next
            Return target
        End Function

        ''' <summary>Copies every property of source that is not Nothing onto target, except the named ones.</summary>
        Friend Sub CopyValuesSet(Of T)(source As T, target As T, ParamArray except As String())
            For Each prop In _Properties(GetType(T))
                If except.Contains(prop.Name) Then Continue For
                If prop.PropertyType.IsGenericType AndAlso prop.PropertyType.GetGenericTypeDefinition() = GetType(List(Of)) Then Continue For
                Dim value = prop.GetValue(source)
                If value IsNot Nothing Then prop.SetValue(target, value)
            Next
        End Sub

        ''' <summary>The next id of a table: the highest id in use plus one (1 for an empty table).</summary>
        Friend Function NextId(Of T)(rows As List(Of T), id As Func(Of T, Integer)) As Integer
            Return If(rows.Count = 0, 1, rows.Max(id) + 1)
        End Function

        ''' <summary>Equal ignoring case and surrounding spaces; Nothing counts as "".</summary>
        Friend Function SameText(a As String, b As String) As Boolean
            Return String.Equals(If(a, String.Empty).Trim(), If(b, String.Empty).Trim(), StringComparison.OrdinalIgnoreCase)
        End Function

        Friend Function SameId(a As Integer?, b As Integer) As Boolean
            Return a.HasValue AndAlso a.Value = b
        End Function

        Private Function _Properties(type As Type) As IEnumerable(Of PropertyInfo)
            Return type.GetProperties(BindingFlags.Public Or BindingFlags.Instance).
                Where(Function(p) p.CanRead AndAlso p.CanWrite AndAlso p.GetIndexParameters().Length = 0)
        End Function

    End Module

End Namespace
