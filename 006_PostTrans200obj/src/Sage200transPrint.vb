' Prints, previews, e-mails or saves as PDF a single Sage 200 sales order, sales quote, sales
' invoice or purchase order, either through the Sage 200 reporting service or by writing a request
' file for a separate print server process. A caller fills the shared params object (document
' number, Ref, destination, form name and mail fields), may call showDialog to let the user adjust
' them, then calls PrintTransaction. With UseRemoteServer set, PrintTransaction hands the job to
' PrintToRemoteServer. Otherwise it maps the first two letters of Ref to a transaction type and
' calls a lookup method, which runs params.init to build the title, mail text and PDF path and
' then passes the found document to PrintActualTransaction. Status text goes through
' windowManager, and LastErrorPosition2 is updated before each risky step so error messages and
' logs show the last step reached.
Imports GenericParsing
Imports Sage.Accounting
Imports Sage.Accounting.Common
Imports Sage.Accounting.Exceptions
Imports Sage.Accounting.Reporting
Imports Sage.Accounting.SalesLedger
Imports Sage.Accounting.SOP
Imports Sage.ObjectStore

''' <summary>
''' Holds one print request in params, plus the setting that decides whether it is rendered here or
''' by the remote print server; the methods read and update params rather than taking these values
''' as arguments.
''' </summary>
Public Class Sage200transPrint
    ''' <summary>
    ''' The numeric values 0 to 3 are written into the remote request file, so the order of these
    ''' members is part of that file's format.
    ''' </summary>
    Enum transPrintDestination
        preview
        printer
        email
        PDF
    End Enum
    ''' <summary>
    ''' Short codes for the document kinds; none is the value PrintTransaction checks to reject a
    ''' Ref it cannot map, and only SO, SI, SQ and PO are dispatched there.
    ''' </summary>
    Enum Sage200PrintTransType
        none
        SQ
        SP
        SO
        SI
        SC
        PO
        PI
        PC
        ' The names the transaction import prints under.
        SalesQuote = SQ
        SalesOrder = SO
        PurchaseOrder = PO
        SalesInvoice = SI
    End Enum
    ''' <summary>
    ''' Mutable set of values for one print job, shared by every method of the outer class through
    ''' params. init must run before a document is rendered, because it fills formatedTransDoNumber,
    ''' Ref and DocFilename, which the lookups and PrintActualTransaction read.
    ''' </summary>
    Class Sage50PrintParams
        ''' <summary>
        ''' Set by PrintTransaction from the prefix of Ref; PrintActualTransaction also uses it to
        ''' pick the name of the document number criterion.
        ''' </summary>
        Public transactionType As Sage200PrintTransType = Sage200PrintTransType.none
        Public Destination As transPrintDestination
        ''' <summary>
        ''' init formats this to ten zero-padded digits, and the lookups filter on that padded text.
        ''' </summary>
        Public DocNumber As Long
        Public formatedTransDoNumber As String = ""
        Public DocFilename As String = ""

        Public Title As String = ""
        Public Ref As String = ""
        ''' <summary>
        ''' Assigned to the report's FileName before each run, so it selects the report to run; it
        ''' is also sent as Filename in the remote request.
        ''' </summary>
        Public formNameOrFilename As String

        Public EmailTO As String = ""
        Public EmailCC As String = ""
        Public EmailSubject As String = ""
        Public EmailBody As String = ""
        ''' <summary>
        ''' This field, not emailAttachments, is the one written to the remote request file.
        ''' </summary>
        Public EmailSttachments As String = ""

        Public emailAttachments As String = ""
        Public emailToaCC As String = ""
        Public emailOfferOthers As String = ""

        Public noCopiesToPrint As Long = 1

        Public CheckEmailFlg As Boolean
        Public CheckPrintFlg As Boolean

        Public PrinterName As String = ""
        ''' <summary>
        ''' PrintActualTransaction reads this to suppress its e-mail sent message box.
        ''' </summary>
        Public Silent As Boolean

        ''' <summary>
        ''' Prepares the job for one document kind: DocTypeTxt is the readable name used in titles
        ''' and mail text, _DocTypeShortTxt the prefix for the REF replacement and the PDF file
        ''' name. It must run after DocNumber, Destination and any custom Title, EmailSubject and
        ''' EmailBody are set, since it derives the rest from them.
        ''' </summary>
        Sub init(DocTypeTxt As String, _DocTypeShortTxt As String)

            ' The status text uses Ref as it stands on entry, before it is rebuilt below.
            Select Case Destination
                Case transPrintDestination.printer
                    windowManager.frmStatusShow("Printing " & Ref)
                Case transPrintDestination.email
                    windowManager.frmStatusShow("e-mailing " & Ref)
                Case transPrintDestination.preview
                    windowManager.frmStatusShow("Preview " & Ref)
                Case transPrintDestination.PDF
                    windowManager.frmStatusShow("Creating PDF " & Ref)
            End Select

            windowManager.frmStatusUpdate("Preparing data", "")

            ' Example: DocNumber 42 gives 0000000042, so with Sales Order the Ref becomes Sales
            ' Order 0000000042.
            formatedTransDoNumber = Format(DocNumber, "0000000000")

            ' A Title set by the caller is kept; only an empty one gets the default.
            If Title = "" Then Title = DocTypeTxt & " " & formatedTransDoNumber

            Ref = DocTypeTxt & " " & formatedTransDoNumber
            ' The short-name form fills the REF placeholder, for example SalesOrder 0000000042,
            ' while Ref and the defaults use the readable name.
            Dim reference = (_DocTypeShortTxt & " " & Format(DocNumber, "0000000000"))

            ' A caller-supplied subject keeps its text with every REF replaced; String.Replace is
            ' case-sensitive, so ref in lower case is left as it is.
            If EmailSubject = "" Then
                EmailSubject = DocTypeTxt & " " & formatedTransDoNumber
            Else
                EmailSubject = EmailSubject.Replace("REF", reference)
            End If

            If EmailBody = "" Then
                EmailBody = "Please find attached " & DocTypeTxt & " " & formatedTransDoNumber & "."
            Else
                EmailBody = EmailBody.Replace("REF", reference)
            End If

            ' Older PDFs of this document kind in the working directory are deleted first so the
            ' plain file name is normally free.
            Tools.file.DeleteAllFilesInDirWith(settings.LocalWokingDirectory, _DocTypeShortTxt & "*.pdf")

            ' 65 is the character code of A, the first suffix letter tried.
            Dim asciiNo As Long = 65
            DocFilename = settings.LocalWokingDirectory & "\" & _DocTypeShortTxt & "_" & Format(DocNumber, "0000000000") & ".pdf"
            ' If the plain name still exists, for example because a reader holds the file open, a
            ' letter is appended: SalesOrder_0000000042_A.pdf, then _B and so on until a name is
            ' free.
            If My.Computer.FileSystem.FileExists(DocFilename) Then
                DocFilename = settings.LocalWokingDirectory & "\" & _DocTypeShortTxt & "_" & Format(DocNumber, "0000000000") & "_" & Chr(asciiNo) & ".pdf"
                Do Until Not My.Computer.FileSystem.FileExists(DocFilename)
                    asciiNo += 1
                    DocFilename = settings.LocalWokingDirectory & "\" & _DocTypeShortTxt & "_" & Format(DocNumber, "0000000000") & "_" & Chr(asciiNo) & ".pdf"
                Loop
            End If
        End Sub
    End Class

    ''' <summary>
    ''' Single shared job; each print call reads and overwrites its fields, so one instance serves
    ''' one job at a time.
    ''' </summary>
    Public params As New Sage50PrintParams

    ''' <summary>
    ''' With the default True, PrintTransaction does not render locally; it only writes a request
    ''' file.
    ''' </summary>
    Public UseRemoteServer As Boolean = True 'turns on/off sending to the remote print server

    ''' <summary>
    ''' Shows the print form for the current params with the two check boxes preset, and returns
    ''' True only when the form's ret is OK. The form receives this object through populateData, and
    ''' the chosen flags are copied back into params whether or not the user confirmed.
    ''' </summary>
    Function showDialog(TickEmail, TickPrintToPrinter) As Boolean
        Dim f As New frmPrint
        showDialog = False
        With f
            .Text = params.Title
            .CheckPrint.Checked = TickPrintToPrinter
            .CheckEmail.Checked = TickEmail
            .populateData(Me)
            .ShowDialog()
            If .ret = "OK" Then showDialog = True
            params.CheckEmailFlg = .CheckEmailFlg
            params.CheckPrintFlg = .CheckPrintFlg
        End With
        ' The form is disposed only after its flags have been copied into params.
        f.Dispose()
        f = Nothing
    End Function

    ''' <summary>
    ''' Queues the job for the separate print server process by writing one text request file of tag
    ''' lines into the semaphore directory, then starts the server if it is not already running.
    ''' count goes into the file name so several requests written in the same second get distinct
    ''' names. Returns True once the file is written and the server started, and False after showing
    ''' a message for any exception.
    ''' </summary>
    Function PrintToRemoteServer(count As Long, Optional silent As Boolean = False) As Boolean
        Try
            Dim semephoreDir As String = settings.LocalWokingDirectory & "\PrintSemephore"
            ' On a development machine the semaphore directory is a fixed folder instead of one
            ' under the working directory.
            If runningOnDevMachine Then semephoreDir = "c:\PrintSemephore"
            LastErrorPosition2 = "PrintToRemoteServer : semephoreDir=" & semephoreDir
            ' Each step first records its position in LastErrorPosition2 so the catch message
            ' shows where it stopped.
            Tools.file.CheckDirectoryExistsOrCreate(semephoreDir)

            Dim remoteServerRunning As Boolean = False
            If Tools.file.CheckIfProcessRunning("postTransPrintServer") Then
                remoteServerRunning = True
            End If

            ' With no server running, files left in the directory are stale requests and are
            ' deleted before the new one is written, so a freshly started server finds only this
            ' job.
            If Not remoteServerRunning Then
                LastErrorPosition2 = "PrintToRemoteServer: DeleteAllFilesInDirWith = " & semephoreDir
                Tools.file.DeleteAllFilesInDirWith(semephoreDir, "*.*")
            End If

            Dim semaphoreFileData = ""
            With params

                LastErrorPosition2 = "PrintToRemoteServer : create record"
                semaphoreFileData = "<company>" & acc.LastOpenedDatabaseNo & "</company>" & vbNewLine
                ' silent here is the argument, not params.Silent, because inside the With block
                ' only names written with a leading dot refer to params.
                semaphoreFileData &= "<silent>" & silent & "</silent>" & vbNewLine
                semaphoreFileData &= "<DocNo>" & .DocNumber & "</DocNo>" & vbNewLine
                semaphoreFileData &= "<Title>" & .Title & "</Title>" & vbNewLine
                semaphoreFileData &= "<Ref>" & .Ref & "</Ref>" & vbNewLine
                semaphoreFileData &= "<Filename>" & .formNameOrFilename & "</Filename>" & vbNewLine
                semaphoreFileData &= "<EmailTO>" & .EmailTO & "</EmailTO>" & vbNewLine
                semaphoreFileData &= "<EmailCC>" & .EmailCC & "</EmailCC>" & vbNewLine
                semaphoreFileData &= "<EmailSubject>" & .EmailSubject & "</EmailSubject>" & vbNewLine
                semaphoreFileData &= "<EmailBody>" & .EmailBody & "</EmailBody>" & vbNewLine
                semaphoreFileData &= "<EmailSttachments>" & .EmailSttachments & "</EmailSttachments>" & vbNewLine
                ' Destination is written as its numeric value, followed on the same line by a key
                ' to the numbers.
                semaphoreFileData &= "<Destination>" & .Destination & "</Destination>    0=Preview,1=Printer,2=email,3=PDF" & vbNewLine

                ' File name pattern: p, then day, month, year and hour, an underscore, minutes and
                ' seconds, an underscore, count, an underscore and Ref, ending in .txt.
                Dim semaphoreFileName As String = semephoreDir & "\p" & Format(Now, "ddMMyyyyHH_mmss_") & count & "_" & .Ref & ".txt"
                LastErrorPosition2 = "PrintToRemoteServer: semephoreFileName= " & semaphoreFileName
                Tools.file.WriteTextToFile(semaphoreFileName, semaphoreFileData, -1, -1)

            End With
            ' On a development machine a copy of the request is also kept in a backup subfolder.
            If runningOnDevMachine Then
                Tools.file.CheckDirectoryExistsOrCreate(semephoreDir & "\backup")
                LastErrorPosition2 = "PrintToRemoteServer: Create backup semephore file = " & semephoreDir
                Tools.file.WriteTextToFile(semephoreDir & "\backup\p" & Format(Now, "ddMMyyyyHH_mmss_") & count & "_" & params.Ref & ".txt", semaphoreFileData, -1, -1)
            End If

            ' The server is started only after the request file exists, so it can pick the file up
            ' as soon as it begins.
            If Not remoteServerRunning Then
                If runningOnDevMachine Then
                    Process.Start("C:\Projects\vbnet\Projects\PostTransV2\PostTrans200_2015\postTransPrintServer\postTransPrintServer\bin\Debug_2017\postTransPrintServer.exe")
                Else
                    LastErrorPosition2 = "PrintToRemoteServer: run = " & settings.LocalWokingDirectory & "\postTransPrintServer.exe"
                    ' Backslashes are replaced by the platform directory separator before the
                    ' program is started.
                    Process.Start((settings.LocalWokingDirectory & "\postTransPrintServer.exe").Replace("\", IO.Path.DirectorySeparatorChar))
                End If
            End If

        Catch ex As Exception

            Dim msg = "ErrorMessage: " & ex.Message & vbNewLine & vbNewLine & " at Possition " & LastErrorPosition & vbNewLine & " at Possition2 " & LastErrorPosition2
            MsgBox(msg)
            Return False
        End Try
        Return True
    End Function
    ''' <summary>
    ''' Entry point for printing the job in params. It returns False early if a preview is asked for
    ''' and the program associated with .pdf does not have acro in its path. Otherwise it either
    ''' queues the job remotely or maps the first two letters of params.Ref to a transaction type
    ''' and returns the result of the matching lookup. errText is filled by the lookups when no
    ''' document matches; count is passed on only to the remote request.
    ''' </summary>
    Function PrintTransaction(ByRef errText As String, ByRef count As Long, silent As Boolean, SW_UseSage200InvoiceModule As Boolean) As Boolean
        PrintTransaction = False

        Try

            Select Case params.Destination
                Case transPrintDestination.preview
                    ' InStr returns 0 when acro is absent from the associated program path,
                    ' compared without regard to case.
                    If InStr(Tools.file.getFileAssociationPath(".pdf"), "acro", vbTextCompare) = 0 Then
                        If MsgBox("In order to preview a transaction you need a Free Acrobat PDF reader installing." & vbNewLine & vbNewLine & "When installing be sure to turn OFF options to install other software, such as MacFee" & vbNewLine & vbNewLine & "Open Adobe's web site to download?", vbCritical + vbYesNo, ApplicationName) = vbYes Then
                            Tools.Internet.OpenURLInBrowser("https://acrobat.adobe.com/uk/en/products/pdf-reader.html")
                        End If
                        Exit Function
                    End If
            End Select

            ' True here means only that the request file was handed over. PrintToRemoteServer
            ' shows its own errors and returns False on them, so a failed hand-over returns False,
            ' but the caller cannot tell whether the document was printed.
            If UseRemoteServer Then
                Return PrintToRemoteServer(count, silent)
            End If

            ' Ref must have at least two characters; a shorter one throws and ends in the catch
            ' block. SS is treated as a sales invoice, and any other prefix leaves transactionType
            ' unchanged, so it is rejected below only if it is still none.
            Select Case params.Ref.Substring(0, 2)
                Case "SO" : params.transactionType = Sage200PrintTransType.SO
                Case "SI", "SS" : params.transactionType = Sage200PrintTransType.SI
                Case "SQ" : params.transactionType = Sage200PrintTransType.SQ
                Case "PO" : params.transactionType = Sage200PrintTransType.PO
            End Select

            If params.transactionType = Sage200PrintTransType.none Then
                MsgBox("Transaction Type Not supported", vbCritical, ApplicationName)
            Else
                Select Case params.transactionType
                    Case Sage200PrintTransType.SO : PrintTransaction = PrintSalesOrder(errText)
                    Case Sage200PrintTransType.SQ : PrintTransaction = PrintSalesSQU(errText)
                    Case Sage200PrintTransType.SI
                        ' The invoice path needs the switch passed in; without it the user is told
                        ' the type is not supported and False is returned.
                        If SW_UseSage200InvoiceModule Then
                            PrintTransaction = PrintSales_2017_SIN(errText)
                        Else
                            MsgBox("SI Transaction Type not supported.  Only in Sage 200 2017 onwards when using invoice ledger (Turned on in PostTrans switches)", vbCritical, ApplicationName)
                            PrintTransaction = False
                        End If
                    Case Sage200PrintTransType.PO : PrintTransaction = PrintPurchaseOrder(errText)

                End Select
            End If

        Catch ex As Exception
            ' Err.Description holds the message of the caught exception, because a VB Catch block
            ' sets the Err object.
            Dim msg As String = "ErrorMessage Printing:   " & Err.Description & vbCrLf & vbCrLf & "At Position:" & LastErrorPosition & vbCrLf & vbCrLf & LastErrorPosition2
            MsgBox(msg, vbCritical, ApplicationName)
            Tools.logs.LogErrorMessage("ErrorMessage: " & Err.Description & " At Position:" & LastErrorPosition & ":" & LastErrorPosition2)
            Tools.logs.LogErrorMessage(ex.Message)
            Tools.logs.LogErrorMessage(ex.Source)
            Tools.logs.LogErrorMessage(ex.StackTrace)
            windowManager.frmStatusClose()
        Finally
            ' The status form is closed on every exit, including the early returns and after a
            ' failure.
            windowManager.frmStatusClose()
        End Try

    End Function

    ''' <summary>
    ''' Finds the invoice through the SOP print coordinator by setting the order number range to the
    ''' single padded number, and prints each order it returns. The result is that of the last order
    ''' printed; an empty or missing list sets errText and leaves the result False.
    ''' </summary>
    Private Function PrintSalesSIN(ByRef errText As String) As Boolean
        PrintSalesSIN = False
        params.init("Sales Invoice", "SalesInvoice")
        Dim printCoordinator As New SOPPrintInvCredCoordinator
        printCoordinator.ClearCriteria()
        printCoordinator.OrderNumberFrom = params.formatedTransDoNumber
        printCoordinator.OrderNumberTo = params.formatedTransDoNumber
        printCoordinator.DoPrintInvoices = True
        printCoordinator.ApplyFilters()
        If Not IsNothing(printCoordinator.FilteredOrderList) Then
            ' Enumerate the filtered order list
            Dim cnt As Long = 0
            For Each accountedOrder As SOPOrderItem In printCoordinator.FilteredOrderList
                PrintSalesSIN = PrintActualTransaction(accountedOrder)
                cnt += 1
            Next
            If cnt = 0 Then errText = "Cannot find transaction " & params.formatedTransDoNumber
        Else
            errText = "Cannot find transaction " & params.formatedTransDoNumber
        End If
    End Function

    ''' <summary>
    ''' Looks up purchase orders whose DocumentNo equals the padded number, prints the first match
    ''' through PrintActualTransaction, and reports a miss in errText. init runs before the search
    ''' because the filter uses the padded number it produces.
    ''' </summary>
    Private Function PrintPurchaseOrder(ByRef errText As String) As Boolean
        PrintPurchaseOrder = False
        params.init("Purchase Order", "PurchaseOrder")
        Dim pinvs = New POP.POPOrders
        pinvs.Query.Filters.Add(New Filter("DocumentNo", params.formatedTransDoNumber))
        pinvs.Find()
        If Not pinvs.First Is Nothing Then
            Dim pinv As POP.POPOrder = pinvs.First
            PrintPurchaseOrder = PrintActualTransaction(pinv)
        Else
            errText = "Cannot find transaction " & params.formatedTransDoNumber
        End If
        pinvs.Dispose()
        pinvs = Nothing
    End Function

    ''' <summary>
    ''' Same lookup as the purchase order path, run against sales orders.
    ''' </summary>
    Private Function PrintSalesOrder(ByRef errText As String) As Boolean
        PrintSalesOrder = False
        params.init("Sales Order", "SalesOrder")
        Dim invs = New SOP.SOPOrders
        invs.Query.Filters.Add(New Filter("DocumentNo", params.formatedTransDoNumber))
        invs.Find()
        If Not invs.First Is Nothing Then
            Dim inv As SOP.SOPOrder = invs.First
            PrintSalesOrder = PrintActualTransaction(inv)
        Else
            errText = "Cannot find transaction " & params.formatedTransDoNumber
        End If
        invs.Dispose()
        invs = Nothing
    End Function

    ''' <summary>
    ''' Same lookup, run against SOP invoice and credit records; PrintTransaction uses it for sales
    ''' invoices when the invoice module switch is on.
    ''' </summary>
    Private Function PrintSales_2017_SIN(ByRef errText As String) As Boolean
        PrintSales_2017_SIN = False
        params.init("Sales Invoice", "SalesInvoice")
        Dim invs = New SOPInvoiceCredits
        invs.Query.Filters.Add(New Filter("DocumentNo", params.formatedTransDoNumber))
        invs.Find()
        If Not invs.First Is Nothing Then
            Dim inv As SOPInvoiceCredit = invs.First
            PrintSales_2017_SIN = PrintActualTransaction(inv)
        Else
            errText = "Cannot find transaction " & params.formatedTransDoNumber
        End If
        invs.Dispose()
        invs = Nothing
    End Function

    ''' <summary>
    ''' Same lookup, run against sales quotes.
    ''' </summary>
    Function PrintSalesSQU(ByRef errText As String) As Boolean
        PrintSalesSQU = False
        params.init("Sales Quote", "SalesQuote")
        Dim invs = New SOPQuotes
        invs.Query.Filters.Add(New Filter("DocumentNo", params.formatedTransDoNumber))
        invs.Find()
        If Not invs.First Is Nothing Then
            Dim inv As SOPQuote = invs.First
            PrintSalesSQU = PrintActualTransaction(inv)
        Else
            errText = "Cannot find transaction " & params.formatedTransDoNumber
        End If
        invs.Dispose()
        invs = Nothing
    End Function

    ''' <summary>
    ''' Runs the invoice report for one invoice or credit identified by its database key, without
    ''' taking a lock. The first criterion is added by name with no value, and the key criterion
    ''' gets a one-element array. E-mail and PDF render to DocFilename, printer prints, and anything
    ''' else previews. For e-mail the file is then sent, and True is returned once the report has
    ''' run, whatever the mail result.
    ''' </summary>
    Function PrintActualTransactionSimple(InvoiceCreditDbKey As Long) As Boolean
        PrintActualTransactionSimple = False

        Dim report As Reporting.Report = Sage.Accounting.Application.ReportingService.CreateReport()
        Dim criterion As Criterion = report.Criteria.Add()
        criterion.Name = "UseAlternativeLayout"

        criterion = report.Criteria.Add()
        criterion.Name = "Key_SOPInvoiceCredits_SOPInvoiceCreditID"

        Dim invs As New List(Of Object)
        invs.Add(InvoiceCreditDbKey)
        criterion.Values = invs.ToArray

        Select Case params.Destination
            Case transPrintDestination.email
                report.OutputMode = Reporting.OutputModeEnum.OutputFile
                report.OutputFileName = params.DocFilename
            Case transPrintDestination.PDF
                report.OutputMode = Reporting.OutputModeEnum.OutputFile
                report.OutputFileName = params.DocFilename
            Case transPrintDestination.printer
                report.OutputMode = Reporting.OutputModeEnum.Printer
            Case Else
                report.OutputMode = Reporting.OutputModeEnum.Preview
        End Select

        report.Title = params.Title
        report.FileName = params.formNameOrFilename
        report.Run()
        If params.Destination = transPrintDestination.email Then
            Dim OutlookMailSentOK As Boolean = Tools.Mail.OutlookSendMail(params.EmailTO, params.EmailSubject, params.EmailBody, params.DocFilename, params.EmailCC, "")
        End If

        Return True
    End Function

    ''' <summary>
    ''' Renders one found document while holding its Sage 200 lock. The document number is set as
    ''' both ends of the range on a criterion named from transactionType, and the other criteria are
    ''' added by name only. Preview, PDF and e-mail render to DocFilename and printer goes straight
    ''' to the printer; after the run the lock is released, then the file is mailed or opened.
    ''' Returns True only when every step completes; the catch block shows and logs the error and
    ''' returns False.
    ''' </summary>
    Function PrintActualTransaction(transaction As Object) As Boolean
        PrintActualTransaction = False
        Dim objectLock As ActiveLock = Nothing
        LastErrorPosition2 = "Print:" & params.Ref
        Try

            Dim report As Reporting.Report = Sage.Accounting.Application.ReportingService.CreateReport()
            Dim criteria As New Reporting.Criteria

            'lock documents before printing
            LastErrorPosition2 = "Print:" & params.Ref & ", Transaction is locked"
            ' The lock is taken before any report set-up so it covers the whole run; it is
            ' released after the run and, if still held, again in Finally.
            objectLock = Sage.Accounting.Application.Lock(transaction)

            Dim criterion As Criterion
            criterion = criteria.Add()

            LastErrorPosition2 = "Print:" & params.Ref & " add criteria to print run"
            Select Case params.transactionType
                Case Sage200PrintTransType.SO : criterion.Name = "OrderNo"
                Case Sage200PrintTransType.SQ : criterion.Name = "OrderNo"
                Case Sage200PrintTransType.SI : criterion.Name = "InvoiceNo"
                Case Sage200PrintTransType.PO : criterion.Name = "OrderNo"

            End Select
            ' transaction is typed Object, so DocumentNo is resolved late at run time and any
            ' object passed in must expose it.
            criterion.Low = transaction.DocumentNo
            criterion.High = transaction.DocumentNo

            criterion = criteria.Add()
            criterion.Name = "CustomerRef"

            criterion = criteria.Add()
            criterion.Name = "PickingListPrintStatusID"


            criterion = criteria.Add()
            criterion.Name = "DocumentDate"

            criterion = criteria.Add()
            criterion.Name = "PromisedDeliveryDate"

            criterion = criteria.Add()
            criterion.Name = "WarehouseName"

            criterion = criteria.Add()
            criterion.Name = "ItemCode"

            ' Only invoices get the alternative layout criterion.
            Select Case params.transactionType
                Case Sage200PrintTransType.SI
                    criterion = criteria.Add()
                    criterion.Name = "UseAlternativeLayout"
                Case Else

            End Select

            Dim trySendToPreview As Boolean = False

            Select Case params.Destination
                Case transPrintDestination.printer
                    windowManager.frmStatusTempHide()

                Case transPrintDestination.email
                    windowManager.frmStatusUpdate("e-mailing " & params.Ref, "Please wait...")

                Case transPrintDestination.preview
                    windowManager.frmStatusUpdate("Preview " & params.Ref, "Please wait...")
                    ' Preview is done by rendering a PDF and opening it, not through the reporting
                    ' service's preview mode.
                    trySendToPreview = True

                Case transPrintDestination.PDF
                    windowManager.frmStatusUpdate("Creating PDF " & params.Ref, "Please wait...")
            End Select

            Select Case params.Destination
                Case transPrintDestination.preview
                    If trySendToPreview Then
                        LastErrorPosition2 = params.Ref & " Create PDF"
                        report.OutputMode = Reporting.OutputModeEnum.OutputFile
                        ' If the target file already exists, the run stops with a message and
                        ' returns False; Finally still releases the lock.
                        If My.Computer.FileSystem.FileExists(params.DocFilename) Then
                            windowManager.frmStatusTempHide()
                            MsgBox("The file " & params.DocFilename & " Is in use, And cannot be updated.   Please close PDF reader if open and try again.", vbCritical, ApplicationName)
                            Exit Function
                        Else
                            report.OutputFileName = params.DocFilename
                        End If
                    Else
                        report.OutputMode = Reporting.OutputModeEnum.Preview
                        windowManager.frmStatusTempHide()
                    End If

                Case transPrintDestination.printer
                    LastErrorPosition2 = params.Ref & " Send to Printer"
                    report.OutputMode = Reporting.OutputModeEnum.Printer

                ' E-mail and PDF both land here and render to DocFilename.
                Case Else
                    LastErrorPosition2 = params.Ref & " Create PDF"
                    report.OutputMode = Reporting.OutputModeEnum.OutputFile
                    If My.Computer.FileSystem.FileExists(params.DocFilename) Then
                        windowManager.frmStatusTempHide()
                        MsgBox("The file " & params.DocFilename & " Is in use, And cannot be updated.   Please close PDF reader if open and try again.", vbCritical, ApplicationName)
                        Exit Function
                    Else
                        report.OutputFileName = params.DocFilename
                    End If
            End Select

            report.Title = params.Title
            report.FileName = params.formNameOrFilename
            ' The criteria built above replace the report's own collection just before the run.
            report.Criteria = criteria
            report.Run()

            LastErrorPosition2 = "Print:" & params.Ref & " after run dispose lock"
            ' Errors while releasing the lock are ignored so a finished print is not reported as
            ' failed.
            Try
                If Not objectLock Is Nothing Then
                    objectLock.Dispose()
                    objectLock = Nothing
                End If
            Catch ex As Exception
            End Try

            ' Mail is sent only after the lock is released; a failed send shows no message here
            ' and still returns True.
            Select Case params.Destination
                Case transPrintDestination.email
                    LastErrorPosition2 = "Print:" & params.Ref & " About to sent email"
                    Dim OutlookMailSentOK As Boolean = Tools.Mail.OutlookSendMail(params.EmailTO, params.EmailSubject, params.EmailBody, params.DocFilename, params.EmailCC, "")
                    If OutlookMailSentOK Then
                        windowManager.frmStatusTempHide()
                        If Not params.Silent Then
                            MsgBox("e-mail sent to " & params.EmailTO, vbInformation, ApplicationName)
                        End If
                    End If
                Case transPrintDestination.preview
                    LastErrorPosition2 = "Print:" & params.Ref & " About to preview " & params.DocFilename
                    If trySendToPreview Then
                        windowManager.frmStatusTempHide()
                        ' The rendered PDF is opened with the program the system associates with
                        ' it.
                        Tools.file.OpenDocument(params.DocFilename)
                    End If
            End Select

            PrintActualTransaction = True

        Catch ex As Exception

            Dim msg As String = "ErrorMessage: " & Err.Description & vbCrLf & vbCrLf & "At Position:" & LastErrorPosition & vbCrLf & vbCrLf & "pos2:" & LastErrorPosition2 & vbCrLf & vbCrLf & "Please print within Sage 200"
            MsgBox(msg, vbCritical, ApplicationName)
            Tools.logs.LogErrorMessage("ErrorMessage: " & Err.Description & " At Position:" & LastErrorPosition & ":" & LastErrorPosition2)
            Tools.logs.LogErrorMessage(ex.Message)
            Tools.logs.LogErrorMessage(ex.Source)
            Tools.logs.LogErrorMessage(ex.StackTrace)
            Tools.logs.LogErrorMessage("DocFilename:" & params.DocFilename)
            Tools.logs.LogErrorMessage("EmailTO:" & params.EmailTO)
            Tools.logs.LogErrorMessage("EmailSubject:" & params.EmailSubject)
            Tools.logs.LogErrorMessage("EmailBody:" & params.EmailBody)

            windowManager.frmStatusClose()
            ' Finally below still runs after this exit and releases the lock if the failure came
            ' before its release.
            Exit Function

        Finally
            LastErrorPosition2 = "Print:" & params.Ref & " Finally"

            Try
                If Not objectLock Is Nothing Then
                    objectLock.Dispose()
                    objectLock = Nothing
                End If
            Catch ex As Exception
            End Try

        End Try

    End Function


    ''' <summary>
    ''' Previews every invoice and credit awaiting printing for one fixed customer account through
    ''' the SOP invoice coordinator. Each filtered order is given a concurrency lock keyed by its
    ''' order id, and invoices are prepared only when all locks succeed. Prepared items are grouped
    ''' by layout version, and each group with items is run once through that layout. Exceptions are
    ''' written to the debug output, locks are cleared and the coordinator disposed in Finally, and
    ''' True is returned in every case.
    ''' </summary>
    Public Function test()

        Dim invoiceCoordinator As New Sage.Accounting.SOP.SOPPrintInvCredCoordinator()

        Try

            'Set any Filters required
            Dim customer = Sage.Accounting.SalesLedger.CustomerFactory.Factory.Fetch("ABB001")

            invoiceCoordinator.ClearCriteria()
            invoiceCoordinator.PrintAll = True

            invoiceCoordinator.SingleCustomer = customer

            invoiceCoordinator.DoPrintInvoices = True
            invoiceCoordinator.ApplyFilters()

            'Check if there are any orders that filter criteria
            If Not invoiceCoordinator.FilteredOrderList.IsEmpty() Then

                'Add accounted orders to locking coordinator
                For Each accountedOrder As Sage.Accounting.SOP.SOPOrderItem In invoiceCoordinator.FilteredOrderList
                    ' The key uses the order return id; the values added after it are the order's
                    ' number, date, account reference, account name and value as text.
                    Dim concurrencyLockKey As New Sage.Accounting.Common.ConcurrencyLockKey("SOPOrder", CType(accountedOrder, Sage.Accounting.SOP.Views.SOPOrderItemView).SOPOrderReturn.ToString())
                    Dim concurrencyLock As Sage.Accounting.Common.ConcurrencyLock = invoiceCoordinator.LockingCoordinator.CreateConcurrencyLock(concurrencyLockKey)
                    concurrencyLock.AddFieldValue(accountedOrder.DocumentNo)
                    concurrencyLock.AddFieldValue(accountedOrder.DocumentDate.ToShortDateString())
                    concurrencyLock.AddFieldValue(accountedOrder.AccountReference)
                    concurrencyLock.AddFieldValue(accountedOrder.AccountName)
                    concurrencyLock.AddFieldValue(accountedOrder.DocumentValue.ToString())
                Next

                ' Locking is attempted for all entries at once, and the result is checked through
                ' AllEntriesAreLocked below.
                invoiceCoordinator.LockingCoordinator.Lock()

                'Check all order entries were locked
                If invoiceCoordinator.LockingCoordinator.AllEntriesAreLocked Then

                    ' Fills PreparedItems, whose entries carry an invoice or credit id and the
                    ' layout version id matched below.
                    invoiceCoordinator.PrepareInvoiceCreditsToPrint(False)

                    'Check documents/records were added to prepare item list
                    If Not invoiceCoordinator.PreparedItems.IsEmpty() Then

                        'Create a layout list for the Layout versions

                        Dim printLayoutList As New Sage.Accounting.Common.SYSDocumentLayoutVersions
                        For Each layout As Sage.Accounting.Common.SYSDocumentLayoutVersion In printLayoutList

                            Dim runInvoiceList As Boolean = False

                            'set report defaults
                            Dim report As Reporting.Report = Sage.Accounting.Application.ReportingService.CreateReport()
                            Dim criteria As New Reporting.Criteria

                            Dim criterion As Criterion
                            criterion = criteria.Add()
                            criterion.Name = "UseAlternativeLayout"

                            criterion = criteria.Add()
                            ' The key criterion is the last one added, so criterion still refers
                            ' to it when the ids are assigned below.
                            criterion.Name = "Key_SOPInvoiceCredits_SOPInvoiceCreditID"

                            'Look for the invoice list
                            Dim invs As New List(Of Object)

                            For Each prepItem As Sage.Accounting.SOP.SOPInvCredPreparedItem In invoiceCoordinator.PreparedItems
                                If prepItem.SYSDocumentLayoutVersionID = layout.SYSDocumentLayoutVersionID Then
                                    invs.Add(prepItem.InvoiceCreditID)
                                    runInvoiceList = True
                                End If
                            Next

                            If runInvoiceList Then
                                criterion.Values = invs.ToArray
                                ' The report file is the layout name prefixed with #.
                                report.FileName = "#" & layout.Layout

                                report.OutputMode = Sage.Accounting.Reporting.OutputModeEnum.Preview
                                report.Criteria = criteria
                                report.Run()

                            End If

                            runInvoiceList = False

                        Next layout

                    Else

                        Diagnostics.Debug.WriteLine("There are no Invoices/Credits to be printed.")

                    End If

                End If

            Else

                Diagnostics.Debug.WriteLine("There are no Invoices/Credits that require printing.")

            End If

        Catch ex As Exception
            Diagnostics.Debug.WriteLine(ex.Message)

        Finally
            invoiceCoordinator.LockingCoordinator.Clear()
            invoiceCoordinator.Dispose()

        End Try

        Return True

    End Function


    ''' <summary>
    ''' Prints the order acknowledgement for one sales order through the SOP acknowledgement
    ''' coordinator, then updates its print status. Two warning types are registered as allowable
    ''' for the coordinator before it is used. The order is locked, the coordinator is limited to
    ''' its number, and the order ids of the acknowledgement items become the values of the order
    ''' key criterion. Printer output goes to the printer, every other destination renders to
    ''' DocFilename, and e-mail or preview then uses that file.
    ''' </summary>
    Function PrintActualSOTransaction(transaction As SOP.SOPOrder) As Boolean

        PrintActualSOTransaction = False
        Dim concurrencyLock As ActiveLock = Nothing
        Dim AnEntryIsInUse As Boolean = False
        Dim printCoordinator As SOP.SOPPrintOrderAckCoordinator = Nothing
        LastErrorPosition2 = "Print:" & params.Ref

        Try


            printCoordinator = New SOP.SOPPrintOrderAckCoordinator
            printCoordinator.ClearCriteria()

            Dim allowableException = New Ex20383Exception()
            Sage.Accounting.Application.AllowableWarnings.Add(printCoordinator, allowableException.GetType)

            Dim allowableException2 = New Ex20245Exception()
            Sage.Accounting.Application.AllowableWarnings.Add(printCoordinator, allowableException2.GetType)

            concurrencyLock = Sage.Accounting.Application.Lock(transaction)

            printCoordinator.SingleOrderNumber = transaction.DocumentNo

            ' The flag is set at the end of the body, so the body runs once.
            While Not AnEntryIsInUse


                printCoordinator.PopulateOrderAcks()

                'Set filters on report
                Dim report As Reporting.Report = Sage.Accounting.Application.ReportingService.CreateReport()
                Dim criteria As Sage.Accounting.Reporting.Criteria = report.Criteria
                Dim criterion As Sage.Accounting.Reporting.Criterion = criteria.Add()
                criterion.Name = "Key_SOPOrderReturns_SOPOrderReturnID"

                'Add the order IDs of the order acknowledgements to print
                Dim orderIDs As New List(Of Sage.Common.Data.DbKey)
                ' The ids collected here become the criterion values; with no items the criterion
                ' gets an empty array.
                For Each orderItem As SOP.SOPPrintOrderAckItem In printCoordinator.OrderAckItems
                    orderIDs.Add(orderItem.OrderID)
                Next

                'Update crierion with list
                criterion.Values = orderIDs.ToArray()

                Select Case params.Destination
                    Case transPrintDestination.printer
                        windowManager.frmStatusUpdate("Printing " & params.Ref, "Please wait...")

                    Case transPrintDestination.email
                        windowManager.frmStatusUpdate("e-mailing " & params.Ref, "Please wait...")

                    Case transPrintDestination.preview
                        windowManager.frmStatusUpdate("Preview " & params.Ref, "Please wait...")

                    Case transPrintDestination.PDF
                        windowManager.frmStatusUpdate("Creating PDF " & params.Ref, "Please wait...")
                End Select

                Select Case params.Destination
                    Case transPrintDestination.printer
                        LastErrorPosition2 = params.Ref & " Send to Printer"
                        report.OutputMode = Reporting.OutputModeEnum.Printer
                    Case Else
                        LastErrorPosition2 = params.Ref & " Create PDF"
                        report.OutputMode = Reporting.OutputModeEnum.OutputFile
                        ' An existing target file stops the method with a message; Finally then
                        ' releases the lock and disposes the coordinator.
                        If My.Computer.FileSystem.FileExists(params.DocFilename) Then
                            windowManager.frmStatusTempHide()
                            MsgBox("The file " & params.DocFilename & " is in use, and cannot be updated.   Please close PDF reader if open and try again.", vbCritical, ApplicationName)
                            Exit Function
                        Else
                            report.OutputFileName = params.DocFilename
                        End If
                End Select


                report.Title = params.Title
                report.FileName = params.formNameOrFilename
                report.Criteria = criteria
                report.Run()

                ' Called after the report so the print status changes only once the run has
                ' returned without an exception.
                printCoordinator.UpdatePrintStatus()

                AnEntryIsInUse = True
            End While

            printCoordinator.Dispose()
            printCoordinator = Nothing

            LastErrorPosition2 = "Print:" & params.Ref & " after run"

            ' Child locks are released before the lock itself is disposed; setting the variable to
            ' Nothing keeps Finally from releasing it a second time.
            If Not concurrencyLock Is Nothing Then
                concurrencyLock.UnlockChildren()
                concurrencyLock.Dispose()
                concurrencyLock = Nothing
            End If


            Select Case params.Destination
                Case transPrintDestination.email
                    Dim OutlookMailSentOK As Boolean = Tools.Mail.OutlookSendMail(params.EmailTO, params.EmailSubject, params.EmailBody, params.DocFilename, params.EmailCC, "")
                    If OutlookMailSentOK Then
                        windowManager.frmStatusTempHide()
                        ' Unlike PrintActualTransaction, this message does not check
                        ' params.Silent.
                        MsgBox("e-mail sent to " & params.EmailTO, vbInformation, ApplicationName)
                    End If

                Case transPrintDestination.preview
                    windowManager.frmStatusTempHide()
                    ' Preview opens the file only if the run produced it.
                    If My.Computer.FileSystem.FileExists(params.DocFilename) Then
                        Tools.file.OpenDocument(params.DocFilename)
                    End If

            End Select

            PrintActualSOTransaction = True

        Catch ex As Exception

            Dim msg As String = "ErrorMessage: " & Err.Description & vbCrLf & vbCrLf & "At Position:" & LastErrorPosition & vbCrLf & vbCrLf & LastErrorPosition2
            MsgBox(msg, vbCritical, ApplicationName)
            Tools.logs.LogErrorMessage("ErrorMessage: " & Err.Description & " At Position:" & LastErrorPosition & ":" & LastErrorPosition2)
            Tools.logs.LogErrorMessage(ex.Message)
            Tools.logs.LogErrorMessage(ex.Source)
            Tools.logs.LogErrorMessage(ex.StackTrace)
            Tools.logs.LogErrorMessage("DocFilename:" & params.DocFilename)
            Tools.logs.LogErrorMessage("EmailTO:" & params.EmailTO)
            Tools.logs.LogErrorMessage("EmailSubject:" & params.EmailSubject)
            Tools.logs.LogErrorMessage("EmailBody:" & params.EmailBody)

            windowManager.frmStatusClose()

        Finally

            'making sure that the concurrency lock is actually removed. (Note that this does need to be done in a try/finally block to ensure that things are cleaned up completely in all cases)
            If Not concurrencyLock Is Nothing Then
                concurrencyLock.UnlockChildren()
                concurrencyLock.Dispose()
                concurrencyLock = Nothing
            End If
            ' The coordinator is still set here only when an exit or exception came before its
            ' disposal after the loop.
            If Not printCoordinator Is Nothing Then
                printCoordinator.Dispose()
                printCoordinator = Nothing
            End If
        End Try
    End Function


End Class
