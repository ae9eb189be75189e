''' <summary>
''' Shown when PostTransDonkey runs without a known switch. Each item begins with the switch it
''' runs; ret is 1 when the user picked one with OK.
''' </summary>
Public Class optionSelection
    Inherits System.Windows.Forms.Form
    ''' <summary>
    ''' Closing the window from its title bar also leaves 0, so only 1 means OK was pressed.
    ''' </summary>
    Public ret As Integer = 0
    Public ListBox1 As New System.Windows.Forms.ListBox With {.Dock = DockStyle.Fill}
    Public WithEvents Button1 As New System.Windows.Forms.Button With {.Text = "OK", .Dock = DockStyle.Right}
    Public WithEvents Button2 As New System.Windows.Forms.Button With {.Text = "Cancel", .Dock = DockStyle.Right}

    Public Sub New()
        Me.Text = "PostTrans"
        Me.ClientSize = New Size(560, 260)
        Me.StartPosition = FormStartPosition.CenterScreen
        Me.TopMost = True
        ' The switch is the text before the first space of each item.
        ListBox1.Items.AddRange(New Object() {
            "/install Install the add-in in Excel",
            "/upgrade Upgrade from the network setup package",
            "/uninstall Uninstall the add-in",
            "/ON Enable the add-in in Excel",
            "/OFF Disable the add-in in Excel",
            "/LOCAL Show the local install directory",
            "/NETWORK Show the network directory",
            "/upgradeFromCommonNetworkPath Upgrade from the common network path",
            "/upgradeToCommonNetworkPath Release this version to the common network path",
            "/createShortCuts Create the start menu shortcuts"})
        Dim buttons As New System.Windows.Forms.Panel With {.Dock = DockStyle.Bottom, .Height = 30}
        ' Both buttons dock Right. Button2 is added last, so it docks first and sits rightmost,
        ' and OK sits to its left.
        buttons.Controls.Add(Button1)
        buttons.Controls.Add(Button2)
        ' The fill list is added before the bottom panel, so the panel docks first and the list
        ' fills only the space above it.
        Me.Controls.Add(ListBox1)
        Me.Controls.Add(buttons)
        ' Enter presses OK and Escape presses Cancel.
        Me.AcceptButton = Button1
        Me.CancelButton = Button2
    End Sub

    Private Sub Button1_Click(sender As Object, e As EventArgs) Handles Button1.Click
        ' This is set whether or not an item is selected, so the choice must be read from ListBox1
        ' separately.
        ret = 1
        Me.Close()
    End Sub

    Private Sub Button2_Click(sender As Object, e As EventArgs) Handles Button2.Click
        ret = 0
        Me.Close()
    End Sub
End Class
