' Stand-in for the maker's data library (DocuPro), written for this project.
Imports System.IO
Imports System.Runtime.CompilerServices
Imports System.Text
Imports System.Xml
Imports System.Xml.Serialization

Namespace DocuPro.Common.Core.Extensions

    ''' <summary>Extension methods for any object.</summary>
    Public Module ObjectExtensions

        ''' <summary>
        ''' The object serialised with XmlSerializer (by its run-time type) as an indented XML
        ''' document string. Throws ArgumentNullException for Nothing.
        ''' </summary>
        <Extension>
        Public Function ToXml(value As Object) As String
            If value Is Nothing Then Throw New ArgumentNullException(NameOf(value))

            Dim serializer As New XmlSerializer(value.GetType())
            Dim settings As New XmlWriterSettings With {
                .Indent = True,
                .Encoding = New UTF8Encoding(False)
            }

            Using writer As New Utf8StringWriter()
                Using xmlWriter As XmlWriter = XmlWriter.Create(writer, settings)
                    serializer.Serialize(xmlWriter, value)
                End Using
                Return writer.ToString()
            End Using
        End Function

        ''' <summary>A StringWriter that declares UTF-8, so the XML declaration matches how the text is saved.</summary>
        Private Class Utf8StringWriter
            Inherits StringWriter

            Public Overrides ReadOnly Property Encoding As Encoding
                Get
                    Return New UTF8Encoding(False)
                End Get
            End Property
        End Class

    End Module

End Namespace
