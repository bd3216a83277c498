' Stand-in for WPF's TiffBitmapDecoder (PresentationCore), written for this project.
Imports System.Collections.ObjectModel
Imports System.Drawing
Imports System.Drawing.Imaging
Imports System.IO

Namespace System.Windows.Media.Imaging

    ''' <summary>One page (frame) of a decoded TIFF.</summary>
    Public NotInheritable Class BitmapFrame
        Friend Sub New()
        End Sub
    End Class

    ''' <summary>
    ''' Decodes a TIFF stream and exposes its pages as Frames. The page count is read when the
    ''' decoder is created (through System.Drawing/GDI+). A stream that does not start with a TIFF
    ''' header ("II*\0" or "MM\0*"), or whose image data GDI+ cannot read, throws
    ''' System.IO.FileFormatException, as WPF does for an unrecognised or corrupt image.
    ''' The stream is read, not closed.
    ''' </summary>
    Public NotInheritable Class TiffBitmapDecoder

        Public Sub New(bitmapStream As Stream, createOptions As BitmapCreateOptions, cacheOption As BitmapCacheOption)
            If bitmapStream Is Nothing Then Throw New ArgumentNullException(NameOf(bitmapStream))

            ' Work on a seekable copy so the header check and GDI+ both read from the start.
            Dim data As Stream = bitmapStream
            Dim ownsCopy As Boolean = False
            If Not bitmapStream.CanSeek Then
                Dim copy As New MemoryStream()
                bitmapStream.CopyTo(copy)
                data = copy
                ownsCopy = True
            End If

            Try
                data.Position = 0
                If Not _HasTiffHeader(data) Then
                    Throw New FileFormatException("The image format is unrecognized: the stream is not a TIFF.")
                End If
                data.Position = 0

                Dim pageCount As Integer
                Try
                    Using picture As Image = Image.FromStream(data, False, True)
                        If Not picture.RawFormat.Equals(ImageFormat.Tiff) Then
                            Throw New FileFormatException("The image format is unrecognized: the stream is not a TIFF.")
                        End If
                        pageCount = picture.GetFrameCount(FrameDimension.Page)
                    End Using
                Catch ex As FileFormatException
                    Throw
                Catch ex As Exception When TypeOf ex Is ArgumentException OrElse TypeOf ex Is OutOfMemoryException OrElse TypeOf ex Is Global.System.Runtime.InteropServices.ExternalException
                    Throw New FileFormatException("The TIFF image data could not be decoded.", ex)
                End Try

                If pageCount < 1 Then Throw New FileFormatException("The TIFF has no pages.")

                Dim pages As New List(Of BitmapFrame)(pageCount)
                For i As Integer = 1 To pageCount
                    pages.Add(New BitmapFrame())
                Next
                Me.Frames = New ReadOnlyCollection(Of BitmapFrame)(pages)
            Finally
                If ownsCopy Then data.Dispose()
            End Try
        End Sub

        ''' <summary>The pages of the TIFF, first page first.</summary>
        Public ReadOnly Property Frames As ReadOnlyCollection(Of BitmapFrame)

        Private Shared Function _HasTiffHeader(data As Stream) As Boolean
            Dim header(3) As Byte
            Dim read As Integer = 0
            While read < 4
                Dim n = data.Read(header, read, 4 - read)
                If n <= 0 Then Exit While
                read += n
            End While
            If read < 4 Then Return False

            Dim littleEndian = header(0) = &H49 AndAlso header(1) = &H49 AndAlso header(2) = 42 AndAlso header(3) = 0
            Dim bigEndian = header(0) = &H4D AndAlso header(1) = &H4D AndAlso header(2) = 0 AndAlso header(3) = 42
            Return littleEndian OrElse bigEndian
        End Function

    End Class

End Namespace
