' Stand-in for WPF's TiffBitmapDecoder (PresentationCore), written for this project.
Namespace System.Windows.Media.Imaging

    ''' <summary>How a decoded bitmap is created.</summary>
    <Flags>
    Public Enum BitmapCreateOptions
        None = 0
        ''' <summary>Keep the pixel format stored in the file.</summary>
        PreservePixelFormat = 1
    End Enum

    ''' <summary>When the decoder reads the image data.</summary>
    Public Enum BitmapCacheOption
        ''' <summary>The decoder's default caching.</summary>
        [Default] = 0
    End Enum

End Namespace
