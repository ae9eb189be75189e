''' <summary>
''' Holds the application's shared state: helper objects created once when the module initialises,
''' flags and positions that other code reads and sets, fixed status strings, and a few small
''' helpers. The helpers build error text, parse numbers that contain thousands separators, hold a
''' private lookup-inhibit flag, and record the last position for error reports. Debug output
''' collects in a private buffer that must be started with LogStart, filled with LogAdd and written
''' out by LogEnd. Other logging helpers append to fixed log files through Tools.logs.
''' </summary>
Friend Module Globals
    Public Const JobCosting_MaxAdditionalFieldsConst As Int32 = 30
    Public postFeedBackHelper As New postFeedBackHelperClass
    Public installation As New zInstallation
    Public SageLine200AssemerblyPaths_CallCount As Integer = 0
    Public DebugTimings As Boolean = False
    Public DebugProblem_Flg As Boolean = False
    Public Status As New StatusClass

    Public ApplicationName As String
    Public Const showTransactionFunctions As Boolean = False
    Public importfileBAThasBeenRun As Boolean = False
    Public printingNotInitialised As Boolean = False


    Public LastErrorPosition As String
    Public LastErrorPosition2 As String
    Public tagWindowCtrlIsDown As Boolean = False
    Public tagWindowgotctrlIsDown As Boolean = False
    Public LastPositionCol As Long = 0, LastPositionRow As Long = 0
    Public ApplicationVersion As String
    Public PostingTypeToUsage As String = ""
    Public refreshLicenseOnNextImport As Integer = 0
    Public Sage200receiptsMatcher As Sage200Import_TransReciptsMatcher = Nothing

    Public Sage200TransPOMatcher As Sage200Import_TransPOMatcher = Nothing


    Public Const SupportSendEMailAlsoTO As String = "support@vendor.example"
    ''' <summary>
    '''   Change this string when running from Source (local server).
    ''' </summary>
    Public settingsRegNameOnServer As String

    Public dontShowAgainList As New ArrayList
    Public registrationV2 As zRegistrationV2
    Public Lookup As zLookup
    Public acc As SageLine200
    Public accLookup As SageLine200Lookup
    Public a1SheetSettings As zA1SheetSettings
    Public updateCellsAfterLookup As zUpdateCellsAfterLookup
    Public templateStructControl As zStructureControl

    ''' <summary>
    ''' These helper objects are created with New as the module's fields initialise, and every
    ''' caller shares the same instance through the module name.
    ''' </summary>
    Public message As New zprocessMessage
    Public Tools As New zzStuff
    Public excelHelper As New zExcel
    Public settings As New zSettings
    Public transHeaderMappings As New zHeaderMappings
    Public sheetSettings As New zSheetSettings
    Public templateStructure As New zTemplateStructure
    Public registration As New zRegistrationTop
    Public windowManager As New zWindowManager
    Public runningOnDevMachine As Boolean = False
    Public noDemoFlag As Boolean = False
    Public excelRunSlow As Boolean = False
    ''' <summary>
    ''' The value passed for an optional argument of the Excel object model that is left out.
    ''' </summary>
    Public ExcelMissingInterop As Object = System.Reflection.Missing.Value

    Public regUseLocalServer As Boolean = False
    Public regByPass As Boolean = False
    Public multiPost As New ZMultiPost

    Public frmSetupTrackCellMovement As Boolean = False
    Public frmSetupTrackColumnMovement As Boolean = False
    ''' <summary>
    ''' Being private, this flag can only be changed through SetInhibitEvent and read through
    ''' IsInhibitEvent.
    ''' </summary>
    Private LookupInhibitEvent As Boolean = False

    Public zServer_SettingsErrorShownForTypeCode As String
    Public shownMessageAboutPrintTags As Boolean = False

    Public Const SMTPServer As String = "localhost"
    Public Const FromEmail As String = "admin@vendor.example"


    Public Const EVAL_COUNT As Integer = 5
    Public Const formatDate As String = "dd MMM yyyy"

    Public Const CELL_POSTED = "POSTED"
    Public Const CELL_UPDATED = "UPDATED"
    Public Const CELL_POSTED_ERROR = "ERROR"
    Public Const CELL_POSTED_WARNING = "WARNING_POSTED:"
    Public Const CELL_UPDATED_WARNING = "WARNING_UPDATED:"
    Public Const CELL_DELETE_DELETED = "DELETED"
    Public Const CELL_DELETE_CANNOT_DELETE = "DELETE_NOTALLOWED"
    Public Const CELL_DELETE_CANNOT_FIND = "DELETE_CANNOT_FIND"
    Public Const CELL_COMMAND_FAILED = "ERROR:COMMAND"
    Public Const CELL_ERROR_CANNOT_FIND = "ERROR:CANNOT_FIND"
    Public Const Setup_file As String = "PostTransSetup.msi"
    Public Const UserCountFilename As String = "sageedi23.dll"
    Public Const Disclaimer = "<br><b><strong>Please note:</strong></b>  Every effort has been made to make sure this software posts the correct data, but due to it’s complexity and combination of uses, please verify the imported transactions for your specific use.<br><br>This <b>confirmation window</b> can be turned off in 'Summary' section, under the 'Switches' tab, in [Setup] window.<br><br>For efficiency PostTrans reads and stores sundry data such as Nominal, VAT, Analysis Codes, etc. records in memory.  If changes are made in Sage 200, which PostTrans has not reread press [Setup] and select ‘Options >> Clear Cached Data’ menu option"
    Public Const StaticDisclaimer As String = "<b><strong>Please note:</strong></b> Every effort has been made to make sure this software posts the correct data, but due to it’s complexity and combination of uses, please verify the imported transactions for your specific use.<br><br>For efficiency PostTrans reads and stores sundry data such as Nominal, VAT, Analysis Codes etc. records in memory.  If changes are made in Sage 200, which PostTrans has not reread press [Setup] and select ‘Options >> Clear Cached Data’ menu option"

    ''' <summary>
    ''' The text begins with two CRLF pairs, so appending it to an existing message leaves a blank
    ''' line before it.
    ''' </summary>
    Public Const refreshCacheText As String = vbCrLf + vbCrLf + "For efficiency PostTrans reads and stores sundry data such as Nominal, VAT, Analysis Codes, etc. records in memory.  If changes are made in Sage 200, which PostTrans has not reread press [Setup] and select ‘Options >> Clear Cached Data’ menu option"
    Public Const NoClearChar As String = "!"


    ''' <summary>
    ''' Returns True only when the override flag file exists and the user answers Yes. Without the
    ''' file, the message is shown as a critical box and the result is always False, so a caller
    ''' that goes on only when this returns True stops by default.
    ''' </summary>
    Public Function notImplemented(t As String) As Boolean
        If My.Computer.FileSystem.FileExists("C:\AllownotImplemented.flg") Then
            If MsgBox(t & " Contiunue?", vbQuestion + vbYesNo, ApplicationName) = MsgBoxResult.Yes Then
                Return True
            End If
        Else
            MsgBox(t, vbCritical, ApplicationName)
        End If
        Return False
    End Function

    ''' <summary>
    ''' DataErrorText is ByRef, so the caller's string builds up across calls. Starting from "",
    ''' adding "Bad VAT" gives "Bad VAT", and adding "No date" then gives "Bad VAT, No date". VB's
    ''' &lt;&gt; treats Nothing as equal to "", so an unset string also takes the first error
    ''' without a leading comma.
    ''' </summary>
    Public Sub addToError(ErrorToAdd As String, ByRef DataErrorText As String)

        If DataErrorText <> "" Then
            DataErrorText &= ", " & ErrorToAdd
        Else
            DataErrorText = ErrorToAdd
        End If

    End Sub

    ''' <summary>
    ''' Commas are removed before Val, so "1,234.50" gives 1234.5. Val reads only the leading
    ''' numeric part, so "12abc" gives 12, and "" gives 0. A Nothing argument skips the Replace
    ''' call, which would otherwise throw, and returns 0.
    ''' </summary>
    Public Function ConvertStringToDouble(t As String) As Double
        If Not IsNothing(t) Then
            Return Val(t.Replace(",", ""))
        End If
        Return 0.0
    End Function
    ''' <summary>
    ''' Parses the same way as ConvertStringToDouble, and the Double from Val is converted to
    ''' Decimal on return.
    ''' </summary>
    Public Function ConvertStringToDecimal(t As String) As Decimal
        If Not IsNothing(t) Then
            Return Val(t.Replace(",", ""))
        End If
        Return 0.0
    End Function

    Public Sub SetInhibitEvent(state As Boolean)

        LookupInhibitEvent = state
    End Sub

    Public Function IsInhibitEvent() As Boolean
        Return LookupInhibitEvent
    End Function

    ''' <summary>
    ''' Each argument is handled on its own. An empty value leaves that position unchanged, "X"
    ''' clears it to "", and any other value is stored. For example, setLastPos("X") clears
    ''' LastErrorPosition and keeps LastErrorPosition2, because L2 defaults to "".
    ''' </summary>
    Public Sub setLastPos(l1 As String, Optional L2 As String = "")


        If l1 <> "" Then
            If l1 <> "X" Then
                LastErrorPosition = l1
            Else
                LastErrorPosition = ""
            End If

        End If

        If L2 <> "" Then
            If L2 <> "X" Then
                LastErrorPosition2 = L2
            Else
                LastErrorPosition2 = ""
            End If

        End If

    End Sub

    ''' <summary>
    ''' This buffer is shared by LogStart, LogAdd and LogEnd. LogStart empties it and starts
    ''' Tools.timer, so elapsed times are measured from that call.
    ''' </summary>
    Private debugText As New Text.StringBuilder
    Public DumpLogFile = "D:\dump\FieldsOut.txt"
    Public Sub LogStart()
        debugText.Length = 0
        Tools.timer.start()
    End Sub
    Public Sub LogAdd(t As String)
        debugText.AppendLine(t)
    End Sub
    ''' <summary>
    ''' The first line written is the label followed by the time since LogStart, and the buffered
    ''' lines come after it. Afterwards the buffer is emptied, so the next LogEnd without a LogStart
    ''' writes only lines added since then. deleteFile is passed straight to WriteTextToFile.
    ''' </summary>
    Public Sub LogEnd(t As String, Optional deleteFile As Boolean = False)
        Dim firstLine As String = t & " " & Tools.timer.getTimeElapsed()
        Tools.file.WriteTextToFile("C:\debugText.txt", firstLine & vbCrLf & debugText.ToString(), deleteFile, -1)
        Beep()
        debugText.Length = 0
    End Sub


    Public SW_PostAllSilently As Boolean = False
    Public Sub LogToDocs_AddinExpress(Mess1 As String)
        ' The ten empty strings fill the account-ID slots of LogToActualFile. 1024000 is passed in
        ' the same position as MaxFileSize in debugLogToAddinExpressFolder.
        Tools.logs.LogToActualFile(My.Computer.FileSystem.SpecialDirectories.MyDocuments & "\Add-in Express\PostTrans_init.log", Mess1, "", "", "", "", "", "", "", "", "", "", 1024000L)
    End Sub
    Public Sub debugLogToAddinExpressFolder(Message As String, Optional AccountID As String = "", Optional AccountID2 As String = "", Optional AccountID3 As String = "", Optional AccountID4 As String = "", Optional AccountID5 As String = "", Optional AccountID6 As String = "", Optional AccountID7 As String = "", Optional AccountID8 As String = "", Optional AccountID9 As String = "", Optional AccountID10 As String = "", Optional MaxFileSize As Long = 1024000)
        ' With On Error Resume Next, a failure while building the path or writing the log is
        ' skipped instead of reaching the caller.
        On Error Resume Next
        ' As a Static local, the path is built on the first call and reused on later calls.
        Static actualFile As String = ""

        If actualFile = "" Then
            actualFile = Environment.GetFolderPath(Environment.SpecialFolder.MyDocuments) & "\Add-in Express\PostTran200 update.log"
        End If
        Tools.logs.LogToActualFile(actualFile, Message, AccountID, AccountID2, AccountID3, AccountID4, AccountID5, AccountID6, AccountID7, AccountID8, AccountID9, AccountID10, MaxFileSize)
    End Sub
    Public grossAmnountForAdjustmentLimit As Double = 0.05
    Public Sub logDebugProblem_Flg(Mess1 As String)
        ' The file sits in settings.LocalWokingDirectory, so its location follows that setting
        ' each time the sub is called.
        Tools.logs.LogToActualFile(settings.LocalWokingDirectory & "\DebugProblem.txt", Mess1, "", "", "", "", "", "", "", "", "", "", 1024000L)
    End Sub
End Module

Class postFeedBackHelperClass
    Public Sub SetLastRow(row As Long)

    End Sub
End Class
Class StatusClass

    Public Sub LogAndRecordWarningMessage(Text As String)
    End Sub
End Class
