''' <summary>
''' Keeps a template sheet's settings as 131 text slots in memory, persisted in the comment on cell
''' A1 of the active Excel sheet. ReRead parses that comment's headerpath, linepath and settings
''' sections into the slots, and Save writes them back in the same tagged layout beneath a marker
''' line (A1Tag) and a notice. GetSettingA1 loads lazily: an empty slot 1 counts as not loaded, so
''' it rereads the sheet and, if that finds nothing, applies one of three preset tables chosen by
''' SetDefaults. SetSettingA1 encodes each value as text ("T"/"F" for booleans, "@" in place of
''' commas when asked), and GetSettingA1 reverses that encoding. ClearCache forces the next read to
''' go back to the sheet.
''' </summary>
Public Class zA1SheetSettings

    ''' <summary>
    ''' Header path read from the A1 comment and upper-cased by ReRead; Save(HeaderPath, LinePath)
    ''' overwrites it with the argument as passed, and Save() writes back whatever it currently
    ''' holds.
    ''' </summary>
    Public HeaderCursorPath As String = ""
    ''' <summary>
    ''' Line path, kept the same way as HeaderCursorPath but from the linepath section of the A1
    ''' comment.
    ''' </summary>
    Public LineCursorPath As String = ""
    ''' <summary>
    ''' Marker text that Save writes as the first line of the A1 comment; ReRead fills it from the
    ''' comment and SetA1Tag sets it directly. GetTemplateTypeInCellA1 blanks it first, so a sheet
    ''' without an A1 comment yields an empty string.
    ''' </summary>
    Private A1Tag As String

    ''' <summary>
    ''' Chooses how SetSettingA1 turns a value into slot text and how GetSettingA1 turns it back.
    ''' The type itself is not stored, so a slot must be read with the type it was written with; a
    ''' boolean slot holds "T" or "F", and reading it as a number gives whatever
    ''' ConvertStringToDouble makes of that text.
    ''' </summary>
    Public Enum a1DataTypes
        a1boolean
        a1String
        a1Double
        a1Long
    End Enum

    ' Setting ids some importers name rather than number (the same ids the other importers use).
    Public Const SummaryDisplay_confirm As Long = 14
    ''' <summary>
    ''' Slot indices for HeaderSettings, passed as ID to GetSettingA1 and SetSettingA1;
    ''' DisplayHelpBeforePosting is slot 14, the same slot as SummaryDisplay_confirm. All three
    ''' presets set slot 14 True and slot 60 False.
    ''' </summary>
    Public Enum SettingAction
        DisplayHelpBeforePosting = 14
        EnableCreateValidNomCostCentreDepartmentCombinations = 60
    End Enum
    ''' <summary>
    ''' More slot indices; all three presets store False in slots 56 and 57.
    ''' </summary>
    Public Enum a1Cell
        ignoreInsufficientFreeStockException = 56
        ignoreStockLevelBelowZeroException = 57
    End Enum

    ''' <summary>
    ''' 131 slots, indices 0 to 130, each holding one setting as text; an index outside that range
    ''' throws IndexOutOfRangeException in the getter and setter. Slot 1 doubles as the loaded
    ''' marker: while it is empty (or still Nothing, which VB compares equal to "") GetSettingA1 and
    ''' Save treat the settings as not loaded. The presets never set slot 0, but it is still written
    ''' and read.
    ''' </summary>
    Private HeaderSettings(130) As String

    ''' <summary>
    ''' Preset table for application id "0", writing slots 1 to 130 in order. It differs from
    ''' Sage50Settings only in slots 9 and 15, both False here. It differs from Sage200Settings in
    ''' slots 5, 6, 15 and 54, which are True, True, False and False here against False, False, True
    ''' and True there. Nothing reaches the sheet until Save runs.
    ''' </summary>
    Public Sub XeroSettings()
        'these settings are tuned for when using xero
        SetSettingA1(1, False, a1DataTypes.a1boolean)
        SetSettingA1(2, False, a1DataTypes.a1boolean)
        SetSettingA1(3, False, a1DataTypes.a1boolean)
        SetSettingA1(4, False, a1DataTypes.a1boolean)
        SetSettingA1(5, True, a1DataTypes.a1boolean)
        SetSettingA1(6, True, a1DataTypes.a1boolean)
        SetSettingA1(7, False, a1DataTypes.a1boolean)
        SetSettingA1(8, False, a1DataTypes.a1boolean)
        SetSettingA1(9, False, a1DataTypes.a1boolean)              'Xero consolidates at the transaction level
        SetSettingA1(10, True, a1DataTypes.a1boolean)
        SetSettingA1(11, True, a1DataTypes.a1boolean)
        SetSettingA1(12, False, a1DataTypes.a1boolean)
        SetSettingA1(13, True, a1DataTypes.a1boolean)
        SetSettingA1(14, True, a1DataTypes.a1boolean)
        SetSettingA1(15, False, a1DataTypes.a1boolean)
        SetSettingA1(16, True, a1DataTypes.a1boolean)
        SetSettingA1(17, True, a1DataTypes.a1boolean)
        SetSettingA1(18, True, a1DataTypes.a1boolean)
        SetSettingA1(19, True, a1DataTypes.a1boolean)
        SetSettingA1(20, True, a1DataTypes.a1boolean)
        SetSettingA1(21, True, a1DataTypes.a1boolean)
        SetSettingA1(22, False, a1DataTypes.a1boolean)
        SetSettingA1(23, False, a1DataTypes.a1boolean)
        SetSettingA1(24, False, a1DataTypes.a1boolean)
        SetSettingA1(25, False, a1DataTypes.a1boolean)
        SetSettingA1(26, False, a1DataTypes.a1boolean)
        SetSettingA1(27, False, a1DataTypes.a1boolean)
        SetSettingA1(28, False, a1DataTypes.a1boolean)
        SetSettingA1(29, True, a1DataTypes.a1boolean)
        SetSettingA1(30, False, a1DataTypes.a1boolean)
        SetSettingA1(31, True, a1DataTypes.a1boolean)
        SetSettingA1(32, True, a1DataTypes.a1boolean)
        SetSettingA1(33, True, a1DataTypes.a1boolean)
        SetSettingA1(34, True, a1DataTypes.a1boolean)
        SetSettingA1(35, False, a1DataTypes.a1boolean)
        SetSettingA1(36, True, a1DataTypes.a1boolean)
        ' Slot 37 is the only a1Long slot in the presets; SetSettingA1 stores 0 as the text "0".
        SetSettingA1(37, 0, a1DataTypes.a1Long)
        SetSettingA1(38, True, a1DataTypes.a1boolean)
        SetSettingA1(39, False, a1DataTypes.a1boolean)
        SetSettingA1(40, True, a1DataTypes.a1boolean)
        SetSettingA1(41, "", a1DataTypes.a1String)
        SetSettingA1(42, "", a1DataTypes.a1String)
        ' Slot 43 holds "*.csv", which has no comma, so it survives the comma-joined settings list
        ' unchanged. Slots 46, 47 and 49 likewise hold words rather than T/F and are stored
        ' without the comma swap.
        SetSettingA1(43, "*.csv", a1DataTypes.a1String)
        SetSettingA1(44, "", a1DataTypes.a1String)
        SetSettingA1(45, "", a1DataTypes.a1String)
        SetSettingA1(46, "Comma", a1DataTypes.a1String)
        SetSettingA1(47, "Lf", a1DataTypes.a1String)
        SetSettingA1(48, True, a1DataTypes.a1boolean)
        SetSettingA1(49, "None", a1DataTypes.a1String)
        SetSettingA1(50, "", a1DataTypes.a1String)
        SetSettingA1(51, True, a1DataTypes.a1boolean)            'so the following are now used for templates that are linked into the accounts
        SetSettingA1(52, "", a1DataTypes.a1String)
        SetSettingA1(53, "", a1DataTypes.a1String)
        SetSettingA1(54, False, a1DataTypes.a1boolean)
        SetSettingA1(55, False, a1DataTypes.a1boolean)
        SetSettingA1(56, False, a1DataTypes.a1boolean)
        SetSettingA1(57, False, a1DataTypes.a1boolean)
        SetSettingA1(58, False, a1DataTypes.a1boolean)
        SetSettingA1(59, False, a1DataTypes.a1boolean)
        SetSettingA1(60, False, a1DataTypes.a1boolean)
        SetSettingA1(61, False, a1DataTypes.a1boolean)
        SetSettingA1(62, False, a1DataTypes.a1boolean)
        SetSettingA1(63, "", a1DataTypes.a1String)
        SetSettingA1(64, "", a1DataTypes.a1String)
        SetSettingA1(65, "", a1DataTypes.a1String)
        SetSettingA1(66, "", a1DataTypes.a1String)
        SetSettingA1(67, "", a1DataTypes.a1String)
        SetSettingA1(68, "", a1DataTypes.a1String)
        SetSettingA1(69, "", a1DataTypes.a1String)
        SetSettingA1(70, "", a1DataTypes.a1String)
        SetSettingA1(71, False, a1DataTypes.a1boolean)
        SetSettingA1(72, False, a1DataTypes.a1boolean)
        SetSettingA1(73, False, a1DataTypes.a1boolean)
        SetSettingA1(74, False, a1DataTypes.a1boolean)
        SetSettingA1(75, False, a1DataTypes.a1boolean)
        SetSettingA1(76, False, a1DataTypes.a1boolean)
        SetSettingA1(77, False, a1DataTypes.a1boolean)
        SetSettingA1(78, False, a1DataTypes.a1boolean)
        SetSettingA1(79, False, a1DataTypes.a1boolean)
        SetSettingA1(80, False, a1DataTypes.a1boolean)
        SetSettingA1(81, False, a1DataTypes.a1boolean)
        SetSettingA1(82, False, a1DataTypes.a1boolean)
        SetSettingA1(83, False, a1DataTypes.a1boolean)
        SetSettingA1(84, False, a1DataTypes.a1boolean)
        SetSettingA1(85, False, a1DataTypes.a1boolean)
        SetSettingA1(86, False, a1DataTypes.a1boolean)
        SetSettingA1(87, False, a1DataTypes.a1boolean)
        SetSettingA1(88, False, a1DataTypes.a1boolean)
        SetSettingA1(89, False, a1DataTypes.a1boolean)
        SetSettingA1(90, False, a1DataTypes.a1boolean)
        SetSettingA1(91, True, a1DataTypes.a1boolean)
        SetSettingA1(92, True, a1DataTypes.a1boolean)
        SetSettingA1(93, True, a1DataTypes.a1boolean)
        SetSettingA1(94, True, a1DataTypes.a1boolean)
        SetSettingA1(95, True, a1DataTypes.a1boolean)
        SetSettingA1(96, True, a1DataTypes.a1boolean)
        SetSettingA1(97, True, a1DataTypes.a1boolean)
        SetSettingA1(98, True, a1DataTypes.a1boolean)
        SetSettingA1(99, True, a1DataTypes.a1boolean)
        SetSettingA1(100, True, a1DataTypes.a1boolean)
        SetSettingA1(101, True, a1DataTypes.a1boolean)
        SetSettingA1(102, True, a1DataTypes.a1boolean)
        SetSettingA1(103, True, a1DataTypes.a1boolean)
        SetSettingA1(104, True, a1DataTypes.a1boolean)
        SetSettingA1(105, True, a1DataTypes.a1boolean)
        SetSettingA1(106, True, a1DataTypes.a1boolean)
        SetSettingA1(107, True, a1DataTypes.a1boolean)
        SetSettingA1(108, True, a1DataTypes.a1boolean)
        SetSettingA1(109, True, a1DataTypes.a1boolean)
        SetSettingA1(110, True, a1DataTypes.a1boolean)
        SetSettingA1(111, True, a1DataTypes.a1boolean)
        SetSettingA1(112, True, a1DataTypes.a1boolean)
        SetSettingA1(113, True, a1DataTypes.a1boolean)
        SetSettingA1(114, True, a1DataTypes.a1boolean)
        SetSettingA1(115, True, a1DataTypes.a1boolean)
        SetSettingA1(116, True, a1DataTypes.a1boolean)
        SetSettingA1(117, True, a1DataTypes.a1boolean)
        SetSettingA1(118, True, a1DataTypes.a1boolean)
        SetSettingA1(119, True, a1DataTypes.a1boolean)
        SetSettingA1(120, True, a1DataTypes.a1boolean)
        SetSettingA1(121, True, a1DataTypes.a1boolean)
        SetSettingA1(122, True, a1DataTypes.a1boolean)
        SetSettingA1(123, True, a1DataTypes.a1boolean)
        SetSettingA1(124, True, a1DataTypes.a1boolean)
        SetSettingA1(125, True, a1DataTypes.a1boolean)
        SetSettingA1(126, True, a1DataTypes.a1boolean)
        SetSettingA1(127, True, a1DataTypes.a1boolean)
        SetSettingA1(128, True, a1DataTypes.a1boolean)
        SetSettingA1(129, True, a1DataTypes.a1boolean)
        SetSettingA1(130, False, a1DataTypes.a1boolean)
    End Sub

    ''' <summary>
    ''' Preset for application id "50": the same as XeroSettings except slots 9 and 15, which are
    ''' True here.
    ''' </summary>
    Public Sub Sage50Settings()
        'these settings are tuned for when using sage50
        SetSettingA1(1, False, a1DataTypes.a1boolean)
        SetSettingA1(2, False, a1DataTypes.a1boolean)
        SetSettingA1(3, False, a1DataTypes.a1boolean)
        SetSettingA1(4, False, a1DataTypes.a1boolean)
        SetSettingA1(5, True, a1DataTypes.a1boolean)
        SetSettingA1(6, True, a1DataTypes.a1boolean)
        SetSettingA1(7, False, a1DataTypes.a1boolean)
        SetSettingA1(8, False, a1DataTypes.a1boolean)
        SetSettingA1(9, True, a1DataTypes.a1boolean)               'Sage50 does NOT consolidate at the trans level
        SetSettingA1(10, True, a1DataTypes.a1boolean)
        SetSettingA1(11, True, a1DataTypes.a1boolean)
        SetSettingA1(12, False, a1DataTypes.a1boolean)
        SetSettingA1(13, True, a1DataTypes.a1boolean)
        SetSettingA1(14, True, a1DataTypes.a1boolean)
        SetSettingA1(15, True, a1DataTypes.a1boolean)
        SetSettingA1(16, True, a1DataTypes.a1boolean)
        SetSettingA1(17, True, a1DataTypes.a1boolean)
        SetSettingA1(18, True, a1DataTypes.a1boolean)
        SetSettingA1(19, True, a1DataTypes.a1boolean)
        SetSettingA1(20, True, a1DataTypes.a1boolean)
        SetSettingA1(21, True, a1DataTypes.a1boolean)
        SetSettingA1(22, False, a1DataTypes.a1boolean)
        SetSettingA1(23, False, a1DataTypes.a1boolean)
        SetSettingA1(24, False, a1DataTypes.a1boolean)
        SetSettingA1(25, False, a1DataTypes.a1boolean)
        SetSettingA1(26, False, a1DataTypes.a1boolean)
        SetSettingA1(27, False, a1DataTypes.a1boolean)
        SetSettingA1(28, False, a1DataTypes.a1boolean)
        SetSettingA1(29, True, a1DataTypes.a1boolean)
        SetSettingA1(30, False, a1DataTypes.a1boolean)
        SetSettingA1(31, True, a1DataTypes.a1boolean)
        SetSettingA1(32, True, a1DataTypes.a1boolean)
        SetSettingA1(33, True, a1DataTypes.a1boolean)
        SetSettingA1(34, True, a1DataTypes.a1boolean)
        SetSettingA1(35, False, a1DataTypes.a1boolean)
        SetSettingA1(36, True, a1DataTypes.a1boolean)
        SetSettingA1(37, 0, a1DataTypes.a1Long)
        SetSettingA1(38, True, a1DataTypes.a1boolean)
        SetSettingA1(39, False, a1DataTypes.a1boolean)
        SetSettingA1(40, True, a1DataTypes.a1boolean)
        SetSettingA1(41, "", a1DataTypes.a1String)
        SetSettingA1(42, "", a1DataTypes.a1String)
        SetSettingA1(43, "*.csv", a1DataTypes.a1String)
        SetSettingA1(44, "", a1DataTypes.a1String)
        SetSettingA1(45, "", a1DataTypes.a1String)
        SetSettingA1(46, "Comma", a1DataTypes.a1String)
        SetSettingA1(47, "Lf", a1DataTypes.a1String)
        SetSettingA1(48, True, a1DataTypes.a1boolean)
        SetSettingA1(49, "None", a1DataTypes.a1String)
        SetSettingA1(50, "", a1DataTypes.a1String)
        SetSettingA1(51, True, a1DataTypes.a1boolean)            'so the following are now used for templates that are linked into the accounts
        SetSettingA1(52, "", a1DataTypes.a1String)
        SetSettingA1(53, "", a1DataTypes.a1String)
        SetSettingA1(54, False, a1DataTypes.a1boolean)
        SetSettingA1(55, False, a1DataTypes.a1boolean)
        SetSettingA1(56, False, a1DataTypes.a1boolean)
        SetSettingA1(57, False, a1DataTypes.a1boolean)
        SetSettingA1(58, False, a1DataTypes.a1boolean)
        SetSettingA1(59, False, a1DataTypes.a1boolean)
        SetSettingA1(60, False, a1DataTypes.a1boolean)
        SetSettingA1(61, False, a1DataTypes.a1boolean)
        SetSettingA1(62, False, a1DataTypes.a1boolean)
        SetSettingA1(63, "", a1DataTypes.a1String)
        SetSettingA1(64, "", a1DataTypes.a1String)
        SetSettingA1(65, "", a1DataTypes.a1String)
        SetSettingA1(66, "", a1DataTypes.a1String)
        SetSettingA1(67, "", a1DataTypes.a1String)
        SetSettingA1(68, "", a1DataTypes.a1String)
        SetSettingA1(69, "", a1DataTypes.a1String)
        SetSettingA1(70, "", a1DataTypes.a1String)
        SetSettingA1(71, False, a1DataTypes.a1boolean)
        SetSettingA1(72, False, a1DataTypes.a1boolean)
        SetSettingA1(73, False, a1DataTypes.a1boolean)
        SetSettingA1(74, False, a1DataTypes.a1boolean)
        SetSettingA1(75, False, a1DataTypes.a1boolean)
        SetSettingA1(76, False, a1DataTypes.a1boolean)
        SetSettingA1(77, False, a1DataTypes.a1boolean)
        SetSettingA1(78, False, a1DataTypes.a1boolean)
        SetSettingA1(79, False, a1DataTypes.a1boolean)
        SetSettingA1(80, False, a1DataTypes.a1boolean)
        SetSettingA1(81, False, a1DataTypes.a1boolean)
        SetSettingA1(82, False, a1DataTypes.a1boolean)
        SetSettingA1(83, False, a1DataTypes.a1boolean)
        SetSettingA1(84, False, a1DataTypes.a1boolean)
        SetSettingA1(85, False, a1DataTypes.a1boolean)
        SetSettingA1(86, False, a1DataTypes.a1boolean)
        SetSettingA1(87, False, a1DataTypes.a1boolean)
        SetSettingA1(88, False, a1DataTypes.a1boolean)
        SetSettingA1(89, False, a1DataTypes.a1boolean)
        SetSettingA1(90, False, a1DataTypes.a1boolean)
        SetSettingA1(91, True, a1DataTypes.a1boolean)
        SetSettingA1(92, True, a1DataTypes.a1boolean)
        SetSettingA1(93, True, a1DataTypes.a1boolean)
        SetSettingA1(94, True, a1DataTypes.a1boolean)
        SetSettingA1(95, True, a1DataTypes.a1boolean)
        SetSettingA1(96, True, a1DataTypes.a1boolean)
        SetSettingA1(97, True, a1DataTypes.a1boolean)
        SetSettingA1(98, True, a1DataTypes.a1boolean)
        SetSettingA1(99, True, a1DataTypes.a1boolean)
        SetSettingA1(100, True, a1DataTypes.a1boolean)
        SetSettingA1(101, True, a1DataTypes.a1boolean)
        SetSettingA1(102, True, a1DataTypes.a1boolean)
        SetSettingA1(103, True, a1DataTypes.a1boolean)
        SetSettingA1(104, True, a1DataTypes.a1boolean)
        SetSettingA1(105, True, a1DataTypes.a1boolean)
        SetSettingA1(106, True, a1DataTypes.a1boolean)
        SetSettingA1(107, True, a1DataTypes.a1boolean)
        SetSettingA1(108, True, a1DataTypes.a1boolean)
        SetSettingA1(109, True, a1DataTypes.a1boolean)
        SetSettingA1(110, True, a1DataTypes.a1boolean)
        SetSettingA1(111, True, a1DataTypes.a1boolean)
        SetSettingA1(112, True, a1DataTypes.a1boolean)
        SetSettingA1(113, True, a1DataTypes.a1boolean)
        SetSettingA1(114, True, a1DataTypes.a1boolean)
        SetSettingA1(115, True, a1DataTypes.a1boolean)
        SetSettingA1(116, True, a1DataTypes.a1boolean)
        SetSettingA1(117, True, a1DataTypes.a1boolean)
        SetSettingA1(118, True, a1DataTypes.a1boolean)
        SetSettingA1(119, True, a1DataTypes.a1boolean)
        SetSettingA1(120, True, a1DataTypes.a1boolean)
        SetSettingA1(121, True, a1DataTypes.a1boolean)
        SetSettingA1(122, True, a1DataTypes.a1boolean)
        SetSettingA1(123, True, a1DataTypes.a1boolean)
        SetSettingA1(124, True, a1DataTypes.a1boolean)
        SetSettingA1(125, True, a1DataTypes.a1boolean)
        SetSettingA1(126, True, a1DataTypes.a1boolean)
        SetSettingA1(127, True, a1DataTypes.a1boolean)
        SetSettingA1(128, True, a1DataTypes.a1boolean)
        SetSettingA1(129, True, a1DataTypes.a1boolean)
        SetSettingA1(130, False, a1DataTypes.a1boolean)
    End Sub

    ''' <summary>
    ''' Preset for application id "200": compared with Sage50Settings, slots 5, 6 and 9 are False
    ''' and slot 54 is True; all other slots match.
    ''' </summary>
    Public Sub Sage200Settings()

        SetSettingA1(1, False, a1DataTypes.a1boolean)
        SetSettingA1(2, False, a1DataTypes.a1boolean)
        SetSettingA1(3, False, a1DataTypes.a1boolean)
        SetSettingA1(4, False, a1DataTypes.a1boolean)
        SetSettingA1(5, False, a1DataTypes.a1boolean)
        SetSettingA1(6, False, a1DataTypes.a1boolean)
        SetSettingA1(7, False, a1DataTypes.a1boolean)
        SetSettingA1(8, False, a1DataTypes.a1boolean)
        SetSettingA1(9, False, a1DataTypes.a1boolean)
        SetSettingA1(10, True, a1DataTypes.a1boolean)
        SetSettingA1(11, True, a1DataTypes.a1boolean)
        SetSettingA1(12, False, a1DataTypes.a1boolean)
        SetSettingA1(13, True, a1DataTypes.a1boolean)
        SetSettingA1(14, True, a1DataTypes.a1boolean)
        SetSettingA1(15, True, a1DataTypes.a1boolean)
        SetSettingA1(16, True, a1DataTypes.a1boolean)
        SetSettingA1(17, True, a1DataTypes.a1boolean)
        SetSettingA1(18, True, a1DataTypes.a1boolean)
        SetSettingA1(19, True, a1DataTypes.a1boolean)
        SetSettingA1(20, True, a1DataTypes.a1boolean)
        SetSettingA1(21, True, a1DataTypes.a1boolean)
        SetSettingA1(22, False, a1DataTypes.a1boolean)
        SetSettingA1(23, False, a1DataTypes.a1boolean)
        SetSettingA1(24, False, a1DataTypes.a1boolean)
        SetSettingA1(25, False, a1DataTypes.a1boolean)
        SetSettingA1(26, False, a1DataTypes.a1boolean)
        SetSettingA1(27, False, a1DataTypes.a1boolean)
        SetSettingA1(28, False, a1DataTypes.a1boolean)
        SetSettingA1(29, True, a1DataTypes.a1boolean)
        SetSettingA1(30, False, a1DataTypes.a1boolean)
        SetSettingA1(31, True, a1DataTypes.a1boolean)
        SetSettingA1(32, True, a1DataTypes.a1boolean)
        SetSettingA1(33, True, a1DataTypes.a1boolean)
        SetSettingA1(34, True, a1DataTypes.a1boolean)
        SetSettingA1(35, False, a1DataTypes.a1boolean)
        SetSettingA1(36, True, a1DataTypes.a1boolean)
        SetSettingA1(37, 0, a1DataTypes.a1Long)
        SetSettingA1(38, True, a1DataTypes.a1boolean)
        SetSettingA1(39, False, a1DataTypes.a1boolean)
        SetSettingA1(40, True, a1DataTypes.a1boolean)
        SetSettingA1(41, "", a1DataTypes.a1String)
        SetSettingA1(42, "", a1DataTypes.a1String)
        SetSettingA1(43, "*.csv", a1DataTypes.a1String)
        SetSettingA1(44, "", a1DataTypes.a1String)
        SetSettingA1(45, "", a1DataTypes.a1String)
        SetSettingA1(46, "Comma", a1DataTypes.a1String)
        SetSettingA1(47, "Lf", a1DataTypes.a1String)
        SetSettingA1(48, True, a1DataTypes.a1boolean)
        SetSettingA1(49, "None", a1DataTypes.a1String)
        SetSettingA1(50, "", a1DataTypes.a1String)
        SetSettingA1(51, True, a1DataTypes.a1boolean)            'so the following are now used for templates that are linked into the accounts
        SetSettingA1(52, "", a1DataTypes.a1String)
        SetSettingA1(53, "", a1DataTypes.a1String)
        ' Slot 54 is True only in this preset.
        SetSettingA1(54, True, a1DataTypes.a1boolean)
        SetSettingA1(55, False, a1DataTypes.a1boolean)
        SetSettingA1(56, False, a1DataTypes.a1boolean)
        SetSettingA1(57, False, a1DataTypes.a1boolean)
        SetSettingA1(58, False, a1DataTypes.a1boolean)
        SetSettingA1(59, False, a1DataTypes.a1boolean)
        SetSettingA1(60, False, a1DataTypes.a1boolean)
        SetSettingA1(61, False, a1DataTypes.a1boolean)
        SetSettingA1(62, False, a1DataTypes.a1boolean)
        SetSettingA1(63, "", a1DataTypes.a1String)
        SetSettingA1(64, "", a1DataTypes.a1String)
        SetSettingA1(65, "", a1DataTypes.a1String)
        SetSettingA1(66, "", a1DataTypes.a1String)
        SetSettingA1(67, "", a1DataTypes.a1String)
        SetSettingA1(68, "", a1DataTypes.a1String)
        SetSettingA1(69, "", a1DataTypes.a1String)
        SetSettingA1(70, "", a1DataTypes.a1String)
        SetSettingA1(71, False, a1DataTypes.a1boolean)
        SetSettingA1(72, False, a1DataTypes.a1boolean)
        SetSettingA1(73, False, a1DataTypes.a1boolean)
        SetSettingA1(74, False, a1DataTypes.a1boolean)
        SetSettingA1(75, False, a1DataTypes.a1boolean)
        SetSettingA1(76, False, a1DataTypes.a1boolean)
        SetSettingA1(77, False, a1DataTypes.a1boolean)
        SetSettingA1(78, False, a1DataTypes.a1boolean)
        SetSettingA1(79, False, a1DataTypes.a1boolean)
        SetSettingA1(80, False, a1DataTypes.a1boolean)
        SetSettingA1(81, False, a1DataTypes.a1boolean)
        SetSettingA1(82, False, a1DataTypes.a1boolean)
        SetSettingA1(83, False, a1DataTypes.a1boolean)
        SetSettingA1(84, False, a1DataTypes.a1boolean)
        SetSettingA1(85, False, a1DataTypes.a1boolean)
        SetSettingA1(86, False, a1DataTypes.a1boolean)
        SetSettingA1(87, False, a1DataTypes.a1boolean)
        SetSettingA1(88, False, a1DataTypes.a1boolean)
        SetSettingA1(89, False, a1DataTypes.a1boolean)
        SetSettingA1(90, False, a1DataTypes.a1boolean)
        SetSettingA1(91, True, a1DataTypes.a1boolean)
        SetSettingA1(92, True, a1DataTypes.a1boolean)
        SetSettingA1(93, True, a1DataTypes.a1boolean)
        SetSettingA1(94, True, a1DataTypes.a1boolean)
        SetSettingA1(95, True, a1DataTypes.a1boolean)
        SetSettingA1(96, True, a1DataTypes.a1boolean)
        SetSettingA1(97, True, a1DataTypes.a1boolean)
        SetSettingA1(98, True, a1DataTypes.a1boolean)
        SetSettingA1(99, True, a1DataTypes.a1boolean)
        SetSettingA1(100, True, a1DataTypes.a1boolean)
        SetSettingA1(101, True, a1DataTypes.a1boolean)
        SetSettingA1(102, True, a1DataTypes.a1boolean)
        SetSettingA1(103, True, a1DataTypes.a1boolean)
        SetSettingA1(104, True, a1DataTypes.a1boolean)
        SetSettingA1(105, True, a1DataTypes.a1boolean)
        SetSettingA1(106, True, a1DataTypes.a1boolean)
        SetSettingA1(107, True, a1DataTypes.a1boolean)
        SetSettingA1(108, True, a1DataTypes.a1boolean)
        SetSettingA1(109, True, a1DataTypes.a1boolean)
        SetSettingA1(110, True, a1DataTypes.a1boolean)
        SetSettingA1(111, True, a1DataTypes.a1boolean)
        SetSettingA1(112, True, a1DataTypes.a1boolean)
        SetSettingA1(113, True, a1DataTypes.a1boolean)
        SetSettingA1(114, True, a1DataTypes.a1boolean)
        SetSettingA1(115, True, a1DataTypes.a1boolean)
        SetSettingA1(116, True, a1DataTypes.a1boolean)
        SetSettingA1(117, True, a1DataTypes.a1boolean)
        SetSettingA1(118, True, a1DataTypes.a1boolean)
        SetSettingA1(119, True, a1DataTypes.a1boolean)
        SetSettingA1(120, True, a1DataTypes.a1boolean)
        SetSettingA1(121, True, a1DataTypes.a1boolean)
        SetSettingA1(122, True, a1DataTypes.a1boolean)
        SetSettingA1(123, True, a1DataTypes.a1boolean)
        SetSettingA1(124, True, a1DataTypes.a1boolean)
        SetSettingA1(125, True, a1DataTypes.a1boolean)
        SetSettingA1(126, True, a1DataTypes.a1boolean)
        SetSettingA1(127, True, a1DataTypes.a1boolean)
        SetSettingA1(128, True, a1DataTypes.a1boolean)
        SetSettingA1(129, True, a1DataTypes.a1boolean)
        SetSettingA1(130, False, a1DataTypes.a1boolean)
    End Sub

    ''' <summary>
    ''' Fills the slots in memory from the preset matching settings.overideAccountsAppID(); it does
    ''' not write to the sheet.
    ''' </summary>
    Public Sub SetDefaults()
        'this function sets the default for all the settings.

        Dim i = settings.overideAccountsAppID()

        ' The id is compared as text: "0", "50" and "200" each pick a full preset. Any other id
        ' sets only slot 1 to "F". That marks the settings as loaded, so GetSettingA1 and Save
        ' stop retrying, while slots 0 and 2 to 130 keep whatever they held before.
        Select Case i
            Case Is = "0"
                XeroSettings()
            Case Is = "50"
                Sage50Settings()
            Case Is = "200"
                Sage200Settings()
            Case Else
                SetSettingA1(1, False, a1DataTypes.a1boolean)
        End Select

    End Sub

    ''' <summary>
    ''' Reloads A1Tag, both paths and all 131 slots from the comment on cell A1 of the active sheet;
    ''' if no usable comment is found, those fields keep their current values.
    ''' </summary>
    Public Sub ReRead()
        Dim Cursor As String = ""
        Dim Application = excelHelper.Excel
        Dim Comment As Microsoft.Office.Interop.Excel.Comment = Nothing
        ' Works on whatever sheet is active in the active Excel window at call time, not on a
        ' sheet held by this object.
        Dim Worksheet = CType(CType(excelHelper.ActiveWindow, Microsoft.Office.Interop.Excel.Window).ActiveSheet, Microsoft.Office.Interop.Excel._Worksheet)
        With Worksheet
            With .Range("A1:A1").Worksheet
                ' Only the first comment in the sheet's Comments collection is examined: the loop
                ' exits after it whether or not it is anchored at A1, and Cursor gets the text
                ' only when it is.
                For Each Comment In .Comments
                    With CType(Comment.Parent, Microsoft.Office.Interop.Excel.Range)
                        If .Row = 1 And .Column = 1 Then
                            Cursor = Comment.Text
                            ' A1Tag is taken from the start of the comment text by
                            ' Tools.Text.ExtractFirstWordCharLess32. When that result is longer
                            ' than 40 characters, the text of cell A1 itself is used instead.
                            A1Tag = Tools.Text.ExtractFirstWordCharLess32(Cursor)
                            If Len(A1Tag) > 40 Then A1Tag = excelHelper.ActiveSheetGetCellTextByRange("A1")
                            Exit For
                        Else
                            Exit For
                        End If
                    End With
                Next
            End With
        End With
        ' Comment still refers to the last comment the loop touched. Cursor already holds the text
        ' as a .NET string, so both COM references can be released before parsing starts.
        If Not IsNothing(Comment) Then
            Runtime.InteropServices.Marshal.ReleaseComObject(Comment)
        End If
        Application = Nothing
        Runtime.InteropServices.Marshal.ReleaseComObject(Worksheet)
        ' An empty Cursor means no usable A1 comment, and paths and slots are left untouched;
        ' GetSettingA1 notices this because slot 1 stays empty.
        If Cursor <> "" Then
            ' The paths are upper-cased on load, so a later Save() stores them upper-cased even if
            ' they were first saved in mixed case.
            HeaderCursorPath = UCase(Tools.Tags.HTMLGetSectionFromTag("headerpath", Cursor, "", 0))
            LineCursorPath = UCase(Tools.Tags.HTMLGetSectionFromTag("linepath", Cursor, "", 0))
            ' Values is the comma-joined list inside the settings tags as Save wrote it. For
            ' example, after XeroSettings, with slot 0 empty, it begins ",F,F,F,F,T,T,F".
            Dim Values As String = Tools.Tags.HTMLGetSectionFromTag("settings", Cursor, "", 0)
            Dim Value = ""
            Dim IDX As Int64 = 0
            ' One item is fetched before the loop and the next at the end of each pass, so each
            ' pass stores the item fetched just before it. The first item lands in slot 0 and the
            ' 131st in slot 130, matching the 131 items Save writes; the fetch after slot 130 is
            ' not used.
            Value = Tools.Text.ExtractCode(Values, True, ",")
            While (IDX <= 130)
                HeaderSettings(IDX) = Value
                Value = Tools.Text.ExtractCode(Values, True, ",")
                IDX += 1
            End While
        End If
    End Sub

    ''' <summary>
    ''' Sets the marker text that Save puts on the first line of the A1 comment; it reaches the
    ''' sheet only when Save runs.
    ''' </summary>
    Public Sub SetA1Tag(_A1Tag As String)
        A1Tag = _A1Tag
    End Sub

    ''' <summary>
    ''' Serializes slots 0 to 130 into one comment on A1, after first replacing the stored paths
    ''' with the arguments. Each slot is followed by a comma, so the list ends with a trailing
    ''' comma; ReRead reads back exactly 131 items and ignores what follows.
    ''' </summary>
    Public Sub Save(HeaderPath As String, LinePath As String)
        Dim Value As New System.Text.StringBuilder
        Dim A1 As String
        Dim IDX As Int64 = 0
        For IDX = 0 To 130
            Value.Append(HeaderSettings(IDX) & ",")
            ' An empty slot 1 means the settings were never loaded or were cleared. Defaults are
            ' then applied and Save starts again from slot 0, dropping the partly built list. Each
            ' branch of SetDefaults fills slot 1, so this restart happens at most once.
            If IDX = 1 Then
                If HeaderSettings(IDX) = "" Then
                    SetDefaults()
                    Save(HeaderPath, LinePath)
                    Exit Sub
                End If
            End If
        Next
        ' The comment is laid out as the marker line, a notice line, then "Settings:" and the
        ' tagged sections. ReRead finds the sections by tag name, so the free text does not
        ' disturb parsing, but A1Tag must come first because the tag is taken from the start of
        ' the text.
        A1 = A1Tag & vbCrLf & "REQUIRED:This CELL is very important, as it defines to PostTrans that the sheet is Transaction based template. it should not be moved, but it can be hidden."
        If templateStructControl.IsTransactionTemplate Then
            A1 = A1Tag & vbCrLf & "REQUIRED:This CELL is very important, as it defines to PostTrans that the sheet is Transaction based template. it should not be moved, but it can be hidden."
        End If

        ' The paths are stored as passed, not upper-cased, and become the values that Save()
        ' reuses.
        HeaderCursorPath = HeaderPath
        LineCursorPath = LinePath
        'If A1Tag is blank then we may have a probelm
        excelHelper.ActiveSheetSetCellCommentRef(1, 1, A1 & vbLf & "Settings:" & vbLf & "<headerpath>" & HeaderCursorPath & "</headerpath><linepath>" & LineCursorPath & "</linepath>" & "<settings>" & Value.ToString & "</settings>", True)
    End Sub

    ''' <summary>
    ''' Rewrites the A1 comment with the paths currently held, so in-memory changes made through
    ''' SetSettingA1 reach the sheet.
    ''' </summary>
    Public Sub Save()
        Save(HeaderCursorPath, LineCursorPath)
    End Sub

    ''' <summary>
    ''' Returns the marker from the active sheet's A1 comment, or "" when there is none. Because it
    ''' runs ReRead, it also reloads the paths and slots from the sheet, discarding in-memory
    ''' changes that have not been saved.
    ''' </summary>
    Public Function GetTemplateTypeInCellA1() As String
        A1Tag = ""
        ReRead()
        Return A1Tag
    End Function

    ''' <summary>
    ''' Blanks only slot 1, the loaded marker, and the other slots keep their values. The next
    ''' GetSettingA1 rereads the sheet, and a Save right after this writes preset defaults instead
    ''' of the current slots.
    ''' </summary>
    Public Sub ClearCache()
        HeaderSettings(1) = ""
    End Sub

    ''' <summary>
    ''' Loads lazily, then decodes one slot. The sheet is read only while slot 1 is empty, so later
    ''' calls are served from memory until ClearCache.
    ''' </summary>
    Public Function GetSettingA1(ID As Long, dt As zA1SheetSettings.a1DataTypes, Optional CommaDelimited As Boolean = False) As Object
        Dim ret As Object = Nothing
        If HeaderSettings(1) = "" Then
            ReRead()
            ' Defaults applied here stay in memory only. The sheet still holds no settings until
            ' Save runs, so a fresh instance on the same sheet takes this path again.
            If HeaderSettings(1) = "" Then  'if its not in the sheet the populate it with defaults
                SetDefaults()
            End If
        End If
        Select Case dt
            Case a1DataTypes.a1boolean
                ' Only a leading capital "T" reads as True; "F", an empty slot or any other text
                ' gives False.
                If Strings.Left(HeaderSettings(ID), 1) = "T" Then
                    ret = True
                Else
                    ret = False
                End If
            Case a1DataTypes.a1String
                ret = HeaderSettings(ID)
                ' Each "@" is turned back into ",", undoing SetSettingA1's swap; for example,
                ' stored "a@b" returns "a,b". A value that held a real "@" also comes back with a
                ' comma in its place.
                If CommaDelimited Then
                    ret = CStr(ret).Replace("@", ",")
                End If
            Case a1DataTypes.a1Double
                ret = ConvertStringToDouble(HeaderSettings(ID))

            Case a1DataTypes.a1Long
                ' CLng rounds the double to the nearest whole number and sends halves to the even
                ' number, so 2.5 gives 2 and 3.5 gives 4. A value beyond the Long range throws
                ' OverflowException.
                ret = CLng(ConvertStringToDouble(HeaderSettings(ID)))
        End Select
        Return ret
    End Function

    ''' <summary>
    ''' Encodes a value into its slot as text. Only memory changes, so Save must follow for the
    ''' sheet to keep the value.
    ''' </summary>
    Public Sub SetSettingA1(ID As Long, valueObj As Object, dt As zA1SheetSettings.a1DataTypes, Optional CommaDelimited As Boolean = False)

        Select Case dt
            Case a1DataTypes.a1boolean
                ' valueObj is converted to Boolean at run time; True stores "T", and anything that
                ' converts to False stores "F".
                If valueObj Then
                    HeaderSettings(ID) = "T"
                Else
                    HeaderSettings(ID) = "F"
                End If
            Case a1DataTypes.a1String
                ' Commas become "@" so the value cannot split the comma-joined list that Save
                ' writes. Without CommaDelimited a comma is stored as is, so callers must set the
                ' flag for any string that may hold one.
                If CommaDelimited Then
                    HeaderSettings(ID) = CStr(valueObj).Replace(",", "@")
                Else
                    HeaderSettings(ID) = valueObj
                End If
            Case a1DataTypes.a1Double
                ' Numbers are stored through VB's implicit conversion to String, so 0 becomes "0";
                ' GetSettingA1 parses that text back with ConvertStringToDouble.
                HeaderSettings(ID) = valueObj
            Case a1DataTypes.a1Long
                HeaderSettings(ID) = valueObj
        End Select

    End Sub

End Class
