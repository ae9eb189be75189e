Imports System.Diagnostics
Imports System.IO
Imports System.Windows.Forms
Imports postTransPrintServer
Imports Xunit

''' <summary>
''' The print server against the Sage stand-in: each test points the registry at a working folder of
''' its own and at the stand-in's Sage.Common.dll, makes the sales orders it prints through the
''' stand-in, and writes requests as the add-in does. One class: the tests share the registry and the
''' stand-in's company files, so they run one after another.
''' </summary>
Public Class PrintServerTests
    Implements IDisposable
    Private ReadOnly work As String = Path.Combine(Path.GetTempPath(), "pts-" & Guid.NewGuid().ToString("N"))
    Private ReadOnly requests As String = Path.Combine(work, "PrintSemephore")
    Private ReadOnly bin As String = AppDomain.CurrentDomain.BaseDirectory
    Private boxes As Integer = 0

    Public Sub New()
        ' Never touch the registry or company files of the user running the tests (see the .runsettings)
        Assert.EndsWith("postTransPrintServer.Tests.home", Environment.GetEnvironmentVariable("HOME"))
        Directory.CreateDirectory(requests)
        If Directory.Exists(Sage.Accounting.Application.DataFolder) Then Directory.Delete(Sage.Accounting.Application.DataFolder, True)
        SetValue("Software\PostTran200\Settings", "WorkingDirectory", work)
        SetValue("Software\Sage\MMS", "ClientInstallLocation", bin)
    End Sub

    ''' <summary>Sets an HKCU value and writes it out at once (Mono saves its registry later), so a child sees it.</summary>
    Private Shared Sub SetValue(key As String, name As String, value As String)
        Using k = Microsoft.Win32.Registry.CurrentUser.CreateSubKey(key)
            k.SetValue(name, value)
            k.Flush()
        End Using
    End Sub

    Public Sub Dispose() Implements IDisposable.Dispose
        Try
            Directory.Delete(work, True)
        Catch
        End Try
    End Sub

    ''' <summary>A sales order for the first customer of the stand-in company at that position; its document number.</summary>
    Private Shared Function NewOrder(company As Integer) As String
        Dim app As New Sage.Accounting.Application
        app.Connect()
        app.ActiveCompany = app.Companies(company)
        Dim order As New Sage.Accounting.SOP.SOPOrder
        order.Customer = Sage.Accounting.SalesLedger.CustomerFactory.Factory.Fetch()
        order.Update()
        app.Disconnect()
        Return order.DocumentNo
    End Function

    ''' <summary>A request file as Sage200transPrint.PrintToRemoteServer writes it.</summary>
    Private Function Request(name As String, company As Integer, destination As Integer, docNo As String) As String
        Dim file As String = Path.Combine(requests, name)
        IO.File.WriteAllText(file, "<company>" & company & "</company>" & vbCrLf & "<silent>True</silent>" & vbCrLf &
            "<DocNo>" & CLng(docNo) & "</DocNo>" & vbCrLf & "<Title>Order " & docNo & "</Title>" & vbCrLf & "<Ref>SO " & CLng(docNo) & "</Ref>" & vbCrLf &
            "<Filename>#SOPOrderAcknowledgement</Filename>" & vbCrLf & "<EmailTO></EmailTO>" & vbCrLf & "<EmailCC></EmailCC>" & vbCrLf &
            "<EmailSubject></EmailSubject>" & vbCrLf & "<EmailBody></EmailBody>" & vbCrLf & "<EmailSttachments></EmailSttachments>" & vbCrLf &
            "<Destination>" & destination & "</Destination>    0=Preview,1=Printer,2=email,3=PDF" & vbCrLf)
        Return file
    End Function

    ''' <summary>Answers every message box the server shows (counting them), as a user pressing OK.</summary>
    Private Function AnswerBoxes() As Timer
        Dim t As New Timer With {.Interval = 300}
        AddHandler t.Tick, Sub()
                               For Each f As Form In Application.OpenForms.Cast(Of Form)().ToList()
                                   If f.GetType().Name = "MessageBoxForm" Then
                                       boxes += 1
                                       f.Close()
                                   End If
                               Next
                           End Sub
        t.Start()
        Return t
    End Function

    ''' <summary>
    ''' The start reads WorkingDirectory, resolves Sage through ClientInstallLocation and starts polling;
    ''' a scan prints the waiting request to the printer and deletes it.
    ''' </summary>
    <Fact>
    Public Sub StartPollsTheRequestFolderAndAScanPrintsAndDeletesTheRequest()
        Dim docNo As String = NewOrder(0)
        Dim file As String = Request("p1.txt", 0, 1, docNo)
        Dim frm As New Form1()
        frm.Show()
        Try
            Assert.True(frm.Timer1.Enabled)
            Assert.Equal(work & "\PrintSemephore", Globals.settings.PrintSemephoreDir)
            frm.scanTimer()
        Finally
            frm.Timer1.Enabled = False
            frm.Dispose()
        End Try
        Assert.False(IO.File.Exists(file))
        Dim printed As String = IO.File.ReadAllText(Directory.GetFiles(Path.Combine(Sage.Accounting.Application.DataFolder, "Printer")).Single())
        Assert.Contains("Output: Printer", printed)
        Assert.Contains("DocumentNo = " & docNo, printed)
    End Sub

    ''' <summary>
    ''' A request for another company disconnects and opens that one (the order exists only there); a
    ''' request for a company that can't be opened shows the error and stays for the next scan.
    ''' </summary>
    <Fact>
    Public Sub ARequestForAnotherCompanyOpensItAndOneThatCannotOpenStays()
        Dim first As String = NewOrder(0)
        IO.File.Copy(Path.Combine(Sage.Accounting.Application.DataFolder, "Company1.xml"), Path.Combine(Sage.Accounting.Application.DataFolder, "Company2.xml"))
        Dim second As String = NewOrder(1)
        Dim frm As New Form1()
        frm.Show()
        frm.Timer1.Enabled = False
        Dim answers As Timer = AnswerBoxes()
        Try
            frm.ProcessRemotePrint(Request("p1.txt", 0, 3, first), False)
            Assert.True(IO.File.Exists(Path.Combine(work, "SalesOrder_" & first & ".pdf")))
            frm.ProcessRemotePrint(Request("p2.txt", 1, 3, second), False)
            Assert.Contains("DocumentNo = " & second, IO.File.ReadAllText(Path.Combine(work, "SalesOrder_" & second & ".pdf")))
            Assert.Equal(0, boxes)

            Dim unknown As String = Request("p3.txt", 7, 3, first)
            frm.ProcessRemotePrint(unknown, False)
            Assert.Equal(1, boxes)
            Assert.True(IO.File.Exists(unknown))
        Finally
            answers.Dispose()
            frm.Dispose()
        End Try
    End Sub

    ''' <summary>
    ''' The program run as the add-in starts it: it prints the waiting request, and ends after the next
    ''' scan finds no files, as no Excel runs.
    ''' </summary>
    <Fact>
    Public Sub TheProgramPrintsWhatWaitsThenEndsWhenNoExcelRuns()
        Dim docNo As String = NewOrder(0)
        Dim file As String = Request("p1.txt", 0, 3, docNo)
        RunTheProgramToItsEnd()
        Assert.False(IO.File.Exists(file))
        Assert.Contains("DocumentNo = " & docNo, IO.File.ReadAllText(Path.Combine(work, "SalesOrder_" & docNo & ".pdf")))
    End Sub

    ''' <summary>Started before the add-in has made the request folder, the program scans it as empty and ends, as no Excel runs.</summary>
    <Fact>
    Public Sub TheProgramWithoutTheRequestFolderEndsWhenNoExcelRuns()
        Directory.Delete(requests)
        RunTheProgramToItsEnd()
    End Sub

    ''' <summary>Runs the program as the add-in starts it and asserts that it ends by itself, without error.</summary>
    Private Sub RunTheProgramToItsEnd()
        Dim info As New ProcessStartInfo("mono", """" & Path.Combine(bin, "postTransPrintServer.exe") & """")
        info.UseShellExecute = False
        info.EnvironmentVariables("MONO_IOMAP") = "all"
        info.RedirectStandardError = True
        Using p As Process = Process.Start(info)
            If Not p.WaitForExit(40000) Then p.Kill()
            Assert.True(p.HasExited AndAlso p.ExitCode = 0, p.StandardError.ReadToEnd())
        End Using
    End Sub
End Class
