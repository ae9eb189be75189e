' Copies header values from the parsed transaction in the shared `header` field onto a Sage 200
' order object, and links single order lines to job costing projects and cost items. The
' order-level helpers take the order as Object, so each property is resolved by late binding at
' run time and any object exposing those member names can be passed. Before each Sage call a stage
' string is written to Globals.LastErrorPosition2, so the last stage reached is still recorded if
' a later step throws. doTaxOnInvoiceLine builds per-tax-code totals, line by line, in a
' dictionary the caller owns.
Imports Sage.Accounting.POP
Imports GenericParsing
Imports Sage.Accounting.Financials
Imports Sage.Accounting.Commercials
Imports System.Windows.Forms
Imports Sage.Accounting.Common
Imports System.Runtime.InteropServices
Imports Sage.Accounting.PersistentObjects
Imports Sage.Utils.FunctionCaching
Imports Sage.Accounting.TimesheetAndExpenses
Imports Sage.Accounting.ProjectCosting
Imports Sage.Accounting.ProjectCosting.Integration
Imports Sage.Accounting.PriceBook
Imports Sage.Accounting.UserDefinedFields
Imports PostTrans200obj.SageLine200jobCosting

Partial Public Class Sage200postSalePurchTrans
    Inherits Sage200postCommon

    ''' <summary>
    ''' Writes up to twenty analysis codes, with THAnal(1) going to AnalysisCode1 and so on up to
    ''' 20; index 0 of THAnal is never read.
    ''' </summary>
    Private Sub DoAnalysisFields(ByRef DataErrorText As String, ByVal sopOrder As Object)

        Globals.LastErrorPosition2 = "DoAnalysis sage 1"

        With sopOrder
            ' An empty code is skipped rather than written, so the order keeps whatever value it
            ' already had in that slot.
            If header.THAnal(1) <> "" Then .AnalysisCode1 = header.THAnal(1)
            If header.THAnal(2) <> "" Then .AnalysisCode2 = header.THAnal(2)
            If header.THAnal(3) <> "" Then .AnalysisCode3 = header.THAnal(3)
            If header.THAnal(4) <> "" Then .AnalysisCode4 = header.THAnal(4)
            If header.THAnal(5) <> "" Then .AnalysisCode5 = header.THAnal(5)
            If header.THAnal(6) <> "" Then .AnalysisCode6 = header.THAnal(6)
            If header.THAnal(7) <> "" Then .AnalysisCode7 = header.THAnal(7)
            If header.THAnal(8) <> "" Then .AnalysisCode8 = header.THAnal(8)
            If header.THAnal(9) <> "" Then .AnalysisCode9 = header.THAnal(9)
            If header.THAnal(10) <> "" Then .AnalysisCode10 = header.THAnal(10)
            If header.THAnal(11) <> "" Then .AnalysisCode11 = header.THAnal(11)
            If header.THAnal(12) <> "" Then .AnalysisCode12 = header.THAnal(12)
            If header.THAnal(13) <> "" Then .AnalysisCode13 = header.THAnal(13)
            If header.THAnal(14) <> "" Then .AnalysisCode14 = header.THAnal(14)
            If header.THAnal(15) <> "" Then .AnalysisCode15 = header.THAnal(15)
            If header.THAnal(16) <> "" Then .AnalysisCode16 = header.THAnal(16)
            If header.THAnal(17) <> "" Then .AnalysisCode17 = header.THAnal(17)
            If header.THAnal(18) <> "" Then .AnalysisCode18 = header.THAnal(18)
            If header.THAnal(19) <> "" Then .AnalysisCode19 = header.THAnal(19)
            If header.THAnal(20) <> "" Then .AnalysisCode20 = header.THAnal(20)
        End With


    End Sub
    ''' <summary>
    ''' Spare bits and numbers are always copied, spare dates only when not Nothing, and spare text
    ''' only when non-empty; user-defined fields are then written by column name through the order's
    ''' Fields collection.
    ''' </summary>
    Private Sub DoSpareAndUserDefined(ByRef DataErrorText As String, ByVal sopOrder As Object)

        With sopOrder

            Globals.LastErrorPosition2 = "DoSpareAndUserDefined sage 1"

            .SpareBit1 = header.THSpareBit(1)
            .SpareBit2 = header.THSpareBit(2)
            .SpareBit3 = header.THSpareBit(3)

            Globals.LastErrorPosition2 = "DoSpareAndUserDefined sage 2"

            ' A Nothing date is skipped so the order's existing date is not overwritten.
            If Not IsNothing(header.THSpareDate(1)) Then .SpareDate1 = header.THSpareDate(1)
            If Not IsNothing(header.THSpareDate(2)) Then .SpareDate2 = header.THSpareDate(2)
            If Not IsNothing(header.THSpareDate(3)) Then .SpareDate3 = header.THSpareDate(3)

            Globals.LastErrorPosition2 = "DoSpareAndUserDefined sage 3"

            .SpareNumber1 = header.THSpareNumber(1)
            .SpareNumber2 = header.THSpareNumber(2)
            .SpareNumber3 = header.THSpareNumber(3)

            Globals.LastErrorPosition2 = "DoSpareAndUserDefined sage 4"

            If header.THSpareText(1) <> "" Then .SpareText1 = header.THSpareText(1)
            If header.THSpareText(2) <> "" Then .SpareText2 = header.THSpareText(2)
            If header.THSpareText(3) <> "" Then .SpareText3 = header.THSpareText(3)

            Globals.LastErrorPosition2 = "DoSpareAndUserDefined sage 5 User defined"

            If Not IsNothing(header.THuserDefinableHeader) Then
                ' Each entry pairs a transaction tag (the key) with a field whose SQLName gives
                ' the Sage column to set, so the set of columns written depends entirely on the
                ' mapping loaded into the header.
                For Each kvp As KeyValuePair(Of String, zUserDefinables.userdefinedField) In header.THuserDefinableHeader.list
                    Dim field As zUserDefinables.userdefinedField = kvp.Value
                    ' The position text records the tag, column name and value, so if the Fields
                    ' lookup below fails on an unknown column the failing mapping can be
                    ' identified.
                    Globals.LastErrorPosition2 = "DoSpareAndUserDefined on SO Setting PostTrans tag '" & kvp.Key & "' which is defined as Sage 200 fieldname '" & field.SQLName & "' = " & field.fieldValue
                    .Fields(field.SQLName).Value = field.fieldValue
                Next
            End If

        End With
    End Sub


    ''' <summary>
    ''' Only a nonzero THOveralDiscount turns the document discount on; for example 5 sets the type
    ''' to DiscountOfValue and DocumentDiscountPercentValue to 5, while 0 sets NoDiscountOrSurcharge
    ''' and leaves the percent value untouched.
    ''' </summary>
    Private Sub DoFooter(ByRef DataErrorText As String, ByVal sopOrder As Object)

        Globals.LastErrorPosition2 = "DoFooter Stage 1 "

        ' Set discount at order level
        If header.THOveralDiscount <> 0 Then
            sopOrder.DiscountOrSurchargeType = Sage.Accounting.PriceBook.DiscountOrSurchargeTypeEnum.DiscountOfValue
        Else
            sopOrder.DiscountOrSurchargeType = Sage.Accounting.PriceBook.DiscountOrSurchargeTypeEnum.NoDiscountOrSurcharge
        End If
        If header.THOveralDiscount <> 0 Then sopOrder.DocumentDiscountPercentValue = header.THOveralDiscount

    End Sub


    ''' <summary>
    ''' Links one sales order line to job costing by wrapping it in a one-item list for the
    ''' coordinator factory, then sets the project and the revenue cost item; it returns True on
    ''' every path that does not throw.
    ''' </summary>
    Private Function AddJobCostingSales(ByVal prefixError As String, ByVal line As lineClass, ByRef DataErrorText As String, ByVal transLine As Object) As Boolean
        'Adds SOP Order Line to Job Costing Allocations.
        Globals.LastErrorPosition2 = "AddJobCostingSales Stage 1 " & prefixError

        Dim TransLines As New ArrayList
        TransLines.Add(transLine)

        Dim SOPCoordinator As SOPOrderReturnLineCoordinator = SOPOrderReturnLineCoordinatorFactory.Factory.CreateNew(TransLines)

        ' The project is looked up by the line's project code together with the header account
        ' code and is restricted to live jobs.
        SOPCoordinator.Project = Globals.acc.curDB.jobCosting.project.getObjByProjectCode(line.TLProject, CStr(header.THAccCode), SageLine200project.JobGroupTypeEnum.LiveJobOnly)

        Globals.LastErrorPosition2 = "AddJobCostingPurchase Stage 2 " & prefixError & " " & line.TLProject & " " & line.TLCostCode
        ' The cost item is found from project, cost code and phase filter, all taken from the
        ' line.
        Dim projectCostItem As Sage.Accounting.ProjectCosting.PCProjectCostItem = Globals.acc.curDB.jobCosting.projectCostItem.getObj(line.TLProject, line.TLCostCode, line.TLPhaseFilter)

        SOPCoordinator.RevenueProjectCostItem = projectCostItem

        Return True
    End Function

    ''' <summary>
    ''' Adds POP Line to Job Costing Allocations.
    ''' </summary>
    Private Sub AddJobCostingPurchase(ByVal prefixError As String, ByVal line As lineClass, ByRef DataErrorText As String, ByVal transLine As Object)
        ' Unlike the sales path, the project here is looked up by project code alone, with no
        ' account code or job-group filter.
        Globals.LastErrorPosition2 = "AddJobCostingPurchase Stage 1 " & prefixError & " " & line.TLProject & " is this Valid?"

        Dim TransLines As New ArrayList
        TransLines.Add(transLine)

        Dim POPCoordinator As POPOrderLineCoordinator = POPOrderLineCoordinatorFactory.Factory.CreateNew(TransLines)
        POPCoordinator.Project = Globals.acc.curDB.jobCosting.project.getObjByProjectCode(line.TLProject)

        Globals.LastErrorPosition2 = "AddJobCostingPurchase Stage 2 " & prefixError & " " & line.TLProject
        Globals.LastErrorPosition2 = "AddJobCostingPurchase Stage 2 " & prefixError & " " & line.TLProject & " " & line.TLCostCode
        Dim projectCostItem As Sage.Accounting.ProjectCosting.PCProjectCostItem = Globals.acc.curDB.jobCosting.projectCostItem.getObj(line.TLProject, line.TLCostCode, line.TLPhaseFilter)
        ' The purchase coordinator takes the cost item through ProjectCostItem, whereas the sales
        ' coordinator uses RevenueProjectCostItem.
        POPCoordinator.ProjectCostItem = projectCostItem
    End Sub


    ''' <summary>
    ''' Marks the purchase line for direct delivery from the supplier and fills that direct delivery
    ''' address from the header's delivery name, address lines, postcode and contact.
    ''' </summary>
    Private Sub SetStandardItemDeliveryAddress(ByVal popStandardItemLine As Sage.Accounting.POP.POPStandardItemLine)
        ' Sets the delivery address details for an item
        popStandardItemLine.DeliveryDirectFromSupplier = True
        Globals.LastErrorPosition2 = "SetStandardItemDeliveryAddress sage 1"
        With popStandardItemLine.DirectDeliveryAddress
            .DeliveryAddressType = Sage.Accounting.POP.POPDeliveryAddressTypeEnum.Directly
            .Source = 0
            Globals.LastErrorPosition2 = "SetStandardItemDeliveryAddress sage 2"
            .PostalName = header.THDelName
            .AddressLine1 = header.THDelAdd1
            .AddressLine2 = header.THDelAdd2
            .AddressLine3 = header.THDelAdd3
            .AddressLine4 = header.THDelAdd4
            .PostCode = header.THDelPostcode
            .Contact = header.THDelContact
        End With
    End Sub

    ''' <summary>
    ''' Adds one line's net, tax and gross amounts to the running totals for its tax code. The first
    ''' line with a code creates the entry, and later lines add to it. For example, two lines on
    ''' code "1" with nets 100 and 50, tax 20 and 10, and gross 120 and 60 leave net 150, tax 30 and
    ''' gross 180.
    ''' </summary>
    Sub doTaxOnInvoiceLine(ByRef TaxList As Dictionary(Of String, taxTotals), ByRef line As lineClass)

        Dim taxCodeSage200 As String = line.TLTaxCode

        If TaxList.ContainsKey(taxCodeSage200) Then

            Globals.LastErrorPosition2 = "doTaxOnInvoiceLine Stage 1 "

            With TaxList.Item(taxCodeSage200)
                .netOnInvoiceLine = .netOnInvoiceLine + line.netOnInvoiceLine
                .TLTaxManTotAmount = .TLTaxManTotAmount + line.TLTaxManTotAmount
                .TLTotIncluOfTax = .TLTotIncluOfTax + line.TLTotIncluOfTax
            End With

        Else

            Globals.LastErrorPosition2 = "doTaxOnInvoiceLine Stage 2 "
            Dim tax As New taxTotals
            With tax
                .netOnInvoiceLine = line.netOnInvoiceLine
                .TLTaxManTotAmount = line.TLTaxManTotAmount
                .TLTotIncluOfTax = line.TLTotIncluOfTax
            End With
            ' A new code is stored with the line's own amounts as its starting totals.
            TaxList.Add(taxCodeSage200, tax)
        End If

    End Sub

End Class
