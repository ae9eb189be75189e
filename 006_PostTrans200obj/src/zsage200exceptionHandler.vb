''' <summary>
''' Decides how Sage accounting exceptions raised during an import are handled, and which warning
''' types are pre-registered as allowable on a business object. HandleException logs the exception
''' and, when its text contains "?", asks the user through AskAboutException. If the user chooses to
''' continue, the exception type is registered on the object and, for the this-import or always
''' choices, recorded under the exceptionID in allowableThisImport or allowableAllImport.
''' AddAllowables later replays those recorded types, plus a fixed set per exceptionID, onto another
''' object, and isIgnored reports whether an ID has been allowed. resetNewImport clears only the
''' per-import dictionary, and setSilent makes every question answer ProceedAlways.
''' </summary>
Public Class zsage200exceptionHandler
    Public Class SageLine200excpt
        ''' <summary>
        ''' Holds exception type full names as strings. These are later resolved with Type.GetType
        ''' against the Sage.Accounting.Exceptions.Commercials assembly.
        ''' </summary>
        Public exceptionList As New ArrayList
    End Class
    Public allowableThisImport As New Dictionary(Of String, SageLine200excpt)
    Public allowableAllImport As New Dictionary(Of String, SageLine200excpt)

    ''' <summary>
    ''' When True, AddAllowables also registers Ex20378Exception for purchase order item lines.
    ''' </summary>
    Public SW_AllowPOoverMaxQtyLevels As Boolean = False  'used for confirmation messege on how to add Stock line.
    ''' <summary>
    ''' Only setSilent sets this, and nothing in this class clears it, so once silent the handler
    ''' stays silent.
    ''' </summary>
    Private silent As Boolean = False
    Public Enum exceptionQresponse
        Proceed = 0
        ProceedThisImport = 1
        ProceedAlways = 2
        CancelAll = 3
    End Enum
    Sub setSilent()
        silent = True
    End Sub
    Public Sub resetNewImport()
        allowableThisImport.Clear()
    End Sub

    ''' <summary>
    ''' In silent mode no dialog is shown and ProceedAlways is returned, which HandleException turns
    ''' into an allowance kept for all imports.
    ''' </summary>
    Public Function AskAboutException(Mess1 As String, Mess2 As String, Title As String, Optional showThinkAboutThis As Boolean = False) As exceptionQresponse
        If silent Then
            Return exceptionQresponse.ProceedAlways
        End If
        Using exceptionForm As New frm200exceptionDialog

        With exceptionForm
            .Text = Title
            .Label1.Text = Mess1
            .Label2.Text = Mess2
            If showThinkAboutThis Then
                .LabelThink.Visible = True
            End If
            .ShowDialog()
            ' The dialog's ret values 1, 2 and 3 map to Proceed, ProceedThisImport and
            ' ProceedAlways; any other value becomes CancelAll.
            Select Case .ret
                Case 1
                    Return exceptionQresponse.Proceed

                Case 2
                    Return exceptionQresponse.ProceedThisImport

                Case 3
                    Return exceptionQresponse.ProceedAlways
                Case Else
                    Return exceptionQresponse.CancelAll
            End Select

        End With
        End Using
    End Function


    ''' <summary>
    ''' Returns Proceed unless the user chose to continue, in which case it returns the cast value
    ''' -1, which lies outside the named members. DataErrorText and StopAllFlg are written only on
    ''' the error paths; otherwise they keep whatever the caller passed in.
    ''' </summary>
    Public Function HandleException(objectToDropException As Object, exceptionID As String, specificRecordTxt As String, ex As Sage.Accounting.Exceptions.SageAccountingException, ByRef DataErrorText As String, ByRef StopAllFlg As Boolean, Optional ByVal AskToProceedText As String = "") As exceptionQresponse
        'if AllowableWarnings is just one exception we should then ask it should it be added to AllowableWarnings? and output it to the screen.
        'if Allowable warning consist of two or more that non of them is ignored then output the whole message 
        Dim ExitFunction As exceptionQresponse = exceptionQresponse.Proceed
        ' Every exception is logged before any prompt, whatever the user then chooses. Inner
        ' exception text is logged only when there is one.
        If IsNothing(ex.InnerException) Then
            logException(exceptionID, ex.GetType().ToString(), ex.Number, ex.Message, "")
        Else
            logException(exceptionID, ex.GetType().ToString(), ex.Number, ex.Message, ex.InnerException.ToString)
        End If
        If AskToProceedText = "" Then
            AskToProceedText = ex.Message
        End If
        ' Any message mentioning a delivery address, matched without regard to case, is replaced
        ' by a fixed question containing "?", which sends it down the dialog path below.
        If InStr(AskToProceedText, "delivery address", CompareMethod.Text) > 0 Then
            AskToProceedText = "This line is set to be delivered direct from the supplier to the recipient. The recipient address must be specified. Use the 'Direct Delivery Address' button in Sage 200 to set the delivery address.   PostTrans does not currently support this (202505120123).  Ignore this?"
        End If
        ' A "?" anywhere in the text marks the exception as one the user may accept. Text without
        ' one goes straight to DataErrorText with no prompt, and StopAllFlg is left untouched.
        If InStr(AskToProceedText, "?", CompareMethod.Text) > 0 Then
            Dim res As zsage200exceptionHandler.exceptionQresponse = AskAboutException(AskToProceedText, "Record:" & specificRecordTxt, ApplicationName, False)
            Status.LogAndRecordWarningMessage(AskToProceedText)
            If res <> zsage200exceptionHandler.exceptionQresponse.CancelAll Then
                ' Even a one-off Proceed registers the type on objectToDropException. The type
                ' name is rebuilt from ex's runtime type plus the Commercials assembly name so
                ' that Type.GetType can resolve it.
                Sage.Accounting.Application.AllowableWarnings.Add(objectToDropException, System.Type.GetType(ex.GetType().ToString() & ", Sage.Accounting.Exceptions.Commercials"))

                ExitFunction = CType(-1, zsage200exceptionHandler.exceptionQresponse)

                If res = zsage200exceptionHandler.exceptionQresponse.ProceedThisImport Then
                    ' AddThisImport creates the entry first, so the indexer on the next line
                    ' cannot miss. The type name is appended on every prompt, so repeated prompts
                    ' for one ID can store the same name more than once.
                    AddThisImport(exceptionID)
                    allowableThisImport(exceptionID).exceptionList.Add(ex.GetType().ToString())
                End If
                If res = zsage200exceptionHandler.exceptionQresponse.ProceedAlways Then
                    AddAllImport(exceptionID)
                    allowableAllImport(exceptionID).exceptionList.Add(ex.GetType().ToString())
                End If

            Else
                ' Cancelling fills the error text and sets StopAllFlg, while the return value
                ' stays Proceed.
                DataErrorText = GetErrorDesc(specificRecordTxt, ex)
                StopAllFlg = True
            End If
        Else ' format of exception is no "?" - assume unsupported setup in Sage or Posttrans - needs investigating. 
            DataErrorText = GetErrorDesc(specificRecordTxt, ex)
        End If
        Return ExitFunction
    End Function

    Public Function GetErrorDesc(specificRecordTxt As String, ex As Sage.Accounting.Exceptions.SageAccountingException) As String
        Dim errText As String = specificRecordTxt & " - " & ex.Message
        Dim Missing_Relationship As String = ""
        Dim sExtra As String = ""
        'Assume unsupported setup in Sage or Posttrans - needs investigating. 
        If Not IsNothing(ex.InnerException) Then
            ' This exact, case-sensitive inner message gets an extra hint about a failing related
            ' object; any other inner message is appended as it is.
            If ex.InnerException.Message = "Unable to cast object of type 'System.Int64' to type 'Sage.ObjectStore.IPersistentObject'." Then
                Missing_Relationship = "Usually caused by a related Object failing. Try removing lookup columns one by one until identified."
            End If
            sExtra = " - " & ex.InnerException.Message & " " & Missing_Relationship
        End If

        errText = errText & sExtra
        Return errText
    End Function

    ''' <summary>
    ''' Creates an empty entry only the first time for an ID, so later calls keep the list already
    ''' collected.
    ''' </summary>
    Public Sub AddAllImport(exceptionID As String)
        If Not allowableAllImport.ContainsKey(exceptionID) Then
            Dim locExc As New SageLine200excpt
            allowableAllImport.Add(exceptionID, locExc)
        End If
    End Sub
    Public Sub AddThisImport(exceptionID As String)
        If Not allowableThisImport.ContainsKey(exceptionID) Then
            Dim locExc As New SageLine200excpt
            allowableThisImport.Add(exceptionID, locExc)
        End If
    End Sub
    ''' <summary>
    ''' ProceedThisImport entries stop counting once resetNewImport clears them; ProceedAlways
    ''' entries stay for the life of this instance.
    ''' </summary>
    Public Function isIgnored(exceptionID As String) As Boolean
        ' return false if this exceptionID hasn't yet been added to the list of allowed ones
        ' return true of this exceptionID (i.e. processing step) has been allowed
        ' relevant for this post during the import of one record , or for all records during this run depending on if it has 
        ' been previously allowed.
        If allowableAllImport.ContainsKey(exceptionID) OrElse allowableThisImport.ContainsKey(exceptionID) Then
            Return True
        End If
        Return False  'We haven't yet allowed this exception to occur
    End Function

    ''' <summary>
    ''' Allowances are registered per object, so choices remembered under an ID reach a new object
    ''' only through this call. The remembered types are added first, then the fixed types listed
    ''' for that ID below.
    ''' </summary>
    Public Sub AddAllowables(objectToDropException As Object, exceptionID As String)
        If allowableThisImport.ContainsKey(exceptionID) Then
            For Each exceptionText As String In allowableThisImport(exceptionID).exceptionList
                Sage.Accounting.Application.AllowableWarnings.Add(objectToDropException, System.Type.GetType(exceptionText & ", Sage.Accounting.Exceptions.Commercials"))
            Next
        End If

        If allowableAllImport.ContainsKey(exceptionID) Then
            For Each exceptionText As String In allowableAllImport(exceptionID).exceptionList
                Sage.Accounting.Application.AllowableWarnings.Add(objectToDropException, System.Type.GetType(exceptionText & ", Sage.Accounting.Exceptions.Commercials"))
            Next
        End If
        ' IDs with an empty Case, and IDs not listed, add nothing beyond the remembered types.
        ' Each exception instance below is created only to obtain its Type.
        Select Case exceptionID
            Case "Sage.Accounting.SalesLedger.Customers"
            Case "Sage.Accounting.PurchaseLedger.Supplier"
            Case "Sage.Accounting.SOP.SOPStandardItemLine"
                Dim locException As New Sage.Accounting.Exceptions.StockItemHoldingInsufficientException
                Sage.Accounting.Application.AllowableWarnings.Add(objectToDropException, locException.GetType)

            Case "Sage.Accounting.POP.POPStandardItemLine"
                ' For Updating POPOrder Lines 

                Dim locException2 As Sage.Accounting.Exceptions.Ex20378Exception

                ' Ex20378Exception is allowed only when the switch is on, while Ex20355Exception
                ' is allowed for every purchase order item line.
                If SW_AllowPOoverMaxQtyLevels Then
                    locException2 = New Sage.Accounting.Exceptions.Ex20378Exception
                    Sage.Accounting.Application.AllowableWarnings.Add(objectToDropException, locException2.GetType)
                End If

                Dim locException1 As Sage.Accounting.Exceptions.Ex20355Exception = New Sage.Accounting.Exceptions.Ex20355Exception
                Sage.Accounting.Application.AllowableWarnings.Add(objectToDropException, locException1.GetType)
            Case "Sage.Accounting.SOP.SOPPrintOrderAckCoordinator"
                Dim locException As Sage.Accounting.Exceptions.Ex20383Exception = New Sage.Accounting.Exceptions.Ex20383Exception
                Sage.Accounting.Application.AllowableWarnings.Add(objectToDropException, locException.GetType)

                Dim locException3 As Sage.Accounting.Exceptions.Ex20245Exception = New Sage.Accounting.Exceptions.Ex20245Exception
                Sage.Accounting.Application.AllowableWarnings.Add(objectToDropException, locException3.GetType)
            Case "Sage.Accounting.SOP.SOPOrder", "Sage.Accounting.SOP.SOPInvoiceOrderINV" ' used to update existing SOP Order details  "Sage.Accounting.SOP.SOPOrder"

                Dim locException2 As Sage.Accounting.Exceptions.DeliveryDateIsInThePastException = New Sage.Accounting.Exceptions.DeliveryDateIsInThePastException
                Sage.Accounting.Application.AllowableWarnings.Add(objectToDropException, locException2.GetType)

            Case "Sage.Accounting.SOP.SOPQuote"
            Case "Sage.Accounting.SalesLedger.SalesInvoice"
            Case "Sage.Accounting.POP.POPOrder"
                Dim locException As Sage.Accounting.Exceptions.Ex20355Exception = New Sage.Accounting.Exceptions.Ex20355Exception
                Sage.Accounting.Application.AllowableWarnings.Add(objectToDropException, locException.GetType)


                Dim locException2 As Sage.Accounting.Exceptions.DeliveryDateIsInThePastException = New Sage.Accounting.Exceptions.DeliveryDateIsInThePastException
                Sage.Accounting.Application.AllowableWarnings.Add(objectToDropException, locException2.GetType)
            Case "Sage.Accounting.PurchaseLedger.PurchaseInvoice"
            Case "Sage.Accounting.PriceBook.StockItemDiscount"
                Dim locException1 As New Sage.Accounting.Exceptions.PriceStructureHasNoLinkedCustomersException
                Sage.Accounting.Application.AllowableWarnings.Add(objectToDropException, locException1.GetType)
                Dim locException2 As New Sage.Accounting.Exceptions.PriceStructureStockItemFreeOfChargeException
                Sage.Accounting.Application.AllowableWarnings.Add(objectToDropException, locException2.GetType)
            Case "Sage.Accounting.PriceBook.ProductGroupDiscount"
                Dim locException1 As New Sage.Accounting.Exceptions.PriceStructureHasNoLinkedCustomersException
                Sage.Accounting.Application.AllowableWarnings.Add(objectToDropException, locException1.GetType)
            Case "Sage.Accounting.Stock.StockItems"
                Dim locException As New Sage.Accounting.Exceptions.Ex20934Exception
                Sage.Accounting.Application.AllowableWarnings.Add(objectToDropException, locException.GetType)
                Dim locException1 As New Sage.Accounting.Exceptions.StockItemHasNoLocationException
                Sage.Accounting.Application.AllowableWarnings.Add(objectToDropException, locException1.GetType)

            Case "Sage.Manufacturing.BusinessObjects.BillOfMaterials.BomRecord"

            Case "Sage.Accounting.ProjectCosting.ProjectHierarchyTreeCoordinator"


        End Select
    End Sub

    Private Sub logException(Operation As String, ClassName As String, Number As String, message As String, InnerException As String)
        ' Writes a separator line, the current cell from templateStructControl, then the
        ' operation, class, number and message, and finally the inner text only when it is
        ' non-empty. Every call passes the same trailing numeric arguments.
        Tools.logs.LogToFile("Error", "===========================================================================", "", "", "", "", "", "", "", "", "", "", 1024000, 0)
        Tools.logs.LogToFile("Error", templateStructControl.GetCurrentAlCell(), "", "", "", "", "", "", "", "", "", "", 1024000, 0)
        Tools.logs.LogToFile("Error", Operation, ClassName, Number, message, "", "", "", "", "", "", "", 1024000, 0)
        If InnerException <> "" Then
            Tools.logs.LogToFile("Error", InnerException, "", "", "", "", "", "", "", "", "", "", 1024000, 0)
        End If
    End Sub
End Class
