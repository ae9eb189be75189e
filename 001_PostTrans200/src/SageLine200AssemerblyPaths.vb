' Finds the Sage 200 client install folder from a current-user registry value and calls the static
' GetResolver method of Sage.Common's AssemblyResolver type through reflection. It first tries
' Sage.Common.dll directly in that folder. If that fails, it loads the service proxy DLL from the
' same folder and derives Sage.Common's full assembly name from the proxy's name, then loads it by
' name. pointToAssembly runs this sequence with logging and one-time error dialogs and returns
' whether the resolver was invoked. FindCore200 repeats the same steps without logging or a
' result. LogToDocs_AddinExpress writes every log line to logName under Documents\Add-in Express.
Imports System.IO
Imports System.Reflection
Imports Microsoft.Win32


Partial Public Class SageLine200AssemerblyPaths

    ''' <summary>
    ''' Opened under HKEY_CURRENT_USER, so the install location is read per user, not per machine.
    ''' </summary>
    Private Const REG_PATH As String = "Software\Sage\MMS"
    Private Const REGKEY_VALUE As String = "ClientInstallLocation"
    Private Const DEFAULT_ASSEMBLY As String = "Sage.Common.dll"
    Private Const ASSEMBLY_RESOLVER As String = "Sage.Common.Utilities.AssemblyResolver"
    Private Const RESOLVER_METHOD As String = "GetResolver"
    Private Const SAGE_MMS_SAA_CLIENT_SERVICEPROXY_DLL As String = "Sage.MMS.SAA.Client.ServiceProxy.dll"
    ''' <summary>
    ''' Both name constants are used only in the fallback, to turn the proxy's full assembly name
    ''' into Sage.Common's full name by text replacement.
    ''' </summary>
    Private Const SAGE_MMS_SAA_CLIENT_SERVICEPROXY As String = "Sage.MMS.SAA.Client.ServiceProxy"
    Private Const SAGE_COMMON As String = "Sage.Common"

    Dim sagePath As String = String.Empty
    Dim count As Long = 0
    Dim sucess As Boolean = True

    Dim WrkDir As String = ""

    ''' <summary>
    ''' Public so a caller can change the log file name before logging starts;
    ''' LogToDocs_AddinExpress reads it on each call.
    ''' </summary>
    Public logName As String = "PostTrans_init.log"

    ''' <summary>
    ''' Returns True only when the dev flag file exists or a GetResolver call completes.
    ''' HashowSagge200Installed is passed ByRef as a "dialog already shown" flag: the failure
    ''' dialogs at 115 and 129 appear only while it is False, and each sets it to True. A caller
    ''' that reuses one variable across calls therefore sees those dialogs at most once.
    ''' </summary>
    Public Function pointToAssembly(ByRef HashowSagge200Installed As Boolean) As Boolean

        LogToDocs_AddinExpress("Excel Addin/Program Version:" & My.Application.Info.Version.ToString)

        ' Sets the default result, so every failure path below returns False without assigning it
        ' again.
        pointToAssembly = False

        ' When this flag file is present, the registry and all assembly loading are skipped and
        ' the call reports success.
        If My.Computer.FileSystem.FileExists("C:\ThisIsAdevMachine.flg") Then
            LogToDocs_AddinExpress("pointToAssembly: SKIP due to C:\ThisIsAdevMachine.flg")
            pointToAssembly = True
        Else
            Dim installPath As String = String.Empty
            Dim RegKey As RegistryKey = Registry.CurrentUser
            Dim subKey As RegistryKey = RegKey.OpenSubKey(REG_PATH)

            If Not subKey Is Nothing Then
                Dim keyValue As Object = subKey.GetValue(REGKEY_VALUE)

                If Not keyValue Is Nothing Then
                    ' TryCast yields Nothing for a non-string value, and IsNullOrEmpty at 50 then
                    ' treats that the same as a missing value.
                    installPath = TryCast(keyValue, String)
                End If
                subKey.Close()
            End If
            LogToDocs_AddinExpress("pointToAssembly: " & installPath & " - from registery Software\Sage\MMS\ClientInstallLocation")
            Try
                If Not String.IsNullOrEmpty(installPath) Then
                    Dim assemblyResolved As Boolean = False

                    Dim sageAssembly As String = Path.Combine(installPath, DEFAULT_ASSEMBLY)

                    ' This inner Try catches every exception, so a missing file, a failed load, or
                    ' a missing type or method sends control to the fallback route instead of the
                    ' outer Catch. If GetType finds no type it returns Nothing, and the GetMethod
                    ' call then throws.
                    Try
                        If File.Exists(sageAssembly) Then
                            Dim assembly As Assembly = Assembly.LoadFrom(sageAssembly)
                            Dim assemblyType As Type = assembly.GetType(ASSEMBLY_RESOLVER)
                            Dim method As MethodInfo = assemblyType.GetMethod(RESOLVER_METHOD)
                            ' GetResolver is invoked as a static method with no arguments, and its
                            ' return value is discarded.
                            method.Invoke(Nothing, Nothing)
                            assemblyResolved = True
                            LogToDocs_AddinExpress("pointToAssembly2: DONE OK " & installPath)
                            pointToAssembly = True
                        End If
                    Catch ex As Exception
                        LogToDocs_AddinExpress("pointToAssembly2: direct route FAILED " & ex.Message)
                    End Try

                    ' check if we had a  problem
                    If Not assemblyResolved Then
                        LogToDocs_AddinExpress("pointToAssembly2: CANNOT FIND: " & sageAssembly & " try alternative method")

                        'step 1 .... find dll

                        Dim sageProxyAssembly As String = Path.Combine(installPath, SAGE_MMS_SAA_CLIENT_SERVICEPROXY_DLL)

                        'Step 2 ... 
                        Dim sageProxyType As System.Reflection.Assembly = Nothing

                        ' Only FileNotFoundException is handled here. Any other load error
                        ' propagates to the outer Catch at 126.
                        Try
                            LogToDocs_AddinExpress("pointToAssembly2: Trying " & sageProxyAssembly)
                            sageProxyType = Assembly.LoadFrom(sageProxyAssembly)
                        Catch ex As FileNotFoundException
                            LogToDocs_AddinExpress("FAILED to load Sage 200 assemberlies 1 (does not work with Standard edition) ")
                            ' This dialog does not check HashowSagge200Installed, so it appears on
                            ' every failed call.
                            MsgBox("PostTrans error trying to load Sage 200 assembly '" & sageProxyAssembly & "'" & vbCrLf & vbCrLf & "Error:" & ex.Message, MsgBoxStyle.Critical + MsgBoxStyle.SystemModal, "PostTrans")
                        End Try

                        If Not sageProxyType Is Nothing Then

                            Dim sageCommonAssembly As String = ""
                            Dim assemblyType As System.Reflection.Assembly = Nothing

                            ' Example: a proxy full name "Sage.MMS.SAA.Client.ServiceProxy,
                            ' Version=v, Culture=c, PublicKeyToken=t" becomes "Sage.Common,
                            ' Version=v, Culture=c, PublicKeyToken=t". Sage.Common is therefore
                            ' requested with the proxy's version and key.
                            Try
                                'Step 3
                                sageCommonAssembly = sageProxyType.FullName.Replace(SAGE_MMS_SAA_CLIENT_SERVICEPROXY, SAGE_COMMON)
                                LogToDocs_AddinExpress("pointToAssembly2: going to load common name " & sageCommonAssembly)
                                ' Assembly.Load takes a display name rather than a path, so the
                                ' runtime's normal probing locates the file.
                                assemblyType = Assembly.Load(sageCommonAssembly)
                            Catch ex As FileNotFoundException
                                LogToDocs_AddinExpress("FAILED to load Sage 200 assemberlies 2 (does not work with Standard edition) ")
                                MsgBox("PostTrans error trying to load SAge 200 assembly '" & sageCommonAssembly & "'" & vbCrLf & vbCrLf & "Error:" & ex.Message, MsgBoxStyle.Critical + MsgBoxStyle.SystemModal, "PostTrans")
                            End Try

                            If Not assemblyType Is Nothing Then

                                'Step 4
                                Dim resolverType As Type = assemblyType.GetType(ASSEMBLY_RESOLVER)
                                ' If the type is absent, resolverType is Nothing and the call here
                                ' throws. The outer Catch then handles that exception.
                                Dim method As MethodInfo = resolverType.GetMethod(RESOLVER_METHOD)
                                method.Invoke(Nothing, Nothing)
                                pointToAssembly = True
                                LogToDocs_AddinExpress("pointToAssembly2: DONE OK Stage 2 ")

                            Else
                                ' This branch runs only when the load at 97 failed, after the
                                ' dialog at 100 has already been shown.
                                If Not HashowSagge200Installed Then
                                    LogToDocs_AddinExpress("FAILED to load Sage 200 assemberlies 3 (does not work with Standard edition) ")
                                    MsgBox("PostTrans failed to find any Sage 200 assemberlies." & vbCrLf & vbCrLf & "Is Sage 200 installed and working?", MsgBoxStyle.Critical + MsgBoxStyle.SystemModal, "PostTrans")
                                    HashowSagge200Installed = True
                                End If
                            End If

                        End If
                    End If

                Else
                    ' An empty or missing registry value is only logged. No dialog is shown, and
                    ' the function returns False.
                    LogToDocs_AddinExpress("NO PATH in registery key Software\Sage\MMS\ClientInstallLocation is Sage 200 instlled?")
                End If
            Catch ex As Exception
                ' Catches anything the inner handlers let through, such as non-FileNotFound load
                ' errors or failures in step 4.
                LogToDocs_AddinExpress("pointToAssembly:FAILED " & ex.Message)
                If Not HashowSagge200Installed Then
                    MsgBox("PostTrans failed to find Sage 200 assemberly 'Sage.Common.dll'" & vbCrLf & ex.Message, MsgBoxStyle.Critical + MsgBoxStyle.SystemModal, "PostTrans")
                    HashowSagge200Installed = True
                End If
            End Try
        End If

    End Function

    ''' <summary>
    ''' Runs the same direct-then-fallback resolution as pointToAssembly but has no dev-flag check,
    ''' no logging and no return value. The direct attempt swallows every exception. Later steps
    ''' show a message box only for FileNotFoundException; other exceptions reach the caller.
    ''' </summary>
    Private Shared Sub FindCore200()
        Dim installPath As String = String.Empty
        Dim RegKey As RegistryKey = Registry.CurrentUser
        Dim subKey As RegistryKey = RegKey.OpenSubKey(REG_PATH)

        If Not subKey Is Nothing Then
            Dim keyValue As Object = subKey.GetValue(REGKEY_VALUE)

            If Not keyValue Is Nothing Then
                installPath = TryCast(keyValue, String)
            End If
        End If

        If Not String.IsNullOrEmpty(installPath) Then
            Dim assemblyResolved As Boolean = False

            Dim sageAssembly As String = Path.Combine(installPath, DEFAULT_ASSEMBLY)

            ' The empty Catch below discards any error, so the fallback route is the only sign
            ' that the direct route failed.
            Try
                If File.Exists(sageAssembly) Then
                    Dim assembly As Assembly = Assembly.LoadFrom(sageAssembly)
                    Dim assemblyType As Type = assembly.GetType(ASSEMBLY_RESOLVER)
                    Dim method As MethodInfo = assemblyType.GetMethod(RESOLVER_METHOD)
                    method.Invoke(Nothing, Nothing)
                    assemblyResolved = True
                End If
            Catch

            End Try

            ' check if we had a  problem
            If Not assemblyResolved Then
                'step 1
                Dim sageProxyAssembly As String = Path.Combine(installPath, SAGE_MMS_SAA_CLIENT_SERVICEPROXY_DLL)

                'Step 2
                Dim sageProxyType As System.Reflection.Assembly = Nothing

                Try
                    sageProxyType = Assembly.LoadFrom(sageProxyAssembly)
                Catch ex As FileNotFoundException
                    ' Shows only the exception text, without naming the assembly.
                    System.Windows.Forms.MessageBox.Show(ex.Message)
                End Try

                If Not sageProxyType Is Nothing Then
                    Dim assemblyType As System.Reflection.Assembly = Nothing

                    ' Sage.Common's full name is built by the same replacement as in
                    ' pointToAssembly.
                    Try
                        'Step 3
                        Dim sageCommonAssembly As String = sageProxyType.FullName.Replace(SAGE_MMS_SAA_CLIENT_SERVICEPROXY, SAGE_COMMON)
                        assemblyType = Assembly.Load(sageCommonAssembly)
                    Catch ex As FileNotFoundException
                        System.Windows.Forms.MessageBox.Show(ex.Message)
                    End Try

                    ' Step 4 runs only if Sage.Common loaded by name. A missing resolver type or
                    ' method throws to the caller.
                    If Not assemblyType Is Nothing Then
                        'Step 4
                        Dim resolverType As Type = assemblyType.GetType(ASSEMBLY_RESOLVER)
                        Dim method As MethodInfo = resolverType.GetMethod(RESOLVER_METHOD)
                        method.Invoke(Nothing, Nothing)
                    End If
                End If
            End If
        End If
    End Sub

    ''' <summary>
    ''' Each call creates a new zzStuff instance and writes one message through its logs member.
    ''' </summary>
    Public Sub LogToDocs_AddinExpress(ByVal Mess1 As String)
        ' The path is built by string concatenation from the Documents folder, "\Add-in Express\"
        ' and logName. The ten empty strings and the trailing number are passed through unchanged.
        Call New zzStuff().logs.LogToActualFile(My.Computer.FileSystem.SpecialDirectories.MyDocuments & "\Add-in Express\" & logName, Mess1, "", "", "", "", "", "", "", "", "", "", 1024000L)
    End Sub

End Class
