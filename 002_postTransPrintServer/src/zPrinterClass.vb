Imports System.Drawing.Printing

'**************************************************
'I don't know has to set default printers in .NET,
'So I use WSH in a nice class to do it

Public Class zPrinterClass

    Private oldDefaultPrinterName As String = ""


    ''' <summary>
    ''' Saves the current default before switching so that tempSetPrinterToBack can restore it. A
    ''' failure shows a message box instead of throwing.
    ''' </summary>
    Public Function tempSetPrinterTo(ByVal PrinterName As String) As Boolean
        tempSetPrinterTo = False

        Try
            Dim PrintDoc As New PrintDocument
            ' This must be read before SetDefaultPrinter, because a PrintDocument created
            ' afterwards reports the new default.
            oldDefaultPrinterName = PrintDoc.PrinterSettings.PrinterName

            Dim wShell As Object
            wShell = CreateObject("WScript.Network")

            wShell.SetDefaultPrinter(PrinterName)
            tempSetPrinterTo = True
        Catch ex As Exception
            MsgBox("Exception when setting default printer using WScript.Network object")

        End Try
    End Function


    ''' <summary>
    ''' Restores only the name saved by the latest tempSetPrinterTo. Two calls in a row lose the
    ''' first default.
    ''' </summary>
    Public Sub tempSetPrinterToBack()
        Dim wShell As Object
        wShell = CreateObject("WScript.Network")

        wShell.SetDefaultPrinter(oldDefaultPrinterName)
    End Sub


    Public Sub getListOfPrinters(ByVal listBox1 As ComboBox)
        Dim i As Integer = 0
        Dim strPrint As String

        ' Loop through each of the installed printers and add them to the list.
        For i = 0 To System.Drawing.Printing.PrinterSettings.InstalledPrinters.Count - 1
            strPrint = System.Drawing.Printing.PrinterSettings.InstalledPrinters.Item(i)
            listBox1.Items.Add(strPrint)
        Next

    End Sub

    ''' <summary>
    ''' True only when the name exactly matches an installed printer. Stops at the first match.
    ''' </summary>
    Public Function validate(ByVal PrinterName) As Object
        validate = False

        Dim i As Integer = 0
        Dim strPrint As String

        ' Loop through each of the installed printers and look for the name.
        For i = 0 To System.Drawing.Printing.PrinterSettings.InstalledPrinters.Count - 1
            strPrint = System.Drawing.Printing.PrinterSettings.InstalledPrinters.Item(i)

            If PrinterName = strPrint Then
                validate = True
                Exit For
            End If
        Next

    End Function


    ''' <summary>
    ''' A new PrintDocument starts on the current default printer.
    ''' </summary>
    Public Function getDefaultPrinter() As String
        Dim PrintDoc As New PrintDocument
        getDefaultPrinter = PrintDoc.PrinterSettings.PrinterName
    End Function
End Class
