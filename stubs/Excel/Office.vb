' Stand-in for Excel's Office types: only the enum values that the parts use, with the numbers
' that Office documents. It draws nothing.
Namespace Microsoft.Office.Core
    Public Enum MsoTriState
        msoTrue = -1
        msoFalse = 0
    End Enum
    Public Enum MsoAutoShapeType
        msoShapeRectangle = 1
        msoShapeOval = 9
    End Enum
    Public Enum MsoTextOrientation
        msoTextOrientationHorizontal = 1
        msoTextOrientationUpward = 2
    End Enum
    Public Enum MsoLineStyle
        msoLineSingle = 1
    End Enum
    Public Enum MsoLineDashStyle
        msoLineSolid = 1
        msoLineDash = 4
    End Enum
    Public Enum MsoArrowheadLength
        msoArrowheadLengthMedium = 2
        msoArrowheadLong = 3
    End Enum
    Public Enum MsoArrowheadWidth
        msoArrowheadNarrow = 1
        msoArrowheadWidthMedium = 2
    End Enum
    Public Enum MsoArrowheadStyle
        msoArrowheadNone = 1
        msoArrowheadTriangle = 2
    End Enum
    Public Enum MsoEditingType
        msoEditingAuto = 0
    End Enum
    Public Enum MsoSegmentType
        msoSegmentLine = 0
    End Enum
    Public Enum MsoAutoSize
        msoAutoSizeShapeToFitText = 1
    End Enum
End Namespace
