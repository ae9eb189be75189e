' Keeps running counts of new, updated and deleted records in one text file per month and tag, and
' from time to time uploads them to a usage web service. postUseage adds to the current file under
' the shared FileLock and, when a licence number is set and no upload is running, starts
' DoServerUpdate on a new thread. DoServerUpdate checks a last-date file and may call
' SendDataToServer, which packs the count files into one query string and, after a "YES" reply,
' deletes or reduces each file it sent. The shared busy flag allows one upload thread at a time
' across all instances.
Imports Microsoft.VisualBasic
Imports System
Imports System.IO
Imports System.Collections.Generic

Public Class zUseStats
    ''' <summary>
    ''' Folder that holds both the count files and the last-date file.
    ''' </summary>
    Dim Directory As String = ""
    ''' <summary>
    ''' Set by postUseage before it starts the upload thread, so DoServerUpdate relies on postUseage
    ''' having run first.
    ''' </summary>
    Dim FilenameUpdateDate As String = ""
    ''' <summary>
    ''' Shared and set inside the lock before the thread starts, so a second caller sees it and
    ''' starts no second upload.
    ''' </summary>
    Shared MessgaeTreadBusy As Boolean = False
    ''' <summary>
    ''' Guards each read-modify-write of a count file between postUseage and the upload thread.
    ''' </summary>
    Shared FileLock As New Object
    ''' <summary>
    ''' Zero or less turns uploads off; counts are still saved locally.
    ''' </summary>
    Dim LicenseNo As Int64 = 0
    Public UseageURL As String = "https://www.stats-service.example/Reg/webservice/ZServerRegUsage.aspx?d="

    ''' <summary>
    ''' Picks the endpoint from regUseLocalServer, replacing the field's default.
    ''' </summary>
    Public Sub New(ByVal _Directory As String, ByVal _LicenseNo As Int64)
        Directory = _Directory
        LicenseNo = _LicenseNo
        If regUseLocalServer Then
            UseageURL = "http://localhost:60748/Reg/webservice/ZServerRegUsage.aspx?d="
        Else
            UseageURL = "https://www.stats-service.example/Reg/webservice/ZServerRegUsage.aspx?d="
        End If
    End Sub

    Public Sub postUseage(ByVal A1Tag As String, ByVal NewCount As Int64, ByVal UpdateCount As Int64, ByVal Count_Delete As Int64)
        Dim newCount2 As Int64 = 0
        Dim updateCount2 As Int64 = 0
        Dim Count_Delete2 As Int64 = 0

        ' next lets check if the details file exists...
        Dim Filename As String = Directory & "\PostTrans_" & Format(Now(), "yyyyMM") & "_" & A1Tag & ".txt"
        Dim Data As String = ""
        FilenameUpdateDate = Directory & "\PostTrans_LastDate.txt"
        SyncLock FileLock
        ' If the file exists, its stored counts are added to the caller's, so a file holding 5 new
        ' plus a call with 2 is saved as 7.
        If My.Computer.FileSystem.FileExists(Filename) Then
            Tools.file.ReadFileToText(Filename, Data)
            ' The stored month and tag are read only to reach the counts; the file name already
            ' fixes both.
            Dim YearMonth As String = Tools.Text.ExtractCode(Data, True, ",")
            Dim A1Tag2 As String = Tools.Text.ExtractCode(Data, True, ",")
            newCount2 = CLng(Tools.Text.ExtractCode(Data, True, ","))
            updateCount2 = CLng(Tools.Text.ExtractCode(Data, True, ","))
            Count_Delete2 = CLng(Tools.Text.ExtractCode(Data, True, ","))
            NewCount = newCount2 + NewCount
            UpdateCount = updateCount2 + UpdateCount
            Count_Delete = Count_Delete2 + Count_Delete
        End If
        SaveToFile(Filename, Format(Now(), "yyyyMM"), A1Tag, NewCount, UpdateCount, Count_Delete)

        ' The upload is started inside the lock so that checking and setting the busy flag happen
        ' as one step.
        If LicenseNo > 0 Then
            If Not MessgaeTreadBusy Then
                MessgaeTreadBusy = True
                Dim myNewThread As New System.Threading.Thread(AddressOf DoServerUpdate)
                myNewThread.Start()
            End If
        End If
        End SyncLock
    End Sub

    Private Sub DoServerUpdate()
        MessgaeTreadBusy = True
        Try
            ' Static in an instance method, so it counts send attempts per instance; after four,
            ' the date is stamped without sending, which holds off further attempts.
            Static SendCount As Int64 = 0
            LastErrorPosition2 = "DoServerUpdate " & FilenameUpdateDate
            If My.Computer.FileSystem.FileExists(FilenameUpdateDate) Then
                Dim Data As String = ""
                Tools.file.ReadFileToText(FilenameUpdateDate, Data)
                Dim LastYearMonth As Int64 = CLng(Tools.Text.ExtractCode(Data, False, ","))
                ' Both values have the form yyyyMMdd and are compared as numbers, so the gap
                ' equals the day count only within one month and is far larger across a month or
                ' year end.
                If ConvertStringToDouble(Format(Now(), "yyyyMMdd")) - LastYearMonth > 3.0# Then
                    If SendCount < 4 Then
                        SendCount += 1
                        If SendDataToServer() Then
                            Update_UpdateDate(FilenameUpdateDate)
                        End If
                    Else
                        Update_UpdateDate(FilenameUpdateDate)
                    End If
                End If
            Else
                ' With no last-date file, today is stamped first, so the first upload waits until
                ' the gap is passed.
                Update_UpdateDate(FilenameUpdateDate)
            End If

        Catch ex As Exception
            ' The error is shown in a message box and written to the log; the busy flag is still
            ' cleared below.
            Dim Param1 As String = "ErrorMessage: " & Err.Description & vbCrLf & vbCrLf & "Sending Stats" & vbCrLf & vbCrLf & LastErrorPosition2
            MsgBox(Param1, MsgBoxStyle.Critical, ApplicationName)
            Tools.logs.LogErrorMessage("ErrorMessage: " & Err.Description & " At Position:" & LastErrorPosition & ":" & LastErrorPosition2)
            Tools.logs.LogErrorMessage(ex.Message)
            Tools.logs.LogErrorMessage(ex.Source)
            Tools.logs.LogErrorMessage(ex.StackTrace)
        End Try
        ' Cleared after the Try so that a failure does not block later uploads.
        MessgaeTreadBusy = False
    End Sub

    Private Sub SaveToFile(ByVal Filename As String, ByVal YearMonth As String, ByVal A1Tag As String, ByVal _NewCount As Int64, ByVal _UpdateCount As Int64, ByVal _Count_Delete As Int64)
        ' Five comma-separated fields, ending in a comma, and then two lines of text; readers take
        ' only the first five fields.
        Dim Data As String = YearMonth & "," & A1Tag & "," & _NewCount & "," & _UpdateCount & "," & _Count_Delete & "," & vbCrLf &
            "this file contains usage stats sent our server to allow us know who we should infrom of major changes to software which may affect you." & vbCrLf &
            "It simply sends Licience number, Month, Tag, new records count, Updated count and delete records.  NO financial infor is uploaded."
        Tools.file.WriteTextToFile(Filename, Data, -1, -1)
    End Sub

    Private Sub Update_UpdateDate(ByVal FilenameUpdateDate As String)
        ' The trailing comma ends the field that DoServerUpdate reads back.
        Dim Data As String = Format(Now(), "yyyyMMdd") & ","

        Tools.file.WriteTextToFile(FilenameUpdateDate, Data, -1, -1)
    End Sub

    Private Function SendDataToServer() As Boolean
        Dim SentOK As Boolean = False
        Try
            LastErrorPosition2 = "SendDataToServer Dir:" & Directory
            Dim di As New IO.DirectoryInfo(Directory)
            ' This pattern also matches PostTrans_LastDate.txt, which is skipped in the loop below.
            Dim aryFi As IO.FileInfo() = di.GetFiles("PostTrans_*.txt")
            ' Keeps the counts uploaded for each file so the deletion step removes only those.
            Dim sentFiles As New Dictionary(Of String, Int64())
            Dim fi As IO.FileInfo
            Dim strDIP As String = ""
            Dim Response1 As String
            For Each fi In aryFi
                If String.Equals(fi.Name, "PostTrans_LastDate.txt", StringComparison.OrdinalIgnoreCase) Then Continue For

                ' Open the file to read from, and read it in to variables.
                LastErrorPosition2 = "SendDataToServer Reading:" & fi.FullName
                Dim YearMonth As String = "", A1Tag As String = "", Counts As Int64()
                ' Only the file read is locked; the network call stays outside the lock so
                ' postUseage is not held up.
                SyncLock FileLock
                    Counts = ReadCounts(fi.FullName, YearMonth, A1Tag)
                End SyncLock
                Dim _NewCount As Int64 = Counts(0), _UpdateCount As Int64 = Counts(1), _Count_Delete As Int64 = Counts(2)

                ' The cap is checked before appending, so the query can pass 2010 characters by
                ' one record; files left out here are kept for a later upload.
                If Len(strDIP) < 2010 Then
                    strDIP &= YearMonth & "|" & A1Tag & "|" & _NewCount & "|" & _UpdateCount & "|" & _Count_Delete & "|"
                    sentFiles.Add(fi.FullName, Counts)
                End If
            Next
            ' The licence number comes first, then five pipe-separated fields for each record.
            strDIP = UseageURL & LicenseNo & "|" & strDIP
            LastErrorPosition2 = "SendDataToServer Sending:" & strDIP
            Response1 = Tools.Internet.GetURL(strDIP)
            ' Only an exact "YES" counts as success; otherwise every file stays and False is
            ' returned, so the date is not stamped.
            If Response1 = "YES" Then
                SentOK = True
                For Each fi In aryFi
                    If Not sentFiles.ContainsKey(fi.FullName) Then Continue For
                    LastErrorPosition2 = "SendDataToServer Deleting:" & fi.FullName
                    SyncLock FileLock
                    If My.Computer.FileSystem.FileExists(fi.FullName) Then
                        ' Counts that postUseage added while sending are kept for the next upload.
                        Dim YearMonth As String = "", A1Tag As String = ""
                        Dim CountsNow As Int64() = ReadCounts(fi.FullName, YearMonth, A1Tag)
                        Dim Sent As Int64() = sentFiles(fi.FullName)
                        ' If 7 new were sent and postUseage has since raised the file to 9, the
                        ' file is rewritten with 2.
                        Dim _NewCount As Int64 = CountsNow(0) - Sent(0)
                        Dim _UpdateCount As Int64 = CountsNow(1) - Sent(1)
                        Dim _Count_Delete As Int64 = CountsNow(2) - Sent(2)
                        If _NewCount = 0 And _UpdateCount = 0 And _Count_Delete = 0 Then
                            My.Computer.FileSystem.DeleteFile(fi.FullName)
                        Else
                            SaveToFile(fi.FullName, YearMonth, A1Tag, _NewCount, _UpdateCount, _Count_Delete)
                        End If
                    End If
                    End SyncLock
                Next
            End If
        Catch ex As Exception
        End Try
        ' Any exception is swallowed, so the result is False unless "YES" was already received.
        Return SentOK
    End Function

    ''' <summary>Reads a count file: its month and tag, and its new, update and delete counts.</summary>
    Private Function ReadCounts(ByVal Filename As String, ByRef YearMonth As String, ByRef A1Tag As String) As Int64()
        Dim Data As String = ""
        Tools.file.ReadFileToText(Filename, Data)
        YearMonth = Tools.Text.ExtractCode(Data, True, ",")
        A1Tag = Tools.Text.ExtractCode(Data, True, ",")
        ' Declared with upper bound 2, giving three elements for new, update and delete.
        Dim Counts(2) As Int64
        For i As Integer = 0 To 2
            ' Each count goes through ConvertStringToDouble and then CLng.
            Counts(i) = CLng(ConvertStringToDouble(Tools.Text.ExtractCode(Data, True, ",")))
        Next
        Return Counts
    End Function
End Class
