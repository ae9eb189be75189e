' Turns sales or purchase invoice and credit rows that carry stock into stock adjustments. Callers
' first feed rows through add, which keeps the usable ones in the transLines dictionary keyed by
' row number. PostTransaction then posts each kept row as its own Sage200postADJ, outward for the
' sales side and inward otherwise. Any error for a row is appended to that row through
' templateStructure.postUpdateRowsAfterPosting. LastErrorPosition2 is updated as each stage and
' row is reached.
Imports Sage.Accounting
Imports Sage.Accounting.Common
Imports Sage.Accounting.StockAdminister


Public Class Sage200ImportTransPIA_SIA_PostAdjustment

    '---------------------------

    Private transLines As New Dictionary(Of Long, transLinesObj)

    '---------------------------
    Public Sub add(ByVal line As Sage200postSalePurchTrans.lineClass, ByRef DataErrorText As String,
                   ByVal SalesSide As Boolean)
        ' Rows with no stock code or a zero quantity are dropped without setting any error,
        ' because they have no stock to adjust.
        If line.TLStock = "" Or line.TLQty = 0 Then Exit Sub

        ' A stock row needs a warehouse. Without one, the row is not kept, and the caller learns
        ' this only through DataErrorText.
        If line.TLWarehouse = "" Then
            DataErrorText = "No WAREHOUSE specified for PIA/SIA in row:" & line.RowNumber
            Exit Sub
        End If

        ' Quantity and cost come from the adjustment-specific properties TLQtyForAdjustment and
        ' TLUnitPriceForAdjustment. TLQty is used only by the skip test above.
        Dim transLine As New transLinesObj With {
            .STOCK_CODE = line.TLStock,
            .DETAILS = line.TLDesc,
            .PROJECT = line.TLProject,
            .COSTCODE = line.TLCostCode,
            .costPrice = line.TLUnitPriceForAdjustment,
            .TLBatSerial = line.SerBat.TLBatSerial,
            .TLBatSerRef = line.SerBat.TLBatSerRef,
            .TLSellByDate = line.SerBat.TLSellByDate,
            .TLUseByDate = line.SerBat.TLUseByDate,
            .QUANTITY = line.TLQtyForAdjustment,
            .WAREHOUSE = line.TLWarehouse,
            .BIN = line.TLBin,
            .RowNumber = line.RowNumber
        }

        ' Dictionary.Add throws if the same RowNumber is added twice, so each sheet row may be
        ' added at most once per instance.
        transLines.Add(line.RowNumber, transLine)
    End Sub

    '---------------------------
    Public Function PostTransaction(ByRef DataErrorText As String,
                                    ByVal REFERENCE As String,
                                    ByVal SalesSide As Boolean) As Boolean
        Dim transPosted As Boolean

        ' LastErrorPosition2 records how far posting got, down to the row, so a failure can be
        ' traced to a stage and row.
        LastErrorPosition2 = "SIA_PIA_PostTransaction stage 10"
        Dim TagCol As Int64
        TagCol = templateStructure.tagDefinitions.GetTagColumnByID(1)


        ' These texts are used if any row gets an error written back to it after posting.
        templateStructure.postUpdateRowsAfterPosting.secondryPostingTitleIfErrors = "Error posting Stock Adjustment"
        templateStructure.postUpdateRowsAfterPosting.secondryPostingDescIfErrors = "One or more error occured while posting the stock adjustment, please see errors written to line and manually resolve."

        transPosted = True
        Dim errorsString As String = ""
        Dim lineCount As Int64 = 1
        Dim ReferenceUsed As String = ""
        ' Each row becomes its own adjustment header and line. A failed row does not stop the rows
        ' after it from being posted.
        For Each k As KeyValuePair(Of Long, transLinesObj) In transLines

            Dim line As transLinesObj = k.Value

            LastErrorPosition2 = "SIA_PIA_PostTransaction stage 10 line " & line.RowNumber

            'Make PIA / SIA transaction:
            Dim newADJHead As New Sage200postADJ

            ' init must run before the header and line are filled in.
            newADJHead.init()

            With newADJHead.header
                If SalesSide Then
                    'IMPORTANT Reverse -ve SALES Invoice to +ve Stock
                    'IMPORTANT Reverse -ve PURCHASE Credit to +ve Stock

                    .SetType(Sage200postADJ.Sage200ADJType.adjOUT)
                Else
                    'IMPORTANT +ve SALES Credit to +ve - Stock
                    'IMPORTANT +ve PURCHASE Invoice to +ve - Stock

                    .SetType(Sage200postADJ.Sage200ADJType.adjIN)
                End If

                'this goes into "Internal Ref" in the Header and allows us to trace it easier:
                .THTranRef2 = Format(Now, "dd HH:mm ss")

                ' The transaction date is the posting time, not a date taken from the source row.
                .THTransDate = newADJHead.simplifyDate(Now)


            End With

            LastErrorPosition2 = "SIA_PIA_PostTransaction stage 20 line " & line.RowNumber


            ' Every adjustment made in this call shares the same REFERENCE.
            newADJHead.header.THTranRef = REFERENCE

            With newADJHead.line
                .TLStock = line.STOCK_CODE
                .TLQty = line.QUANTITY
                .TLCostPrice = line.costPrice
                .TLLoc = line.WAREHOUSE
                .TLBin = line.BIN
                .SerBat.TLBatSerial = line.TLBatSerial
                .SerBat.TLSellByDate = line.TLSellByDate
                .SerBat.TLUseByDate = line.TLUseByDate
                .SerBat.TLBatSerRef = line.TLBatSerRef
            End With


            'POST TRANSACTION >>>>
            LastErrorPosition2 = "SIA_PIA_PostTransaction stage 30 line " & line.RowNumber
            ' transPosted stays False once any row fails, so the value returned is True only when
            ' every row posted, or when no rows were added.
            transPosted = newADJHead.PostTransaction(DataErrorText) And transPosted
            'POST TRANSACTION <<<<
            newADJHead = Nothing


            ' A non-empty DataErrorText is appended to the row's existing content with the prefix
            ' "Adj Error:". It is not written as a replacement.
            If DataErrorText <> "" Then
                templateStructure.postUpdateRowsAfterPosting.addChange(line.RowNumber,
           "Adj Error:" & DataErrorText, True,
           zTemplateStructure.zpostUpdateRowsAfterPosting.changeType.append)

            End If

            errorsString = ""

            line = Nothing
            lineCount += 1
        Next

        If errorsString <> "" Then
            Dim TagColLetter As Int64
            TagColLetter = templateStructure.tagDefinitions.GetTagColumnLetterByID(1)

            errorsString = "Errors occured when posting the Stock adjustment (listed in Column " & TagColLetter & ":" & vbCrLf & errorsString & vbCrLf & "The stock will not have been adjusted.  This list is on the clipboard."
            System.Windows.Forms.Clipboard.Clear()
            System.Windows.Forms.Clipboard.SetText(errorsString)

            'show errors:
            MsgBox(errorsString, MsgBoxStyle.Critical, ApplicationName)
        End If

        LastErrorPosition2 = "SIA_PIA_PostTransaction DONE"
        ' False if any row's post returned False. True if every row posted or no rows were kept.
        Return transPosted
    End Function

    '---------------------------
    Public Class transLinesObj
        ''' <summary>
        ''' Fields are filled by add. RowNumber links each adjustment back to the sheet row for
        ''' error write-back.
        ''' </summary>
        Public STOCK_CODE As String = ""
        Public DETAILS As String = ""
        Public PROJECT As String = ""
        Public COSTCODE As String = ""
        Public WAREHOUSE As String = ""
        Public BIN As String = ""
        Public costPrice As Decimal = 0D
        Public QUANTITY As Double = 0
        Public RowNumber As Int64 = 0

        Public TLBatSerial As String = ""
        ''' <summary>
        ''' Sell-by and use-by dates default to 1 January 1900 unless the source row supplies them.
        ''' </summary>
        Public TLSellByDate As Date = DateSerial(1900, 1, 1)
        Public TLUseByDate As Date = DateSerial(1900, 1, 1)
        Public TLBatSerRef As String = ""
    End Class
End Class
