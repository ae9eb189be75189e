Public Class ZalteNo
    ' Not very secure but should stop most
    ' users running it directly
    Public Function CheckIfZalteNoNeedsUpgrading(folder As String) As Boolean

        Dim RenamedLockFilesToLockedFiles = False

        If System.IO.Directory.Exists(folder) = False Then Return False


        For Each filename As String In System.IO.Directory.GetFiles(folder, "*.lck")
            ' Strips the four-character ".lck" extension that the upgrade program adds to a locked
            ' file, so "C:\Tools\ZalteNo.exe.lck" becomes "C:\Tools\ZalteNo.exe".
            Dim newFilename As String = filename.Substring(0, filename.Length - 4)
            Try
                ' File.Move throws if the target already exists, so any older .exe is replaced
                ' in place instead, and is kept if that fails.
                ' If one rename fails, the others are still tried, and the result reflects only
                ' the ones that succeeded.
                If System.IO.File.Exists(newFilename) = True Then
                    System.IO.File.Replace(filename, newFilename, Nothing)
                Else
                    System.IO.File.Move(filename, newFilename)
                End If
                RenamedLockFilesToLockedFiles = True
            Catch ex As Exception

            End Try
        Next

        Return RenamedLockFilesToLockedFiles
    End Function

    Public Function OpenUpgradeManager(folder As String, arguments As String) As Boolean
        Try
            Dim fname As String = IO.Path.Combine(folder, "ZalteNo.exe")
            If IO.File.Exists(fname) = False Then Return False
            Dim aProcess As New ProcessStartInfo()
            aProcess.FileName = fname
            aProcess.Arguments = arguments
            aProcess.WorkingDirectory = folder
            aProcess.UseShellExecute = True
            Process.Start(aProcess)
            Return True
        Catch ex As Exception
            Return False
        End Try


    End Function
End Class
