''' <summary>
''' Holds up to two pending commands, each with four string data fields, for deferred handling on a
''' timer. sendCommand and sendCommand2 fill the first or second slot and turn on the window
''' manager's timer. timerCall hands each non-empty command, with its data, to
''' Globals.updateCellsAfterLookup.doMessage. It clears the command before the call so that each one
''' is handled once, and the data fields are left as they were. A second send before timerCall runs
''' overwrites the earlier command in that slot. showTaskBar stores the enum as its numeric text,
''' sets MessageWaiting, which only reset clears, and does not start the timer.
''' </summary>
Public Class zprocessMessage
    Private MessageWaiting As Boolean = False
    Public command As String = ""
    Public Data1 As String = ""
    Public Data2 As String = ""
    Public Data3 As String = ""
    Public Data4 As String = ""

    Public command2 As String = ""
    Public Data21 As String = ""
    Public Data22 As String = ""
    Public Data23 As String = ""
    Public Data24 As String = ""

    Public currentCellPos As String = ""

    Enum commandType
        none
        showTaskBar
    End Enum

    Public Function isMessageWaiting() As Boolean
        isMessageWaiting = MessageWaiting

    End Function

    Public Sub reset()
        MessageWaiting = False
    End Sub

    Public Sub sendCommand(_Command As String, Optional _Data1 As String = "", Optional _Data2 As String = "", Optional _Data3 As String = "", Optional _Data4 As String = "")
        command = _Command
        Data1 = _Data1
        Data2 = _Data2
        Data3 = _Data3
        Data4 = _Data4


        Call Globals.windowManager.TurnOnTimer()
    End Sub

    Public Sub sendCommand2(_Command As String, Optional _Data1 As String = "", Optional _Data2 As String = "", Optional _Data3 As String = "", Optional _Data4 As String = "")
        command2 = _Command
        Data21 = _Data1
        Data22 = _Data2
        Data23 = _Data3
        Data24 = _Data4

        Call Globals.windowManager.TurnOnTimer()
    End Sub

    Public Sub timerCall()
        Dim toSend As String
        If command <> "" Then
            toSend = command
            command = ""
            Call Globals.updateCellsAfterLookup.doMessage(toSend, Data1, Data2, Data3, Data4)
        End If
        If command2 <> "" Then
            toSend = command2
            command2 = ""
            Call Globals.updateCellsAfterLookup.doMessage(toSend, Data21, Data22, Data23, Data24)
        End If
    End Sub

    Public Sub showTaskBar()
        command = commandType.showTaskBar
        MessageWaiting = True
    End Sub

End Class
