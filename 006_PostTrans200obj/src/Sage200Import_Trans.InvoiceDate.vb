' Derives a date from the shared ImportTransHeader's transaction date, payment terms basis and day
' count, choosing one of four rules by the basis code, so that header must be filled before the
' call.
Option Strict Off
Option Explicit On

Imports System.Windows.Forms
Imports Sage.Accounting.Contracts.TimesheetsAndExpenses
Imports Sage.Manufacturing.BusinessObjects
Imports Sage.Manufacturing.AccountsBusinessObjects
Imports Sage.Accounting.ProjectCosting
Imports Sage.Accounting.Commercials
Imports Sage.ObjectStore
Imports Sage.Accounting.Common

Imports Sage.Accounting.Exceptions.Common
Imports Sage.Accounting.Exceptions.Commercials
Imports Sage.Accounting.Exceptions.Financials.CashBook

Partial Public Class Sage200Import_Trans

    Public Function getInvoiceDate() As Date

        Dim THTransDate As Date = ImportTransHeader.THTransDate
        Dim PaymentTermsBasis As Long = ImportTransHeader.AccPaymentTermsBasis
        Dim PaymentDaysAdd As Long = ImportTransHeader.AccPaymentDaysAdd

        ' Basis 0 adds one calendar month; DateAdd clamps to the month's last day, so 31 January
        ' gives the end of February.
        Select Case PaymentTermsBasis
            Case 0
                getInvoiceDate = DateAdd(DateInterval.Month, 1, THTransDate)
            Case 1
                Dim calcDate As Date = DateSerial(Year(THTransDate), Month(THTransDate), 1)

                Dim numDays As Long = 0

                ' Days count from day 1, so a value of 1 gives the 1st; zero or negative values
                ' are added unchanged, so 0 also gives the 1st.
                If PaymentDaysAdd >= 1 Then
                    numDays = PaymentDaysAdd - 1
                Else
                    numDays = PaymentDaysAdd
                End If

                calcDate = DateAdd(DateInterval.Day, numDays, calcDate)

                ' A transaction on 15 March with 10 days gives 10 March, which is not after the
                ' transaction date, so the result becomes 10 April.
                If calcDate <= THTransDate Then
                    calcDate = DateAdd(DateInterval.Month, 1, calcDate)
                End If

                getInvoiceDate = calcDate
            Case 2
                ' Uses the same day numbering as basis 1, but always in the month after the
                ' transaction: 20 days from 15 March gives 20 April.
                Dim calcDate As Date = DateSerial(Year(THTransDate), Month(THTransDate), 1)

                calcDate = DateAdd(DateInterval.Month, 1, calcDate)

                If PaymentDaysAdd >= 1 Then
                    getInvoiceDate = DateAdd(DateInterval.Day, PaymentDaysAdd - 1, calcDate)
                Else
                    getInvoiceDate = DateAdd(DateInterval.Day, PaymentDaysAdd, calcDate)
                End If
            Case 3
                getInvoiceDate = DateAdd(DateInterval.Day, PaymentDaysAdd, THTransDate)
            Case Else
                ' Any other basis code returns 1 January 1900.
                getInvoiceDate = DateSerial(1900, 1, 1)
        End Select

    End Function

End Class
