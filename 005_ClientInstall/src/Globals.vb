''' <summary>
''' Holds program-wide mail settings, shared error-position strings, single shared zzStuff and
''' zInstallation instances, and a debug logger. The logger builds its log path once under the
''' user's Documents folder, then hands the message, up to ten extra values and a size limit to
''' Tools.logs.LogToActualFile.
''' </summary>
Module Globals

    Public Const SupportSendEMailAlsoTO = "support@vendor.example"
    Public Const FromEmail = "admin@vendor.example"
    Public Const SMTPServer = "localhost"

    Public LastErrorPosition As String
    Public LastErrorPosition2 As String

    Public Tools As New zzStuff
    Public Installation As New zInstallation
    Public ApplicationName As String = ""

    Public runningOnDevMachine As Boolean = False

    Public Sub debugLogToAddinExpressFolder(Message As String, Optional AccountID As String = "", Optional AccountID2 As String = "", Optional AccountID3 As String = "", Optional AccountID4 As String = "", Optional AccountID5 As String = "", Optional AccountID6 As String = "", Optional AccountID7 As String = "", Optional AccountID8 As String = "", Optional AccountID9 As String = "", Optional AccountID10 As String = "", Optional MaxFileSize As Long = 1024000)
        ' Any error, including a failed write, is skipped, so a logging call never throws to its
        ' caller.
        On Error Resume Next
        ' Static keeps the path between calls, and empty means it is not built yet, so the folder
        ' lookup runs only once.
        Static File As String = ""
        If File = "" Then
            'WRITING TO ADD-IN EXPRESS FOLDER.
            File = Environment.GetFolderPath(Environment.SpecialFolder.MyDocuments) + "\Add-in Express\PostTran200 update.log"
        End If

        Tools.logs.LogToActualFile(File, Message, AccountID, AccountID2, AccountID3, AccountID4, AccountID5, AccountID6, AccountID7, AccountID8, AccountID9, AccountID10, MaxFileSize)

    End Sub

End Module
