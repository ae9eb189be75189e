Imports System.Reflection
Imports System.Windows.Forms
Imports Microsoft.Win32

''' <summary>
''' Test helper run as a child process: "PostTransDonkey.Tests.exe /switch" starts PostTransDonkey's
''' Form1 as the program does (Command() gives the switch) and answers its dialogs in turn from the
''' DONKEY_ANSWERS variable, e.g. "Yes|No|OK|text:secret|pick:/install|Stop". It prints each
''' answered dialog as "DIALOG caption: message" and, once Form1 shows, "FORM1 label" before
''' pressing its OK button. DONKEY_REG ("key|name|value" lines) sets HKCU values first;
''' DONKEY_DUMP=1 instead prints every HKCU value as "key|name|value".
''' </summary>
Module Driver
    ''' <summary>
    ''' Answers are taken in order, one per dialog the timer handles.
    ''' </summary>
    Private answers As New Queue(Of String)
    ''' <summary>
    ''' A WinForms timer ticks on the UI thread, including inside the message loops of modal
    ''' dialogs, so it can reach the dialogs while the program waits on them.
    ''' </summary>
    Private WithEvents tick As New Timer With {.Interval = 200}
    Private donkey As PostTransDonkey.Form1
    ''' <summary>
    ''' Set by Form1's Shown event. The tick reports Form1 only after this, so dialogs raised while
    ''' Form1 starts are answered first.
    ''' </summary>
    Private shown As Boolean = False

    Sub Main()
        ' Values are written before the dump or Form1, so both see them. Entries without exactly
        ' three parts, such as empty lines, are skipped.
        For Each entry As String In (If(Environment.GetEnvironmentVariable("DONKEY_REG"), "")).Split(CChar(vbLf))
            Dim parts As String() = entry.Split("|"c)
            If parts.Length = 3 Then
                Using key = Registry.CurrentUser.CreateSubKey(parts(0))
                    key.SetValue(parts(1), parts(2))
                End Using
            End If
        Next
        If Environment.GetEnvironmentVariable("DONKEY_DUMP") = "1" Then
            ' Dumping returns before Form1 is made, so a dump child opens no window.
            Dump(Registry.CurrentUser, "")
            Return
        End If
        For Each a As String In (If(Environment.GetEnvironmentVariable("DONKEY_ANSWERS"), "")).Split("|"c)
            If a <> "" Then answers.Enqueue(a)
        Next
        donkey = New PostTransDonkey.Form1
        AddHandler donkey.Shown, Sub() shown = True
        tick.Start()
        Application.Run(donkey)
    End Sub

    ''' <summary>
    ''' Walks keys depth-first with the path built below the root, e.g. "software" then
    ''' "software\posttran200", keeping the registry's letter case.
    ''' </summary>
    Private Sub Dump(key As RegistryKey, path As String)
        For Each name As String In key.GetValueNames()
            Console.WriteLine(path & "|" & name & "|" & Convert.ToString(key.GetValue(name)))
        Next
        For Each subName As String In key.GetSubKeyNames()
            Using subKey = key.OpenSubKey(subName)
                Dump(subKey, If(path = "", "", path & "\") & subName)
            End Using
        Next
    End Sub

    ''' <summary>
    ''' Searches depth-first, each control before its children, so index 0 is the first match in
    ''' Controls order.
    ''' </summary>
    Private Function Find(Of T As Control)(parent As Control) As List(Of T)
        Dim found As New List(Of T)
        For Each c As Control In parent.Controls
            If TypeOf c Is T Then found.Add(CType(c, T))
            found.AddRange(Find(Of T)(c))
        Next
        Return found
    End Function

    ''' <summary>
    ''' Line breaks become spaces so each dialog is one output line. Flushing keeps the output if
    ''' the child is killed.
    ''' </summary>
    Private Sub Say(line As String)
        Console.WriteLine(line.Replace(vbCrLf, " ").Replace(vbLf, " "))
        Console.Out.Flush()
    End Sub

    ''' <summary>
    ''' Each tick handles at most one dialog and returns. The wait-for-Excel form is answered only
    ''' when the next answer is "Stop", otherwise it is left alone.
    ''' </summary>
    Private Sub tick_Tick(sender As Object, e As EventArgs) Handles tick.Tick
        For Each f As Form In Application.OpenForms
            If f Is donkey OrElse Not f.Visible OrElse TypeOf f Is PostTransDonkey.pleaseWait Then Continue For
            If TypeOf f Is PostTransDonkey.frmWaitForExcel Then
                If answers.Count > 0 AndAlso answers.Peek() = "Stop" Then answers.Dequeue() : CType(f, PostTransDonkey.frmWaitForExcel).Button1.PerformClick()
                Continue For
            End If
            ' When the queue is empty, every further dialog gets OK.
            Dim answer As String = If(answers.Count > 0, answers.Dequeue(), "OK")
            ' msgbox_text is read by reflection. A form without that field prints an empty
            ' message.
            Dim message As FieldInfo = f.GetType().GetField("msgbox_text", BindingFlags.Instance Or BindingFlags.NonPublic)
            Say("DIALOG " & f.Text & ": " & If(message IsNot Nothing, message.GetValue(f), ""))
            If TypeOf f Is PostTransDonkey.optionSelection AndAlso answer.StartsWith("pick:") Then
                Dim list As ListBox = CType(f, PostTransDonkey.optionSelection).ListBox1
                For i As Integer = 0 To list.Items.Count - 1
                    ' Matching the command plus a space keeps "/ON" from matching longer commands.
                    ' When several items match, the last one stays selected.
                    If list.Items(i).ToString().StartsWith(answer.Substring(5) & " ") Then list.SelectedIndex = i
                Next
                answer = "OK"
            ElseIf answer.StartsWith("text:") Then
                Find(Of TextBox)(f)(0).Text = answer.Substring(5)
                answer = "OK"
            End If
            For Each b As Button In Find(Of Button)(f)
                ' Mnemonic ampersands are removed before comparing. The first matching button is
                ' clicked and the tick ends.
                If b.Text.Replace("&", "") = answer Then b.PerformClick() : Return
            Next
            ' With no button matching the answer, the dialog is closed instead.
            f.Close()
            Return
        Next
        ' Reached only when no dialog was handled in this tick. Stopping the timer reports Form1
        ' once; its first label is printed and its first button, the OK, is pressed.
        If shown Then
            tick.Stop()
            Say("FORM1 " & Find(Of Label)(donkey)(0).Text)
            Find(Of Button)(donkey)(0).PerformClick()
        End If
    End Sub
End Module
