' Runs a spreadsheet import that edits Sage 200 transactions row by row, handing each accepted row
' to a Sage200Import_EditTrans object. That object fills one shared zSage200TransactionStatus with
' add, update, delete and error counts. The loop first skips leading rows marked POSTED, then
' routes rows to a header step, a line step or both. After the loop one save is requested if
' anything was handed over, a summary box is shown and usage counts are posted. Only the pro
' version gets past the check that comes before any row is read.
Imports Sage.Accounting.Purchase
Imports Sage.Accounting.SalesOrderProcessing
Imports Sage.Accounting.Stock
Imports Sage.Accounting.Nominal
Imports Sage.Accounting.PurchaseOrderProcessing
Imports Sage.Accounting.Banking
Imports Sage.Accounting.Sales
Imports Sage.Accounting.Expenses
Imports Sage.Accounting.VAT
Imports Sage.Accounting.Shared

Imports Sage.Accounting
Imports Sage.Accounting.SystemSettings
Imports Sage.Accounting.BankStatementImport
Imports VB = Microsoft.VisualBasic

Public Class importEditTransaction
    Inherits zTransactionFunctions

    ''' <summary>
    ''' When False, an import that changed nothing and had no errors shows the normal summary box
    ''' instead of "Nothing to do...".
    ''' </summary>
    Public showMsgIfNothingIMported As Boolean = True
    ''' <summary>
    ''' A separate instance that is used only to decide whether the row loop keeps going.
    ''' </summary>
    Private transFunctions As New zTransactionFunctions
    ''' <summary>
    ''' Passed on unchanged to the Sage200Import_EditTrans constructor.
    ''' </summary>
    Private importType As zSage200importType

    Public Sub New(ByVal _importType As zSage200importType)
        importType = _importType
    End Sub

    Public Sub Import_EditTransaction()
        Dim useStats As zUseStats
        Dim lineNo As Long
        Dim templateRowCount As Long

        setLastPos("Import_EditTransaction : Initialisation " & templateStructure.TemplateType_TypeName, "x")


        windowManager.frmStatusShow("Import Edit Transaction " & templateStructure.TemplateType_TypeName)
        windowManager.frmStatusUpdate("Opening Data Connection", "")

        Dim licenseLimit As Boolean = registration.ApplyEvalRestrictions()
        Dim transCount As Long = 1
        Dim transLimit As Integer = 3
        Dim lastUpdateMsg As Long = 0
        Dim errorMsg As String = ""


        ' Header values are read before the group tag lookup further down, which asks
        ' transHeaderMappings for tag 239.
        templateStructControl.ReadTransHeaderValues()


        Dim transactionStatus As New zSage200TransactionStatus

        ' Without the pro version the method exits before settings are loaded or any row is
        ' touched.
        If Not registration.isProVersion("Import Edit Transaction (PRO)", False) Then
            registration.isProVersion("Import Edit Transaction (PRO)", True)
            MsgBox("Must be Pro version to Edit Transactions", MsgBoxStyle.Critical, ApplicationName)
            Exit Sub
        End If

        Dim importEditTranClass As New Sage200Import_EditTrans(importType)


        importEditTranClass.startByGettingsSettings()


        LastErrorPosition2 = "Import_Transaction stage 30"

        LastErrorPosition2 = "RowGetEOFText "

        templateStructure.RowImportStartProcess()

        ' Leading rows whose first tag starts with POSTED are skipped. If rows run out, the jump
        ' goes past the loop and the save, straight to closing the status window and showing the
        ' summary.
        Dim tmpStr As String = templateStructure.TagRowImportGet(1, False)
        Do Until VB.Left(tmpStr, 6) <> "POSTED"
            If Not templateStructure.RowImportNext() Then GoTo endProcessingLoop
            tmpStr = templateStructure.TagRowImportGet(1, False)
        Loop


        ' Passed with the EOF text to ShouldCarryOnProcessing as the row limit for the loop.
        templateRowCount = 78

        lineNo = 0
        ' The columns of tags 2, 237, 7, 6 and 195 are set as the EOF columns before RowGetEOFText
        ' is first called.
        templateStructure.MainColumnEOFNo = templateStructure.tagDefinitions.GetTagByID(2).ExcelColumnNo
        templateStructure.SecondaryColumnEOFNo = templateStructure.tagDefinitions.GetTagByID(237).ExcelColumnNo
        templateStructure.ThirdColumnEOFNo = templateStructure.tagDefinitions.GetTagByID(7).ExcelColumnNo
        templateStructure.ForthColumnEOFNo = templateStructure.tagDefinitions.GetTagByID(6).ExcelColumnNo
        templateStructure.FithColumnEOFNo = templateStructure.tagDefinitions.GetTagByID(195).ExcelColumnNo



        ' A header value for tag 239 is the default group. If tag 239 has a column, each row's own
        ' value overrides it.
        Dim groupTagNo As Long = templateStructure.tagDefinitions.GetTagByID(239).ExcelColumnNo

        Dim groupTagValue As String = ""

        If transHeaderMappings.IsHeaderTagIDinHeader(239) Then
            groupTagValue = transHeaderMappings.GetHeaderCellValueByTagID(239)
        End If

        Dim templateEOFText As String = templateStructure.RowGetEOFText()


        Dim groupName As String = ""

        Dim SaveNeeded = False

        importEditTranClass.startByGettingsSettings()


        LastErrorPosition2 = "Import_Transaction stage 40"



        Do While transFunctions.ShouldCarryOnProcessing(templateEOFText, templateRowCount)
            LastErrorPosition2 = "Import_Transaction stage 100 line " & lineNo
            windowManager.frmStatusUpdate("Reading Row:" & templateStructure.RowCurrent & " " & templateEOFText, "Add:" & transactionStatus.Count_Add & " , Update:" & transactionStatus.Count_Update & ", Warnings:" & templateStructure.WarningCount & " Errors:" & transactionStatus.Count_Error)

            If templateEOFText <> "" Then

                Dim tmpTag As String = groupTagValue
                If groupTagNo > 0 Then

                    tmpTag = templateStructure.TagRowImportGet(239, False)

                End If
                ' An empty value keeps the previous groupName, so a group carries over to later
                ' rows until a new non-empty value appears.
                If tmpTag <> "" Then groupName = tmpTag

                ' A row must pass the general check first. Check 2 sends it to the header step and
                ' check 1 to the line step, so one row can do both, header first.
                If templateStructure.RowCRCCheck() Then


                    If templateStructure.RowCRCCheck(2) Then

                        ' On failure the jump skips the save and the summary, but errorMsg is
                        ' still shown and usage is still posted.
                        If Not importEditTranClass.ImportHeader(transactionStatus, groupName, errorMsg) Then
                            windowManager.frmStatusClose()
                            GoTo endProcessing
                        End If
                        SaveNeeded = True
                    End If

                    If templateStructure.RowCRCCheck(1) Then


                        If Not importEditTranClass.ImportLine(transactionStatus, groupName, errorMsg) Then
                            windowManager.frmStatusClose()
                            GoTo endProcessing
                        End If
                        SaveNeeded = True
                        ' Only line imports advance this counter. With frmStatusUpdateEvery at 50,
                        ' the stop button is polled after every 50th line and the counter then
                        ' restarts from 0.
                        lastUpdateMsg += 1


                    End If
                End If
            End If

            If lastUpdateMsg = windowManager.frmStatusUpdateEvery Then

                If windowManager.frmStatusIsStop Then
                    Exit Do
                End If
                lastUpdateMsg = 0
            End If


            ' The row is finished and the cursor advanced before the EOF text is re-read for the
            ' next loop test.
            templateStructure.RowImportEndRowProcess()
            templateStructure.RowImportNext()
            templateEOFText = templateStructure.RowGetEOFText()

            lineNo += 1

        Loop


        ' A single save covers every header and line handed over during the loop.
        If SaveNeeded Then
            importEditTranClass.SaveTransactionAtEnd(transactionStatus, errorMsg)


        End If


        ' A save error skips the summary and goes straight to the error box.
        If errorMsg <> "" Then GoTo endProcessing

endProcessingLoop:

        windowManager.frmStatusClose()


        templateStructure.RowImportEndProcess()


        Dim msgDeletes As String = ""

        If transactionStatus.Count_Delete > 0 Then
            msgDeletes = ", " & transactionStatus.Count_Delete & " deleted, "
        End If


        Dim msg As String = "Imported " & transactionStatus.Count_Add & " new, " & transactionStatus.Count_Update & " updated records, with " & msgDeletes & templateStructure.WarningCount & " warnings, " & transactionStatus.Count_Error & " errors."
        If transactionStatus.Count_Add = 0 And transactionStatus.Count_Update = 0 And transactionStatus.Count_Delete = 0 And transactionStatus.Count_Error = 0 And showMsgIfNothingIMported Then
            msg = "Nothing to do..."
            MsgBox(msg, vbInformation, ApplicationName & " : Import " & templateStructure.TemplateType_TypeName)
        Else
            MsgBox(msg, vbInformation, ApplicationName & " : Import " & templateStructure.TemplateType_TypeName)
        End If


        ' Clearing the message keeps the error box from showing on the normal path.
        errorMsg = ""

endProcessing:


        If errorMsg <> "" Then
            MsgBox(errorMsg, MsgBoxStyle.Critical, ApplicationName)
        End If

        ' Usage is posted on every path that reaches endProcessing, keyed by the upper-cased
        ' current cell with "ED" appended.
        useStats = New zUseStats(settings.NetWorkDirectory, registrationV2.LicenseID)
        useStats.postUseage(UCase(templateStructControl.GetCurrentAlCell) & "ED", transactionStatus.Count_Add, transactionStatus.Count_Update, transactionStatus.Count_Delete)
        useStats = Nothing


    End Sub

    ''' <summary>
    ''' Only records the start position and a finished marker. No rows are read.
    ''' </summary>
    Public Sub Import_EditTransactionOLD()

        setLastPos("Import_EditTransaction : Initialisation " & templateStructure.TemplateType_TypeName, "x")

        LastErrorPosition2 = "Import_Transaction DONE"
    End Sub
End Class
