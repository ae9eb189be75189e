Imports System.Xml.Serialization

Public Class zTagOverideHeader
    Public HeaderValue As String = ""
End Class

<System.Serializable()> Public Class zTag
    'This class contains information on templates Tags.  Some of these items are only stored in the template and not the database

    Public Enum conversionType
        ''' <summary>
        ''' none must stay 0. GetTagCellComment treats any ConID above 0 as having a conversion and
        ''' marks the tag name with ^.
        ''' </summary>
        none = 0
        Lookup = 1
        StringPairList = 2
        LookupBlank = 3
        CharMap = 4
        Calc = 5
        StringPairListBlank = 6
        StrParListBLANKnoDesc = 8
        StringPairListnoDesc = 9
        SimpleList = 10
        SimpleListBLANK = 11
        SimpleListBLANKboolean = 12

    End Enum

    ''' <summary>
    ''' Header tag ids the lookups write back to (the delivery address).
    ''' </summary>
    Public Enum tagNumber
        THDelContact = 57
        THDelAdd1 = 58
        THDelAdd2 = 59
        THDelCity = 60
        THDelCounty = 61
        THDelPostcode = 62
        THDelAdd3 = 66
        THDelAdd4 = 67
        THDelCountry = 118
        THDelName = 119
        THDelFax = 120
        THDelTelephone = 121
        THDelEmail = 1035
    End Enum

    Public TagID As Long = 0
    Public DisplayOrder As Long = 0
    Public DataTypeID As dataType
    Public TextLength As Long = 0

    Public DevNote As String = ""
    Public PostransName As String = ""
    Public CellComment As String = ""
    Public CellCommentWebSite As String = ""
    Public ToolkitName As String = ""
    Public SQLName As String = ""
    Public formulaAfterTag As String = ""


    Public Description As String = ""
    Public ConversionList As String = ""
    Public ConID As conversionType = conversionType.none
    Public Required As Boolean = False
    Public RemoveCodeAtStart As Boolean = False   'Remove any code in brackets at start of string.  Used by Lookup conversions
    Public EOF As Boolean = False
    Public ExcelColumnLetter As String = ""
    Public ExcelColumnNo As Long = 0
    Public SQLPrimaryKey As Boolean = False
    Public SQLWhere As Boolean = False
    Public DeleteFlg As Boolean = False
    Public ReadOnlyValue As Boolean = False           'This Column is read only. is doesn't need to be shown on extract.  Used for creating extra join columns to primary key and code values
    Public ProcessManuallyImport As Boolean = False    'Process ths row manually.   In the line import, let the developer write code to process and extract the data
    Public ProcessManuallyExtract As Boolean = False    'Process ths row manually.   In the line import, let the developer write code to process and extract the data
    Public DetectCellChange As Boolean = False
    Public NoWordWrapCell As Boolean = False
    Public Hide As Boolean = False
    Public ShortName As String = ""
    Public TagContainsArrowInSheet As Boolean = False     'This Tag contains a -> in a template. Skip this row in import/extract
    Public TagDoNotTrim As Boolean = False       'do not trim spaces from where data is put in field
    Public Eval As Boolean = False               'Tag contains a formula, do eval and before extract
    Public DefaultValue As String = ""
    Public ModuleCode As String = ""   'Tag only valid when ModuleCode has a code in it 
    Public DontAutoSize As Boolean = False
    Public ProVersion As Boolean = False
    Public OP As String = ""
    Public STOPcode As Boolean = False
    Public LookupAssociated As String = ""  'Lookup associated column code 
    Public Tab3 As Boolean = False
    Public Tab4 As Boolean = False
    Public FormatAsText As Boolean = False   'Format Cell as text in excel
    Public DontClear As Boolean = False   'Don't clear the tag on entry / extract
    Public IsARelated As Boolean = False   'Tag is a related tag.  The next row in the db will be a related line
    Public includeCRCcalc As Boolean = False  'Include this tag in the CRC calc
    Public HeaderTab As Boolean = False      'Tag part of the header tab
    Public HeaderOnly As Boolean = False      'Tag can ONLY only be in the header
    Public CRCGroup As Long = 1          'CRC group, this lets tags include a CRC in their tag name, so you can verify the tag name.
    Public SearchWords As String = ""    'used by the help line to search for associated tags on cell events.  List words to search for a seperated by |
    Public DonInsertIfTagID As Long = -1       'when inserting this tag will NOT insert the row if this tag has no value in it
    Public whenInsertShrinkToFit As Boolean = False       'when inserting aline item, shrink to fit contents
    Public whenInsertRightJustify As Boolean = False       'when inserting aline item, right justify
    Public relatedLookup As String = ""       'Join on related table with code
    Public relatedLookupComment As String = ""       'comment for join code above 
    Public EdDontExtractTo As Boolean = False


    ''' <summary>
    ''' Strings are immutable, so changing a string field on the copy never alters the original.
    ''' </summary>
    Public Function clone() As zTag
        ' returns a field for field copy of the current class instance 
        '   this is a shallow copy of the class, so referenced instances are not deep copied
        Return DirectCast(MemberwiseClone, zTag)
    End Function


    ''' <summary>
    ''' Reads one cell and converts it by DataTypeID. The result can be Nothing, Date, String,
    ''' Double, Long, Integer or Boolean. On a failed conversion it shows a message box and returns
    ''' Nothing, so callers cannot tell a failure from a blank cell by the return value alone.
    ''' </summary>
    Public Function GetValueForTagWithConversion(ByVal Row As Long, Col As Long, ColLetter As String, ApplyDefaultValues As Boolean, AndWriteBackAnyDefaultValues As Boolean) As Object
        'Conversion specific values for the tag
        'In: Row, Colulmn, ColLetter = ColI=mn letter, 
        'Returns: datatype changed converted value.  Used by line extract

        Dim RetValue As Object = Nothing
        ' Read once up front and used by every type except dates. The date branch reads the cell's
        ' displayed text instead.
        Dim sValue As String = templateStructure.ActiveSheetContents(Row, Col)
        Dim ErBadDataType As String = ""

        Try       '---TRY CONVERSION
            Select Case DataTypeID
                Case dataType.tDate, dataType.tDateBlank
                    ErBadDataType = "date"
                    Dim sDate As String

                    'Get the raw string text date
                    sDate = excelHelper.ActiveSheetGetCellTextByRef(Row, Col)
                    ' Set before each conversion so that, if the conversion throws,
                    ' LastErrorPosition2 already names this cell and tag.
                    LastErrorPosition2 = "GetValueForTagWithConversion : Get Date value at " & ColLetter & Row & " for " & PostransName & " = '" & sDate & "' make sure it is a date"

                    If sDate = "" Then
                        'blank retrun null value
                        RetValue = Nothing
                        If ApplyDefaultValues = True Then
                            'apply default value if docx is to use defaults
                            If Me.DefaultValue <> "" Then
                                ' CDate parses with the current culture, so the default text must
                                ' be a date in that culture's form. The Date value, not the
                                ' default text, is written back to the cell.
                                RetValue = CDate(Me.DefaultValue)
                                'Write back the defulat value into the cell
                                If AndWriteBackAnyDefaultValues = True Then excelHelper.ActiveSheetSetCellTextRef(Row, Col, RetValue)
                            End If
                        End If
                    Else
                        'convert to date
                        If InStr(sDate, "#", CompareMethod.Text) > 0 Then LastErrorPosition2 = "Please make column " & excelHelper.FuncGetColumnLetterFromNumber(Col) & " wider, so the dates are not ######"

                        ' Displayed text of a column too narrow for its dates is all # characters,
                        ' which CDate cannot parse. The hint set just above is therefore already
                        ' in place when the catch runs.
                        RetValue = CDate(sDate)

                    End If

                Case dataType.tText, dataType.tMemo
                    ErBadDataType = "txt"
                    LastErrorPosition2 = "GetValueForTagWithConversion : Get Text value at " & ColLetter & Row & " for " & PostransName

                    ' Truncates to TextLength characters. A TextLength of 0 gives "", which lets
                    ' the default apply. The default itself is not truncated.
                    RetValue = Left(sValue, TextLength)
                    'apply default value if docx is to use defaults
                    If ApplyDefaultValues = True Then
                        If RetValue = "" Then
                            If Me.DefaultValue <> "" Then
                                RetValue = Me.DefaultValue
                                'Write back the defulat value into the cell
                                If AndWriteBackAnyDefaultValues = True Then excelHelper.ActiveSheetSetCellTextRef(Row, Col, RetValue)
                            End If
                        End If

                    End If

                Case dataType.tYesNo10 ' boolean
                    ErBadDataType = "boolean Yes/No"
                    LastErrorPosition2 = "GetValueForTagWithConversion : Get Yes/No 1/0 value at " & ColLetter & Row & " for " & PostransName

                    ' Only a first letter of Y, in either case, counts as on. For example "yes"
                    ' gives 1, while "TRUE" or "1" give 0.
                    If Len(sValue) > 0 Then
                        If UCase(Left(sValue, 1)) = "Y" Then
                            ' The literals box as Integer, but the default path boxes a Long from
                            ' CLng, so the boxed type depends on which path ran.
                            RetValue = 1
                        Else
                            RetValue = 0
                        End If
                    Else
                        'write back the default value into the cell
                        If ApplyDefaultValues = True Then
                            If Me.DefaultValue <> "" Then
                                ' DefaultValue must parse as a whole number, or the catch reports
                                ' the cell as bad data. The cell is written back as "YES" whatever
                                ' number is returned.
                                RetValue = CLng(Me.DefaultValue)
                                If AndWriteBackAnyDefaultValues = True Then excelHelper.ActiveSheetSetCellTextRef(Row, Col, "YES")
                            Else
                                '-V1705 Changed Blank values to default to false (12/12/2016)
                                RetValue = 0
                            End If
                        Else
                            '-V1705 Changed Blank values to default to false (12/12/2016)
                            RetValue = 0
                        End If
                    End If
                Case dataType.tYesNo_10 ' boolean
                    ErBadDataType = "boolean Yes/No"
                    LastErrorPosition2 = "GetValueForTagWithConversion : Get Yes/No -1/0 value at " & ColLetter & Row & " for " & PostransName

                    If Len(sValue) > 0 Then
                        If UCase(Left(sValue, 1)) = "Y" Then
                            ' Same rule as tYesNo10, but on maps to -1, e.g. "Y" gives -1.
                            RetValue = -1
                        Else
                            RetValue = 0
                        End If
                    Else
                        'write back the default value into the cell
                        If ApplyDefaultValues = True Then
                            If Me.DefaultValue <> "" Then
                                RetValue = CLng(Me.DefaultValue)
                                If AndWriteBackAnyDefaultValues = True Then excelHelper.ActiveSheetSetCellTextRef(Row, Col, "YES")
                            Else
                                '-V1705 Changed Blank values to default to false (12/12/2016)
                                RetValue = 0
                            End If
                        Else
                            '-V1705 Changed Blank values to default to false (12/12/2016)
                            RetValue = 0
                        End If
                    End If
                Case dataType.tYesNoTF ' boolean
                    ErBadDataType = "boolean Yes/No"
                    LastErrorPosition2 = "GetValueForTagWithConversion : Get Yes/No T/F value at " & ColLetter & Row & " for " & PostransName

                    If Len(sValue) > 0 Then
                        If UCase(Left(sValue, 1)) = "Y" Then
                            RetValue = True
                        Else
                            RetValue = False
                        End If
                    Else
                        'write back the default value into the cell
                        If ApplyDefaultValues = True Then
                            ' Any non-empty DefaultValue gives True here. Its text is never
                            ' parsed.
                            If Me.DefaultValue <> "" Then
                                If AndWriteBackAnyDefaultValues = True Then excelHelper.ActiveSheetSetCellTextRef(Row, Col, "YES")
                                RetValue = True
                            Else
                                '-V1705 Changed Blank values to default to false (12/12/2016)
                                RetValue = False
                            End If
                        Else
                            '-V1705 Changed Blank values to default to false (12/12/2016)
                            RetValue = False
                        End If
                    End If
                Case dataType.tDouble, dataType.tCurrency 'Doubles
                    ErBadDataType = "Double/Currency"
                    LastErrorPosition2 = "GetValueForTagWithConversion : Get Double/Currency value at " & ColLetter & Row & " for " & PostransName & " = '" & sValue & "' make sure it is a number"
                    If ApplyDefaultValues = True Then
                        If sValue = "" Then
                            If Me.DefaultValue <> "" Then
                                ' The default replaces the string before conversion, so it goes
                                ' through the same number parsing as typed input.
                                sValue = Me.DefaultValue  'write the default value out to string
                                'Write back the defulat value into the cell
                                If AndWriteBackAnyDefaultValues = True Then excelHelper.ActiveSheetSetCellTextRef(Row, Col, sValue)
                            End If
                        End If
                    End If
                    RetValue = ConvertStringToDouble(sValue)
                Case dataType.tInteger 'Integers
                    ErBadDataType = "Integer"
                    LastErrorPosition2 = "GetValueForTagWithConversion : Get Integer value at " & ColLetter & Row & " for " & PostransName & " = '" & sValue & "' make sure it is a number"
                    If ApplyDefaultValues = True Then
                        If sValue = "" Then
                            'add in default value if docx rules are to use defaults
                            If Me.DefaultValue <> "" Then
                                sValue = Me.DefaultValue  'write the default value out to string
                                'Write back the defulat value into the cell
                                If AndWriteBackAnyDefaultValues = True Then excelHelper.ActiveSheetSetCellTextRef(Row, Col, sValue)

                            End If
                        End If
                    End If

                    'conver to integer
                    RetValue = CLng(ConvertStringToDouble(sValue))

                Case Else
                    ' Every other type, including headings and conversion-only tags, returns the
                    ' raw cell string with no truncation and no default.
                    RetValue = sValue
            End Select
        Catch ex As Exception  '---CATCH
            Dim Msg As String
            Msg = "Error in cell data at " & ColLetter & Row & vbCrLf & vbCrLf
            ' ErBadDataType is still "" if the exception came from outside a typed branch. Value
            ' shows sValue, not the date text, for date cells.
            Msg = Msg & "Expecting a datatype of '" & ErBadDataType & "'  but is not of that type. Value'" & sValue & "'" & vbCrLf & vbCrLf
            Msg = Msg & "Please edit value or format to '" & ErBadDataType & "' to rectify"
            MsgBox(Msg, MsgBoxStyle.Critical, Globals.ApplicationName)
        End Try    '---END TRY

        Return RetValue
    End Function

    ''' <summary>
    ''' Types not listed, tMemo among them, return "".
    ''' </summary>
    Function GetDataTypeName()
        '-Returns a displayname for data type
        Dim strDataType As String = ""
        Select Case DataTypeID
            Case dataType.tHeading : strDataType = "Heading"
            Case dataType.tDate : strDataType = "Date"
            Case dataType.tDouble : strDataType = "Double"
            Case dataType.tYesNo10 : strDataType = "Yes/No" '/1
            Case dataType.tYesNo_10 : strDataType = "Yes/No"    '-1
            Case dataType.tInteger : strDataType = "Integer"
            Case dataType.tText : strDataType = "Text"
            Case dataType.tCurrency : strDataType = "Currency"
            Case dataType.tYesNoTF : strDataType = "Yes/No" 'T/F
            Case dataType.tDateBlank : strDataType = "Date"
        End Select
        Return strDataType
    End Function

    ''' <summary>
    ''' includeSize only affects tText. Unlisted types, tMemo among them, return "".
    ''' </summary>
    Function GetDataTypeNameExtendedTxt(Optional ByVal includeSize As Boolean = False)
        '-Returns an extended display name for data type
        Dim strDataType As String = ""
        Select Case DataTypeID
            Case dataType.tHeading : strDataType = "Heading"
            Case dataType.tDate : strDataType = "Date"
            Case dataType.tDouble : strDataType = "Double"
            Case dataType.tYesNo10 : strDataType = "Enter 'Y' or 'YES' for ON" '/1
            Case dataType.tYesNo_10 : strDataType = "Enter 'Y' or 'YES' for ON"    '-1
            Case dataType.tInteger : strDataType = "Integer"
            Case dataType.tText
                strDataType = "Text"
                If includeSize = True Then strDataType = strDataType & " (" & CStr(Me.TextLength) & ")"
            Case dataType.tCurrency : strDataType = "Currency"
            Case dataType.tYesNoTF : strDataType = "Enter 'Y' or 'YES' for ON" 'T/F
            Case dataType.tDateBlank : strDataType = "Date"
        End Select
        Return strDataType
    End Function

    ''' <summary>
    ''' HeaderOnly takes precedence over HeaderTab. The lines-only text is the same for both
    ''' windows. Example: Required, HeaderTab and ReadOnly with AdminMode on, onTagPropWindow off
    ''' and TagID 12 gives "REQUIRED, Header/Lines, ReadOnly ID:12".
    ''' </summary>
    Function GetOptionsTxt(ByVal AdminMode As Boolean, ByVal onTagPropWindow As Boolean) As String
        'In:AdminMode as boolean - show the admin properties,  onTagWindow 
        'Returns the options as readonly text for the tag.   Optioanl params results in different indivisual output
        Dim s = ""
        If Me.Required = True Then s = "REQUIRED"
        If Me.HeaderOnly = True Then
            If s <> "" Then s = s & ", "
            If onTagPropWindow = True Then
                s = s & "Used in Header ONLY"
            Else
                s = s & "Header ONLY"
            End If
        Else
            If Me.HeaderTab = True Then
                If s <> "" Then s = s & ", "
                If onTagPropWindow = True Then
                    s = s & "Used in Header/Lines"
                Else
                    s = s & "Header/Lines"
                End If
            Else
                If s <> "" Then s = s & ", "
                s = s & "Used in Lines Only"
            End If

        End If

        If Me.ReadOnlyValue = True Then
            If s <> "" Then s = s & ", "
            s = s & "ReadOnly"
        End If

        'end result
        If AdminMode = True Then
            ' Admin parts are appended with a leading space even when s is empty, e.g. " ID:12".
            s = s & " ID:" & Me.TagID
            If Me.ProcessManuallyImport = True Then s = s & " Man IMP "
            If Me.ProcessManuallyExtract = True Then s = s & " Man EXT "
            If Me.DontAutoSize = True Then s = s & " DONTSIZE "
        End If
        Return s
    End Function

    ''' <summary>
    ''' The text before the | becomes Title and the rest becomes URL. Both are set to "" when no
    ''' website comment exists.
    ''' </summary>
    Sub GetWebSiteCommentTxt(ByRef Title As String, ByRef URL As String)
        'Out:Title - html link tag title, URL - html link 
        'Splits the html CellCommentWebSite into label value and url
        Dim s As String
        s = Me.CellCommentWebSite
        If s <> "" Then
            Title = Globals.Tools.Text.ExtractCode(s, True, "|")
            URL = s
        Else
            Title = ""
            URL = ""
        End If
    End Sub

    ''' <summary>
    ''' Codes match case-sensitively. An unknown code returns "".
    ''' </summary>
    Function getModuleCodeDesc() As String
        If Me.ModuleCode <> "" Then
            Select Case ModuleCode
                Case "IO" : Return "For Invoices and Orders"
                Case "O" : Return "For Quote,Proforma,Orders Only"
                Case "I" : Return "For Invoices Only"
                Case "SO" : Return "For Sales Orders Only"
                Case "PO" : Return "For Purchase Orders Only"
            End Select
            Return ""
        Else
            Return ""
        End If
    End Function

    ''' <summary>
    ''' The first line is the tag name with markers: ^ when any conversion is set and ! when
    ''' DontClear is set. The help text below tells users that removing ^ turns off calculation or
    ''' in-cell search.
    ''' </summary>
    Function GetTagCellComment() As String
        'returns the cell comment
        Dim RetVal As String
        Dim strTag = PostransName
        If Me.ConID > 0 Then strTag = strTag & "^"
        If Me.DontClear = True Then strTag = strTag & "!"
        RetVal = strTag & vbLf & "Type:" & GetDataTypeNameExtendedTxt()
        ' A TextLength of 999 is not printed.
        If Me.DataTypeID = dataType.tText And Me.TextLength <> 999 Then RetVal = RetVal & " " & Me.TextLength
        If Me.Required = True Then RetVal = RetVal & " REQUIRED"
        If Me.ReadOnlyValue = True Then RetVal = RetVal & " READ ONLY"
        RetVal = RetVal & vbLf & "Press [Tags] >> 'Current Tag Properties' to view/edit tag options" & vbLf

        ' An unrecognised ModuleCode still adds an empty line, because the description is "".
        If ModuleCode <> "" Then RetVal = RetVal & vbLf & getModuleCodeDesc()
        If ProVersion = True Then RetVal = RetVal & " - PRO Version Only"

        ' CellComment replaces Description; the two are never shown together.
        If CellComment <> "" Then
            RetVal = RetVal & vbLf & CellComment
        Else
            RetVal = RetVal & vbLf & Description
        End If

        If Me.ConID > 0 Then
            If Me.ConID = zTag.conversionType.Calc Then
                RetVal = RetVal & vbLf & "This cell has a calculation On it.   A change In value will update other associated values In the row.  Remove the ^ from the End Of Tag To Stop this auto calculation."
            Else
                ' ^ for search type, ^ for calc type
                RetVal = RetVal & vbLf & vbLf & "In cell Searching:Type code in cell, or partial code to perform search.  Use [SPACE] + TEXT to search on name/description." & vbLf & "Remove the ^ from end of tag to turn off this feature."
            End If
        End If

        If CellCommentWebSite <> "" Then
            Dim sTitle As String
            'cell has a website comment on it note. on the cell note
            sTitle = Globals.Tools.Text.ExtractCode(CellCommentWebSite, False, "|")
            RetVal = RetVal & vbLf & vbLf & "Press [Help] and select '" & sTitle & "' for more information about this cell."
        End If

        Return RetVal
    End Function

    Function GetStringPairDescription(t As String, IncludeCode As Boolean) As String
        'Given a StringPair Conversion Type return the conversion text
        '-Not to be used on StringPairListBlank as this ONLY stores the code value of the tag.  All other string pair lists store the NAME of the value.
        Dim rRetString As String = "#INVALID"
        Dim s As String
        Dim RetVal As String
        Dim RetCode As String
        ' ConversionList holds a heading followed by name,code pairs. The trailing comma lets the
        ' last code be read like the others. Successive ExtractCode calls step through the fields
        ' of s.
        s = Me.ConversionList & ","
        RetVal = ""
        RetCode = ""

        RetVal = Globals.Tools.Text.ExtractCode(s, True, ",") 'get first record  (DESCRIPTION)
        ' The second call overwrites the first, so the heading is skipped and RetVal holds the
        ' first name.
        RetVal = Globals.Tools.Text.ExtractCode(s, True, ",") 'get first record  (DESCRIPTION)
        RetCode = Globals.Tools.Text.ExtractCode(s, True, ",") 'get first record  (CODE)

        ' The scan stops at the first empty name, so an empty name partway through hides every
        ' pair after it. Example: list "Type,Invoice,I,Credit,C" with t "Credit" returns "C", or
        ' "Credit, C" with IncludeCode. Returns "#INVALID" if no name matches.
        Do Until RetVal = ""
            If t = RetVal Then
                'name match. Get code
                If IncludeCode = True Then
                    rRetString = RetVal & ", " & RetCode
                Else
                    rRetString = RetCode
                End If
                Exit Do
            End If
            RetVal = Globals.Tools.Text.ExtractCode(s, True, ",") 'get next record
            RetCode = Globals.Tools.Text.ExtractCode(s, True, ",") 'get first record  (CODE)
        Loop

        Return rRetString

    End Function

    'Desription: Returns true if valid, otherwise sets a description of why it is invalid
    Function GetStringPair_Validate(t As String, caseInsenetive As Boolean, ByRef DataErrorText As String) As Boolean
        'Returns true if the input text value matches the given tag conversion
        '-input value is: t   DESCRIPTION

        Dim s As String
        Dim RetVal As String

        s = Me.ConversionList & ","
        Dim RetCode As String
        RetVal = ""
        RetCode = ""
        Dim DataTypeDesc As String = ""
        Dim inVallist = ""
        ' The heading is kept here only to label the error text.
        DataTypeDesc = Globals.Tools.Text.ExtractCode(s, True, ",") 'get first record  (DESCRIPTION)
        RetVal = Globals.Tools.Text.ExtractCode(s, True, ",") 'get first record  (DESCRIPTION)
        RetCode = Globals.Tools.Text.ExtractCode(s, True, ",") 'get first record  (CODE)
        Do Until RetVal = ""

            If caseInsenetive = True Then
                'comapare value case insensitive.  Replace the name with the orginial name
                If t.ToUpper() = RetVal.ToUpper() Then
                    'name match. Get code, and replace text with 
                    Return True
                End If
            Else
                If t = RetVal Then
                    'name match. Get code
                    Return True
                End If
            End If

            If inVallist <> "" Then inVallist = inVallist & ", "
            inVallist = inVallist & RetVal
            RetVal = Globals.Tools.Text.ExtractCode(s, True, ",") 'get next record
            RetCode = Globals.Tools.Text.ExtractCode(s, True, ",") 'get first record  (CODE)
        Loop

        ' Lists every name but no codes. Example: "Invalid Type values are Invoice, Credit".
        DataErrorText = "Invalid " & DataTypeDesc & " values are " & inVallist
        Return False
    End Function


    ''' <summary>
    ''' This is a substring test over the list after its heading, codes and commas included. A value
    ''' passes if its text appears anywhere in the list, and an empty t always passes. t must not be
    ''' Nothing.
    ''' </summary>
    Function GetStringPair_SimpleValidate(t As String, caseInsenetive As Boolean, ByRef DataErrorText As String) As Boolean
        'Returns true if the input text value matches the given tag conversion
        '-input value is: t   DESCRIPTION
        'A simpler implementation of this

        Dim s As String
        Dim RetVal As String

        s = Me.ConversionList & ","
        'get first record  (DESCRIPTION, code)
        RetVal = Globals.Tools.Text.ExtractCode(s, True, ",")
        Dim found As Boolean = False
        'simple compare value case insensitive.  
        If caseInsenetive = True Then
            found = s.ToUpper().Contains(t.ToUpper())
        Else
            found = s.Contains(t)
        End If
        If found = False Then
            ' s still ends with the appended comma, so the listed values carry a trailing comma.
            DataErrorText = "Invalid " & RetVal & " values are " & s
        End If
        Return found
    End Function


    Function GetComversionListToText() As String
        'Return the conversion list as a string of codes.  Used to show a list of possible conversion items to the user.. fo example account codes
        '-V1702 New function (Jan 2016)
        Dim rRet As String = "" 'return value
        ' Only these two conversion types produce a list; every other type returns "".
        If Me.ConID = zTag.conversionType.StringPairList Or Me.ConID = zTag.conversionType.CharMap Then
            Dim s As String
            Dim RetDesc As String
            Dim RetVal As String
            Dim RetCode As String
            s = Me.ConversionList & ","
            RetVal = ""
            RetCode = ""
            RetDesc = Globals.Tools.Text.ExtractCode(s, True, ",") 'get first record  (DESCRIPTION)
            RetVal = Globals.Tools.Text.ExtractCode(s, True, ",") 'get first record  (DESCRIPTION)
            RetCode = Globals.Tools.Text.ExtractCode(s, True, ",") 'get first record  (CODE)

            ' Only the names are collected; the codes are read past and dropped.
            Do Until RetVal = ""
                If rRet <> "" Then rRet = rRet & ", "
                rRet = rRet & RetVal           'Adds name to list
                RetVal = Globals.Tools.Text.ExtractCode(s, True, ",") 'get next record
                RetCode = Globals.Tools.Text.ExtractCode(s, True, ",") 'get first record  (CODE)
            Loop

            If rRet <> "" Then
                ' The HTML markup is added only when at least one name was found.
                rRet = "<b>Search:</b>" & rRet & "<br>"
            End If

        End If
        Return rRet
    End Function

End Class
