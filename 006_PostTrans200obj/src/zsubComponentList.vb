''' <summary>
''' Keeps a first-in, first-out queue of string codes plus a list of codes already handled, so each
''' code is queued at most once. Callers add codes, loop while weHaveStuffToDo is true, and take the
''' oldest code, which moves to the done list as it is taken.
''' </summary>
Public Class zsubComponentList
    Dim ToDoList As System.Collections.ArrayList
    Dim doneList As System.Collections.ArrayList

    Sub New()
        ToDoList = New System.Collections.ArrayList
        doneList = New System.Collections.ArrayList
    End Sub

    Public Sub addToDo(ByVal code As String)
        If Me.doneList.Contains(code) Then
            Exit Sub
        End If
        If Me.ToDoList.Contains(code) Then
            Exit Sub
        End If
        Me.ToDoList.Add(code)
    End Sub

    Public Sub addHaveProcessed(ByVal code As String)
        If Not Me.doneList.Contains(code) Then
            doneList.Add(code)
        End If
        ' Marking a code done also drops it from the pending list.
        If ToDoList.Contains(code) Then
            Me.ToDoList.Remove(code)
        End If
    End Sub

    Public Function GetNextItemToProcess() As String
        ' Stays empty when nothing is pending.
        Dim getit As String = ""
        If Me.weHaveStuffToDo Then
            getit = CStr(Me.ToDoList.Item(0))
            Me.ToDoList.Remove(getit)
            If Not Me.doneList.Contains(getit) Then
                Me.doneList.Add(getit)
            End If
        End If
        Return getit
    End Function

    Public Function weHaveStuffToDo() As Boolean
        If Me.ToDoList.Count > 0 Then
            Return True
        End If
        Return False
    End Function

End Class
