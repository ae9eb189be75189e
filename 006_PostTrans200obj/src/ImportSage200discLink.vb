' Imports rows that link discounts to customer discount groups, using the same summary dialog
' pattern as the other import classes before calling Import_Static_TopLevel. A shared helper
' (discountBreaks) is reset at the start of each row and supplies tag validation. ImportRow reads
' the ID, code and two group tags, then passes the row to importStockRow or importGrpRow depending
' on which group tag is filled.
Imports Sage.Accounting.Common

Partial Public Class ImportSage200discLink
    Inherits ImportCommon

    ''' <summary>
    ''' Shared across rows; ImportRow clears its cache before reading each row.
    ''' </summary>
    Private discountBreaks As New ImportSage200_discQty

    Public Sub Import()
        importType = zSage200importType.Sage200discGrp

        Dim sTitle = "Import Discount Link Records"

        Dim sMsg = "Importing into:<b>" & acc.CurrentOLECode & " " & acc.curDB.CompanyList_Name & "</b> <small>(Changed in [Setup] window)</small><br><br>"

        sMsg &= "<b>IMPORTANT</b>: Please make sure you have read the instructions and watched the training video " & _
        "before using this import functionality.</br></br>"

        sMsg &= "You can <b>ADD</b> or <b>DELETE</b> extracted records. </br></br>"

        sMsg &= "<b>EDIT</b> extracted records is not allowed.  " & _
        "Any allocations of Stock Discount to a Customer Discount Group will overwrite any others which exist for that " & _
        "stock code.</br></br>"

        sMsg &= "<h3>Performance Tip:</h3> "
        sMsg &= "Tag DlPriceSummary shows a summary of discounts.  If this is not needed then remore to increase extraction performance.</br></br>"

        sMsg &= templateStructure.tagDefinitions.GetDevNotesIfNeedBe

        sMsg &= "</br></br><small><b><strong>Please note:</strong></b> Every effort has been made to make sure this software posts the correct data, but " & _
                "due to it’s complexity and combination of uses, please verify the imported transactions for your specific use.<br><br>" & _
                "For efficiency PostTrans reads and stores sundry data such as Nominal, VAT, Analysis Codes etc. records in memory.  If changes " & _
                "are made in Sage 200, which PostTrans has not reread press [Setup] and select ‘Options >> Clear Cached Data’ menu option</small>"
        ' Every underscore in the message, dev notes included, becomes five non-breaking spaces.
        sMsg = sMsg.Replace("_", "&nbsp;&nbsp;&nbsp;&nbsp;&nbsp;")

        Dim os As New zWindowManager.SummaryDisplayOptionsClass
        os.HideCancelALLBut = True

        If windowManager.frmSummaryDisplay(templateStructControl.GetCurrentAlCell, True, sTitle, sMsg, os) = "OK" Then
            Import_Static_TopLevel()
        End If

    End Sub

    Public Function validateTags() As Boolean
        Return discountBreaks.validateTags
    End Function

    Public Overrides Function ImportRow() As Boolean
        Dim r As Boolean = False

        discountBreaks.ResetAllCache()

        Dim sError As String = ""
        ' Tag 5 holds the numeric discount ID and tag 10 the discount code text; both are passed
        ' to whichever row routine runs.
        Dim cDiscountID As Long = CLng(ConvertStringToDouble(templateStructure.TagRowImportGetString(templateStructure.tagDefinitions.GetTagByID(5), True, False)))
        Dim cDiscountIDText = templateStructure.TagRowImportGetString(templateStructure.tagDefinitions.GetTagByID(10), True, True)
        Dim customerProdGroup As String = templateStructure.TagRowImportGetString(templateStructure.tagDefinitions.GetTagByID(11), True, False)
        Dim customerGroup As String = templateStructure.TagRowImportGetString(templateStructure.tagDefinitions.GetTagByID(12), True, False)

        ' When both group tags are filled, neither routine runs and the row returns False.
        If customerProdGroup <> "" And customerGroup <> "" Then

        Else
            ' Tag 11 takes precedence. When it is empty, importGrpRow runs with tag 12's value,
            ' even if that value is also empty.
            If customerProdGroup <> "" Then
                r = importStockRow(cDiscountIDText, cDiscountID, sError, customerProdGroup)
            Else
                r = importGrpRow(cDiscountIDText, cDiscountID, sError, customerGroup)
            End If

        End If

        Return r
    End Function

End Class
