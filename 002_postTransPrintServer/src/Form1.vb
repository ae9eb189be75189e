' Runs a background print server that polls a semaphore folder for request files. On load it takes
' the working folder from the current user's registry, or c:\ when the dev flag file exists, and
' points the process at the Sage 200 assemblies. Then it starts Timer1. Each tick scanTimer hands
' every file to ProcessRemotePrint. That method reads tagged fields and reconnects Sage.Accounting
' for the requested company. It then fills a Sage200transPrint, prints, and deletes the file.
' processSemephore feeds watcher events through the same path, and a scan that finds nothing ends
' the program unless Excel is running.
Imports System.IO

Public Class Form1

    Public watchfolder As New FileSystemWatcher
    ''' <summary>
    ''' True while processSemephore runs; scanTimer will not end the program while it is set.
    ''' </summary>
    Public inhibitEvents As Boolean = False
    Dim runCount As Int64 = 0
    ''' <summary>
    ''' -1 means no company is open yet, so the first request does not disconnect anything.
    ''' </summary>
    Dim lastSageCompany As Int64 = -1
    Dim sageApp As Sage.Accounting.Application

    ''' <summary>
    ''' Nothing in this class sets it to True, so every successfully printed file goes to
    ''' deleteFileName.
    ''' </summary>
    Dim dontDeleteSemephoreFile As Boolean = False
    ''' <summary>Printed requests whose file could not be deleted; a later scan deletes them instead of printing them again.</summary>
    Dim printedFiles As New List(Of String)
    ''' <summary>
    ''' False lets scanTimer end the program once the folder is empty and no Excel process is
    ''' running.
    ''' </summary>
    Dim dontCloseIfExcelIsNotRunning As Boolean = False '********************

    ''' <summary>
    ''' Passed ByRef to pointToAssembly so its "not installed" message boxes show at most once.
    ''' </summary>
    Dim HasShowenSage200Installed As Boolean = False


    Private Sub Form1_Load(sender As Object, e As System.EventArgs) Handles Me.Load
        ApplicationName = "PostTrans Print Server"
        Label1.Text = "Initialising"
        LastErrorPosition2 = "Settings.initialise : Initialisation settings 2"
        ' An empty registry value gives a semaphore folder of \PrintSemephore at the root of the
        ' current drive.
        settings.LocalWokingDirectory = Tools.Registry.getLocalUser("Software\PostTran200\Settings", "WorkingDirectory", "")

        If My.Computer.FileSystem.FileExists("C:\ThisIsAdevMachine.flg") = True Then runningOnDevMachine = True

        ' The dev flag overrides the registry, so the folder string becomes c:\\PrintSemephore.
        If runningOnDevMachine = True Then settings.LocalWokingDirectory = "c:\"

        settings.PrintSemephoreDir = settings.LocalWokingDirectory & "\PrintSemephore"

        Dim assemberlies As New SageLine200AssemerblyPaths
        Try
            assemberlies.logName = "PrintServer_init.log"
            ' False ends the process right after the message; an exception is only logged, and
            ' start-up carries on to the timer.
            If assemberlies.pointToAssembly(HasShowenSage200Installed) = False Then
                MsgBox("Printer server cannot ref Sage 200 Assemberlies!", vbCritical, ApplicationName)
                End
            End If
        Catch ex As Exception
            assemberlies.LogToDocs_AddinExpress("Print Server:FAILED point to Assemberlies - " & ex.Message)
        Finally
            assemberlies = Nothing
        End Try

        ' The first tick uses the designer interval; every scan afterwards resets it to 2000 ms.
        Timer1.Enabled = True

    End Sub

    Private Sub Timer1_Tick(sender As Object, e As EventArgs) Handles Timer1.Tick
        scanTimer()
    End Sub

    ''' <summary>
    ''' Created and Changed events pass the file name on. Deleted events do too, except names ending
    ''' in prt, so the server's own deletes of .prt requests do not start a print. Renamed events
    ''' leave the name empty and are skipped.
    ''' </summary>
    Private Sub processSemephore(ByVal source As Object, ByVal e As FileSystemEventArgs)
        ' With Resume Next a failing step just moves on, so inhibitEvents is still cleared at the
        ' end.
        On Error Resume Next
        inhibitEvents = True

        Dim fileName As String = ""

        If e.ChangeType = IO.WatcherChangeTypes.Changed Then
            fileName = e.Name
        End If

        If e.ChangeType = IO.WatcherChangeTypes.Created Then
            fileName = e.Name
        End If

        If e.ChangeType = IO.WatcherChangeTypes.Deleted Then
            fileName = e.Name
            If Strings.Right(fileName, 3) = "prt" Then
                'don't process semephore deleted event (from code) del .prt code
                fileName = ""
            End If
        End If


        If fileName <> "" Then
            ' True keeps the form hidden and its label untouched; progress text is shown only on
            ' timer scans.
            ProcessRemotePrint(settings.PrintSemephoreDir & "\" & fileName, True)
        End If

        inhibitEvents = False

    End Sub


    ''' <summary>
    ''' Tag values are read by Tools.Tags.HTMLGetSectionFromTag. Numeric tags go through Val, so a
    ''' missing or non-numeric company tag becomes 0 and company 0 is requested.
    ''' </summary>
    Public Sub ProcessRemotePrint(ByVal fileName As String, ByVal OnFileChangeEvent As Boolean)
        LastErrorPosition = "ProcessRemotePrint"
        ' A file that printed but could not be deleted is only deleted again, so a locked file
        ' never prints twice.
        If printedFiles.Contains(fileName) Then deleteFileName(fileName) : Exit Sub
        Try
            Dim completeText As String = ""

            LastErrorPosition2 = fileName

            Tools.file.ReadFileToText(fileName, completeText)


            Dim companyNo As Int64 = Val(Tools.Tags.HTMLGetSectionFromTag("company", completeText, "", 0))

            'check if company is open
            'close current and open in needed

            If lastSageCompany <> companyNo Then

                ' The old connection is dropped only when the company number changes. After this
                ' sageApp is Nothing, so OpenDatabase has nothing left to disconnect.
                If lastSageCompany <> -1 Then

                    ' Timer scans show the window with progress text; watcher events stay silent.
                    If OnFileChangeEvent = False Then
                        Me.Show() 'just show the windows once
                        Label1.Text = "Closing Sage 200 Company"
                        Me.Refresh()
                    End If

                    sageApp.Disconnect()
                    sageApp = Nothing

                End If
                lastSageCompany = companyNo

            End If

            If OnFileChangeEvent = False Then
                Label1.Text = "Opening Sage 200 Company"
                Me.Refresh()
            End If

            ' OpenDatabase reconnects on every request, even for the same company. On failure it
            ' shows its own message and returns False; the file is then kept and retried on the
            ' next scan.
            If OpenDatabase(companyNo) = True Then

                Dim ptr As New Sage200transPrint
                Dim DataString As String = ""

                'Hide window
                Me.Hide()

                With ptr.params

                    .Destination = Val(Tools.Tags.HTMLGetSectionFromTag("Destination", completeText, "", 0))
                    .DocNumber = Val(Tools.Tags.HTMLGetSectionFromTag("DocNo", completeText, "", 0))
                    .Title = Tools.Tags.HTMLGetSectionFromTag("Title", completeText, "", 0)
                    .Ref = Tools.Tags.HTMLGetSectionFromTag("Ref", completeText, "", 0)

                    Dim SilentStr As String = Tools.Tags.HTMLGetSectionFromTag("silent", completeText, "", 0)
                    ' Any value whose first character is T, such as True, sets Silent; anything
                    ' else leaves the default.
                    If Strings.Left(SilentStr, 1) = "T" Then .Silent = True

                    If OnFileChangeEvent = False Then
                        Label1.Text = "Processing:" & .Ref
                        Me.Refresh()
                    End If

                    .formNameOrFilename = Tools.Tags.HTMLGetSectionFromTag("Filename", completeText, "", 0)

                    .EmailTO = Tools.Tags.HTMLGetSectionFromTag("EmailTO", completeText, "", 0)
                    .EmailCC = Tools.Tags.HTMLGetSectionFromTag("EmailCC", completeText, "", 0)
                    .EmailSubject = Tools.Tags.HTMLGetSectionFromTag("EmailSubject", completeText, "", 0)
                    .EmailBody = Tools.Tags.HTMLGetSectionFromTag("EmailBody", completeText, "", 0)
                    .EmailSttachments = Tools.Tags.HTMLGetSectionFromTag("EmailSttachments", completeText, "", 0)

                    ' Pads the number to ten digits, e.g. DocNo 42 becomes 0000000042.
                    .formatedTransDoNumber = Format(.DocNumber, "0000000000")

                End With

                ptr.UseRemoteServer = False
                ' DataString is passed empty; the printer class gets its input only from
                ' ptr.params.
                ptr.PrintTransaction(DataString, 1, False, True)

                If dontDeleteSemephoreFile = False Then
                    deleteFileName(fileName)
                End If

            End If
        Catch ex As Exception
            ' Errors are logged with the last recorded positions. The file is neither deleted nor
            ' added to printedFiles, so the next scan tries it again.
            Dim ss As String = "ErrorMessage: " & ex.Message & vbCrLf & vbCrLf & " at Possition " & LastErrorPosition & vbCrLf & " at Possition2 " & LastErrorPosition2
            Tools.logs.LogErrorMessage(ss)
        End Try

    End Sub

    Public Sub deleteFileName(ByVal fileName As String)
        On Error Resume Next

        ' Errors are ignored, so a locked file stays in the folder. Its name is kept in
        ' printedFiles, so the next scan tries the delete again without printing it again.
        Tools.WaitFor(0.3)
        ' The 0.3 second wait comes before the delete so a process still closing the file has time
        ' to let go.
        My.Computer.FileSystem.DeleteFile(fileName)
        If My.Computer.FileSystem.FileExists(fileName) Then
            If Not printedFiles.Contains(fileName) Then printedFiles.Add(fileName)
        Else
            ' Dropping the name once the file is gone keeps the list small. It also lets a later
            ' request with the same name print normally.
            printedFiles.Remove(fileName)
        End If
    End Sub

    ''' <summary>
    ''' Returns True only when a new Application connects and the company is set. Every call drops
    ''' any existing connection first.
    ''' </summary>
    Public Function OpenDatabase(ByVal CompanyNo As Int64) As Boolean
        OpenDatabase = False

        If sageApp IsNot Nothing Then
            ' The field is cleared before Disconnect, so if Disconnect throws, the exception
            ' reaches the caller with no stale connection left in the field.
            Dim previousApp As Sage.Accounting.Application = sageApp
            sageApp = Nothing
            previousApp.Disconnect()
        End If

        Try
            sageApp = New Sage.Accounting.Application

            sageApp.Connect()
            ' Companies is indexed by the number read from the request file.
            sageApp.ActiveCompany = sageApp.Companies(CompanyNo)
            OpenDatabase = True
        Catch ex As Sage.Accounting.Exceptions.SageAccountingException
            ' Sage errors and other errors both show a message box and return False; neither is
            ' logged here.
            MsgBox("Error Connecting to Sage 200 DB: " & ex.Message & vbCrLf & vbCrLf & "Last error possition:" & LastErrorPosition2 & " Class:" & ex.GetType().ToString, vbCritical, ApplicationName)
            Exit Function
        Catch ex As Exception
            MsgBox("Exception:" & ex.Message & vbCrLf & vbCrLf & "Last error possition:" & LastErrorPosition2)
            Exit Function
        End Try

    End Function


    ''' <summary>
    ''' Polls the folder once, processing files in the order GetFiles returns them.
    ''' </summary>
    Sub scanTimer()

        Dim foundPrintSemephoreFile As Boolean = False

        ' The timer is stopped for the whole scan, so a tick cannot start a second scan while a
        ' print or message box is still running.
        Timer1.Enabled = False
        Dim di As New IO.DirectoryInfo(settings.PrintSemephoreDir & "\")
        ' Every file in the folder is treated as a request, whatever its extension. A missing
        ' folder is treated as empty.
        Dim aryFi As IO.FileInfo() = If(di.Exists, di.GetFiles(), New IO.FileInfo() {})
        Dim fi As IO.FileInfo

        For Each fi In aryFi

            ProcessRemotePrint(fi.FullName, False)
            foundPrintSemephoreFile = True

        Next

        Me.Hide() 'just in case someoe maniged to patble the autoamins prints

        ' Each later scan starts 2 seconds after the previous one finished, not on a fixed beat.
        Timer1.Interval = 2000
        Timer1.Enabled = True

        ' The program ends only after a scan that found no files, with no watcher event in
        ' progress and no Excel process running. End stops the process at once, with no further
        ' cleanup.
        If inhibitEvents = False And foundPrintSemephoreFile = False Then

            If dontCloseIfExcelIsNotRunning = True Then


            Else
                If Tools.file.CheckIfProcessRunning("excel") = False Then
                    End
                End If

            End If

        End If

    End Sub


End Class
