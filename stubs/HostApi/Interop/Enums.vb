' Part of the host stand-in (the host's COM API), written from the project's calls: the enumerations the
' project names. Where a caller passes a plain number instead of a name (AddHatch's pattern type, the
' insert units, a layer colour or line weight), the value is the one the drawing model keeps.

Namespace Autodesk.AutoCAD.Interop.Common

    ''' <summary>A text's alignment: its horizontal and vertical mode in one value.</summary>
    Public Enum AcAlignment
        acAlignmentLeft = 0
        acAlignmentCenter = 1
        acAlignmentRight = 2
        acAlignmentAligned = 3
        acAlignmentMiddle = 4
        acAlignmentFit = 5
        acAlignmentTopLeft = 6
        acAlignmentTopCenter = 7
        acAlignmentTopRight = 8
        acAlignmentMiddleLeft = 9
        acAlignmentMiddleCenter = 10
        acAlignmentMiddleRight = 11
        acAlignmentBottomLeft = 12
        acAlignmentBottomCenter = 13
        acAlignmentBottomRight = 14
    End Enum

    ''' <summary>How AcadSelectionSet.Select chooses: inside a window, touching a window, or everything.</summary>
    Public Enum AcSelect
        acSelectionSetWindow = 0
        acSelectionSetCrossing = 1
        acSelectionSetAll = 5
    End Enum

    ''' <summary>The coordinate systems Utility.TranslateCoordinates converts between.</summary>
    Public Enum AcCoordinateSystem
        acWorld = 0
        acUCS = 1
        acDisplayDCS = 2
        acPaperSpaceDCS = 3
    End Enum

    ''' <summary>A colour index (1 to 255 are palette colours); 0 is ByBlock and 256 ByLayer.</summary>
    Public Enum AcColor
        acByBlock = 0
        acRed = 1
        acYellow = 2
        acGreen = 3
        acCyan = 4
        acBlue = 5
        acMagenta = 6
        acWhite = 7
        acByLayer = 256
    End Enum

    ''' <summary>A line weight in hundredths of a millimetre, or one of the three special values.</summary>
    Public Enum AcLineWeight
        acLnWtByLwDefault = -3
        acLnWtByBlock = -2
        acLnWtByLayer = -1
    End Enum

    ''' <summary>The units a block is drawn in (the numbers the project's code writes: 0 unitless, 4 millimetres …).</summary>
    Public Enum AcInsertUnits
        acInsertUnitsUnitless = 0
        acInsertUnitsInches = 1
        acInsertUnitsFeet = 2
        acInsertUnitsMiles = 3
        acInsertUnitsMillimeters = 4
        acInsertUnitsCentimeters = 5
        acInsertUnitsMeters = 6
        acInsertUnitsKilometers = 7
    End Enum

    ''' <summary>Where a hatch pattern comes from (AddHatch is called with 1 for the predefined SOLID).</summary>
    Public Enum AcPatternType
        acHatchPatternTypeUserDefined = 0
        acHatchPatternTypePreDefined = 1
        acHatchPatternTypeCustomDefined = 2
    End Enum

End Namespace
