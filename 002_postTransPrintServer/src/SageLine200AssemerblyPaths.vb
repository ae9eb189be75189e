' Finds the Sage 200 client install folder in the current user's registry. From there it invokes
' GetResolver on Sage.Common.Utilities.AssemblyResolver. Form1 calls pointToAssembly on load,
' before any Sage.Accounting type is used. It first tries Sage.Common.dll in that folder. If that
' fails, it loads the service proxy DLL and builds the Sage.Common full name from the proxy's own.
' Each step goes to a log under Documents\Add-in Express. FindCore200 follows the same two routes
' with no logging and no result.
Imports Microsoft.Win32
Imports System.IO
Imports System.Reflection

Public Class SageLine200AssemerblyPaths
    Private Const REG_PATH As String = "Software\Sage\MMS"
    Private Const REGKEY_VALUE As String = "ClientInstallLocation"
    Private Const DEFAULT_ASSEMBLY As String = "Sage.Common.dll"
    Private Const ASSEMBLY_RESOLVER As String = "Sage.Common.Utilities.AssemblyResolver"
    Private Const RESOLVER_METHOD As String = "GetResolver"

    Private Const SAGE_MMS_SAA_CLIENT_SERVICEPROXY_DLL As String = "Sage.MMS.SAA.Client.ServiceProxy.dll"
    Private Const SAGE_MMS_SAA_CLIENT_SERVICEPROXY As String = "Sage.MMS.SAA.Client.ServiceProxy"
    Private Const SAGE_COMMON As String = "Sage.Common"


    Private installPath As String = String.Empty
    Private count As Long = 0
    Private sucess As Boolean = True
    Private WrkDir As String = ""
    ''' <summary>
    ''' Only the file name; Form1 sets PrintServer_init.log before calling pointToAssembly.
    ''' </summary>
    Public logName As String = "PostTrans_init.log"

    ''' <summary>
    ''' Returns True when the dev flag file exists or a resolver was invoked, and False otherwise.
    ''' The ByRef flag is read and also set here. Once it is True, the two "not installed" boxes are
    ''' suppressed, but the file-not-found boxes can still appear.
    ''' </summary>
    Public Function pointToAssembly(ByRef HashowSagge200Installed As Boolean) As Boolean
        LogToDocs_AddinExpress("Excel Addin/Program Version:" & My.Application.Info.Version.ToString)
        pointToAssembly = False
        ' On a dev machine nothing is loaded and True is returned at once.
        If My.Computer.FileSystem.FileExists("C:\ThisIsAdevMachine.flg") = True Then
            LogToDocs_AddinExpress("pointToAssembly:SKIP due to C:\ThisIsAdevMachine.flg")
            pointToAssembly = True
        Else

            Dim clientInstallLocation As String = String.Empty

            'Try HKEY_CURRENT_USER first
            Dim currentUser As RegistryKey = Registry.CurrentUser
            ' Only HKEY_CURRENT_USER is read. A missing key or value leaves clientInstallLocation empty, and the
            ' function returns False without any message.
            Dim subKey = currentUser.OpenSubKey(REG_PATH)
            If subKey IsNot Nothing Then
                Dim regKeyValue = subKey.GetValue(REGKEY_VALUE)
                If regKeyValue IsNot Nothing Then
                    ' TryCast gives Nothing for a non-string value, which the IsNullOrEmpty test
                    ' below treats like a missing value.
                    clientInstallLocation = TryCast(regKeyValue, String)
                End If
                subKey.Close()
            End If

            ' The path is logged even when empty, so the log shows whether the registry lookup
            ' worked.
            LogToDocs_AddinExpress("pointToAssembly: " & clientInstallLocation)

            Try
                If Not (String.IsNullOrEmpty(clientInstallLocation)) Then

                    Dim foundAssembly As Boolean = False

                    'Try simple method first
                    Dim assemblyFilename = Path.Combine(clientInstallLocation, DEFAULT_ASSEMBLY)
                    ' Every failure in this first route is swallowed, including a missing type or
                    ' method, which shows up as a null reference. Control then falls through to
                    ' the proxy route.
                    Try
                        If File.Exists(assemblyFilename) Then
                            Dim asm As Assembly = Assembly.LoadFrom(assemblyFilename)
                            Dim resolverType As Type = asm.[GetType](ASSEMBLY_RESOLVER)
                            Dim resolverMethod As MethodInfo = resolverType.GetMethod(RESOLVER_METHOD)
                            ' Called with no target and no arguments, as a shared method; its
                            ' return value is discarded.
                            resolverMethod.Invoke(Nothing, Nothing)
                            foundAssembly = True

                            LogToDocs_AddinExpress("pointToAssembly2: DONE OK " & clientInstallLocation)

                            pointToAssembly = True
                        End If
                    Catch
                    End Try

                    ' Reached when Sage.Common.dll is absent from the folder or any step of
                    ' loading it failed.
                    If Not (foundAssembly) Then
                        LogToDocs_AddinExpress("pointToAssembly2: CANNOT FIND: " & assemblyFilename & " try alternative method")

                        '**********************************************************************
                        'Try new method used by Sage 200 now as sometimes they stuff it up and don't call the it DEFAULT_ASSEMBLY
                        Dim proxyAssemblyFilename = Path.Combine(clientInstallLocation, SAGE_MMS_SAA_CLIENT_SERVICEPROXY_DLL)
                        Dim proxyAssembly As Assembly = Nothing

                        Try
                            LogToDocs_AddinExpress("pointToAssembly2: Trying " & proxyAssemblyFilename)
                            ' Only a missing file is caught here. Any other load error jumps to
                            ' the outer catch, which logs it and shows the Sage.Common message.
                            proxyAssembly = Assembly.LoadFrom(proxyAssemblyFilename)
                        Catch ex As FileNotFoundException
                            MsgBox("PostTrans error trying to load SAge 200 assembly '" & proxyAssemblyFilename & "'" & vbCrLf & vbCrLf & "Error:" & ex.Message, MsgBoxStyle.Critical Or MsgBoxStyle.SystemModal, "PostTrans")
                        End Try

                        If proxyAssembly IsNot Nothing Then
                            Dim commonName As String = ""
                            Dim commonAssembly As Assembly = Nothing
                            Try
                                ' Replaces the simple name inside the proxy's full display name
                                ' and keeps its version, culture and public key token. For
                                ' example, "Sage.MMS.SAA.Client.ServiceProxy, Version=x, ..."
                                ' becomes "Sage.Common, Version=x, ...", so the load asks for the
                                ' Sage.Common that matches the proxy.
                                commonName = proxyAssembly.FullName.Replace(SAGE_MMS_SAA_CLIENT_SERVICEPROXY, SAGE_COMMON)
                                LogToDocs_AddinExpress("pointToAssembly2: going to load common name " & commonName)
                                commonAssembly = Assembly.Load(commonName)
                            Catch ex As FileNotFoundException
                                MsgBox("PostTrans error trying to load SAge 200 assembly '" & commonName & "'" & vbCrLf & vbCrLf & "Error:" & ex.Message, MsgBoxStyle.Critical Or MsgBoxStyle.SystemModal, "PostTrans")
                            End Try

                            If commonAssembly IsNot Nothing Then
                                ' A missing resolver type or method here throws a null reference
                                ' that the outer catch logs and reports.
                                Dim resolverType As Type = commonAssembly.[GetType](ASSEMBLY_RESOLVER)
                                Dim resolverMethod As MethodInfo = resolverType.GetMethod(RESOLVER_METHOD)
                                resolverMethod.Invoke(Nothing, Nothing)

                                pointToAssembly = True
                                LogToDocs_AddinExpress("pointToAssembly2: DONE OK Stage 2 ")
                            Else
                                ' Reached only when the proxy loaded but Sage.Common did not. A
                                ' missing proxy returns False with just the file-not-found box.
                                If HashowSagge200Installed = False Then
                                    MsgBox("PostTrans failed to find any Sage 200 assemberlies." & vbCrLf & vbCrLf & "Is Sage 200 installed and working?", MsgBoxStyle.Critical Or MsgBoxStyle.SystemModal, "PostTrans")
                                    HashowSagge200Installed = True
                                End If
                            End If
                        End If
                        '********************************************************************************

                    End If
                End If
            Catch ex As Exception
                ' Any unexpected error leaves the result False.
                LogToDocs_AddinExpress("pointToAssembly:FAILED " & ex.Message)
                If HashowSagge200Installed = False Then
                    MsgBox("PostTrans failed to find Sage 200 assemberly 'Sage.Common.dll'" & vbCrLf & ex.Message, MsgBoxStyle.Critical Or MsgBoxStyle.SystemModal, "PostTrans")
                    HashowSagge200Installed = True
                End If
            End Try
        End If
    End Function

    ''' <summary>
    ''' Takes the same registry lookup and both load routes as pointToAssembly. Errors show the bare
    ''' exception message, and no outcome is returned.
    ''' </summary>
    Private Shared Sub FindCore200()

        Dim clientInstallLocation As String = String.Empty

        'Try HKEY_CURRENT_USER first
        Dim currentUser As RegistryKey = Registry.CurrentUser
        ' Only HKEY_CURRENT_USER is read, and a missing key or value skips the whole search
        ' silently.
        Dim subKey = currentUser.OpenSubKey(REG_PATH)
        If subKey IsNot Nothing Then
            Dim regKeyValue = subKey.GetValue(REGKEY_VALUE)
            If regKeyValue IsNot Nothing Then
                clientInstallLocation = TryCast(regKeyValue, String)
            End If
        End If


        If Not (String.IsNullOrEmpty(clientInstallLocation)) Then

            Dim foundAssembly As Boolean = False

            'Try simple method first
            Dim assemblyFilename = Path.Combine(clientInstallLocation, DEFAULT_ASSEMBLY)
            Try
                If File.Exists(assemblyFilename) Then
                    Dim asm As Assembly = Assembly.LoadFrom(assemblyFilename)
                    Dim resolverType As Type = asm.[GetType](ASSEMBLY_RESOLVER)
                    Dim resolverMethod As MethodInfo = resolverType.GetMethod(RESOLVER_METHOD)
                    resolverMethod.Invoke(Nothing, Nothing)
                    foundAssembly = True
                End If
            Catch
            End Try

            If Not (foundAssembly) Then
                'Try new method used by Sage 200 now as sometimes they stuff it up and don't call the it DEFAULT_ASSEMBLY
                Dim proxyAssemblyFilename = Path.Combine(clientInstallLocation, SAGE_MMS_SAA_CLIENT_SERVICEPROXY_DLL)
                Dim proxyAssembly As Assembly = Nothing

                Try
                    proxyAssembly = Assembly.LoadFrom(proxyAssemblyFilename)
                Catch ex As FileNotFoundException
                    MessageBox.Show(ex.Message)
                End Try

                If proxyAssembly IsNot Nothing Then
                    Dim commonAssembly As Assembly = Nothing
                    Try
                        ' Same name swap as in pointToAssembly, so the Sage.Common version matches
                        ' the proxy's.
                        Dim commonName As String = proxyAssembly.FullName.Replace(SAGE_MMS_SAA_CLIENT_SERVICEPROXY, SAGE_COMMON)
                        commonAssembly = Assembly.Load(commonName)
                    Catch ex As FileNotFoundException
                        MessageBox.Show(ex.Message)
                    End Try

                    If commonAssembly IsNot Nothing Then
                        Dim resolverType As Type = commonAssembly.[GetType](ASSEMBLY_RESOLVER)
                        Dim resolverMethod As MethodInfo = resolverType.GetMethod(RESOLVER_METHOD)
                        resolverMethod.Invoke(Nothing, Nothing)
                    End If
                End If
            End If
        End If
    End Sub


    ''' <summary>
    ''' Writes Mess1 through Tools.logs.LogToActualFile to Documents\Add-in Express\ under the
    ''' current logName. Callers therefore choose the file by setting logName before their first log
    ''' call.
    ''' </summary>
    Public Sub LogToDocs_AddinExpress(ByVal Mess1 As String)
        Tools.logs.LogToActualFile(My.Computer.FileSystem.SpecialDirectories.MyDocuments & "\Add-in Express\" & logName, Mess1, "", "", "", "", "", "", "", "", "", "", 1024000)
    End Sub

End Class
