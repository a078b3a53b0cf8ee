Namespace Enums

    ''' <summary>What a person's photo is used for.</summary>
    Public Enum ImageType
        Normal = 0
    End Enum

    ''' <summary>The file type of an image; the names are the file extensions (as the SDK's own enum).</summary>
    Public Enum ImageExtension
        jpg
        jpeg
        jpe
        bmp
        gif
        ico
        png
        tif
        tiff
        hdp
        jxr
        wdp
    End Enum

    Public Enum VisitStatus
        Expected = 0
        DelayedArrival = 1
        Arrived = 2
        Departed = 3
        Cancelled = 4
    End Enum

End Namespace
