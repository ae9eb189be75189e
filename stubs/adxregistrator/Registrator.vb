' Stand-in for the Add-in Express registrator (adxregistrator.exe): registers or unregisters the add-in classes of a dll for Excel.
Imports System.IO
Imports System.Reflection
Imports System.Runtime.InteropServices
Imports Microsoft.Win32

''' <summary>
''' adxregistrator /install="PostTrans200.dll" /privileges=user  |  /uninstall="PostTrans200.dll" /privileges=user
''' The dll is looked for in this program's folder. For each class with a ProgId it writes what a
''' per-user registration writes: HKCU\Software\Classes\&lt;ProgId&gt;\CLSID, the class's
''' HKCU\Software\Classes\CLSID\{guid}\InprocServer32 (Class, Assembly, CodeBase = the dll's path) and
''' HKCU\Software\Microsoft\Office\Excel\Addins\&lt;ProgId&gt; (FriendlyName, Description, LoadBehavior 3).
''' /uninstall removes those keys. Exit code 0 when at least one class was handled, else 1.
''' </summary>
Module Registrator

    Const ExcelAddins As String = "Software\Microsoft\Office\Excel\Addins\"

    Function Main(ByVal args As String()) As Integer
        Dim dllName As String = ""
        Dim install As Boolean = True
        For Each arg As String In args
            If arg.StartsWith("/install=", StringComparison.OrdinalIgnoreCase) Then
                dllName = arg.Substring(9).Trim(""""c)
            ElseIf arg.StartsWith("/uninstall=", StringComparison.OrdinalIgnoreCase) Then
                dllName = arg.Substring(11).Trim(""""c)
                install = False
            End If
        Next
        If dllName = "" Then
            Console.Error.WriteLine("usage: adxregistrator /install=""file.dll"" | /uninstall=""file.dll"" [/privileges=user]")
            Return 1
        End If

        ' Started as "folder\adxregistrator.exe", so the folder is taken from the path with either separator.
        Dim folder As String = Path.GetDirectoryName(Assembly.GetEntryAssembly().Location.Replace("\"c, Path.DirectorySeparatorChar))
        Dim dllPath As String = Path.Combine(folder, dllName)
        If Not File.Exists(dllPath) Then
            Console.Error.WriteLine("Cannot find " & dllPath)
            Return 1
        End If

        Dim asm As Assembly = Assembly.LoadFrom(dllPath)
        Dim types As Type()
        Try
            types = asm.GetTypes()
        Catch ex As ReflectionTypeLoadException
            types = ex.Types
        End Try

        Dim count As Integer = 0
        For Each t As Type In types
            If t Is Nothing Then Continue For
            Dim progIds As Object() = t.GetCustomAttributes(GetType(ProgIdAttribute), False)
            If progIds.Length = 0 Then Continue For
            Dim progId As String = CType(progIds(0), ProgIdAttribute).Value
            Dim clsid As String = t.GUID.ToString("B").ToUpper()
            If install Then
                Using key As RegistryKey = Registry.CurrentUser.CreateSubKey("Software\Classes\" & progId & "\CLSID")
                    key.SetValue("", clsid)
                End Using
                Using key As RegistryKey = Registry.CurrentUser.CreateSubKey("Software\Classes\CLSID\" & clsid & "\InprocServer32")
                    key.SetValue("", "mscoree.dll")
                    key.SetValue("Class", t.FullName)
                    key.SetValue("Assembly", asm.FullName)
                    key.SetValue("CodeBase", dllPath)
                End Using
                Using key As RegistryKey = Registry.CurrentUser.CreateSubKey(ExcelAddins & progId)
                    key.SetValue("FriendlyName", asm.GetName().Name)
                    key.SetValue("Description", asm.GetName().Name)
                    key.SetValue("LoadBehavior", 3)
                End Using
                Console.WriteLine("Registered " & progId & " " & clsid & " " & dllPath)
            Else
                Registry.CurrentUser.DeleteSubKeyTree(ExcelAddins & progId, False)
                Registry.CurrentUser.DeleteSubKeyTree("Software\Classes\" & progId, False)
                Registry.CurrentUser.DeleteSubKeyTree("Software\Classes\CLSID\" & clsid, False)
                Console.WriteLine("Unregistered " & progId & " " & clsid)
            End If
            count += 1
        Next
        If count = 0 Then
            Console.Error.WriteLine("No add-in class (a class with a ProgId) in " & dllPath)
            Return 1
        End If
        Return 0
    End Function

End Module
