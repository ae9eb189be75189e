' Copies edited values from an imported transaction header or line onto a live Sage 200 order,
' invoice or line, one field at a time. Each field is written only when its HasChanged_ flag is
' set on the import record and the Sage value actually differs, so untouched fields keep whatever
' Sage already holds. Before each step the shared LastErrorPosition2 text is set to name the
' field, so an exception thrown by any assignment leaves that text pointing at the step that
' failed. Header methods always return True. Line methods return False with a message in
' DataErrorText when a nominal, stock item, warehouse or additional charge lookup finds nothing.
' They finish by handing the line to importCommon for analysis and spare fields.
Imports GenericParsing

''' <summary>
''' Keeps no fields of its own; every method works only on its arguments plus the shared
''' LastErrorPosition2 text and the acc.curDB lookups, so the same instance can handle any number of
''' transactions in turn.
''' </summary>
Public Class importEditHelper

    ''' <summary>
    ''' Applies header edits to a sales invoice or credit: document date, customer reference,
    ''' exchange rate, and the invoice and delivery address blocks. The transType and DataErrorText
    ''' parameters are not read here, and the result is always True, so a failed assignment surfaces
    ''' only as an exception with LastErrorPosition2 naming the field.
    ''' </summary>
    Function updateHeaderFieldsSI(ByVal transHeader As editTransStructures.Sage200ImportTransHeaderEdit _
                        , ByVal sage200transaction As Sage.Accounting.SOP.SOPInvoiceCredit, ByVal transType As editTransStructures.transTypeEnum, ByRef DataErrorText As String) As Boolean

        ' The With block lets every .HasChanged_ and .TH field below refer to transHeader; the
        ' first step marks the header as sales side before any Sage property is touched.
        With transHeader
            .isSalesSide = True
            ' Each step begins by overwriting LastErrorPosition2, so if the following compare or
            ' assignment throws, the text names this field rather than the previous one.
            LastErrorPosition2 = "Setting THTransDate in Transaction Header"
            If .HasChanged_THTransDate Then
                ' DateTime.Compare returns 0 only for identical ticks, so a date that differs only
                ' by its time of day still counts as a change and is written.
                If DateTime.Compare(sage200transaction.DocumentDate, .THTransDate) <> 0 Then
                    sage200transaction.DocumentDate = .THTransDate
                End If
            End If
            LastErrorPosition2 = "Setting THCustRef in Transaction Header"
            If .HasChanged_THCustRef Then
                ' Same two-stage rule as every field here: the HasChanged_ flag gates the step,
                ' then the write happens only when the values differ, so an unchanged reference
                ' leaves the Sage property untouched.
                If sage200transaction.CustomerDocumentNo <> .THCustRef Then
                    sage200transaction.CustomerDocumentNo = .THCustRef
                End If
            End If
            LastErrorPosition2 = "Setting THInvName in Transaction Header"
            If .HasChanged_THInvName Then
                ' Invoice address lines go to SOPInvCredAddress field by field; a flagged field
                ' whose value already matches is skipped, so only the lines that really differ are
                ' reassigned.
                If sage200transaction.SOPInvCredAddress.PostalName <> .THInvName Then
                    sage200transaction.SOPInvCredAddress.PostalName = .THInvName
                End If
            End If
            LastErrorPosition2 = "Setting THInvAdd1 in Transaction Header"
            If .HasChanged_THInvAdd1 Then
                If sage200transaction.SOPInvCredAddress.AddressLine1 <> .THInvAdd1 Then
                    sage200transaction.SOPInvCredAddress.AddressLine1 = .THInvAdd1
                End If
            End If
            LastErrorPosition2 = "Setting THInvAdd2 in Transaction Header"
            If .HasChanged_THInvAdd2 Then
                If sage200transaction.SOPInvCredAddress.AddressLine2 <> .THInvAdd2 Then
                    sage200transaction.SOPInvCredAddress.AddressLine2 = .THInvAdd2
                End If
            End If
            LastErrorPosition2 = "Setting THInvAdd3 in Transaction Header"
            If .HasChanged_THInvAdd3 Then
                If sage200transaction.SOPInvCredAddress.AddressLine3 <> .THInvAdd3 Then
                    sage200transaction.SOPInvCredAddress.AddressLine3 = .THInvAdd3
                End If
            End If
            LastErrorPosition2 = "Setting THInvAdd4 in Transaction Header"
            If .HasChanged_THInvAdd4 Then
                If sage200transaction.SOPInvCredAddress.AddressLine4 <> .THInvAdd4 Then
                    sage200transaction.SOPInvCredAddress.AddressLine4 = .THInvAdd4
                End If
            End If
            LastErrorPosition2 = "Setting THInvPostcode in Transaction Header"
            If .HasChanged_THInvPostcode Then
                If sage200transaction.SOPInvCredAddress.PostCode <> .THInvPostcode Then
                    sage200transaction.SOPInvCredAddress.PostCode = .THInvPostcode
                End If
            End If
            LastErrorPosition2 = "Setting THInvCity in Transaction Header"
            If .HasChanged_THInvCity Then
                If sage200transaction.SOPInvCredAddress.City <> .THInvCity Then
                    sage200transaction.SOPInvCredAddress.City = .THInvCity
                End If
            End If
            LastErrorPosition2 = "Setting THInvCounty in Transaction Header"
            If .HasChanged_THInvCounty Then
                If sage200transaction.SOPInvCredAddress.County <> .THInvCounty Then
                    sage200transaction.SOPInvCredAddress.County = .THInvCounty
                End If
            End If
            LastErrorPosition2 = "Setting THInvCountry in Transaction Header"
            If .HasChanged_THInvCountry Then
                If sage200transaction.SOPInvCredAddress.Country <> .THInvCountry Then
                    sage200transaction.SOPInvCredAddress.Country = .THInvCountry
                End If
            End If
            LastErrorPosition2 = "Setting THCurExch in Transaction Header"
            If .HasChanged_THCurExch Then
                ' The exchange rate is compared with <> and written as given; no check of its
                ' range or sign happens here, so a zero or negative rate from the import reaches
                ' Sage unchanged.
                If sage200transaction.ExchangeRate <> .THCurExch Then
                    sage200transaction.ExchangeRate = .THCurExch
                End If
            End If

            LastErrorPosition2 = "Setting THDelContact in Transaction Header"
            If .HasChanged_THDelContact Then
                ' The delivery block writes into SOPInvCredDelAddress; unlike the sales order
                ' version, nothing here changes any setting about which address the document uses.
                If sage200transaction.SOPInvCredDelAddress.Contact <> .THDelContact Then
                    sage200transaction.SOPInvCredDelAddress.Contact = .THDelContact
                End If
            End If
            LastErrorPosition2 = "Setting THDelName in Transaction Header"
            If .HasChanged_THDelName Then
                If sage200transaction.SOPInvCredDelAddress.PostalName <> .THDelName Then
                    sage200transaction.SOPInvCredDelAddress.PostalName = .THDelName
                End If
            End If
            ' THDelName and THPostalName both target the same PostalName. THPostalName runs
            ' second, so when both are flagged and differ, its value is the one left in place; for
            ' example THDelName "Depot" then THPostalName "Main Store" ends with "Main Store".
            LastErrorPosition2 = "Setting THPostalName in Transaction Header"
            If .HasChanged_THPostalName Then
                If sage200transaction.SOPInvCredDelAddress.PostalName <> .THPostalName Then
                    sage200transaction.SOPInvCredDelAddress.PostalName = .THPostalName
                End If
            End If
            LastErrorPosition2 = "Setting THDelAdd1 in Transaction Header"
            If .HasChanged_THDelAdd1 Then
                If sage200transaction.SOPInvCredDelAddress.AddressLine1 <> .THDelAdd1 Then
                    sage200transaction.SOPInvCredDelAddress.AddressLine1 = .THDelAdd1
                End If
            End If
            LastErrorPosition2 = "Setting THDelAdd2 in Transaction Header"
            If .HasChanged_THDelAdd2 Then
                If sage200transaction.SOPInvCredDelAddress.AddressLine2 <> .THDelAdd2 Then
                    sage200transaction.SOPInvCredDelAddress.AddressLine2 = .THDelAdd2
                End If
            End If
            LastErrorPosition2 = "Setting THDelAdd3 in Transaction Header"
            If .HasChanged_THDelAdd3 Then
                If sage200transaction.SOPInvCredDelAddress.AddressLine3 <> .THDelAdd3 Then
                    sage200transaction.SOPInvCredDelAddress.AddressLine3 = .THDelAdd3
                End If
            End If
            LastErrorPosition2 = "Setting THDelAdd4 in Transaction Header"
            If .HasChanged_THDelAdd4 Then
                If sage200transaction.SOPInvCredDelAddress.AddressLine4 <> .THDelAdd4 Then
                    sage200transaction.SOPInvCredDelAddress.AddressLine4 = .THDelAdd4
                End If
            End If
            LastErrorPosition2 = "Setting THDelPostcode in Transaction Header"
            If .HasChanged_THDelPostcode Then
                If sage200transaction.SOPInvCredDelAddress.PostCode <> .THDelPostcode Then
                    sage200transaction.SOPInvCredDelAddress.PostCode = .THDelPostcode
                End If
            End If
            LastErrorPosition2 = "Setting THDelEmail in Transaction Header"
            If .HasChanged_THDelEmail Then
                If sage200transaction.SOPInvCredDelAddress.EmailAddress <> .THDelEmail Then
                    sage200transaction.SOPInvCredDelAddress.EmailAddress = .THDelEmail
                End If
            End If
            LastErrorPosition2 = "Setting THDelTelNo in Transaction Header"
            If .HasChanged_THDelTelNo Then
                If sage200transaction.SOPInvCredDelAddress.TelephoneNo <> .THDelTelNo Then
                    sage200transaction.SOPInvCredDelAddress.TelephoneNo = .THDelTelNo
                End If
            End If
            LastErrorPosition2 = "Setting THDelFaxNo in Transaction Header"
            If .HasChanged_THDelFaxNo Then
                If sage200transaction.SOPInvCredDelAddress.FaxNo <> .THDelFaxNo Then
                    sage200transaction.SOPInvCredDelAddress.FaxNo = .THDelFaxNo
                End If
            End If
            LastErrorPosition2 = "Setting THDelCity in Transaction Header"
            If .HasChanged_THDelCity Then
                If sage200transaction.SOPInvCredDelAddress.City <> .THDelCity Then
                    sage200transaction.SOPInvCredDelAddress.City = .THDelCity
                End If
            End If
            LastErrorPosition2 = "Setting THDelCountry in Transaction Header"
            If .HasChanged_THDelCountry Then
                If sage200transaction.SOPInvCredDelAddress.Country <> .THDelCountry Then
                    sage200transaction.SOPInvCredDelAddress.Country = .THDelCountry
                End If
            End If
            LastErrorPosition2 = "Setting THDelCounty in Transaction Header"
            If .HasChanged_THDelCounty Then
                If sage200transaction.SOPInvCredDelAddress.County <> .THDelCounty Then
                    sage200transaction.SOPInvCredDelAddress.County = .THDelCounty
                End If
            End If

        End With
        ' No path in this method returns False, so callers cannot use the result to detect a bad
        ' header value.
        Return True
    End Function
    ''' <summary>
    ''' Applies header edits to a sales order: dates, references, priority, exchange rate, invoice
    ''' and delivery addresses, twenty analysis codes and the spare text, bit, number and date
    ''' fields. As with the invoice version, the result is always True and transType and
    ''' DataErrorText are not read.
    ''' </summary>
    Function updateHeaderFieldsSO(ByVal transHeader As editTransStructures.Sage200ImportTransHeaderEdit _
                         , ByVal sage200transaction As Sage.Accounting.SOP.SOPOrder, ByVal transType As editTransStructures.transTypeEnum, ByRef DataErrorText As String) As Boolean

        With transHeader
            .isSalesSide = True
            LastErrorPosition2 = "Setting THTransDate in Transaction Header"
            If .HasChanged_THTransDate Then
                If DateTime.Compare(sage200transaction.DocumentDate, .THTransDate) <> 0 Then
                    sage200transaction.DocumentDate = .THTransDate
                End If
            End If

            ' The due delivery date goes to DocumentDueDate using the same tick-exact date
            ' comparison as the document date.
            LastErrorPosition2 = "Setting THDueDelDate in Transaction Header"
            If .HasChanged_THDueDelDate Then
                If DateTime.Compare(sage200transaction.DocumentDueDate, .THDueDelDate) <> 0 Then
                    sage200transaction.DocumentDueDate = .THDueDelDate
                End If
            End If

            ' Promised delivery date at header level; lines carry their own PromisedDeliveryDate,
            ' which importStandardLine sets separately.
            LastErrorPosition2 = "Setting THPromDelDate in Transaction Header"
            If .HasChanged_THPromDelDate Then
                If DateTime.Compare(sage200transaction.PromisedDeliveryDate, .THPromDelDate) <> 0 Then
                    sage200transaction.PromisedDeliveryDate = .THPromDelDate
                End If
            End If

            LastErrorPosition2 = "Setting THCustRef in Transaction Header"
            If .HasChanged_THCustRef Then
                If sage200transaction.CustomerDocumentNo <> .THCustRef Then
                    sage200transaction.CustomerDocumentNo = .THCustRef
                End If
            End If
            ' The second customer reference is stored in ExternalReference, not in a second
            ' document number field.
            LastErrorPosition2 = "Setting THCustRef2 in Transaction Header"
            If .HasChanged_THCustRef2 Then
                If sage200transaction.ExternalReference <> .THCustRef2 Then
                    sage200transaction.ExternalReference = .THCustRef2
                End If
            End If
            ' Priority is copied with a plain inequality check; no range or list of allowed values
            ' is enforced here.
            LastErrorPosition2 = "Setting THOrderPriority in Transaction Header"
            If .HasChanged_THOrderPriority Then
                If sage200transaction.Priority <> .THOrderPriority Then
                    sage200transaction.Priority = .THOrderPriority
                End If
            End If
            ' On a sales order the invoice address edits go to CashAcctInvoiceAddress rather than
            ' the SOPInvCredAddress used by updateHeaderFieldsSI.
            LastErrorPosition2 = "Setting THInvName in Transaction Header"
            If .HasChanged_THInvName Then
                If sage200transaction.CashAcctInvoiceAddress.PostalName <> .THInvName Then
                    sage200transaction.CashAcctInvoiceAddress.PostalName = .THInvName
                End If
            End If
            LastErrorPosition2 = "Setting THInvAdd1 in Transaction Header"
            If .HasChanged_THInvAdd1 Then
                If sage200transaction.CashAcctInvoiceAddress.AddressLine1 <> .THInvAdd1 Then
                    sage200transaction.CashAcctInvoiceAddress.AddressLine1 = .THInvAdd1
                End If
            End If
            LastErrorPosition2 = "Setting THInvAdd2 in Transaction Header"
            If .HasChanged_THInvAdd2 Then
                If sage200transaction.CashAcctInvoiceAddress.AddressLine2 <> .THInvAdd2 Then
                    sage200transaction.CashAcctInvoiceAddress.AddressLine2 = .THInvAdd2
                End If
            End If
            LastErrorPosition2 = "Setting THInvAdd3 in Transaction Header"
            If .HasChanged_THInvAdd3 Then
                If sage200transaction.CashAcctInvoiceAddress.AddressLine3 <> .THInvAdd3 Then
                    sage200transaction.CashAcctInvoiceAddress.AddressLine3 = .THInvAdd3
                End If
            End If
            LastErrorPosition2 = "Setting THInvAdd4 in Transaction Header"
            If .HasChanged_THInvAdd4 Then
                If sage200transaction.CashAcctInvoiceAddress.AddressLine4 <> .THInvAdd4 Then
                    sage200transaction.CashAcctInvoiceAddress.AddressLine4 = .THInvAdd4
                End If
            End If
            LastErrorPosition2 = "Setting THInvPostcode in Transaction Header"
            If .HasChanged_THInvPostcode Then
                If sage200transaction.CashAcctInvoiceAddress.PostCode <> .THInvPostcode Then
                    sage200transaction.CashAcctInvoiceAddress.PostCode = .THInvPostcode
                End If
            End If
            LastErrorPosition2 = "Setting THInvCity in Transaction Header"
            If .HasChanged_THInvCity Then
                If sage200transaction.CashAcctInvoiceAddress.City <> .THInvCity Then
                    sage200transaction.CashAcctInvoiceAddress.City = .THInvCity
                End If
            End If
            LastErrorPosition2 = "Setting THInvCounty in Transaction Header"
            If .HasChanged_THInvCounty Then
                If sage200transaction.CashAcctInvoiceAddress.County <> .THInvCounty Then
                    sage200transaction.CashAcctInvoiceAddress.County = .THInvCounty
                End If
            End If
            LastErrorPosition2 = "Setting THInvCountry in Transaction Header"
            If .HasChanged_THInvCountry Then
                If sage200transaction.CashAcctInvoiceAddress.Country <> .THInvCountry Then
                    sage200transaction.CashAcctInvoiceAddress.Country = .THInvCountry
                End If
            End If
            LastErrorPosition2 = "Setting THCurExch in Transaction Header"
            If .HasChanged_THCurExch Then
                If sage200transaction.ExchangeRate <> .THCurExch Then
                    sage200transaction.ExchangeRate = .THCurExch
                End If
            End If

            ' Every delivery address field below follows one rule: when it actually writes a new
            ' value it also clears UseInvoiceAddress, so any single changed delivery detail makes
            ' the order use its own delivery address.
            LastErrorPosition2 = "Setting THDelContact in Transaction Header"
            If .HasChanged_THDelContact Then
                If sage200transaction.SOPDocDelAddress.Contact <> .THDelContact Then
                    sage200transaction.SOPDocDelAddress.Contact = .THDelContact
                    ' Cleared only inside the inner If; for example a flagged THDelContact equal
                    ' to the current contact leaves UseInvoiceAddress as it was.
                    sage200transaction.UseInvoiceAddress = False
                End If
            End If
            LastErrorPosition2 = "Setting THDelName in Transaction Header"
            If .HasChanged_THDelName Then
                If sage200transaction.SOPDocDelAddress.PostalName <> .THDelName Then
                    sage200transaction.SOPDocDelAddress.PostalName = .THDelName
                    sage200transaction.UseInvoiceAddress = False
                End If
            End If
            ' As in the invoice method, THPostalName is applied after THDelName to the same
            ' PostalName, so it wins when both are flagged; either write also clears
            ' UseInvoiceAddress.
            LastErrorPosition2 = "Setting THPostalName in Transaction Header"
            If .HasChanged_THPostalName Then
                If sage200transaction.SOPDocDelAddress.PostalName <> .THPostalName Then
                    sage200transaction.SOPDocDelAddress.PostalName = .THPostalName
                    sage200transaction.UseInvoiceAddress = False
                End If
            End If
            LastErrorPosition2 = "Setting THDelAdd1 in Transaction Header"
            If .HasChanged_THDelAdd1 Then
                If sage200transaction.SOPDocDelAddress.AddressLine1 <> .THDelAdd1 Then
                    sage200transaction.SOPDocDelAddress.AddressLine1 = .THDelAdd1
                    sage200transaction.UseInvoiceAddress = False
                End If
            End If
            LastErrorPosition2 = "Setting THDelAdd2 in Transaction Header"
            If .HasChanged_THDelAdd2 Then
                If sage200transaction.SOPDocDelAddress.AddressLine2 <> .THDelAdd2 Then
                    sage200transaction.SOPDocDelAddress.AddressLine2 = .THDelAdd2
                    sage200transaction.UseInvoiceAddress = False
                End If
            End If
            LastErrorPosition2 = "Setting THDelAdd3 in Transaction Header"
            If .HasChanged_THDelAdd3 Then
                If sage200transaction.SOPDocDelAddress.AddressLine3 <> .THDelAdd3 Then
                    sage200transaction.SOPDocDelAddress.AddressLine3 = .THDelAdd3
                    sage200transaction.UseInvoiceAddress = False
                End If
            End If
            LastErrorPosition2 = "Setting THDelAdd4 in Transaction Header"
            If .HasChanged_THDelAdd4 Then
                If sage200transaction.SOPDocDelAddress.AddressLine4 <> .THDelAdd4 Then
                    sage200transaction.SOPDocDelAddress.AddressLine4 = .THDelAdd4
                    sage200transaction.UseInvoiceAddress = False
                End If
            End If
            LastErrorPosition2 = "Setting THDelPostcode in Transaction Header"
            If .HasChanged_THDelPostcode Then
                If sage200transaction.SOPDocDelAddress.PostCode <> .THDelPostcode Then
                    sage200transaction.SOPDocDelAddress.PostCode = .THDelPostcode
                    sage200transaction.UseInvoiceAddress = False
                End If
            End If
            LastErrorPosition2 = "Setting THDelEmail in Transaction Header"
            If .HasChanged_THDelEmail Then
                If sage200transaction.SOPDocDelAddress.EmailAddress <> .THDelEmail Then
                    sage200transaction.SOPDocDelAddress.EmailAddress = .THDelEmail
                    sage200transaction.UseInvoiceAddress = False
                End If
            End If
            LastErrorPosition2 = "Setting THDelTelNo in Transaction Header"
            If .HasChanged_THDelTelNo Then
                If sage200transaction.SOPDocDelAddress.TelephoneNo <> .THDelTelNo Then
                    sage200transaction.SOPDocDelAddress.TelephoneNo = .THDelTelNo
                    sage200transaction.UseInvoiceAddress = False
                End If
            End If
            LastErrorPosition2 = "Setting THDelFaxNo in Transaction Header"
            If .HasChanged_THDelFaxNo Then
                If sage200transaction.SOPDocDelAddress.FaxNo <> .THDelFaxNo Then
                    sage200transaction.SOPDocDelAddress.FaxNo = .THDelFaxNo
                    sage200transaction.UseInvoiceAddress = False
                End If
            End If
            LastErrorPosition2 = "Setting THDelCity in Transaction Header"
            If .HasChanged_THDelCity Then
                If sage200transaction.SOPDocDelAddress.City <> .THDelCity Then
                    sage200transaction.SOPDocDelAddress.City = .THDelCity
                    sage200transaction.UseInvoiceAddress = False
                End If
            End If
            LastErrorPosition2 = "Setting THDelCountry in Transaction Header"
            If .HasChanged_THDelCountry Then
                If sage200transaction.SOPDocDelAddress.Country <> .THDelCountry Then
                    sage200transaction.SOPDocDelAddress.Country = .THDelCountry
                    sage200transaction.UseInvoiceAddress = False
                End If
            End If
            LastErrorPosition2 = "Setting THDelCounty in Transaction Header"
            If .HasChanged_THDelCounty Then
                If sage200transaction.SOPDocDelAddress.County <> .THDelCounty Then
                    sage200transaction.SOPDocDelAddress.County = .THDelCounty
                    sage200transaction.UseInvoiceAddress = False
                End If
            End If


            ' Header analysis fields are not mapped by matching number. THAnal1 goes to
            ' AnalysisCode1, THAnal2 to 12, THAnal3 to 14, THAnal4 through THAnal9 to 15 through
            ' 20, THAnal10 through THAnal19 to 2 through 11, and THAnal20 to 13. A change to
            ' either side must keep this table in step with updateHeaderFieldsPO, which uses the
            ' same one.
            LastErrorPosition2 = "Setting THAnal1 in Transaction Header"
            If .HasChanged_THAnal1 Then
                If sage200transaction.AnalysisCode1 <> .THAnal1 Then
                    sage200transaction.AnalysisCode1 = .THAnal1
                End If
            End If
            LastErrorPosition2 = "Setting THAnal2 in Transaction Header"
            If .HasChanged_THAnal2 Then
                ' Per the mapping above, the import's second analysis field lands in
                ' AnalysisCode12.
                If sage200transaction.AnalysisCode12 <> .THAnal2 Then
                    sage200transaction.AnalysisCode12 = .THAnal2
                End If
            End If
            LastErrorPosition2 = "Setting THAnal3 in Transaction Header"
            If .HasChanged_THAnal3 Then
                If sage200transaction.AnalysisCode14 <> .THAnal3 Then
                    sage200transaction.AnalysisCode14 = .THAnal3
                End If
            End If
            LastErrorPosition2 = "Setting THAnal4 in Transaction Header"
            If .HasChanged_THAnal4 Then
                If sage200transaction.AnalysisCode15 <> .THAnal4 Then
                    sage200transaction.AnalysisCode15 = .THAnal4
                End If
            End If
            LastErrorPosition2 = "Setting THAnal5 in Transaction Header"
            If .HasChanged_THAnal5 Then
                If sage200transaction.AnalysisCode16 <> .THAnal5 Then
                    sage200transaction.AnalysisCode16 = .THAnal5
                End If
            End If
            LastErrorPosition2 = "Setting THAnal6 in Transaction Header"
            If .HasChanged_THAnal6 Then
                If sage200transaction.AnalysisCode17 <> .THAnal6 Then
                    sage200transaction.AnalysisCode17 = .THAnal6
                End If
            End If
            LastErrorPosition2 = "Setting THAnal7 in Transaction Header"
            If .HasChanged_THAnal7 Then
                If sage200transaction.AnalysisCode18 <> .THAnal7 Then
                    sage200transaction.AnalysisCode18 = .THAnal7
                End If
            End If
            LastErrorPosition2 = "Setting THAnal8 in Transaction Header"
            If .HasChanged_THAnal8 Then
                If sage200transaction.AnalysisCode19 <> .THAnal8 Then
                    sage200transaction.AnalysisCode19 = .THAnal8
                End If
            End If
            LastErrorPosition2 = "Setting THAnal9 in Transaction Header"
            If .HasChanged_THAnal9 Then
                If sage200transaction.AnalysisCode20 <> .THAnal9 Then
                    sage200transaction.AnalysisCode20 = .THAnal9
                End If
            End If
            ' THAnal10 starts the run that maps onto AnalysisCode2 through AnalysisCode11, one
            ' number lower each step up to THAnal19.
            LastErrorPosition2 = "Setting THAnal10 in Transaction Header"
            If .HasChanged_THAnal10 Then
                If sage200transaction.AnalysisCode2 <> .THAnal10 Then
                    sage200transaction.AnalysisCode2 = .THAnal10
                End If
            End If
            LastErrorPosition2 = "Setting THAnal11 in Transaction Header"
            If .HasChanged_THAnal11 Then
                If sage200transaction.AnalysisCode3 <> .THAnal11 Then
                    sage200transaction.AnalysisCode3 = .THAnal11
                End If
            End If
            LastErrorPosition2 = "Setting THAnal12 in Transaction Header"
            If .HasChanged_THAnal12 Then
                If sage200transaction.AnalysisCode4 <> .THAnal12 Then
                    sage200transaction.AnalysisCode4 = .THAnal12
                End If
            End If
            LastErrorPosition2 = "Setting THAnal13 in Transaction Header"
            If .HasChanged_THAnal13 Then
                If sage200transaction.AnalysisCode5 <> .THAnal13 Then
                    sage200transaction.AnalysisCode5 = .THAnal13
                End If
            End If
            LastErrorPosition2 = "Setting THAnal14 in Transaction Header"
            If .HasChanged_THAnal14 Then
                If sage200transaction.AnalysisCode6 <> .THAnal14 Then
                    sage200transaction.AnalysisCode6 = .THAnal14
                End If
            End If
            LastErrorPosition2 = "Setting THAnal15 in Transaction Header"
            If .HasChanged_THAnal15 Then
                If sage200transaction.AnalysisCode7 <> .THAnal15 Then
                    sage200transaction.AnalysisCode7 = .THAnal15
                End If
            End If
            LastErrorPosition2 = "Setting THAnal16 in Transaction Header"
            If .HasChanged_THAnal16 Then
                If sage200transaction.AnalysisCode8 <> .THAnal16 Then
                    sage200transaction.AnalysisCode8 = .THAnal16
                End If
            End If
            LastErrorPosition2 = "Setting THAnal17 in Transaction Header"
            If .HasChanged_THAnal17 Then
                If sage200transaction.AnalysisCode9 <> .THAnal17 Then
                    sage200transaction.AnalysisCode9 = .THAnal17
                End If
            End If
            LastErrorPosition2 = "Setting THAnal18 in Transaction Header"
            If .HasChanged_THAnal18 Then
                If sage200transaction.AnalysisCode10 <> .THAnal18 Then
                    sage200transaction.AnalysisCode10 = .THAnal18
                End If
            End If
            LastErrorPosition2 = "Setting THAnal19 in Transaction Header"
            If .HasChanged_THAnal19 Then
                If sage200transaction.AnalysisCode11 <> .THAnal19 Then
                    sage200transaction.AnalysisCode11 = .THAnal19
                End If
            End If
            ' The last import field fills AnalysisCode13, the one code the runs above leave
            ' unused, so all twenty Sage codes are covered exactly once.
            LastErrorPosition2 = "Setting THAnal20 in Transaction Header"
            If .HasChanged_THAnal20 Then
                If sage200transaction.AnalysisCode13 <> .THAnal20 Then
                    sage200transaction.AnalysisCode13 = .THAnal20
                End If
            End If
            ' Spare text, bit, number and date fields map one to one by number, unlike the
            ' analysis codes above.
            LastErrorPosition2 = "Setting THSpareTxt1 in Transaction Header"
            If .HasChanged_THSpareTxt1 Then
                If sage200transaction.SpareText1 <> .THSpareTxt1 Then
                    sage200transaction.SpareText1 = .THSpareTxt1
                End If
            End If
            LastErrorPosition2 = "Setting THSpareTxt2 in Transaction Header"
            If .HasChanged_THSpareTxt2 Then
                If sage200transaction.SpareText2 <> .THSpareTxt2 Then
                    sage200transaction.SpareText2 = .THSpareTxt2
                End If
            End If
            LastErrorPosition2 = "Setting THSpareTxt3 in Transaction Header"
            If .HasChanged_THSpareTxt3 Then
                If sage200transaction.SpareText3 <> .THSpareTxt3 Then
                    sage200transaction.SpareText3 = .THSpareTxt3
                End If
            End If
            ' Spare bits are compared with <> and assigned directly; the import's value is used as
            ' is.
            LastErrorPosition2 = "Setting THSpareBit1 in Transaction Header"
            If .HasChanged_THSpareBit1 Then
                If sage200transaction.SpareBit1 <> .THSpareBit1 Then
                    sage200transaction.SpareBit1 = .THSpareBit1
                End If
            End If
            LastErrorPosition2 = "Setting THSpareBit2 in Transaction Header"
            If .HasChanged_THSpareBit2 Then
                If sage200transaction.SpareBit2 <> .THSpareBit2 Then
                    sage200transaction.SpareBit2 = .THSpareBit2
                End If
            End If
            LastErrorPosition2 = "Setting THSpareBit3 in Transaction Header"
            If .HasChanged_THSpareBit3 Then
                If sage200transaction.SpareBit3 <> .THSpareBit3 Then
                    sage200transaction.SpareBit3 = .THSpareBit3
                End If
            End If
            LastErrorPosition2 = "Setting THSpareNo1 in Transaction Header"
            If .HasChanged_THSpareNo1 Then
                If sage200transaction.SpareNumber1 <> .THSpareNo1 Then
                    sage200transaction.SpareNumber1 = .THSpareNo1
                End If
            End If
            LastErrorPosition2 = "Setting THSpareNo2 in Transaction Header"
            If .HasChanged_THSpareNo2 Then
                If sage200transaction.SpareNumber2 <> .THSpareNo2 Then
                    sage200transaction.SpareNumber2 = .THSpareNo2
                End If
            End If
            LastErrorPosition2 = "Setting THSpareNo3 in Transaction Header"
            If .HasChanged_THSpareNo3 Then
                If sage200transaction.SpareNumber3 <> .THSpareNo3 Then
                    sage200transaction.SpareNumber3 = .THSpareNo3
                End If
            End If
            ' Spare dates use DateTime.Compare at header level, so any difference in ticks
            ' triggers a write.
            LastErrorPosition2 = "Setting THSpareDate1 in Transaction Header"
            If .HasChanged_THSpareDate1 Then
                If DateTime.Compare(sage200transaction.SpareDate1, .THSpareDate1) <> 0 Then
                    sage200transaction.SpareDate1 = .THSpareDate1
                End If
            End If
            LastErrorPosition2 = "Setting THSpareDate2 in Transaction Header"
            If .HasChanged_THSpareDate2 Then
                If DateTime.Compare(sage200transaction.SpareDate2, .THSpareDate2) <> 0 Then
                    sage200transaction.SpareDate2 = .THSpareDate2
                End If
            End If
            LastErrorPosition2 = "Setting THSpareDate3 in Transaction Header"
            If .HasChanged_THSpareDate3 Then
                If DateTime.Compare(sage200transaction.SpareDate3, .THSpareDate3) <> 0 Then
                    sage200transaction.SpareDate3 = .THSpareDate3
                End If
            End If
        End With
        ' Always True; errors in this method only show up as exceptions.
        Return True
    End Function
    ''' <summary>
    ''' Applies header edits to a purchase order: document date, exchange rate, the same twenty
    ''' analysis codes and the spare fields. It sets no addresses, references or delivery dates, so
    ''' those header fields of the import are ignored for purchase orders.
    ''' </summary>
    Function updateHeaderFieldsPO(ByVal transHeader As editTransStructures.Sage200ImportTransHeaderEdit _
                         , ByVal sage200transaction As Sage.Accounting.POP.POPOrder, ByVal transType As editTransStructures.transTypeEnum, ByRef DataErrorText As String) As Boolean

        With transHeader
            .isSalesSide = True
            LastErrorPosition2 = "Setting THTransDate in Transaction Header"
            If .HasChanged_THTransDate Then
                If DateTime.Compare(sage200transaction.DocumentDate, .THTransDate) <> 0 Then
                    sage200transaction.DocumentDate = .THTransDate
                End If
            End If
            ' Exchange rate follows the same compare-then-assign rule as the sales methods.
            LastErrorPosition2 = "Setting THCurExch in Transaction Header"
            If .HasChanged_THCurExch Then
                If sage200transaction.ExchangeRate <> .THCurExch Then
                    sage200transaction.ExchangeRate = .THCurExch
                End If
            End If
            ' Uses the same THAnal to AnalysisCode table as updateHeaderFieldsSO: 1 to 1, 2 to 12,
            ' 3 to 14, 4 to 9 onto 15 to 20, 10 to 19 onto 2 to 11, 20 to 13.
            LastErrorPosition2 = "Setting THAnal1 in Transaction Header"
            If .HasChanged_THAnal1 Then
                If sage200transaction.AnalysisCode1 <> .THAnal1 Then
                    sage200transaction.AnalysisCode1 = .THAnal1
                End If
            End If
            LastErrorPosition2 = "Setting THAnal2 in Transaction Header"
            If .HasChanged_THAnal2 Then
                If sage200transaction.AnalysisCode12 <> .THAnal2 Then
                    sage200transaction.AnalysisCode12 = .THAnal2
                End If
            End If
            LastErrorPosition2 = "Setting THAnal3 in Transaction Header"
            If .HasChanged_THAnal3 Then
                If sage200transaction.AnalysisCode14 <> .THAnal3 Then
                    sage200transaction.AnalysisCode14 = .THAnal3
                End If
            End If
            LastErrorPosition2 = "Setting THAnal4 in Transaction Header"
            If .HasChanged_THAnal4 Then
                If sage200transaction.AnalysisCode15 <> .THAnal4 Then
                    sage200transaction.AnalysisCode15 = .THAnal4
                End If
            End If
            LastErrorPosition2 = "Setting THAnal5 in Transaction Header"
            If .HasChanged_THAnal5 Then
                If sage200transaction.AnalysisCode16 <> .THAnal5 Then
                    sage200transaction.AnalysisCode16 = .THAnal5
                End If
            End If
            LastErrorPosition2 = "Setting THAnal6 in Transaction Header"
            If .HasChanged_THAnal6 Then
                If sage200transaction.AnalysisCode17 <> .THAnal6 Then
                    sage200transaction.AnalysisCode17 = .THAnal6
                End If
            End If
            LastErrorPosition2 = "Setting THAnal7 in Transaction Header"
            If .HasChanged_THAnal7 Then
                If sage200transaction.AnalysisCode18 <> .THAnal7 Then
                    sage200transaction.AnalysisCode18 = .THAnal7
                End If
            End If
            LastErrorPosition2 = "Setting THAnal8 in Transaction Header"
            If .HasChanged_THAnal8 Then
                If sage200transaction.AnalysisCode19 <> .THAnal8 Then
                    sage200transaction.AnalysisCode19 = .THAnal8
                End If
            End If
            LastErrorPosition2 = "Setting THAnal9 in Transaction Header"
            If .HasChanged_THAnal9 Then
                If sage200transaction.AnalysisCode20 <> .THAnal9 Then
                    sage200transaction.AnalysisCode20 = .THAnal9
                End If
            End If
            LastErrorPosition2 = "Setting THAnal10 in Transaction Header"
            If .HasChanged_THAnal10 Then
                If sage200transaction.AnalysisCode2 <> .THAnal10 Then
                    sage200transaction.AnalysisCode2 = .THAnal10
                End If
            End If
            LastErrorPosition2 = "Setting THAnal11 in Transaction Header"
            If .HasChanged_THAnal11 Then
                If sage200transaction.AnalysisCode3 <> .THAnal11 Then
                    sage200transaction.AnalysisCode3 = .THAnal11
                End If
            End If
            LastErrorPosition2 = "Setting THAnal12 in Transaction Header"
            If .HasChanged_THAnal12 Then
                If sage200transaction.AnalysisCode4 <> .THAnal12 Then
                    sage200transaction.AnalysisCode4 = .THAnal12
                End If
            End If
            LastErrorPosition2 = "Setting THAnal13 in Transaction Header"
            If .HasChanged_THAnal13 Then
                If sage200transaction.AnalysisCode5 <> .THAnal13 Then
                    sage200transaction.AnalysisCode5 = .THAnal13
                End If
            End If
            LastErrorPosition2 = "Setting THAnal14 in Transaction Header"
            If .HasChanged_THAnal14 Then
                If sage200transaction.AnalysisCode6 <> .THAnal14 Then
                    sage200transaction.AnalysisCode6 = .THAnal14
                End If
            End If
            LastErrorPosition2 = "Setting THAnal15 in Transaction Header"
            If .HasChanged_THAnal15 Then
                If sage200transaction.AnalysisCode7 <> .THAnal15 Then
                    sage200transaction.AnalysisCode7 = .THAnal15
                End If
            End If
            LastErrorPosition2 = "Setting THAnal16 in Transaction Header"
            If .HasChanged_THAnal16 Then
                If sage200transaction.AnalysisCode8 <> .THAnal16 Then
                    sage200transaction.AnalysisCode8 = .THAnal16
                End If
            End If
            LastErrorPosition2 = "Setting THAnal17 in Transaction Header"
            If .HasChanged_THAnal17 Then
                If sage200transaction.AnalysisCode9 <> .THAnal17 Then
                    sage200transaction.AnalysisCode9 = .THAnal17
                End If
            End If
            LastErrorPosition2 = "Setting THAnal18 in Transaction Header"
            If .HasChanged_THAnal18 Then
                If sage200transaction.AnalysisCode10 <> .THAnal18 Then
                    sage200transaction.AnalysisCode10 = .THAnal18
                End If
            End If
            LastErrorPosition2 = "Setting THAnal19 in Transaction Header"
            If .HasChanged_THAnal19 Then
                If sage200transaction.AnalysisCode11 <> .THAnal19 Then
                    sage200transaction.AnalysisCode11 = .THAnal19
                End If
            End If
            LastErrorPosition2 = "Setting THAnal20 in Transaction Header"
            If .HasChanged_THAnal20 Then
                If sage200transaction.AnalysisCode13 <> .THAnal20 Then
                    sage200transaction.AnalysisCode13 = .THAnal20
                End If
            End If
            ' Spare text, bits, numbers and dates map one to one by number, as on the sales order.
            LastErrorPosition2 = "Setting THSpareTxt1 in Transaction Header"
            If .HasChanged_THSpareTxt1 Then
                If sage200transaction.SpareText1 <> .THSpareTxt1 Then
                    sage200transaction.SpareText1 = .THSpareTxt1
                End If
            End If
            LastErrorPosition2 = "Setting THSpareTxt2 in Transaction Header"
            If .HasChanged_THSpareTxt2 Then
                If sage200transaction.SpareText2 <> .THSpareTxt2 Then
                    sage200transaction.SpareText2 = .THSpareTxt2
                End If
            End If
            LastErrorPosition2 = "Setting THSpareTxt3 in Transaction Header"
            If .HasChanged_THSpareTxt3 Then
                If sage200transaction.SpareText3 <> .THSpareTxt3 Then
                    sage200transaction.SpareText3 = .THSpareTxt3
                End If
            End If
            LastErrorPosition2 = "Setting THSpareBit1 in Transaction Header"
            If .HasChanged_THSpareBit1 Then
                If sage200transaction.SpareBit1 <> .THSpareBit1 Then
                    sage200transaction.SpareBit1 = .THSpareBit1
                End If
            End If
            LastErrorPosition2 = "Setting THSpareBit2 in Transaction Header"
            If .HasChanged_THSpareBit2 Then
                If sage200transaction.SpareBit2 <> .THSpareBit2 Then
                    sage200transaction.SpareBit2 = .THSpareBit2
                End If
            End If
            LastErrorPosition2 = "Setting THSpareBit3 in Transaction Header"
            If .HasChanged_THSpareBit3 Then
                If sage200transaction.SpareBit3 <> .THSpareBit3 Then
                    sage200transaction.SpareBit3 = .THSpareBit3
                End If
            End If
            LastErrorPosition2 = "Setting THSpareNo1 in Transaction Header"
            If .HasChanged_THSpareNo1 Then
                If sage200transaction.SpareNumber1 <> .THSpareNo1 Then
                    sage200transaction.SpareNumber1 = .THSpareNo1
                End If
            End If
            LastErrorPosition2 = "Setting THSpareNo2 in Transaction Header"
            If .HasChanged_THSpareNo2 Then
                If sage200transaction.SpareNumber2 <> .THSpareNo2 Then
                    sage200transaction.SpareNumber2 = .THSpareNo2
                End If
            End If
            LastErrorPosition2 = "Setting THSpareNo3 in Transaction Header"
            If .HasChanged_THSpareNo3 Then
                If sage200transaction.SpareNumber3 <> .THSpareNo3 Then
                    sage200transaction.SpareNumber3 = .THSpareNo3
                End If
            End If
            LastErrorPosition2 = "Setting THSpareDate1 in Transaction Header"
            If .HasChanged_THSpareDate1 Then
                If DateTime.Compare(sage200transaction.SpareDate1, .THSpareDate1) <> 0 Then
                    sage200transaction.SpareDate1 = .THSpareDate1
                End If
            End If
            LastErrorPosition2 = "Setting THSpareDate2 in Transaction Header"
            If .HasChanged_THSpareDate2 Then
                If DateTime.Compare(sage200transaction.SpareDate2, .THSpareDate2) <> 0 Then
                    sage200transaction.SpareDate2 = .THSpareDate2
                End If
            End If
            LastErrorPosition2 = "Setting THSpareDate3 in Transaction Header"
            If .HasChanged_THSpareDate3 Then
                If DateTime.Compare(sage200transaction.SpareDate3, .THSpareDate3) <> 0 Then
                    sage200transaction.SpareDate3 = .THSpareDate3
                End If
            End If
        End With
        ' Always True, like the other header methods.
        Return True
    End Function

    ''' <summary>
    ''' Applies line edits to a sales order stock item line. Steps run in a fixed order: tax code,
    ''' nominal, stock item, warehouse, description, quantity, prices, discount, dates, comments,
    ''' tax amount, then importCommon. A failed lookup returns False at once, and any fields written
    ''' before it stay written on the line.
    ''' </summary>
    Function importStandardLine(ByVal l As Sage.Accounting.SOP.SOPStandardItemLine _
                           , ByVal transLine As editTransStructures.transLinesObjEdit _
                           , ByVal prefix As String _
                           , ByVal transType As editTransStructures.transTypeEnum, ByVal transHeader As editTransStructures.Sage200ImportTransHeaderEdit, ByRef DataErrorText As String _
                          , ByVal SW_ReadStockDescriptionFromSheet As Boolean) As Boolean

        With transLine

            ' Tax code step: the current code is compared after converting the import text with
            ' CDbl, so a non-numeric TLTaxCode throws and leaves this step named in
            ' LastErrorPosition2.
            LastErrorPosition2 = "Setting TLTaxCode in Transaction line"

            If .HasChanged_TLTaxCode Then
                ' When the codes differ, the line is repointed by database key from the VAT lookup
                ' rather than by assigning a tax code object.
                If Not l.TaxCode.Code = CDbl(.TLTaxCode) Then
                    l.TaxCodeDbKey = acc.curDB.vat.GetIdByCode(.TLTaxCode)

                End If
            End If
            ' Nominal step: the import's code is compared with NominalAccountRef, and only on a
            ' difference is a nominal specification fetched and assigned.
            LastErrorPosition2 = "Setting TLNomCode in Transaction line"
            If .HasChanged_TLNomCode Then
                If l.NominalAccountRef <> .TLNomCode Then

                    Dim objNominal As Sage.Accounting.Common.NominalSpecification = Nothing
                    objNominal = acc.curDB.gl.getObjNominalSpec(.TLNomCode, "", "")

                    ' A lookup that returns Nothing stops the whole line with False and a message;
                    ' tax code changes made above remain on the line.
                    If IsNothing(objNominal) Then
                        DataErrorText = "Invalid Nominal code '" + .TLNomCode
                        Return False
                    Else
                        l.NominalSpecification = objNominal
                    End If
                End If
            End If

            ' Stock step: replaces the line's item object when the item code differs. It runs
            ' before the warehouse step, which looks up a warehouse item for l.Item, so the new
            ' item is the one that step uses.
            LastErrorPosition2 = "Setting TLStock in Transaction line "
            If .HasChanged_TLStock Then
                If l.ItemCode <> .TLStock Then
                    ' Narrows the error position to include the requested stock code, so a failure
                    ' while fetching or assigning shows which code was asked for.
                    LastErrorPosition2 = "Setting TLStock in Transaction line '" + .TLStock + "'"

                    ' The item is fetched by code and assigned as an object; Nothing means the
                    ' code is unknown and the line is rejected with a message naming it.
                    Dim objStock As Sage.Accounting.Stock.StockItem = acc.curDB.stock.getObjByCode(.TLStock, False)
                    If Not IsNothing(objStock) Then
                        l.Item = objStock
                    Else
                        DataErrorText = "Stock item '" + .TLStock + "' does not exist"
                        Return False
                    End If

                End If
            End If


            ' Warehouse step: compares the warehouse key of the current warehouse item with the id
            ' the location lookup returns for TLLoc before changing anything.
            LastErrorPosition2 = "Setting TLStock in Transaction line"
            If .HasChanged_TLLoc Then
                If l.WarehouseItem.WarehouseDbKey <> acc.curDB.stock.lookup.location.GetIDByName(.TLLoc) Then
                    Dim whitem As Sage.Accounting.Stock.WarehouseItem
                    ' The warehouse item is resolved for l.Item, which may have just been replaced
                    ' in the stock step, so item and warehouse are set in that order.
                    whitem = acc.curDB.stock.lookup.location.getStkWhareouseItemObjByName(l.Item, .TLWarehouse, 0, 0)
                    If IsNothing(whitem) Then
                        ' When no warehouse item is found the message adds a stock level summary
                        ' after a "Levels:" heading, giving the user the available levels
                        ' alongside the rejected warehouse.
                        DataErrorText = "Invalid Warehouse '" + .TLWarehouse + "'" + vbNewLine + "Levels:" + vbNewLine + acc.curDB.stock.getStockLevelSummary()
                        Return False
                    Else
                        l.WarehouseItem = whitem
                    End If

                End If
            End If

            LastErrorPosition2 = "Setting TLDesc in Transaction line"

            ' The description is taken from the sheet only when SW_ReadStockDescriptionFromSheet
            ' is True; otherwise TLDesc is ignored even if flagged.
            If SW_ReadStockDescriptionFromSheet Then
                If .HasChanged_TLDesc Then
                    If l.ItemDescription <> .TLDesc Then
                        l.ItemDescription = .TLDesc
                        ' UseDescription is set to True together with a new description, and only
                        ' when the text actually changed.
                        l.UseDescription = True

                    End If
                End If
            End If


            ' Quantity, price and discount steps are plain compare-then-assign with no range
            ' checks, so zero or negative values are passed to the line as given.
            LastErrorPosition2 = "Setting TLQty in Transaction line"
            If .HasChanged_TLQty Then
                If l.LineQuantity <> .TLQty Then
                    l.LineQuantity = .TLQty
                End If
            End If

            LastErrorPosition2 = "Setting TLUnitPrice in Transaction line"

            ' On a sales line the unit price goes to UnitSellingPrice; the purchase version writes
            ' UnitBuyingPrice instead.
            If .HasChanged_TLUnitPrice Then
                If l.UnitSellingPrice <> .TLUnitPrice Then
                    l.UnitSellingPrice = .TLUnitPrice
                End If
            End If


            LastErrorPosition2 = "Setting TLDiscPerc in Transaction line"
            ' The percentage is written before importCommon runs, so a flagged TLDiscValue is
            ' applied after it when both are present.
            If .HasChanged_TLDiscPerc Then
                If l.UnitDiscountPercent <> .TLDiscPerc Then
                    l.UnitDiscountPercent = .TLDiscPerc
                End If
            End If


            ' Requested and promised dates use tick-exact DateTime.Compare, so a time of day
            ' difference counts as a change.
            LastErrorPosition2 = "Setting TLReqDelDate in Transaction line"
            If .HasChanged_TLReqDelDate Then
                If DateTime.Compare(l.RequestedDeliveryDate, .TLReqDelDate) <> 0 Then
                    l.RequestedDeliveryDate = .TLReqDelDate
                End If
            End If

            LastErrorPosition2 = "Setting TLPromDate in Transaction line"
            If .HasChanged_TLPromDate Then
                If DateTime.Compare(l.PromisedDeliveryDate, .TLPromDate) <> 0 Then
                    l.PromisedDeliveryDate = .TLPromDate
                End If
            End If


            ' Cost price is copied as given.
            LastErrorPosition2 = "Setting TLCostPrice in Transaction line"
            If .HasChanged_TLCostPrice Then
                If l.CostPrice <> .TLCostPrice Then
                    l.CostPrice = .TLCostPrice
                End If
            End If

            ' Picking list and despatch note comments are replaced whole when the text differs.
            LastErrorPosition2 = "Setting TLPickListComment in Transaction line"
            If .HasChanged_TLPickListComment Then
                If l.PickingListComment <> .TLPickListComment Then
                    l.PickingListComment = .TLPickListComment
                End If
            End If

            LastErrorPosition2 = "Setting TLDispatchListComment in Transaction line"
            If .HasChanged_TLDispatchListComment Then
                If l.DespatchNoteComment <> .TLDispatchListComment Then
                    l.DespatchNoteComment = .TLDispatchListComment
                End If
            End If

            ' The tax amount is written after quantity, price and discount, so it is the last
            ' value-related field set before the shared fields.
            LastErrorPosition2 = "Setting TLTaxAmount in Transaction line"
            If .HasChanged_TLTaxAmount Then
                If l.LineTaxValue <> .TLTaxAmount Then
                    l.LineTaxValue = .TLTaxAmount
                End If
            End If

            ' Shared analysis, spare and discount value fields are applied last; importCommon has
            ' no return value, so nothing it does can turn this result into False.
            importCommon(l, transLine)

        End With

        ' True means every flagged lookup succeeded; it does not mean any field was actually
        ' written.
        Return True
    End Function

    ''' <summary>
    ''' Purchase order stock line counterpart of importStandardLine, with the same order of steps
    ''' and failure rules. It writes UnitBuyingPrice and sets no promised date, cost price or
    ''' comments.
    ''' </summary>
    Function importStandardLinePO(ByVal l As Sage.Accounting.POP.POPStandardItemLine _
                                  , ByVal transLine As editTransStructures.transLinesObjEdit _
                                  , ByVal prefix As String _
                                  , ByVal transType As editTransStructures.transTypeEnum, ByVal transHeader As editTransStructures.Sage200ImportTransHeaderEdit, ByRef DataErrorText As String _
                          , ByVal SW_ReadStockDescriptionFromSheet As Boolean) As Boolean

        With transLine

            LastErrorPosition2 = "Setting TLTaxCode in Transaction line"

            If .HasChanged_TLTaxCode Then
                ' Same tax code rule as the sales line: CDbl on TLTaxCode, then the VAT key by
                ' code when the codes differ.
                If Not l.TaxCode.Code = CDbl(.TLTaxCode) Then
                    l.TaxCodeDbKey = acc.curDB.vat.GetIdByCode(.TLTaxCode)

                End If
            End If
            LastErrorPosition2 = "Setting TLNomCode in Transaction line"
            If .HasChanged_TLNomCode Then
                If l.NominalAccountRef <> .TLNomCode Then

                    Dim objNominal As Sage.Accounting.Common.NominalSpecification = Nothing
                    objNominal = acc.curDB.gl.getObjNominalSpec(.TLNomCode, "", "")

                    If IsNothing(objNominal) Then
                        DataErrorText = "Invalid Nominal code '" + .TLNomCode
                        Return False
                    Else
                        l.NominalSpecification = objNominal
                    End If
                End If
            End If

            LastErrorPosition2 = "Setting TLStock in Transaction line "
            If .HasChanged_TLStock Then
                ' The item is replaced before the warehouse step so the warehouse item is looked
                ' up for the new item.
                If l.ItemCode <> .TLStock Then
                    LastErrorPosition2 = "Setting TLStock in Transaction line '" + .TLStock + "'"

                    Dim objStock As Sage.Accounting.Stock.StockItem = acc.curDB.stock.getObjByCode(.TLStock, False)
                    If Not IsNothing(objStock) Then
                        l.Item = objStock
                    Else
                        DataErrorText = "Stock item '" + .TLStock + "' does not exist"
                        Return False
                    End If

                End If
            End If


            LastErrorPosition2 = "Setting TLStock in Transaction line"
            ' Same warehouse comparison and lookup as the sales line, with the stock level summary
            ' added to the message on failure.
            If .HasChanged_TLLoc Then
                If l.WarehouseItem.WarehouseDbKey <> acc.curDB.stock.lookup.location.GetIDByName(.TLLoc) Then

                    Dim whitem As Sage.Accounting.Stock.WarehouseItem
                    whitem = acc.curDB.stock.lookup.location.getStkWhareouseItemObjByName(l.Item, .TLWarehouse, 0, 0)
                    If IsNothing(whitem) Then
                        DataErrorText = "Invalid Warehouse '" + .TLWarehouse + "'" + vbNewLine + "Levels:" + vbNewLine + acc.curDB.stock.getStockLevelSummary()
                        Return False
                    Else
                        l.WarehouseItem = whitem
                    End If
                End If
            End If

            LastErrorPosition2 = "Setting TLDesc in Transaction line"

            ' Description again depends on SW_ReadStockDescriptionFromSheet, and a new text also
            ' sets UseDescription.
            If SW_ReadStockDescriptionFromSheet Then
                If .HasChanged_TLDesc Then
                    If l.ItemDescription <> .TLDesc Then
                        l.ItemDescription = .TLDesc
                        l.UseDescription = True
                    End If
                End If
            End If


            LastErrorPosition2 = "Setting TLQty in Transaction line"
            If .HasChanged_TLQty Then
                If l.LineQuantity <> .TLQty Then
                    l.LineQuantity = .TLQty
                End If
            End If

            LastErrorPosition2 = "Setting TLUnitPrice in Transaction line"

            ' Purchase lines take the import's unit price as UnitBuyingPrice.
            If .HasChanged_TLUnitPrice Then
                If l.UnitBuyingPrice <> .TLUnitPrice Then
                    l.UnitBuyingPrice = .TLUnitPrice
                End If
            End If


            LastErrorPosition2 = "Setting TLDiscPerc in Transaction line"
            If .HasChanged_TLDiscPerc Then
                If l.UnitDiscountPercent <> .TLDiscPerc Then
                    l.UnitDiscountPercent = .TLDiscPerc
                End If
            End If


            ' Only the requested delivery date is set on purchase lines; TLPromDate is not read
            ' here.
            LastErrorPosition2 = "Setting TLReqDelDate in Transaction line"
            If .HasChanged_TLReqDelDate Then
                If DateTime.Compare(l.RequestedDeliveryDate, .TLReqDelDate) <> 0 Then
                    l.RequestedDeliveryDate = .TLReqDelDate
                End If
            End If

            LastErrorPosition2 = "Setting TLTaxAmount in Transaction line"
            If .HasChanged_TLTaxAmount Then
                If l.LineTaxValue <> .TLTaxAmount Then
                    l.LineTaxValue = .TLTaxAmount
                End If
            End If

            ' Shared analysis and spare fields come last, as in every line method here.
            importCommon(l, transLine)

        End With

        Return True
    End Function

    ''' <summary>
    ''' Writes the twenty analysis codes, spare text, bits, numbers, dates and unit discount value
    ''' onto any line object. Because l is typed Object, each property is resolved by late binding
    ''' at run time, so a line type without one of these members throws when a flagged field reaches
    ''' it, with LastErrorPosition2 naming that field.
    ''' </summary>
    Sub importCommon(ByVal l As Object, ByVal transLine As editTransStructures.transLinesObjEdit)

        ' Only flagged fields are touched, and only when the current value differs, so a caller
        ' can pass any line and rely on untouched fields staying as they are.
        With transLine


            ' Line analysis codes map straight by number, TLAnalN to AnalysisCodeN, unlike the
            ' reordered header mapping in updateHeaderFieldsSO and updateHeaderFieldsPO.
            LastErrorPosition2 = "Setting TLAnal1 in Transaction line"
            If .HasChanged_TLAnal1 Then
                If l.AnalysisCode1 <> .TLAnal1 Then
                    l.AnalysisCode1 = .TLAnal1
                End If
            End If
            LastErrorPosition2 = "Setting TLAnal2 in Transaction line"
            If .HasChanged_TLAnal2 Then
                If l.AnalysisCode2 <> .TLAnal2 Then
                    l.AnalysisCode2 = .TLAnal2
                End If
            End If
            LastErrorPosition2 = "Setting TLAnal3 in Transaction line"
            If .HasChanged_TLAnal3 Then
                If l.AnalysisCode3 <> .TLAnal3 Then
                    l.AnalysisCode3 = .TLAnal3
                End If
            End If
            LastErrorPosition2 = "Setting TLAnal4 in Transaction line"
            If .HasChanged_TLAnal4 Then
                If l.AnalysisCode4 <> .TLAnal4 Then
                    l.AnalysisCode4 = .TLAnal4
                End If
            End If
            LastErrorPosition2 = "Setting TLAnal5 in Transaction line"
            If .HasChanged_TLAnal5 Then
                If l.AnalysisCode5 <> .TLAnal5 Then
                    l.AnalysisCode5 = .TLAnal5
                End If
            End If
            LastErrorPosition2 = "Setting TLAnal6 in Transaction line"
            If .HasChanged_TLAnal6 Then
                If l.AnalysisCode6 <> .TLAnal6 Then
                    l.AnalysisCode6 = .TLAnal6
                End If
            End If
            LastErrorPosition2 = "Setting TLAnal7 in Transaction line"
            If .HasChanged_TLAnal7 Then
                If l.AnalysisCode7 <> .TLAnal7 Then
                    l.AnalysisCode7 = .TLAnal7
                End If
            End If
            LastErrorPosition2 = "Setting TLAnal8 in Transaction line"
            If .HasChanged_TLAnal8 Then
                If l.AnalysisCode8 <> .TLAnal8 Then
                    l.AnalysisCode8 = .TLAnal8
                End If
            End If
            LastErrorPosition2 = "Setting TLAnal9 in Transaction line"
            If .HasChanged_TLAnal9 Then
                If l.AnalysisCode9 <> .TLAnal9 Then
                    l.AnalysisCode9 = .TLAnal9
                End If
            End If
            LastErrorPosition2 = "Setting TLAnal10 in Transaction line"
            If .HasChanged_TLAnal10 Then
                If l.AnalysisCode10 <> .TLAnal10 Then
                    l.AnalysisCode10 = .TLAnal10
                End If
            End If
            LastErrorPosition2 = "Setting TLAnal11 in Transaction line"
            If .HasChanged_TLAnal11 Then
                If l.AnalysisCode11 <> .TLAnal11 Then
                    l.AnalysisCode11 = .TLAnal11
                End If
            End If
            LastErrorPosition2 = "Setting TLAnal12 in Transaction line"
            If .HasChanged_TLAnal12 Then
                If l.AnalysisCode12 <> .TLAnal12 Then
                    l.AnalysisCode12 = .TLAnal12
                End If
            End If
            LastErrorPosition2 = "Setting TLAnal13 in Transaction line"
            If .HasChanged_TLAnal13 Then
                If l.AnalysisCode13 <> .TLAnal13 Then
                    l.AnalysisCode13 = .TLAnal13
                End If
            End If
            LastErrorPosition2 = "Setting TLAnal14 in Transaction line"
            If .HasChanged_TLAnal14 Then
                If l.AnalysisCode14 <> .TLAnal14 Then
                    l.AnalysisCode14 = .TLAnal14
                End If
            End If
            LastErrorPosition2 = "Setting TLAnal15 in Transaction line"
            If .HasChanged_TLAnal15 Then
                If l.AnalysisCode15 <> .TLAnal15 Then
                    l.AnalysisCode15 = .TLAnal15
                End If
            End If
            LastErrorPosition2 = "Setting TLAnal16 in Transaction line"
            If .HasChanged_TLAnal16 Then
                If l.AnalysisCode16 <> .TLAnal16 Then
                    l.AnalysisCode16 = .TLAnal16
                End If
            End If
            LastErrorPosition2 = "Setting TLAnal17 in Transaction line"
            If .HasChanged_TLAnal17 Then
                If l.AnalysisCode17 <> .TLAnal17 Then
                    l.AnalysisCode17 = .TLAnal17
                End If
            End If
            LastErrorPosition2 = "Setting TLAnal18 in Transaction line"
            If .HasChanged_TLAnal18 Then
                If l.AnalysisCode18 <> .TLAnal18 Then
                    l.AnalysisCode18 = .TLAnal18
                End If
            End If
            LastErrorPosition2 = "Setting TLAnal19 in Transaction line"
            If .HasChanged_TLAnal19 Then
                If l.AnalysisCode19 <> .TLAnal19 Then
                    l.AnalysisCode19 = .TLAnal19
                End If
            End If
            LastErrorPosition2 = "Setting TLAnal20 in Transaction line"
            If .HasChanged_TLAnal20 Then
                If l.AnalysisCode20 <> .TLAnal20 Then
                    l.AnalysisCode20 = .TLAnal20
                End If
            End If

            ' Spare text, bits and numbers are compared with <> through late binding and assigned
            ' unchanged.
            LastErrorPosition2 = "Setting TLSpareTxt1 in Transaction line"
            If .HasChanged_TLSpareTxt1 Then
                If l.SpareText1 <> .TLSpareTxt1 Then
                    l.SpareText1 = .TLSpareTxt1
                End If
            End If
            LastErrorPosition2 = "Setting TLSpareTxt2 in Transaction line"
            If .HasChanged_TLSpareTxt2 Then
                If l.SpareText2 <> .TLSpareTxt2 Then
                    l.SpareText2 = .TLSpareTxt2
                End If
            End If
            LastErrorPosition2 = "Setting TLSpareTxt3 in Transaction line"
            If .HasChanged_TLSpareTxt3 Then
                If l.SpareText3 <> .TLSpareTxt3 Then
                    l.SpareText3 = .TLSpareTxt3
                End If
            End If
            ' Spare bits follow the same compare-then-assign rule; the import value is passed as
            ' it is.
            LastErrorPosition2 = "Setting TLSpareBit1 in Transaction line"
            If .HasChanged_TLSpareBit1 Then
                If l.SpareBit1 <> .TLSpareBit1 Then
                    l.SpareBit1 = .TLSpareBit1
                End If
            End If
            LastErrorPosition2 = "Setting TLSpareBit2 in Transaction line"
            If .HasChanged_TLSpareBit2 Then
                If l.SpareBit2 <> .TLSpareBit2 Then
                    l.SpareBit2 = .TLSpareBit2
                End If
            End If
            LastErrorPosition2 = "Setting TLSpareBit3 in Transaction line"
            If .HasChanged_TLSpareBit3 Then
                If l.SpareBit3 <> .TLSpareBit3 Then
                    l.SpareBit3 = .TLSpareBit3
                End If
            End If
            LastErrorPosition2 = "Setting TLSpareNo1 in Transaction line"
            If .HasChanged_TLSpareNo1 Then
                If l.SpareNumber1 <> .TLSpareNo1 Then
                    l.SpareNumber1 = .TLSpareNo1
                End If
            End If
            LastErrorPosition2 = "Setting TLSpareNo2 in Transaction line"
            If .HasChanged_TLSpareNo2 Then
                If l.SpareNumber2 <> .TLSpareNo2 Then
                    l.SpareNumber2 = .TLSpareNo2
                End If
            End If
            LastErrorPosition2 = "Setting TLSpareNo3 in Transaction line"
            If .HasChanged_TLSpareNo3 Then
                If l.SpareNumber3 <> .TLSpareNo3 Then
                    l.SpareNumber3 = .TLSpareNo3
                End If
            End If
            ' Spare dates here use the <> operator rather than DateTime.Compare; both treat any
            ' tick difference as a change.
            LastErrorPosition2 = "Setting TLSpareDate1 in Transaction line"
            If .HasChanged_TLSpareDate1 Then
                If l.SpareDate1 <> .TLSpareDate1 Then
                    l.SpareDate1 = .TLSpareDate1
                End If
            End If
            LastErrorPosition2 = "Setting TLSpareDate2 in Transaction line"
            If .HasChanged_TLSpareDate2 Then
                If l.SpareDate2 <> .TLSpareDate2 Then
                    l.SpareDate2 = .TLSpareDate2
                End If
            End If
            LastErrorPosition2 = "Setting TLSpareDate3 in Transaction line"
            If .HasChanged_TLSpareDate3 Then
                If l.SpareDate3 <> .TLSpareDate3 Then
                    l.SpareDate3 = .TLSpareDate3
                End If
            End If
            ' The unit discount value is the final step, so it is written after any discount
            ' percent the caller set earlier on the same line.
            LastErrorPosition2 = "Setting TLDiscValue in Transaction line"
            If .HasChanged_TLDiscValue Then
                If l.UnitDiscountValue <> .TLDiscValue Then
                    l.UnitDiscountValue = .TLDiscValue
                End If
            End If

        End With

    End Sub

    ''' <summary>
    ''' Applies edits to a sales free text line. Tax code, nominal and discount follow the stock
    ''' line rules, but the item code is taken as plain text and the description is always applied
    ''' when flagged. Only the nominal lookup can return False.
    ''' </summary>
    Function importFreeTextLine(ByVal l As Sage.Accounting.SOP.SOPFreeTextLine _
                          , ByVal transLine As editTransStructures.transLinesObjEdit _
                          , ByVal prefix As String _
                          , ByVal transType As editTransStructures.transTypeEnum, ByVal transHeader As editTransStructures.Sage200ImportTransHeaderEdit _
                          , ByRef DataErrorText As String) As Boolean

        With transLine


            LastErrorPosition2 = "Setting TLTaxCode in Transaction line"

            ' Same CDbl comparison and VAT key assignment as the stock lines.
            If .HasChanged_TLTaxCode Then
                If Not l.TaxCode.Code = CDbl(.TLTaxCode) Then
                    l.TaxCodeDbKey = acc.curDB.vat.GetIdByCode(.TLTaxCode)
                End If
            End If
            LastErrorPosition2 = "Setting TLNomCode in Transaction line"
            If .HasChanged_TLNomCode Then
                If l.NominalAccountRef <> .TLNomCode Then

                    Dim objNominal As Sage.Accounting.Common.NominalSpecification = Nothing

                    objNominal = acc.curDB.gl.getObjNominalSpec(.TLNomCode, "", "")


                    If IsNothing(objNominal) Then
                        DataErrorText = "Invalid Nominal code '" + .TLNomCode
                        Return False
                    Else
                        l.NominalSpecification = objNominal
                    End If

                End If
            End If

            ' No stock lookup: any text in TLStock becomes the item code, so a code that matches
            ' no stock item is still accepted.
            LastErrorPosition2 = "Setting TLStock in Transaction line"
            If .HasChanged_TLStock Then
                If l.ItemCode <> .TLStock Then
                    l.ItemCode = .TLStock
                End If
            End If
            LastErrorPosition2 = "Setting TLDesc in Transaction line"
            ' Unlike stock and charge lines, the description here does not depend on
            ' SW_ReadStockDescriptionFromSheet and sets no UseDescription flag.
            If .HasChanged_TLDesc Then
                If l.ItemDescription <> .TLDesc Then
                    l.ItemDescription = .TLDesc
                End If
            End If
            LastErrorPosition2 = "Setting TLQty in Transaction line"
            If .HasChanged_TLQty Then
                If l.LineQuantity <> .TLQty Then
                    l.LineQuantity = .TLQty
                End If
            End If
            LastErrorPosition2 = "Setting TLUnitPrice in Transaction line"
            ' Selling price, discount, dates, cost price, comments and tax amount follow the same
            ' compare-then-assign steps as importStandardLine.
            If .HasChanged_TLUnitPrice Then
                If l.UnitSellingPrice <> .TLUnitPrice Then
                    l.UnitSellingPrice = .TLUnitPrice
                End If
            End If
            LastErrorPosition2 = "Setting TLDiscPerc in Transaction line"
            If .HasChanged_TLDiscPerc Then
                If l.UnitDiscountPercent <> .TLDiscPerc Then
                    l.UnitDiscountPercent = .TLDiscPerc
                End If
            End If


            LastErrorPosition2 = "Setting TLReqDelDate in Transaction line"
            If .HasChanged_TLReqDelDate Then
                If DateTime.Compare(l.RequestedDeliveryDate, .TLReqDelDate) <> 0 Then
                    l.RequestedDeliveryDate = .TLReqDelDate
                End If
            End If

            LastErrorPosition2 = "Setting TLPromDate in Transaction line"
            If .HasChanged_TLPromDate Then
                If DateTime.Compare(l.PromisedDeliveryDate, .TLPromDate) <> 0 Then
                    l.PromisedDeliveryDate = .TLPromDate
                End If
            End If


            LastErrorPosition2 = "Setting TLCostPrice in Transaction line"
            If .HasChanged_TLCostPrice Then
                If l.CostPrice <> .TLCostPrice Then
                    l.CostPrice = .TLCostPrice
                End If
            End If

            LastErrorPosition2 = "Setting TLPickListComment in Transaction line"
            If .HasChanged_TLPickListComment Then
                If l.PickingListComment <> .TLPickListComment Then
                    l.PickingListComment = .TLPickListComment
                End If
            End If

            LastErrorPosition2 = "Setting TLDispatchListComment in Transaction line"
            If .HasChanged_TLDispatchListComment Then
                If l.DespatchNoteComment <> .TLDispatchListComment Then
                    l.DespatchNoteComment = .TLDispatchListComment
                End If
            End If

            LastErrorPosition2 = "Setting TLTaxAmount in Transaction line"
            If .HasChanged_TLTaxAmount Then
                If l.LineTaxValue <> .TLTaxAmount Then
                    l.LineTaxValue = .TLTaxAmount
                End If
            End If

            ' Shared fields come last; a failure in the nominal step above means this call is
            ' never reached.
            importCommon(l, transLine)

        End With

        Return True
    End Function

    ''' <summary>
    ''' Applies edits to a sales additional charge line. The charge is chosen by TLAddChType, and
    ''' the description, as on stock lines, is taken only when SW_ReadStockDescriptionFromSheet is
    ''' True. Nominal or charge lookups that find nothing return False with a message.
    ''' </summary>
    Function importAdditionalChargeLine(ByVal l As Sage.Accounting.SOP.SOPAdditionalChargeLine _
                          , ByVal transLine As editTransStructures.transLinesObjEdit _
                          , ByVal prefix As String _
                          , ByVal transType As editTransStructures.transTypeEnum, ByVal transHeader As editTransStructures.Sage200ImportTransHeaderEdit _
                          , ByRef DataErrorText As String, ByVal SW_ReadStockDescriptionFromSheet As Boolean) As Boolean

        With transLine


            ' Same tax code rule as the other line methods.
            LastErrorPosition2 = "Setting TLTaxCode in Transaction line"

            If .HasChanged_TLTaxCode Then
                If Not l.TaxCode.Code = CDbl(.TLTaxCode) Then
                    l.TaxCodeDbKey = acc.curDB.vat.GetIdByCode(.TLTaxCode)
                End If
            End If

            ' Nominal lookup and failure handling match importStandardLine.
            LastErrorPosition2 = "Setting TLNomCode in Transaction line"
            If .HasChanged_TLNomCode Then
                If l.NominalAccountRef <> .TLNomCode Then

                    Dim objNominal As Sage.Accounting.Common.NominalSpecification = Nothing

                    objNominal = acc.curDB.gl.getObjNominalSpec(.TLNomCode, "", "")


                    If IsNothing(objNominal) Then
                        DataErrorText = "Invalid Nominal code '" + .TLNomCode
                        Return False
                    Else
                        l.NominalSpecification = objNominal
                    End If

                End If
            End If

            ' Charge type step: the line's stored charge is replaced only when its code differs
            ' from TLAddChType.
            LastErrorPosition2 = "Setting TLAddChType in Transaction line "
            If .HasChanged_TLAddChType Then
                If l.StoredCharge.Code <> .TLAddChType Then

                    ' The error position now includes the requested charge so a failure in the
                    ' lookup names it.
                    LastErrorPosition2 = "Setting TLAddChType in Transaction line '" + .TLAddChType + "'"

                    ' The charge is looked up by name using the same TLAddChType text that was
                    ' compared against the stored charge's code above.
                    Dim objStock As Sage.Accounting.SOP.SOPAdditionalCharge = acc.curDB.stock.lookup.SOPaddCharge.getObjByName(.TLAddChType)
                    If Not IsNothing(objStock) Then
                        l.StoredCharge = objStock
                    Else
                        ' Any fields already set on the line, such as tax code or nominal, remain
                        ' when this rejection returns False.
                        DataErrorText = "Additional Charge item '" + .TLAddChType + "' does not exist"
                        Return False
                    End If
                End If
            End If

            LastErrorPosition2 = "Setting TLDesc in Transaction line"

            ' Description from the sheet only when the switch is on; a new text also sets
            ' UseDescription.
            If SW_ReadStockDescriptionFromSheet Then
                If .HasChanged_TLDesc Then
                    If l.ItemDescription <> .TLDesc Then
                        l.ItemDescription = .TLDesc
                        l.UseDescription = True
                    End If
                End If
            End If

            LastErrorPosition2 = "Setting TLQty in Transaction line"
            If .HasChanged_TLQty Then
                If l.LineQuantity <> .TLQty Then
                    l.LineQuantity = .TLQty
                End If
            End If
            ' Selling price, discount, both dates, cost price, comments and tax amount follow the
            ' sales stock line pattern.
            LastErrorPosition2 = "Setting TLUnitPrice in Transaction line"
            If .HasChanged_TLUnitPrice Then
                If l.UnitSellingPrice <> .TLUnitPrice Then
                    l.UnitSellingPrice = .TLUnitPrice
                End If
            End If
            LastErrorPosition2 = "Setting TLDiscPerc in Transaction line"
            If .HasChanged_TLDiscPerc Then
                If l.UnitDiscountPercent <> .TLDiscPerc Then
                    l.UnitDiscountPercent = .TLDiscPerc
                End If
            End If
            LastErrorPosition2 = "Setting TLReqDelDate in Transaction line"
            If .HasChanged_TLReqDelDate Then
                If DateTime.Compare(l.RequestedDeliveryDate, .TLReqDelDate) <> 0 Then
                    l.RequestedDeliveryDate = .TLReqDelDate
                End If
            End If

            LastErrorPosition2 = "Setting TLPromDate in Transaction line"
            If .HasChanged_TLPromDate Then
                If DateTime.Compare(l.PromisedDeliveryDate, .TLPromDate) <> 0 Then
                    l.PromisedDeliveryDate = .TLPromDate
                End If
            End If
            LastErrorPosition2 = "Setting TLCostPrice in Transaction line"
            If .HasChanged_TLCostPrice Then
                If l.CostPrice <> .TLCostPrice Then
                    l.CostPrice = .TLCostPrice
                End If
            End If


            LastErrorPosition2 = "Setting TLPickListComment in Transaction line"
            If .HasChanged_TLPickListComment Then
                If l.PickingListComment <> .TLPickListComment Then
                    l.PickingListComment = .TLPickListComment
                End If
            End If
            LastErrorPosition2 = "Setting TLDispatchListComment in Transaction line"
            If .HasChanged_TLDispatchListComment Then
                If l.DespatchNoteComment <> .TLDispatchListComment Then
                    l.DespatchNoteComment = .TLDispatchListComment
                End If
            End If
            LastErrorPosition2 = "Setting TLTaxAmount in Transaction line"
            If .HasChanged_TLTaxAmount Then
                If l.LineTaxValue <> .TLTaxAmount Then
                    l.LineTaxValue = .TLTaxAmount
                End If
            End If

            ' Analysis, spare and discount value fields last.
            importCommon(l, transLine)

        End With

        Return True
    End Function

    ''' <summary>
    ''' Applies edits to a sales comment line: description, picking list comment and despatch note
    ''' comment, then the shared fields. No lookups happen, so the result is always True unless an
    ''' assignment throws.
    ''' </summary>
    Function importCommentLine(ByVal l As Sage.Accounting.SOP.SOPCommentLine _
                          , ByVal transLine As editTransStructures.transLinesObjEdit _
                          , ByVal prefix As String _
                          , ByVal transType As editTransStructures.transTypeEnum, ByVal transHeader As editTransStructures.Sage200ImportTransHeaderEdit _
                          , ByRef DataErrorText As String) As Boolean
        With transLine
            ' The description is applied whenever flagged and different, with no switch and no
            ' UseDescription flag.
            LastErrorPosition2 = "Setting TLDesc in Transaction line"
            If .HasChanged_TLDesc Then
                If l.ItemDescription <> .TLDesc Then
                    l.ItemDescription = .TLDesc
                End If
            End If
            ' Comment lines carry their own picking list and despatch note text, replaced whole on
            ' a difference.
            LastErrorPosition2 = "Setting TLPickListComment in Transaction line"
            If .HasChanged_TLPickListComment Then
                If l.PickingListComment <> .TLPickListComment Then
                    l.PickingListComment = .TLPickListComment
                End If
            End If

            LastErrorPosition2 = "Setting TLDispatchListComment in Transaction line"
            If .HasChanged_TLDispatchListComment Then
                If l.DespatchNoteComment <> .TLDispatchListComment Then
                    l.DespatchNoteComment = .TLDispatchListComment
                End If
            End If


            ' The comment line goes to importCommon like every other line, so any flagged analysis
            ' or spare field is resolved on it by late binding.
            importCommon(l, transLine)

        End With

        Return True
    End Function

    ''' <summary>
    ''' Purchase order free text line counterpart of importFreeTextLine: plain text item code,
    ''' unconditional description, and UnitBuyingPrice instead of UnitSellingPrice. Only the nominal
    ''' lookup can return False.
    ''' </summary>
    Function importFreeTextLinePO(ByVal l As Sage.Accounting.POP.POPFreeTextLine _
                          , ByVal transLine As editTransStructures.transLinesObjEdit _
                          , ByVal prefix As String _
                          , ByVal transType As editTransStructures.transTypeEnum, ByVal transHeader As editTransStructures.Sage200ImportTransHeaderEdit _
                          , ByRef DataErrorText As String) As Boolean

        With transLine


            LastErrorPosition2 = "Setting TLTaxCode in Transaction line"

            If .HasChanged_TLTaxCode Then
                If Not l.TaxCode.Code = CDbl(.TLTaxCode) Then
                    l.TaxCodeDbKey = acc.curDB.vat.GetIdByCode(.TLTaxCode)
                End If
            End If
            LastErrorPosition2 = "Setting TLNomCode in Transaction line"
            If .HasChanged_TLNomCode Then
                If l.NominalAccountRef <> .TLNomCode Then

                    Dim objNominal As Sage.Accounting.Common.NominalSpecification = Nothing

                    objNominal = acc.curDB.gl.getObjNominalSpec(.TLNomCode, "", "")


                    If IsNothing(objNominal) Then
                        DataErrorText = "Invalid Nominal code '" + .TLNomCode
                        Return False
                    Else
                        l.NominalSpecification = objNominal
                    End If

                End If
            End If

            ' Item code is written as given, with no check that a stock item exists.
            LastErrorPosition2 = "Setting TLStock in Transaction line"
            If .HasChanged_TLStock Then
                If l.ItemCode <> .TLStock Then
                    l.ItemCode = .TLStock
                End If
            End If
            LastErrorPosition2 = "Setting TLDesc in Transaction line"
            If .HasChanged_TLDesc Then
                If l.ItemDescription <> .TLDesc Then
                    l.ItemDescription = .TLDesc
                End If
            End If
            LastErrorPosition2 = "Setting TLQty in Transaction line"
            If .HasChanged_TLQty Then
                If l.LineQuantity <> .TLQty Then
                    l.LineQuantity = .TLQty
                End If
            End If
            LastErrorPosition2 = "Setting TLUnitPrice in Transaction line"
            If .HasChanged_TLUnitPrice Then
                ' Purchase free text lines store the unit price as a buying price.
                If l.UnitBuyingPrice <> .TLUnitPrice Then
                    l.UnitBuyingPrice = .TLUnitPrice
                End If
            End If
            LastErrorPosition2 = "Setting TLDiscPerc in Transaction line"
            If .HasChanged_TLDiscPerc Then
                If l.UnitDiscountPercent <> .TLDiscPerc Then
                    l.UnitDiscountPercent = .TLDiscPerc
                End If
            End If


            LastErrorPosition2 = "Setting TLReqDelDate in Transaction line"
            If .HasChanged_TLReqDelDate Then
                If DateTime.Compare(l.RequestedDeliveryDate, .TLReqDelDate) <> 0 Then
                    l.RequestedDeliveryDate = .TLReqDelDate
                End If
            End If

            LastErrorPosition2 = "Setting TLTaxAmount in Transaction line"
            If .HasChanged_TLTaxAmount Then
                If l.LineTaxValue <> .TLTaxAmount Then
                    l.LineTaxValue = .TLTaxAmount
                End If
            End If

            ' Shared fields last, after the tax amount.
            importCommon(l, transLine)

        End With

        Return True
    End Function

    ''' <summary>
    ''' Purchase order additional charge line counterpart of importAdditionalChargeLine, using the
    ''' purchase charge lookup and UnitBuyingPrice. It sets no dates, cost price or comments.
    ''' </summary>
    Function importAdditionalChargeLinePO(ByVal l As Sage.Accounting.POP.POPAdditionalChargeLine _
                          , ByVal transLine As editTransStructures.transLinesObjEdit _
                          , ByVal prefix As String _
                          , ByVal transType As editTransStructures.transTypeEnum, ByVal transHeader As editTransStructures.Sage200ImportTransHeaderEdit _
                          , ByRef DataErrorText As String, ByVal SW_ReadStockDescriptionFromSheet As Boolean) As Boolean

        With transLine


            LastErrorPosition2 = "Setting TLTaxCode in Transaction line"

            If .HasChanged_TLTaxCode Then
                If Not l.TaxCode.Code = CDbl(.TLTaxCode) Then
                    l.TaxCodeDbKey = acc.curDB.vat.GetIdByCode(.TLTaxCode)
                End If
            End If

            LastErrorPosition2 = "Setting TLNomCode in Transaction line"
            If .HasChanged_TLNomCode Then
                If l.NominalAccountRef <> .TLNomCode Then

                    Dim objNominal As Sage.Accounting.Common.NominalSpecification = Nothing

                    objNominal = acc.curDB.gl.getObjNominalSpec(.TLNomCode, "", "")


                    If IsNothing(objNominal) Then
                        DataErrorText = "Invalid Nominal code '" + .TLNomCode
                        Return False
                    Else
                        l.NominalSpecification = objNominal
                    End If

                End If
            End If

            LastErrorPosition2 = "Setting TLAddChType in Transaction line "
            If .HasChanged_TLAddChType Then
                ' The stored charge is replaced only when its code differs from TLAddChType.
                If l.StoredCharge.Code <> .TLAddChType Then

                    LastErrorPosition2 = "Setting TLAddChType in Transaction line '" + .TLAddChType + "'"

                    ' The purchase charge lookup is searched by name with TLAddChType; Nothing
                    ' rejects the line with False.
                    Dim objStock As Sage.Accounting.POP.POPAdditionalCharge = acc.curDB.stock.lookup.POPaddCharge.getObjByName(.TLAddChType)
                    If Not IsNothing(objStock) Then
                        l.StoredCharge = objStock
                    Else
                        DataErrorText = "Additional Charge item '" + .TLAddChType + "' does not exist"
                        Return False
                    End If
                End If
            End If

            LastErrorPosition2 = "Setting TLDesc in Transaction line"

            ' Description again depends on SW_ReadStockDescriptionFromSheet and sets
            ' UseDescription when it changes the text.
            If SW_ReadStockDescriptionFromSheet Then
                If .HasChanged_TLDesc Then
                    If l.ItemDescription <> .TLDesc Then
                        l.ItemDescription = .TLDesc
                        l.UseDescription = True
                    End If
                End If
            End If


            LastErrorPosition2 = "Setting TLQty in Transaction line"
            If .HasChanged_TLQty Then
                If l.LineQuantity <> .TLQty Then
                    l.LineQuantity = .TLQty
                End If
            End If
            LastErrorPosition2 = "Setting TLUnitPrice in Transaction line"
            If .HasChanged_TLUnitPrice Then
                ' Buying price, discount percent and tax amount use the same compare-then-assign
                ' steps.
                If l.UnitBuyingPrice <> .TLUnitPrice Then
                    l.UnitBuyingPrice = .TLUnitPrice
                End If
            End If
            LastErrorPosition2 = "Setting TLDiscPerc in Transaction line"
            If .HasChanged_TLDiscPerc Then
                If l.UnitDiscountPercent <> .TLDiscPerc Then
                    l.UnitDiscountPercent = .TLDiscPerc
                End If
            End If

            LastErrorPosition2 = "Setting TLTaxAmount in Transaction line"
            If .HasChanged_TLTaxAmount Then
                If l.LineTaxValue <> .TLTaxAmount Then
                    l.LineTaxValue = .TLTaxAmount
                End If
            End If

            ' Shared fields last.
            importCommon(l, transLine)

        End With

        Return True
    End Function

    ''' <summary>
    ''' Purchase order comment line: only the description is set here before the shared fields, so
    ''' picking and despatch comments of the import are not used for purchase comments.
    ''' </summary>
    Function importCommentLinePO(ByVal l As Sage.Accounting.POP.POPCommentLine _
                          , ByVal transLine As editTransStructures.transLinesObjEdit _
                          , ByVal prefix As String _
                          , ByVal transType As editTransStructures.transTypeEnum, ByVal transHeader As editTransStructures.Sage200ImportTransHeaderEdit _
                          , ByRef DataErrorText As String) As Boolean
        With transLine

            LastErrorPosition2 = "Setting TLDesc in Transaction line"
            If .HasChanged_TLDesc Then
                If l.ItemDescription <> .TLDesc Then
                    l.ItemDescription = .TLDesc
                End If
            End If

            ' Always reaches importCommon, since this method has no lookups that can fail.
            importCommon(l, transLine)

        End With

        Return True
    End Function

    ''' <summary>
    ''' Applies edits to a sales invoice or credit line, whose nominal is held as three separate
    ''' text fields and whose stock item is held as a code. lineType, prefix, transType and
    ''' transHeader are not read. Returns False with a message when the nominal or stock code is
    ''' unknown.
    ''' </summary>
    Function importSILine(ByVal l As Sage.Accounting.SOP.SOPInvoiceCreditLine _
                           , ByVal transLine As editTransStructures.transLinesObjEdit _
                           , ByVal lineType As editTransStructures.lineTypeEnum _
                           , ByVal prefix As String _
                           , ByVal transType As editTransStructures.transTypeEnum, ByVal transHeader As editTransStructures.Sage200ImportTransHeaderEdit, ByRef DataErrorText As String _
                          , ByVal SW_ReadStockDescriptionFromSheet As Boolean) As Boolean

        With transLine

            LastErrorPosition2 = "Setting TLTaxCode in Transaction line"


            LastErrorPosition2 = "Setting TLNomCode in Transaction line"
            ' The current nominal is rebuilt as text so it can be compared with TLNomCode in the
            ' same form.
            If .HasChanged_TLNomCode Then
                Dim bitNom As String = ""
                ' The joined form is used when either cost centre or department is non-empty. For
                ' example account 4000 with cost centre SAL and department 01 gives 4000\SAL\01;
                ' cost centre SAL with an empty department gives 4000\SAL\; both empty gives just
                ' 4000.
                If Not l.NominalCostCentre = "" Or Not l.NominalDepartment = "" Then
                    bitNom = l.NominalAccountNumber + "\" + l.NominalCostCentre + "\" + l.NominalDepartment
                Else
                    bitNom = l.NominalAccountNumber
                End If

                ' A text mismatch, even from a different form for the same nominal, leads to a
                ' fresh lookup.
                If bitNom <> .TLNomCode Then

                    Dim objNominal As Sage.Accounting.Common.NominalSpecification = Nothing
                    objNominal = acc.curDB.gl.getObjNominalSpec(.TLNomCode, "", "")

                    If IsNothing(objNominal) Then
                        DataErrorText = "Invalid Nominal code '" + .TLNomCode
                        Return False
                    Else
                        ' The found specification is split back into account reference, cost
                        ' centre and department, so these three line fields are always set
                        ' together.
                        l.NominalAccountNumber = objNominal.Reference
                        l.NominalCostCentre = objNominal.CostCentre
                        l.NominalDepartment = objNominal.Department
                    End If
                End If
            End If

            LastErrorPosition2 = "Setting TLStock in Transaction line "
            ' Stock step for invoice lines: the code is checked against the stock list but, unlike
            ' order lines, only the code is stored.
            If .HasChanged_TLStock Then
                If l.ItemCode <> .TLStock Then
                    LastErrorPosition2 = "Setting TLStock in Transaction line '" + .TLStock + "'"

                    ' The looked up item object is used only to prove the code exists; Nothing
                    ' rejects the line with a message naming the code.
                    Dim objStock As Sage.Accounting.Stock.StockItem = acc.curDB.stock.getObjByCode(.TLStock, False)
                    If Not IsNothing(objStock) Then
                        ' The line stores the code text from the import rather than taking it from
                        ' the found item.
                        l.ItemCode = .TLStock
                    Else
                        DataErrorText = "Stock item '" + .TLStock + "' does not exist"
                        Return False
                    End If

                End If
            End If
            LastErrorPosition2 = "Setting TLDesc in Transaction line"
            ' The description goes to ItemName, and only when SW_ReadStockDescriptionFromSheet is
            ' True; there is no UseDescription flag on this line type here.
            If SW_ReadStockDescriptionFromSheet Then
                If .HasChanged_TLDesc Then
                    If l.ItemName <> .TLDesc Then
                        l.ItemName = .TLDesc
                    End If
                End If
            End If
            LastErrorPosition2 = "Setting TLQty in Transaction line"
            ' Quantity goes to InvoiceCreditQuantity; no sign or range check is made here.
            If .HasChanged_TLQty Then
                If l.InvoiceCreditQuantity <> .TLQty Then
                    l.InvoiceCreditQuantity = .TLQty
                End If
            End If
            LastErrorPosition2 = "Setting TLUnitPrice in Transaction line"
            If .HasChanged_TLUnitPrice Then
                ' The unit price is stored as ItemPrice.
                If l.ItemPrice <> .TLUnitPrice Then
                    l.ItemPrice = .TLUnitPrice
                End If
            End If
            LastErrorPosition2 = "Setting TLDiscPerc in Transaction line"
            If .HasChanged_TLDiscPerc Then
                ' Discount is applied as LineDiscountPercent; a flagged TLDiscValue is written
                ' later by importCommon as UnitDiscountValue.
                If l.LineDiscountPercent <> .TLDiscPerc Then
                    l.LineDiscountPercent = .TLDiscPerc
                End If
            End If

            LastErrorPosition2 = "Setting TLTaxAmount in Transaction line"
            If .HasChanged_TLTaxAmount Then
                If l.LineTaxValue <> .TLTaxAmount Then
                    l.LineTaxValue = .TLTaxAmount
                End If
            End If

            ' Shared analysis, spare and discount value fields last, through late binding on the
            ' invoice line.
            importCommon(l, transLine)

        End With

        ' True once the nominal and stock checks have passed and every flagged field has been
        ' applied.
        Return True
    End Function


End Class
