' Stand-in for the maker's data library (DocuPro), written for this project.
Imports System.IO
Imports System.Runtime.CompilerServices
Imports System.Xml.Serialization

Namespace DocuPro.Common.Core.Extensions

    ''' <summary>XML deserialisation helpers.</summary>
    Public Module XmlSerializerExtensions

        ''' <summary>
        ''' Reads an object of type T from XML text with XmlSerializer. Like XmlSerializer, throws
        ''' InvalidOperationException when the text is not valid XML or its root element is not the
        ''' one T serialises to; ArgumentNullException for Nothing.
        ''' </summary>
        <Extension>
        Public Function FromXml(Of T)(xml As String) As T
            If xml Is Nothing Then Throw New ArgumentNullException(NameOf(xml))

            Dim serializer As New XmlSerializer(GetType(T))
            Using reader As New StringReader(xml)
                Return CType(serializer.Deserialize(reader), T)
            End Using
        End Function

    End Module

End Namespace
