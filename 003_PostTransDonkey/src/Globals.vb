''' <summary>
''' Holds state shared across the installer's forms and routines: error-position strings, one shared
''' zzStuff instance, the application name and the stop flag. It also holds a logging helper. The
''' helper appends each message to one log file under the user's Documents folder, through the
''' shared Tools object.
''' </summary>
Module Globals

    Public LastErrorPosition As String
    Public LastErrorPosition2 As String

    Public Tools As New zzStuff
    Public ApplicationName As String = ""

    ' Set by the Stop button of frmWaitForExcel; WaitForExcelToClose clears it and reads it.
    Public StopFlg As Boolean = False

    Public Sub debugLogToAddinExpressFolder(Message As String, Optional AccountID As String = "", Optional AccountID2 As String = "", Optional AccountID3 As String = "", Optional AccountID4 As String = "", Optional AccountID5 As String = "", Optional AccountID6 As String = "", Optional AccountID7 As String = "", Optional AccountID8 As String = "", Optional AccountID9 As String = "", Optional AccountID10 As String = "", Optional MaxFileSize As Long = 1024000)
        ' Any error from the path lookup or the write is skipped, so a failed log line never
        ' reaches the caller.
        On Error Resume Next
        ' Static keeps the path between calls, so the Documents folder is looked up only on the
        ' first call.
        Static File As String = ""
        If File = "" Then
            'WRITING TO ADD-IN EXPRESS FOLDER.
            File = Environment.GetFolderPath(Environment.SpecialFolder.MyDocuments) + "\Add-in Express\PostTran200 update.log"
        End If

        ' The ten account IDs and the size limit are passed through unchanged.
        Tools.logs.LogToActualFile(File, Message, AccountID, AccountID2, AccountID3, AccountID4, AccountID5, AccountID6, AccountID7, AccountID8, AccountID9, AccountID10, MaxFileSize)

    End Sub

End Module
