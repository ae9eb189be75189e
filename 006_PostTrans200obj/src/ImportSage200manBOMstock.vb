''' <summary>
''' Stages one bill-of-materials row from an import sheet and writes it to the Sage manufacturing
''' BOM. It also reads the latest BOM version back, one field at a time, for extraction. On import,
''' ImportInitialise runs first to fix the BOM code and reset state, then ImportSetTagValue is
''' called once per cell, then importLine pushes the staged values to a new or existing BOM. The
''' private BOMrecord held in bomRec is the staging area for both directions, and ImportTagList
''' remembers which tags were supplied so only those fields are overwritten. Extraction loads a BOM
''' through readBOMitem only when the stock code changes, caching the result in bomRec and
''' isAvalidBOM.
''' </summary>
Public Class ImportSage200manBOMstock

    ''' <summary>
    ''' Code of the BOM that bomRec belongs to; importLine writes to this code, and
    ''' ExtractGetTagValue compares against it to decide whether to reload.
    ''' </summary>
    Private LastBOMCode As String = ""
    ''' <summary>
    ''' Result of the last readBOMitem call; while False, every extraction returns an empty string.
    ''' </summary>
    Private isAvalidBOM As Boolean = False
    ''' <summary>
    ''' Staging record shared by import and extraction; it is replaced by ImportInitialise and by
    ''' readBOMitemRec.
    ''' </summary>
    Private bomRec As BOMrecord
    Private List As Object
    ''' <summary>
    ''' Tag IDs received since the last ImportInitialise, stored as boxed Long values.
    ''' </summary>
    Private ImportTagList As ArrayList = New ArrayList
    ''' <summary>
    ''' Must be called before the cells of each row: it sets the target code and discards the
    ''' previous row's tags and values so they cannot carry into the next update.
    ''' </summary>
    Public Sub ImportInitialise(StCode As String)
        LastBOMCode = StCode
        ImportTagList.Clear()
        bomRec = Nothing
        bomRec = New BOMrecord
    End Sub

    Public Sub ImportSetTagValue(StkCode As String, CellValue As String, TagID As Long, ByRef DataErrorText As String)
        ' Recorded before the value is checked, so a rejected cell still counts as supplied when
        ' importPopulateFields runs.
        ImportTagList.Add(TagID)

        ' Unknown tag IDs match no case; apart from being listed above, they are ignored.
        Select Case TagID

            'Nominal&Tax calculation
            Case 1003 'svSBchgref
                bomRec.SbChangeRef = CellValue

            Case 1004 'svSBproStd
                bomRec.SbQualStd = CellValue

            Case 1006 'svSBvers
                bomRec.SbVersion = CellValue

            Case 1007 'svSBrsn
                ' The reason is stored only when validate returns True; DataErrorText is passed by
                ' reference so validate can report a problem.
                If acc.curDB.manufacturing.reasons.validate(CellValue, DataErrorText) Then bomRec.SbReason = CellValue

            Case 1008 'svSBstatus
                ' Only single-letter codes are accepted here, e.g. "A"; the "A,Active" form
                ' produced by readBOMitemRec would be rejected with the message below.
                Select Case CellValue
                    Case "N", "A", "O", "R", "H"
                        bomRec.SbStatus = CellValue
                    Case Else
                        DataErrorText = "Invalid BOM Status '" & CellValue & "'"
                End Select

            Case 1009 'svSBholdstock
                ' The cell text is converted implicitly to Boolean, so "True", "False" or a number
                ' (non-zero meaning True) convert, and other text throws.
                bomRec.IsOnHold = CellValue


                'Analysis
            Case 1015 'svSbEffFrom
                ' Records a description of the conversion before CDate runs, so that context is in
                ' place if the text cannot be parsed.
                setLastPos("", "Date conversion SbEffFrom '" & CellValue & "'")
                ' CDate parses with the current culture's settings, so the same text can give
                ' different dates on machines with different regional settings.
                bomRec.SbEffFrom = CDate(CellValue)  'windows short date form

            Case 1016 'svSbEffTo
                setLastPos("", "Date conversion SbEffTo '" & CellValue & "'")
                bomRec.SbEffTo = CDate(CellValue)  'windows short date form

            Case 1018 ' iteman1
                bomRec.SbAnal1 = CellValue 'Analysis Code 1

            Case 1019 ' itemAn2
                bomRec.SbAnal2 = CellValue

            Case 1020 ' itemAn3
                bomRec.SbAnal3 = CellValue

            Case 1021 ' itemAn4
                bomRec.SbAnal4 = CellValue

            Case 1022 ' itemAn5
                bomRec.SbAnal5 = CellValue

            Case 1023 ' itemAn6
                bomRec.SbAnal6 = CellValue

            Case 1024 ' itemAn7
                bomRec.SbAnal7 = CellValue

            Case 1025 ' itemAn8
                bomRec.SbAnal8 = CellValue

            Case 1026 ' itemAn9
                bomRec.SbAnal9 = CellValue

            Case 1027 ' itemAn10
                bomRec.SbAnal10 = CellValue

            Case 1028 ' itemAn11
                bomRec.SbAnal11 = CellValue

            Case 1029 ' itemAn12
                bomRec.SbAnal12 = CellValue

            Case 1030 ' itemAn13
                bomRec.SbAnal13 = CellValue

            Case 1031 ' itemAn14
                bomRec.SbAnal14 = CellValue

            Case 1032 ' itemAn15
                bomRec.SbAnal15 = CellValue

            Case 1033 ' itemAn16
                bomRec.SbAnal16 = CellValue

            Case 1034 ' itemAn17
                bomRec.SbAnal17 = CellValue

            Case 1035 ' itemAn18
                bomRec.SbAnal18 = CellValue

            Case 1036 ' itemAn19
                bomRec.SbAnal19 = CellValue

            Case 1037 ' itemAn20
                bomRec.SbAnal20 = CellValue
        End Select

    End Sub

    ''' <summary>
    ''' Returns one field of the latest BOM version for StkCode as text. It returns "" when no BOM
    ''' exists or the tag is not handled. The BOM is read only when StkCode differs from
    ''' LastBOMCode, so consecutive calls for the same code reuse bomRec and isAvalidBOM.
    ''' </summary>
    Function ExtractGetTagValue(StkCode As String, TagID As Long) As String
        If LastBOMCode <> StkCode Then
            isAvalidBOM = readBOMitem(StkCode)
        End If


        If isAvalidBOM Then

            'Nominal&Tax calculation
            Select Case True
                Case TagID = 1003 'svSBchgref
                    ExtractGetTagValue = bomRec.SbChangeRef
                Case TagID = 1004 'svSBproStd
                    ExtractGetTagValue = bomRec.SbQualStd
                Case TagID = 1006 'svSBvers
                    ExtractGetTagValue = bomRec.SbVersion
                Case TagID = 1007 'svSBrsn
                    ' After readBOMitemRec this holds "code, description", not the bare code.
                    ExtractGetTagValue = bomRec.SbReason
                Case TagID = 1008 'svSBstatus
                    ' After readBOMitemRec this holds forms such as "A,Active", or "na".
                    ExtractGetTagValue = bomRec.SbStatus
                Case TagID = 1009 'svSBholdstock
                    ' The Boolean is returned as its string form, "True" or "False".
                    ExtractGetTagValue = bomRec.IsOnHold


                    'Analysis
                Case TagID = 1015 'svSbEffFrom
                    ' BOMrecord defaults both dates to 1 Jan 1900, which is not after 1 Jan 1901,
                    ' so an unset date yields "" instead of that placeholder; any later date is
                    ' returned converted to text.
                    If bomRec.SbEffFrom > DateSerial(1901, 1, 1) Then
                        ExtractGetTagValue = bomRec.SbEffFrom
                    Else
                        ExtractGetTagValue = ""
                    End If

                Case TagID = 1016 'svSbEffTo
                    If bomRec.SbEffTo > DateSerial(1901, 1, 1) Then
                        ExtractGetTagValue = bomRec.SbEffTo
                    Else
                        ExtractGetTagValue = ""
                    End If

                Case TagID = 1018 ' itemAn1
                    ExtractGetTagValue = bomRec.SbAnal1 'Analysis Code 1

                Case TagID = 1019 ' itemAn2
                    ExtractGetTagValue = bomRec.SbAnal2

                Case TagID = 1020 ' itemAn3
                    ExtractGetTagValue = bomRec.SbAnal3

                Case TagID = 1021 ' itemAn4
                    ExtractGetTagValue = bomRec.SbAnal4

                Case TagID = 1022 ' itemAn5
                    ExtractGetTagValue = bomRec.SbAnal5

                Case TagID = 1023 ' itemAn6
                    ExtractGetTagValue = bomRec.SbAnal6

                Case TagID = 1024 ' itemAn7
                    ExtractGetTagValue = bomRec.SbAnal7

                Case TagID = 1025 ' itemAn8
                    ExtractGetTagValue = bomRec.SbAnal8

                Case TagID = 1026 ' itemAn9
                    ExtractGetTagValue = bomRec.SbAnal9

                Case TagID = 1027 ' itemAn10
                    ExtractGetTagValue = bomRec.SbAnal10

                Case TagID = 1028 ' itemAn11
                    ExtractGetTagValue = bomRec.SbAnal11

                Case TagID = 1029 ' itemAn12
                    ExtractGetTagValue = bomRec.SbAnal12

                Case TagID = 1030 ' itemAn13
                    ExtractGetTagValue = bomRec.SbAnal13

                Case TagID = 1031 ' itemAn14
                    ExtractGetTagValue = bomRec.SbAnal14

                Case TagID = 1032 ' itemAn15
                    ExtractGetTagValue = bomRec.SbAnal15

                Case TagID = 1033 ' itemAn16
                    ExtractGetTagValue = bomRec.SbAnal16

                Case TagID = 1034 ' itemAn17
                    ExtractGetTagValue = bomRec.SbAnal17

                Case TagID = 1035 ' itemAn18
                    ExtractGetTagValue = bomRec.SbAnal18

                Case TagID = 1036 ' itemAn19
                    ExtractGetTagValue = bomRec.SbAnal19

                Case TagID = 1037 ' itemAn20
                    ExtractGetTagValue = bomRec.SbAnal20

                ' Gaps in the numbering such as 1005 or 1017, and any other unhandled ID, return
                ' an empty string.
                Case Else
                    ExtractGetTagValue = ""
            End Select
        Else
            ExtractGetTagValue = ""
        End If
    End Function

    ''' <summary>
    ''' Plain holder for one BOM's importable fields, with defaults that mean not set: empty
    ''' strings, False and 1 Jan 1900 dates.
    ''' </summary>
    Class BOMrecord
        Public SbChangeRef As String = ""   'Nominal&Tax
        Public SbQualStd As String = "" 'Nominal&Tax
        Public SbVersion As String = ""     'Nominal&Tax
        Public SbReason As String = ""      'Nominal&Tax
        Public SbStatus As String = ""      'Nominal&Tax
        Public IsOnHold As Boolean = False  'Nominal&Tax

        'Analysis
        Public SbEffFrom As Date = DateSerial(1900, 1, 1)
        ''' <summary>
        ''' Same 1900 default as SbEffFrom, which ExtractGetTagValue treats as no date.
        ''' </summary>
        Public SbEffTo As Date = DateSerial(1900, 1, 1)

        'Analysis Codes
        Public SbAnal1 As String = ""
        ''' <summary>
        ''' Analysis codes 1 to 20 map one-to-one onto tags 1018 to 1037 and onto AnalysisCode1 to
        ''' AnalysisCode20 of the Sage record.
        ''' </summary>
        Public SbAnal2 As String = ""
        Public SbAnal3 As String = ""
        Public SbAnal4 As String = ""
        Public SbAnal5 As String = ""
        Public SbAnal6 As String = ""
        Public SbAnal7 As String = ""
        Public SbAnal8 As String = ""
        Public SbAnal9 As String = ""
        Public SbAnal10 As String = ""
        Public SbAnal11 As String = ""
        Public SbAnal12 As String = ""
        Public SbAnal13 As String = ""
        Public SbAnal14 As String = ""
        Public SbAnal15 As String = ""
        Public SbAnal16 As String = ""
        Public SbAnal17 As String = ""
        Public SbAnal18 As String = ""
        Public SbAnal19 As String = ""
        Public SbAnal20 As String = ""

    End Class

#Region "Model Stock Item recordclass functions"


    ''' <summary>
    ''' Loads the latest version of the BOM for StkCode into bomRec. When none exists, the function
    ''' result is never assigned, so it returns False and bomRec is left unchanged. LastBOMCode is
    ''' set in either case, so a missing BOM is not queried again until a different code is
    ''' requested.
    ''' </summary>
    Function readBOMitem(StkCode As String) As Boolean
        Dim bom As Sage.Manufacturing.BusinessObjects.BillOfMaterials.BomRecord = Nothing
        bom = acc.curDB.manufacturing.bom.getLatestVersion(StkCode)
        If Not IsNothing(bom) Then
            readBOMitem = readBOMitemRec(bom)
        End If
        bom = Nothing

        LastBOMCode = StkCode
    End Function

    ''' <summary>
    ''' Writes the staged row to the latest BOM version for LastBOMCode, updating it if found and
    ''' creating it otherwise. Failures are reported through DataErrorText rather than thrown to the
    ''' caller.
    ''' </summary>
    Sub importLine(ByRef DataErrorText As String, StkDescription As String)
        Dim bom As Sage.Manufacturing.BusinessObjects.BillOfMaterials.BomRecord = Nothing
        bom = acc.curDB.manufacturing.bom.getLatestVersion(LastBOMCode)
        Dim stageMsg As String = ""
        Dim thisProcedure As String = "Sage.Manufacturing.BusinessObjects.BillOfMaterials.BomRecord"
        ' Registers the record and procedure name with the shared exception handler before the
        ' loop that passes the same pair to HandleException.
        acc.exceptionHandler.AddAllowables(bom, thisProcedure)

        ' The loop body runs once; it repeats only when HandleException returns True for a Sage
        ' accounting exception, retrying the whole populate-and-update step.
        Do
            Try
                If Not IsNothing(bom) Then
                    importPopulateFields(DataErrorText, bom)
                    ' On an existing version, only the description changes besides the staged
                    ' fields; the reference is kept.
                    bom.Description = StkDescription    'version only updates the description.
                    bom.Update()
                Else
                    bom = Nothing
                    ' The new record takes LastBOMCode as its reference and receives the
                    ' description and staged fields before its first Update.
                    bom = Sage.Manufacturing.BusinessObjects.BillOfMaterials.Factories.BomRecordFactory.Factory.CreateNew(LastBOMCode, True, True)
                    bom.Reference = LastBOMCode
                    bom.Description = StkDescription
                    importPopulateFields(DataErrorText, bom)
                    bom.Update()
                End If

            Catch ex As Sage.Accounting.Exceptions.SageAccountingException
                If acc.exceptionHandler.HandleException(bom, thisProcedure, stageMsg, ex, DataErrorText, False, "") Then
                    Continue Do
                End If
            Catch ex As Exception
                ' Any other exception ends the attempt with its message, without a retry.
                DataErrorText = "The BOM '" & LastBOMCode & "' could not be created. " & ex.Message
            End Try
            Exit Do
        Loop
    End Sub

    ''' <summary>
    ''' Copies staged values onto the Sage record only for tags listed in ImportTagList, so columns
    ''' missing from the sheet keep the record's current values. The Long literals such as 1003L
    ''' matter: ArrayList.Contains compares with Equals, and a boxed Integer 1003 does not equal the
    ''' boxed Long 1003 stored by ImportSetTagValue.
    ''' </summary>
    Private Function importPopulateFields(ByRef DataErrorText As String, ByVal sageBOMrecord As Sage.Manufacturing.BusinessObjects.BillOfMaterials.BomRecord)
        If ImportTagList.Contains(1003L) Then sageBOMrecord.ChangeReference = bomRec.SbChangeRef
        If ImportTagList.Contains(1004L) Then sageBOMrecord.QualityStandard = bomRec.SbQualStd
        If ImportTagList.Contains(1006L) Then sageBOMrecord.BomVersion = bomRec.SbVersion
        If ImportTagList.Contains(1007L) Then
            ' Looks the reason up by its code and attaches the resulting record object, then
            ' resets the reasons cache. If the lookup fails, an error text is set but the
            ' remaining fields are still copied.
            If acc.curDB.manufacturing.reasons.GetRecord(bomRec.SbReason, False) Then
                sageBOMrecord.BomReasonForHoldObject = acc.curDB.manufacturing.reasons.rec
                acc.curDB.manufacturing.reasons.ResetCacheSoft()
            Else
                DataErrorText = "Invalid Reason '" & bomRec.SbReason & "'"

            End If
        End If
        If ImportTagList.Contains(1009L) Then sageBOMrecord.IsOnHold = bomRec.IsOnHold


        If ImportTagList.Contains(1015L) Then sageBOMrecord.EffectiveFromDate = bomRec.SbEffFrom
        If ImportTagList.Contains(1016L) Then sageBOMrecord.EffectiveToDate = bomRec.SbEffTo

        If ImportTagList.Contains(1018L) Then sageBOMrecord.AnalysisCode1 = bomRec.SbAnal1
        If ImportTagList.Contains(1019L) Then sageBOMrecord.AnalysisCode2 = bomRec.SbAnal2
        If ImportTagList.Contains(1020L) Then sageBOMrecord.AnalysisCode3 = bomRec.SbAnal3
        If ImportTagList.Contains(1021L) Then sageBOMrecord.AnalysisCode4 = bomRec.SbAnal4
        If ImportTagList.Contains(1022L) Then sageBOMrecord.AnalysisCode5 = bomRec.SbAnal5
        If ImportTagList.Contains(1023L) Then sageBOMrecord.AnalysisCode6 = bomRec.SbAnal6
        If ImportTagList.Contains(1024L) Then sageBOMrecord.AnalysisCode7 = bomRec.SbAnal7
        If ImportTagList.Contains(1025L) Then sageBOMrecord.AnalysisCode8 = bomRec.SbAnal8
        If ImportTagList.Contains(1026L) Then sageBOMrecord.AnalysisCode9 = bomRec.SbAnal9
        If ImportTagList.Contains(1027L) Then sageBOMrecord.AnalysisCode10 = bomRec.SbAnal10
        If ImportTagList.Contains(1028L) Then sageBOMrecord.AnalysisCode11 = bomRec.SbAnal11
        If ImportTagList.Contains(1029L) Then sageBOMrecord.AnalysisCode12 = bomRec.SbAnal12
        If ImportTagList.Contains(1030L) Then sageBOMrecord.AnalysisCode13 = bomRec.SbAnal13
        If ImportTagList.Contains(1031L) Then sageBOMrecord.AnalysisCode14 = bomRec.SbAnal14
        If ImportTagList.Contains(1032L) Then sageBOMrecord.AnalysisCode15 = bomRec.SbAnal15
        If ImportTagList.Contains(1033L) Then sageBOMrecord.AnalysisCode16 = bomRec.SbAnal16
        If ImportTagList.Contains(1034L) Then sageBOMrecord.AnalysisCode17 = bomRec.SbAnal17
        If ImportTagList.Contains(1035L) Then sageBOMrecord.AnalysisCode18 = bomRec.SbAnal18
        If ImportTagList.Contains(1036L) Then sageBOMrecord.AnalysisCode19 = bomRec.SbAnal19
        If ImportTagList.Contains(1037L) Then sageBOMrecord.AnalysisCode20 = bomRec.SbAnal20

    End Function

    ''' <summary>
    ''' Replaces bomRec with a fresh BOMrecord filled from the Sage record, turning the reason
    ''' object and status enum into display text. It returns True on every path, and readBOMitem
    ''' passes that on as isAvalidBOM.
    ''' </summary>
    Private Function readBOMitemRec(ByVal sageBOMrecord As Sage.Manufacturing.BusinessObjects.BillOfMaterials.BomRecord)
        bomRec = Nothing
        bomRec = New BOMrecord

        bomRec.SbChangeRef = sageBOMrecord.ChangeReference
        bomRec.SbQualStd = sageBOMrecord.QualityStandard
        bomRec.SbVersion = sageBOMrecord.BomVersion
        ' A missing reason object and one with an empty code both give ""; otherwise the code and
        ' description are joined by ", ".
        If IsNothing(sageBOMrecord.BomReasonForHoldObject) Then
            bomRec.SbReason = ""
        Else
            If sageBOMrecord.BomReasonForHoldObject.Code = "" Then
                bomRec.SbReason = ""
            Else
                bomRec.SbReason = sageBOMrecord.BomReasonForHoldObject.Code & ", " & sageBOMrecord.BomReasonForHoldObject.Description
            End If
        End If
        Dim status As String = ""
        ' Each status becomes its letter plus its name, e.g. Active gives "A,Active"; any status
        ' not listed gives "na".
        Select Case sageBOMrecord.BomVersionStatus
            Case Sage.Manufacturing.BusinessObjects.BomVersionStatus.[New]
                status = "N,New"

            Case Sage.Manufacturing.BusinessObjects.BomVersionStatus.Active
                status = "A,Active"

            Case Sage.Manufacturing.BusinessObjects.BomVersionStatus.Obsolete
                status = "O,Obsolete"

            Case Sage.Manufacturing.BusinessObjects.BomVersionStatus.Retired
                status = "R,Retired"

            Case Sage.Manufacturing.BusinessObjects.BomVersionStatus.Hidden
                status = "H,Hidden"

            Case Else
                status = "na"
        End Select
        bomRec.SbStatus = status
        bomRec.IsOnHold = sageBOMrecord.IsOnHold

        ' Dates are copied as stored; the 1901 check in ExtractGetTagValue decides whether they
        ' are shown.
        bomRec.SbEffFrom = sageBOMrecord.EffectiveFromDate
        bomRec.SbEffTo = sageBOMrecord.EffectiveToDate

        bomRec.SbAnal1 = sageBOMrecord.AnalysisCode1
        bomRec.SbAnal2 = sageBOMrecord.AnalysisCode2
        bomRec.SbAnal3 = sageBOMrecord.AnalysisCode3
        bomRec.SbAnal4 = sageBOMrecord.AnalysisCode4
        bomRec.SbAnal5 = sageBOMrecord.AnalysisCode5
        bomRec.SbAnal6 = sageBOMrecord.AnalysisCode6
        bomRec.SbAnal7 = sageBOMrecord.AnalysisCode7
        bomRec.SbAnal8 = sageBOMrecord.AnalysisCode8
        bomRec.SbAnal9 = sageBOMrecord.AnalysisCode9
        bomRec.SbAnal10 = sageBOMrecord.AnalysisCode10
        bomRec.SbAnal11 = sageBOMrecord.AnalysisCode11
        bomRec.SbAnal12 = sageBOMrecord.AnalysisCode12
        bomRec.SbAnal13 = sageBOMrecord.AnalysisCode13
        bomRec.SbAnal14 = sageBOMrecord.AnalysisCode14
        bomRec.SbAnal15 = sageBOMrecord.AnalysisCode15
        bomRec.SbAnal16 = sageBOMrecord.AnalysisCode16
        bomRec.SbAnal17 = sageBOMrecord.AnalysisCode17
        bomRec.SbAnal18 = sageBOMrecord.AnalysisCode18
        bomRec.SbAnal19 = sageBOMrecord.AnalysisCode19
        bomRec.SbAnal20 = sageBOMrecord.AnalysisCode20

        Return True
    End Function

#End Region

End Class
