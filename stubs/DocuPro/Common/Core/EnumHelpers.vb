' Stand-in for the maker's data library (DocuPro), written for this project.
Imports System.ComponentModel
Imports System.Reflection

Namespace DocuPro.Common.Core

    ''' <summary>Helpers for enum values.</summary>
    Public NotInheritable Class EnumHelpers

        Private Sub New()
        End Sub

        ''' <summary>
        ''' The text of the member's Description attribute; the member name when it has none;
        ''' the number as text when the value is not a named member; String.Empty for Nothing.
        ''' </summary>
        Public Shared Function GetEnumDescription(value As [Enum]) As String
            If value Is Nothing Then Return String.Empty

            Dim name As String = [Enum].GetName(value.GetType(), value)
            If name Is Nothing Then Return value.ToString()

            Dim member As FieldInfo = value.GetType().GetField(name, BindingFlags.Public Or BindingFlags.Static)
            If member IsNot Nothing Then
                Dim attribute = CType(System.Attribute.GetCustomAttribute(member, GetType(DescriptionAttribute)), DescriptionAttribute)
                If attribute IsNot Nothing Then Return attribute.Description
            End If

            Return name
        End Function

    End Class

End Namespace
