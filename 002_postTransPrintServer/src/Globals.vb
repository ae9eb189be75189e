Module Globals

    ''' <summary>
    ''' Created when the module loads and shared by every form.
    ''' </summary>
    Public Tools As New zzStuff() 'File system utilities and others
    Public windowManager As New zWindowManager

    Public ApplicationName As String

    'Last error mess *********************************
    'Set each every funtion
    Public LastErrorPosition As String
    Public LastErrorPosition2 As String

    Public settings As New zSettings            'All the application settings codes
    Public acc As New zSage200Dummy()                'All the accounting calls -- Code to integrate in accounts 200


    ''' <summary>
    ''' Form1_Load sets this when C:\ThisIsAdevMachine.flg exists, and the working directory then
    ''' becomes c:\.
    ''' </summary>
    Public runningOnDevMachine As Boolean = False


    Public Const SupportSendEMailAlsoTO As String = "support@printserver.example"
    Public Const FromEmail As String = "admin@printserver.example"
    Public Const SMTPServer As String = "localhost"


    'Used in forms
    Public printingNotInitialised As Boolean = False

End Module
