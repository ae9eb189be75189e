''' <summary>
''' Shared posting helpers: one trims a date to its day, the other reserves the next sales invoice
''' number from the ledger counter.
''' </summary>
Public Class Sage200postCommon

    Sub New()
    End Sub


    ''' <summary>
    ''' Drops the time part, so a value at 14:30 becomes midnight of the same day.
    ''' </summary>
    Function simplifyDate(ByVal d As Date) As Date
        Return DateSerial(d.Year, d.Month, d.Day)

    End Function

    ''' <summary>
    ''' Returns the stored value and saves it plus one; Dispose runs even if Update throws.
    ''' </summary>
    Public Function NextInvoiceNumber() As Long
        Dim number As Long
        Dim nextNumberSage As Sage.Accounting.SalesLedger.SalesCreditNoteInvoiceNumber
        nextNumberSage = Sage.Accounting.SalesLedger.SalesCreditNoteInvoiceNumberFactory.Factory.Fetch()

        number = nextNumberSage.NextInvoiceNumber
        nextNumberSage.NextInvoiceNumber += 1
        Try
            nextNumberSage.Update()
        Finally
            nextNumberSage.Dispose()
        End Try
        nextNumberSage = Nothing
        Debug.WriteLine(number)
        Return number
    End Function

End Class
