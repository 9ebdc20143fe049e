' Stand-in for the GdPicture imaging SDK: the enumerations the callers use (status, TIFF compression,
' black-and-white reduction and the viewer's display settings). Only the values the callers name or set.
Namespace GdPicture

    Public Enum GdPictureStatus
        OK = 0
        GenericError = 1
        FileNotFound = 2
    End Enum

    Public Enum TiffCompression
        TiffCompressionNONE = 0
        TiffCompressionCCITT4 = 4
    End Enum

    Public Enum PdfEncryption
        PdfEncryption128BitAES = 3
    End Enum

    <Flags()>
    Public Enum PdfRight
        PdfRightAll = 3900
    End Enum

    Public Enum BitonalReduction
        Thresholding = 0
        FloydSteinbergDithering = 1
        Stucki = 2
    End Enum

    Public Enum ViewerZoomMode
        ZoomMode100 = 1
        ZoomModeFitToViewer = 2
        ZoomModeWidthViewer = 3
    End Enum

    Public Enum ViewerMouseMode
        MouseModePan = 1
        MouseModeAreaZooming = 2
    End Enum

    Public Enum MouseButton
        MouseButtonLeft = 1
    End Enum

    Public Enum ViewerMouseWheelMode
        MouseWheelModeZoom = 0
        MouseWheelModeDisabled = 1
    End Enum

    Public Enum ViewerDocumentAlignment
        DocumentAlignmentTopCenter = 1
        DocumentAlignmentMiddleCenter = 2
    End Enum

    Public Enum ViewerDocumentPosition
        DocumentPositionTopCenter = 1
        DocumentPositionMiddleCenter = 2
    End Enum

    Public Enum DisplayQuality
        DisplayQualityBicubic = 3
        DisplayQualityHighQualityBicubic = 4
    End Enum

End Namespace
