' Builds Sage 200 purchase order lines and purchase invoice nominal analysis from the program's
' lineClass records. The additional charge and comment routines follow the same pattern. Each one
' creates a POP line, links it to the order it is given, and copies the description, the requested
' date and the spare fields. It then adds the line to the order, sets the analysis codes and posts
' the line. On rejected input it returns False with DataErrorText set. PIAddLines fills the
' invoice's nominal analysis items and adds each line's net value to a running total held by the
' caller. LastErrorPosition2 is updated before each stage, so a failure shows which step was
' reached.
Imports Sage.Accounting.Common
Imports Sage.Accounting.NominalLedger
Imports Sage.Accounting.SystemManager
Imports Sage.ObjectStore
Imports PostTrans200obj.SharedModule
Imports Sage.Accounting.Company
Imports Sage.Accounting.NumberSequence
Imports Sage.Accounting.OrderProcessing
Imports Sage.Accounting.POP
Imports Sage.Accounting.TaxModule
Imports System.Math
Imports System.Windows.Forms

Partial Public Class Sage200postSalePurchTrans
    Inherits Sage200postCommon


#Region "POaddChargeLine"


    ''' <summary>
    ''' Returns True once the charge line is posted. It returns False for an unknown charge type, a
    ''' quantity above 1, an invalid nominal triple, or failing analysis codes.
    ''' </summary>
    Private Function POAddAdditionalChargeLine(ByVal prefixError As String, ByVal line As lineClass,
                                 ByRef DataErrorText As String, ByVal popOrder As Object,
                                 ByVal popLedger As Sage.Accounting.POP.POPLedger) As Boolean
        LastErrorPosition2 = "POAddAdditionalChargeLine Stage 1 " & prefixError
        Dim additionaChargeLine = New Sage.Accounting.POP.POPAdditionalChargeLine()
        additionaChargeLine.POPOrderReturn = popOrder
        ' The charge type is found by its name in TLAdditionaChargeType. Nothing means the name is
        ' unknown, which leads to the error branch at the end of the method.
        Dim thisAdditionaCharge As Sage.Accounting.POP.POPAdditionalCharge =
                acc.curDB.stock.lookup.POPaddCharge.getObjByName(line.TLAdditionaChargeType)
        LastErrorPosition2 = "POAddAdditionalChargeLine Stage 2 " & prefixError
        If Not thisAdditionaCharge Is Nothing Then
            additionaChargeLine.StoredCharge = thisAdditionaCharge
            ' Only quantities greater than 1 are rejected. A quantity of 0, 0.5 or a negative
            ' number passes and is then overwritten with 1, so the charge is always a single unit.
            If line.TLQty > 1 Then
                DataErrorText = prefixError & "Additional Charge can only have a qty of 1"
                Return False
            End If
            line.TLQty = 1
            LastErrorPosition2 = "POAddAdditionalChargeLine Stage 3 " & prefixError
            ' The unit price becomes the whole charge because the quantity is now 1. For example,
            ' TLUnitPrice 25 with TLQty 0 gives ChargeValue 25.
            additionaChargeLine.ChargeValue = line.TLUnitPrice

            LastErrorPosition2 = "POAddAdditionalChargeLine Stage 4 set noms " & prefixError

            Dim nomSpec As NominalSpecification
            ' The nominal is only overridden when the supplier defaults allow POP nominal codes to
            ' be amended. Otherwise no nominal is assigned here.
            If acc.curDB.supplier.defaults.POPAmendNominalCodes Then
                ' A non-zero database key takes precedence over the code, cost centre and
                ' department triple. When the key is 0 and TLNom is empty, no nominal is set.
                If Not line.TLNomDbKey = 0 Then
                    nomSpec = acc.curDB.gl.getObjNominalSpec(line.TLNomDbKey)
                    additionaChargeLine.NominalSpecification = nomSpec
                Else
                    If line.TLNom <> "" Then
                        Dim thisNomSpec As NominalSpecification = acc.curDB.gl.getObjNominalSpec(line.TLNom, line.TLCC, line.TLDep)
                        If IsNothing(thisNomSpec) Then
                            DataErrorText = "Invalid Nominal code '" & line.TLNom & " " & line.TLCC & " " & line.TLDep
                            Return False
                        Else
                            ' This position text is a hint that is reported if assigning the
                            ' nominal throws.
                            LastErrorPosition2 = "Is System setting to allow Nominal to be updated is OFF?"
                            additionaChargeLine.NominalSpecification = thisNomSpec
                        End If
                    End If
                End If
            End If
            LastErrorPosition2 = "POAddAdditionalChargeLine Stage 6 " & prefixError

            additionaChargeLine.ItemDescription = line.TLDesc
            ' Zero means "not supplied", so StockUnitMultiple is left as it is.
            If Not line.TLQtyMul = 0 Then additionaChargeLine.StockUnitMultiple = line.TLQtyMul
            ' 1 January 1900 stands for "no date". Any other date is appended to the line's
            ' requested delivery dates.
            If Not line.TLReqDelDate = DateSerial(1900, 1, 1) Then additionaChargeLine.RequestedDeliveryDates.Add(line.TLReqDelDate)

            LastErrorPosition2 = "POAddAdditionalChargeLine Stage 7 " & prefixError
            ' Job costing details are only applied when the line names a project.
            If Not line.TLProject = "" Then
                AddJobCostingPurchase(prefixError, line, DataErrorText, additionaChargeLine)
            End If

            With additionaChargeLine
                LastErrorPosition2 = "POAddAdditionalChargeLine sage 91"
                ' Bit, date and number spares are copied only when they are not Nothing. Text
                ' spares are copied only when they are non-empty. This way, absent values never
                ' overwrite the line's own values.
                If Not IsNothing(line.TLSpareBit(1)) Then .SpareBit1 = line.TLSpareBit(1)
                If Not IsNothing(line.TLSpareBit(2)) Then .SpareBit2 = line.TLSpareBit(2)
                If Not IsNothing(line.TLSpareBit(3)) Then .SpareBit3 = line.TLSpareBit(3)

                LastErrorPosition2 = "POAddAdditionalChargeLine sage 92"
                If Not IsNothing(line.TLSpareDate(1)) Then .SpareDate1 = line.TLSpareDate(1)
                If Not IsNothing(line.TLSpareDate(2)) Then .SpareDate2 = line.TLSpareDate(2)
                If Not IsNothing(line.TLSpareDate(3)) Then .SpareDate3 = line.TLSpareDate(3)

                LastErrorPosition2 = "POAddAdditionalChargeLine sage 93"
                If Not IsNothing(line.TLSpareNumber(1)) Then .SpareNumber1 = line.TLSpareNumber(1)
                If Not IsNothing(line.TLSpareNumber(2)) Then .SpareNumber2 = line.TLSpareNumber(2)
                If Not IsNothing(line.TLSpareNumber(3)) Then .SpareNumber3 = line.TLSpareNumber(3)

                LastErrorPosition2 = "POAddAdditionalChargeLine sage 94"
                If Not line.TLSpareText(1) = "" Then .SpareText1 = line.TLSpareText(1)
                If Not line.TLSpareText(2) = "" Then .SpareText2 = line.TLSpareText(2)
                If Not line.TLSpareText(3) = "" Then .SpareText3 = line.TLSpareText(3)
            End With

            ' The line must be in the order's Lines collection before analysis codes are set and
            ' before Post is called. If setAnalysisCodes fails, the method returns False before
            ' Post, and the line has already been added.
            popOrder.Lines.Add(additionaChargeLine)
            If Not setAnalysisCodes(additionaChargeLine, line, DataErrorText) Then Return False
            LastErrorPosition2 = "POAddAdditionalChargeLine Stage 10 " & prefixError
            additionaChargeLine.Post()

        Else
            ' prefixError is placed at the start of the message so the caller can tell which input
            ' line failed.
            DataErrorText = prefixError & "Additional Charge Type '" &
                    line.TLAdditionaChargeType & "' is INVALID"
            Return False
        End If
        Return True
    End Function

#End Region

#Region "POAddCommentLine"

    ''' <summary>
    ''' Uses the same sequence as the charge routine but has no charge lookup, quantity check or
    ''' nominal. The return type is Object, but only True or False is ever returned.
    ''' </summary>
    Private Function POAddCommentLine(ByVal prefixError As String, ByVal line As lineClass,
                ByRef DataErrorText As String, ByVal popOrder As Object) As Object

        LastErrorPosition2 = "POAddCommentLine Stage 1 " & prefixError

        Dim commentLine As New Sage.Accounting.POP.POPCommentLine
        commentLine.POPOrderReturn = popOrder
        commentLine.ItemDescription = line.TLDesc
        LastErrorPosition2 = "POAddCommentLine Stage 21 " & prefixError
        ' The same 1900-01-01 "no date" rule applies as for charge lines.
        If Not line.TLReqDelDate = DateSerial(1900, 1, 1) Then commentLine.RequestedDeliveryDates.Add(line.TLReqDelDate)

        With commentLine
            LastErrorPosition2 = "POAddCommentLine sage 91"
            If Not IsNothing(line.TLSpareBit(1)) Then .SpareBit1 = line.TLSpareBit(1)
            If Not IsNothing(line.TLSpareBit(2)) Then .SpareBit2 = line.TLSpareBit(2)
            If Not IsNothing(line.TLSpareBit(3)) Then .SpareBit3 = line.TLSpareBit(3)

            LastErrorPosition2 = "POAddCommentLine sage 92"
            If Not IsNothing(line.TLSpareDate(1)) Then .SpareDate1 = line.TLSpareDate(1)
            If Not IsNothing(line.TLSpareDate(2)) Then .SpareDate2 = line.TLSpareDate(2)
            If Not IsNothing(line.TLSpareDate(3)) Then .SpareDate3 = line.TLSpareDate(3)

            LastErrorPosition2 = "POAddCommentLine sage 93"
            If Not IsNothing(line.TLSpareNumber(1)) Then .SpareNumber1 = line.TLSpareNumber(1)
            If Not IsNothing(line.TLSpareNumber(2)) Then .SpareNumber2 = line.TLSpareNumber(2)
            If Not IsNothing(line.TLSpareNumber(3)) Then .SpareNumber3 = line.TLSpareNumber(3)

            LastErrorPosition2 = "POAddCommentLine sage 94"
            If Not line.TLSpareText(1) = "" Then .SpareText1 = line.TLSpareText(1)
            If Not line.TLSpareText(2) = "" Then .SpareText2 = line.TLSpareText(2)
            If Not line.TLSpareText(3) = "" Then .SpareText3 = line.TLSpareText(3)
        End With

        ' Lines.Add comes first, then setAnalysisCodes, then Post. The line is not posted when
        ' analysis codes fail.
        popOrder.Lines.Add(commentLine)
        If Not setAnalysisCodes(commentLine, line, DataErrorText) Then Return False

        commentLine.Post()
        Return True
    End Function

#End Region


#Region "PI Part Methods"

    ''' <summary>
    ''' Builds a tab-separated text report of the totals a posting would have used and puts it on
    ''' the Windows clipboard. The report covers the switches, tax, project, analysis, the grand
    ''' totals and each line. Clipboard access needs an STA thread.
    ''' </summary>
    Public Sub PISIdebugPrintDictionary(ByVal TaxList As Dictionary(Of String, taxTotals), ByVal ProjectList As Dictionary(Of String, projRec), ByVal setAnaysisValues As Dictionary(Of String, Decimal), ByVal TotalNetValue As Decimal, ByVal TaxValue As Decimal, ByVal Exception As String)
        Dim PISI As String = ""
        Dim TotalTaxIs As Decimal = 0
        Dim TotalProjIs As Decimal = 0
        Dim TotalAnalysisIs As Decimal = 0

        PISI += "This is the PostTrans figures which would have been posted if successfull" & vbCrLf
        PISI += "Exception:" & Exception & vbCrLf
        PISI += "try breaking into smaller transactions" & vbCrLf & vbCrLf
        PISI += vbCrLf & "Switches" & vbCrLf
        ' Each switch is printed with its current header value next to a note explaining how it
        ' affects the VAT calculation.
        PISI += vbTab & "THTaxIsOveridden" & vbTab & header.THTaxIsOveridden & vbTab & "if ON you are responsible for the VAT calculation, else calculated by PostTrans" & vbCrLf
        PISI += vbTab & "UsesInclusiveTax" & vbTab & header.UsesInclusiveTax & vbTab & "if ON PostTrans calculates VAT from inclusive figure" & vbCrLf

        PISI += vbCrLf & "Tax List (For each Tax code in posting)" & vbCrLf
        PISI += vbTab & "Code" & vbTab & "Rate" & vbTab & "Nett" & vbTab & "TLTaxManTotAmount" & vbTab & "TLTotIncluOfTax" & vbCrLf
        For Each kvp As KeyValuePair(Of String, taxTotals) In TaxList
            ' The tax code is looked up for each key so the report can show its name and rate next
            ' to the accumulated figures.
            Dim thNom As TaxCode = acc.curDB.vat.getObjByCode(kvp.Key)
            PISI += vbTab & thNom.CodeAndName & vbTab & thNom.Rate & vbTab & kvp.Value.netOnInvoiceLine & vbTab & kvp.Value.TLTaxManTotAmount & vbTab & kvp.Value.TLTotIncluOfTax & vbCrLf
            ' Only the manually entered tax amounts are summed into TotalTaxIs.
            TotalTaxIs += kvp.Value.TLTaxManTotAmount
        Next
        PISI += "TotalManTax" & vbTab & TotalTaxIs & vbCrLf

        PISI += vbCrLf & "Project List (Figures to be allocated to Project costing)" & vbCrLf
        PISI += vbTab & "THProject" & vbTab & "Nett" & vbTab & "THCostCode" & vbCrLf
        For Each kvp As KeyValuePair(Of String, projRec) In ProjectList
            PISI += vbTab & kvp.Value.THProject & vbTab & kvp.Value.v & vbTab & kvp.Value.THCostCode & vbCrLf
            ' The v field of each project record is its net value, and these are summed into
            ' TotalProjIs.
            TotalProjIs += kvp.Value.v
        Next
        PISI += "TotalProj" & vbTab & TotalProjIs & vbCrLf

        PISI += vbCrLf & "Anaysis Values (Figures to post to Nominals, excluding anything in Project costing)" & vbCrLf
        PISI += vbTab & "Analysis" & vbTab & "Nett" & vbCrLf
        For Each kvp As KeyValuePair(Of String, Decimal) In setAnaysisValues
            PISI += vbTab & kvp.Key & vbTab & kvp.Value & vbCrLf
            TotalAnalysisIs += kvp.Value
        Next
        PISI += "TotalAnalysis" & vbTab & TotalAnalysisIs & vbCrLf

        PISI += vbCrLf & "Total Values" & vbCrLf
        PISI += vbTab & "TotalNetValue" & vbTab & TotalNetValue & vbTab & "in Sage Posting Obj - should agree to total Analysis + Project costing" & vbCrLf
        PISI += vbTab & "TotalTaxValue" & vbTab & TaxValue & vbTab & "in Sage Posting Obj" & vbCrLf
        ' Gross is net plus tax, taken from the Sage posting object.
        Dim totGross As Decimal = TaxValue + TotalNetValue
        PISI += vbTab & "TotalGrossValue" & vbTab & totGross & vbCrLf
        ' Shows how far the collected figures fall short of gross. For example, net 100 and tax 20
        ' give gross 120. With manual tax 20, project 30 and analysis 70, the difference is 120 −
        ' (20 + 30 + 70) = 0.
        Dim Diiff As Decimal = totGross - (TotalTaxIs + TotalProjIs + TotalAnalysisIs)
        PISI += vbTab & "Difference" & vbTab & Diiff & vbTab & "gross - (TotalTaxValue + TotalBookedToProj + TotalAnalysis)" & vbCrLf & vbCrLf

        PISI += "Lines:" & vbCrLf
        PISI += vbTab & "TLUnitPrice" & vbTab & "TLTaxManTotAmount" & vbTab & "Rate" & vbTab & "TLTotIncluOfTax" & vbCrLf
        ' Iterates the class-level lines dictionary, not any of the parameters.
        For Each kvp As KeyValuePair(Of String, lineClass) In lines
            PISI += vbTab & kvp.Value.TLUnitPrice & vbTab & kvp.Value.TLTaxManTotAmount & vbTab & kvp.Value.TLTotIncluOfTax & vbCrLf
        Next
        ' Clearing first means the clipboard holds only this report afterwards.
        Clipboard.Clear()
        Clipboard.SetText(PISI)
    End Sub
    ''' <summary>
    ''' Fills one nominal analysis item per input line and returns False only when the nominal
    ''' triple cannot be resolved. The line value is unit price times quantity, which is also stored
    ''' back on the line as netOnInvoiceLine. For example, 12.50 × 4 gives 50.
    ''' </summary>
    Private Function PIAddLines(ByVal prefixLine As String, ByVal objPI As Object,
                        ByVal line As lineClass, ByVal LineCount As Long,
                         ByRef DataErrorText As String, ByRef TotalNetValue As Decimal, ByVal isBeingBookedToJobCosting As Boolean,
                         ByVal setAnaysisValues As Dictionary(Of String, Decimal)) As Boolean

        LastErrorPosition2 = "PIAddLines Stage 1 " & prefixLine
        Dim ValueThisLine As Decimal = (line.TLUnitPrice * line.TLQty)
        line.netOnInvoiceLine = ValueThisLine
        Dim thisNominal As Sage.Accounting.TradeLedger.NominalAnalysisItem

        ' The first line reuses the item at index 0, so the invoice must already hold one item.
        ' Each later line adds a new item.
        If LineCount = 1 Then
            thisNominal = objPI.NominalAnalysisItems(0)
        Else
            thisNominal = objPI.NominalAnalysisItems.AddNew
        End If

        LastErrorPosition2 = "PIAddLines Stage 4 " & prefixLine
        ' Unlike charge lines, there is no database-key path and no amend-nominal setting. The
        ' code, cost centre and department must resolve.
        Dim nomSpec As NominalSpecification = acc.curDB.gl.getObjNominalSpec(line.TLNom, line.TLCC, line.TLDep)
        If IsNothing(nomSpec) Then
            DataErrorText = prefixLine & "Invalid Nominal code '" & line.TLNom & " " & line.TLCC & " " & line.TLDep
            Return False
        Else
            LastErrorPosition2 = "Is System setting to allow Nominal to be updated is OFF?"
            thisNominal.NominalSpecification = nomSpec

            LastErrorPosition2 = "PIAddLines Stage 5 " & prefixLine
            thisNominal.Narrative = line.TLDesc
            ' When the line is booked to job costing, the nominal item gets 0. The value still
            ' counts towards the net total. For example, a 50 line booked to a project leaves the
            ' item at 0 and raises TotalNetValue by 50.
            If isBeingBookedToJobCosting Then
                thisNominal.Amount = 0
            Else
                thisNominal.Amount = ValueThisLine
            End If
            ' TotalNetValue is passed ByRef, so each call adds to the caller's running sum across
            ' all lines.
            TotalNetValue = TotalNetValue + ValueThisLine
        End If

        Return True
    End Function

    ''' <summary>
    ''' Does the same nominal lookup and first-item reuse as PIAddLines. It always writes the full
    ''' line value to the nominal item, even for job costing. Only non-job-costed values are
    ''' recorded in setAnaysisValues.
    ''' </summary>
    Private Function PIAddLinesOLD(ByVal prefixLine As String, ByVal objPI As Object,
                        ByVal line As lineClass, ByVal LineCount As Long,
                         ByRef DataErrorText As String, ByRef TotalNetValue As Decimal, ByVal isBeingBookedToJobCosting As Boolean,
                         ByVal setAnaysisValues As Dictionary(Of String, Decimal)) As Boolean
        LastErrorPosition2 = "PIAddLines Stage 1 " & prefixLine
        ' The line value is unit price times quantity and is stored as netOnInvoiceLine, the same
        ' as in PIAddLines.
        Dim ValueThisLine As Decimal = (line.TLUnitPrice * line.TLQty)
        line.netOnInvoiceLine = ValueThisLine
        If LineCount = 1 Then
            LastErrorPosition2 = "PIAddLines Stage 2 " & prefixLine
            Dim thisNominal As Sage.Accounting.TradeLedger.NominalAnalysisItem = objPI.NominalAnalysisItems(0)
            Dim nomSpec As NominalSpecification = acc.curDB.gl.getObjNominalSpec(line.TLNom, line.TLCC, line.TLDep)
            If IsNothing(nomSpec) Then
                DataErrorText = "Invalid Nominal code '" & line.TLNom & " " & line.TLCC & " " & line.TLDep
                Return False
            Else
                LastErrorPosition2 = "Is System setting to allow Nominal to be updated is OFF?"
                thisNominal.NominalSpecification = nomSpec

                LastErrorPosition2 = "PIAddLines Stage 3 " & prefixLine
                thisNominal.Narrative = line.TLDesc
                thisNominal.Amount = ValueThisLine
                TotalNetValue = TotalNetValue + ValueThisLine
            End If
        Else
            LastErrorPosition2 = "PIAddLines Stage 4 " & prefixLine
            Dim thisNominal As Sage.Accounting.TradeLedger.NominalAnalysisItem =
                                    objPI.NominalAnalysisItems.AddNew
            Dim nomSpec As NominalSpecification = acc.curDB.gl.getObjNominalSpec(line.TLNom, line.TLCC, line.TLDep)
            If IsNothing(nomSpec) Then
                DataErrorText = prefixLine & "Invalid Nominal code '" & line.TLNom & " " & line.TLCC & " " & line.TLDep
                Return False
            Else
                LastErrorPosition2 = "Is System setting to allow Nominal to be updated is OFF?"
                thisNominal.NominalSpecification = nomSpec

                LastErrorPosition2 = "PIAddLines Stage 5 " & prefixLine
                thisNominal.Narrative = line.TLDesc
                thisNominal.Amount = ValueThisLine
                TotalNetValue = TotalNetValue + ValueThisLine
            End If
        End If
        LastErrorPosition2 = "PIAddLines Stage 6 " & prefixLine
        If Not isBeingBookedToJobCosting Then
            ' Records the value against the line's analysis in the dictionary, which the debug
            ' report later totals as TotalAnalysis.
            addTosetAnaysisValues(ValueThisLine, line, setAnaysisValues)
        End If
        Return True
    End Function

    ''' <summary>
    ''' Writes a numbered list (starting at 1) of each nominal analysis item's specification and
    ''' amount to the debug output. Debug.Print is only compiled into debug builds.
    ''' </summary>
    Public Sub debugNominalAnalysisItem(ByVal objPI As Object)
        Dim i As Long = 1
        For Each thisNominal As Sage.Accounting.TradeLedger.NominalAnalysisItem In objPI.NominalAnalysisItems
            Debug.Print(i & " " & thisNominal.NominalSpecification.ToString & " " & thisNominal.Amount)
            i += 1
        Next
    End Sub
#End Region

End Class
