' Stand-in for Excel's object model (no Excel here): the enumerations the add-in uses, with Excel's values.
Public Enum XlCalculation
    xlCalculationAutomatic = -4105
    xlCalculationManual = -4135
    xlCalculationSemiautomatic = 2
End Enum
Public Enum XlReferenceStyle
    xlA1 = 1
    xlR1C1 = -4150
End Enum
Public Enum XlSortOrder
    xlAscending = 1
    xlDescending = 2
End Enum
Public Enum XlSortMethod
    xlPinYin = 1
    xlStroke = 2
End Enum
''' <summary>
''' Excel's XlCellType also has members this stub leaves out, such as xlCellTypeVisible (12) and
''' xlCellTypeComments (-4144).
''' </summary>
Public Enum XlCellType
    xlCellTypeConstants = 2
    xlCellTypeFormulas = -4123
    xlCellTypeBlanks = 4
    xlCellTypeLastCell = 11
End Enum
Public Enum XlCutCopyMode
    xlCopy = 1
    xlCut = 2
End Enum
Public Enum XlSheetVisibility
    xlSheetVisible = -1
    xlSheetHidden = 0
    xlSheetVeryHidden = 2
End Enum
Public Enum XlDirection
    xlUp = -4162
    xlDown = -4121
    xlToLeft = -4159
    xlToRight = -4161
End Enum
Public Enum XlInsertShiftDirection
    xlShiftDown = -4121
    xlShiftToRight = -4161
End Enum
Public Enum XlDeleteShiftDirection
    xlShiftUp = -4162
    xlShiftToLeft = -4159
End Enum
Public Enum XlFileFormat
    xlCSV = 6
    xlExcel = 16
    xlExcel9795 = 43
    xlXMLSpreadsheet = 46
    xlOpenXMLWorkbook = 51
    xlExcel8 = 56
    xlWorkbookNormal = -4143
End Enum
