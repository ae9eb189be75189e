' Tracks which computers have used the program on the current day in one file, and enforces a
' limit on how many distinct machines may join that day. The file holds a yyyyMMdd date code
' followed by comma-terminated machine names, and the whole text is encrypted when EncryptFile is
' set. IsUserCountExceeded reads the file and calls StartNewFile when the date differs or the file
' is missing. Otherwise it appends the current machine if that stays within the limit. GetUserList
' reads the same contents and formats them for display.
Imports System
Imports System.Runtime.InteropServices

Public Class zUserCount
    Dim Filename As String
    ''' <summary>
    ''' When True, every read decrypts and every write encrypts the whole file, so an existing file
    ''' must have been written with the same setting.
    ''' </summary>
    Const EncryptFile = True

    Public Sub New(_Filename As String)
        Filename = _Filename
    End Sub

    Public Function IsUserCountExceeded(NoUsersLimit As Long) As Boolean
        Dim DataStr As String
        Dim CodeStr As String
        Dim noUsers As Long

        DataStr = ""
        IsUserCountExceeded = False

        If My.Computer.FileSystem.FileExists(Filename) Then
            Tools.file.ReadFileToText(Filename, DataStr)
            If EncryptFile Then DataStr = Tools.Encript.Dycript(DataStr)
            CodeStr = Tools.Text.ExtractCode(DataStr, False, ",")

            If Not (CodeStr = Format(Now, "yyyyMMdd")) Then
                'at a different date - start new file
                StartNewFile()
                Exit Function
            End If

            ' A machine that is already listed changes nothing and is never reported as exceeding
            ' the limit.
            If InStr(DataStr, My.Computer.Name & ",") > 0 Then
                'this user already in list, exit
                Exit Function
            End If

            'if we are here, must add new user to list
            noUsers = Tools.Text.CountCertainLetters(DataStr, ",") - 1 'contains trailing comma
            noUsers = noUsers + 1
            ' On refusal the file is left unchanged, so the refused machine is not recorded.
            If noUsers > NoUsersLimit Then
                'exceeded users
                IsUserCountExceeded = True
                Exit Function
            Else
                'add new user to file
                DataStr = DataStr & My.Computer.Name & ","

                If EncryptFile Then DataStr = Tools.Encript.EnCript(DataStr)
                Tools.file.WriteTextToFile(Filename, DataStr, -1, -1)
                Tools.file.setFileDate(Filename)
                Exit Function
            End If

        Else
            'file does not exist - first time today
            StartNewFile()
        End If
    End Function

    ''' <summary>
    ''' Overwrites the file with today's code and only the current machine, discarding any earlier
    ''' list; callers return False after it, so the first machine of a day is never refused, even
    ''' with a limit of zero.
    ''' </summary>
    Private Sub StartNewFile()

        Dim DataStr As String

        DataStr = Format(Now, "yyyyMMdd") & "," & My.Computer.Name & ","
        If EncryptFile Then DataStr = Tools.Encript.EnCript(DataStr)

        Tools.file.WriteTextToFile(Filename, DataStr, -1, -1)
        Tools.file.setFileDate(Filename)

    End Sub

    Public Function GetUserList() As String

        Dim DataStr As String
        Dim UserName As String

        DataStr = ""
        GetUserList = ""

        If My.Computer.FileSystem.FileExists(Filename) Then
            Tools.file.ReadFileToText(Filename, DataStr)
            If EncryptFile Then DataStr = Tools.Encript.Dycript(DataStr)

            'stamped with today's date?
            Dim DateCode As String
            ' Passing True removes the date code from DataStr, leaving only names for the loop
            ' below.
            DateCode = Tools.Text.ExtractCode(DataStr, True, ",")
            If Not (DateCode = Format(Now, "yyyyMMdd")) Then Return "No users today"

            'process every user name
            UserName = ""
            UserName = Tools.Text.ExtractCode(DataStr, True, ",")
            ' The loop stops at the first empty field; names are joined with "<br>" for HTML
            ' display, e.g. "PC1<br>PC2<br>", and a file holding only the date code gives an empty
            ' string.
            Do Until UserName = ""
                GetUserList = GetUserList & UserName & "<br>"
                UserName = Tools.Text.ExtractCode(DataStr, True, ",")
            Loop

        Else
            Return "No users today"
        End If

    End Function

End Class
