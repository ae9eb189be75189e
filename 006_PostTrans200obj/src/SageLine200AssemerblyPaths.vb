Imports System.IO
Imports System.Reflection

Imports Microsoft.Win32

Public Class SageLine200AssemerblyPaths
    Private Const REG_PATH As String = "Software\Sage\MMS"
    Private Const REGKEY_VALUE As String = "ClientInstallLocation"
    Private Const DEFAULT_ASSEMBLY As String = "Sage.Common.dll"
    Private Const ASSEMBLY_RESOLVER As String = "Sage.Common.Utilities.AssemblyResolver"
    Private Const RESOLVER_METHOD As String = "GetResolver"

    ''' <summary>
    ''' Holds the registry value read by pointToAssembly and is the source folder for FixAssemberly.
    ''' </summary>
    Private installPath As String = String.Empty
    Private count As Long = 0
    ''' <summary>
    ''' Starts True and is cleared when FixAssemberly catches a copy failure.
    ''' </summary>
    Private sucess As Boolean = True
    Private WrkDir As String = ""

    Public Function pointToAssembly() As Boolean
        ' The counter is set before any loading happens, so a re-entrant call made while the
        ' assembly loads returns True at once.
        If Globals.SageLine200AssemerblyPaths_CallCount <> 0 Then Return True
        Globals.SageLine200AssemerblyPaths_CallCount = 1 '- looks like we can get a recal through this call - will call app_startup next ime and possibly die
        Globals.LogToDocs_AddinExpress("Version:" & My.Application.Info.Version.ToString)
        If My.Computer.FileSystem.FileExists("C:\ThisIsAdevMachine.flg") Then
            Globals.LogToDocs_AddinExpress("pointToAssembly:SKIP due to C:\ThisIsAdevMachine.flg")
            Return True 'This it tempotary so we can point to a none standard path when runinng in the tooling machine
        End If
        Dim key As RegistryKey
        Dim subkey As RegistryKey
        Dim value As Object
        key = Registry.CurrentUser
        subkey = key.OpenSubKey(REG_PATH)
        ' The result stays False without any message when the key or value is missing, the value
        ' is not a string, or the dll is absent; the message box appears only when an exception is
        ' thrown.
        pointToAssembly = False
        If Not (subkey Is Nothing) Then
            value = subkey.GetValue(REGKEY_VALUE)
            If Not value Is Nothing Then
                ' TryCast gives Nothing for a non-string value, which IsNullOrEmpty below then
                ' treats as no install path.
                installPath = TryCast(value, String)
            End If
            subkey.Close()
        End If
        Globals.LogToDocs_AddinExpress("pointToAssembly: " & installPath)
        Try
            If Not String.IsNullOrEmpty(installPath) Then
                Dim assemblyPath As String = Path.Combine(installPath, DEFAULT_ASSEMBLY)
                If File.Exists(assemblyPath) Then
                    Dim assemberyFile As Assembly = Assembly.LoadFrom(assemblyPath)
                    ' GetType and GetMethod return Nothing when the name is not found, so the next
                    ' step throws and the Catch below reports it.
                    Dim assemberyClass As Type = assemberyFile.GetType(ASSEMBLY_RESOLVER)
                    Dim assemblyMethod As MethodInfo = assemberyClass.GetMethod(RESOLVER_METHOD)
                    ' Invoke with a Nothing target and no arguments calls the resolver as a static
                    ' method with no parameters.
                    assemblyMethod.Invoke(Nothing, Nothing)
                    Globals.LogToDocs_AddinExpress("pointToAssembly: " & installPath & " OK")
                    Return True
                End If
            End If
        Catch ex As Exception
            Globals.LogToDocs_AddinExpress("pointToAssembly:FAILED " & ex.Message)
            MsgBox("PostTrans failed to find Sage 200 assemberly 'Sage.Common.dll'" & vbCrLf & ex.Message, MsgBoxStyle.Critical + MsgBoxStyle.SystemModal, Globals.ApplicationName)
        End Try
    End Function

    Public Function fix() As Boolean
        Return True
    End Function

    ''' <summary>
    ''' LastErrorPosition records the source and target before the copy is attempted, and a failure
    ''' writes two lines to CopySageAssembly.log in WrkDir.
    ''' </summary>
    Public Function FixAssemberly(ByVal AssemberlyName As String)
        Dim SourceFile As String = System.IO.Path.Combine(installPath, AssemberlyName)
        Dim DestFile As String = System.IO.Path.Combine(WrkDir, AssemberlyName)
        Globals.LastErrorPosition = "FixAssemberly copy " & SourceFile & " to " & DestFile
        Try
            ReplaceIfNewer(SourceFile, DestFile)
        Catch ex As Exception
            MsgBox("PostTrans failed to find/copy Sage 200 assembly '" & AssemberlyName & "'" & vbCrLf & ex.Message, MsgBoxStyle.Critical + MsgBoxStyle.SystemModal, Globals.ApplicationName)
            Globals.Tools.logs.LogToActualFile(WrkDir & "\CopySageAssembly.log", "PostTrans failed to find/copy Sage 200 assembly '" & AssemberlyName & "'", ex.Message, "", "", "", "", "", "", "", "", "", 1024000L)
            Globals.Tools.logs.LogToActualFile(WrkDir & "\CopySageAssembly.log", SourceFile, "to", DestFile, "", "", "", "", "", "", "", "", 1024000L)
            sucess = False
        End Try
    End Function

    Public Function ReplaceIfNewer(ByVal SourceFile As String, ByVal DestFile As String)
        ' A missing file gets the framework's fixed placeholder time, so an absent destination
        ' always compares unequal and is copied.
        Dim SourceFileTime As Date = System.IO.File.GetLastWriteTime(SourceFile)
        Dim DestFileTime As Date = System.IO.File.GetLastWriteTime(DestFile)
        ' Any difference triggers the copy, not only a newer source: a source dated 1 March
        ' replaces a destination dated 5 March.
        If SourceFileTime <> DestFileTime Then
            If My.Computer.FileSystem.FileExists(DestFile) Then
                ' The existing file is deleted first because CopyFile without an overwrite flag
                ' fails when the target exists.
                My.Computer.FileSystem.DeleteFile(DestFile)
            End If
            My.Computer.FileSystem.CopyFile(SourceFile, DestFile)
            count += 1
            Globals.Tools.logs.LogToActualFile(WrkDir & "\CopySageAssembly.log", "Copy " & DestFile, "filedate:" & SourceFileTime, SourceFile, "", "", "", "", "", "", "", "", 1024000L)
            Return True
        Else
            Return False
        End If
    End Function
End Class
