' Switches the Windows default printer temporarily through the WScript.Network COM object,
' restores it afterwards, and lists or checks installed printer names. tempSetPrinterTo must run
' before tempSetPrinterToBack, because only the first one records the printer that the second one
' restores.
Imports System.Drawing.Printing

Public Class zPrinterClass
    ''' <summary>
    ''' Filled in only by tempSetPrinterTo; tempSetPrinterToBack reads it back.
    ''' </summary>
    Dim oldDefaultPrinterName As String = ""
    ''' <summary>
    ''' Reads the current default from a fresh PrintDocument before switching. It returns True only
    ''' if no exception is raised; on failure it shows a message and returns False.
    ''' </summary>
    Public Function tempSetPrinterTo(ByVal PrinterName As String) As Boolean

        tempSetPrinterTo = False
        Try
            Dim doc As New PrintDocument()

            oldDefaultPrinterName = doc.PrinterSettings.PrinterName

            Dim objNetwork As Object
            objNetwork = CreateObject("WScript.Network") 'Create a COM object
            objNetwork.SetDefaultPrinter(PrinterName)
            tempSetPrinterTo = True
        Catch err As Exception
            MsgBox("Exception when setting default printer using WScript.Network object")
        End Try

    End Function
    ''' <summary>
    ''' This call has no Try block, so a COM failure here reaches the caller.
    ''' </summary>
    Public Sub tempSetPrinterToBack()

        'restores back to old default
        Dim objNetwork As Object
        objNetwork = CreateObject("WScript.Network") 'Create a COM object
        objNetwork.SetDefaultPrinter(oldDefaultPrinterName)

    End Sub
    Public Sub getListOfPrinters(ByVal listBox1 As System.Windows.Forms.ComboBox)


        Dim i As Integer
        Dim Printer As String

        For i = 0 To PrinterSettings.InstalledPrinters.Count - 1
            Printer = PrinterSettings.InstalledPrinters(i)
            listBox1.Items.Add(Printer)
        Next
    End Sub


    ''' <summary>
    ''' Scans the installed printers for an exact name match and stops at the first hit; it returns
    ''' False when none matches.
    ''' </summary>
    Public Function validate(ByVal PrinterName)

        validate = False

        Dim i As Integer
        Dim Printer As String

        For i = 0 To PrinterSettings.InstalledPrinters.Count - 1
            Printer = PrinterSettings.InstalledPrinters(i)
            If PrinterName = Printer Then
                validate = True
                Exit For
            End If
        Next
    End Function

    ''' <summary>
    ''' A new PrintDocument starts out on the system default printer, so its printer name is the
    ''' current default.
    ''' </summary>
    Public Function getDefaultPrinter() As String

        Dim oPrintDocument As New PrintDocument()
        getDefaultPrinter = oPrintDocument.PrinterSettings.PrinterName

    End Function

End Class
