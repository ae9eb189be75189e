' Stand-in for Add-in Express (no Office here): the add-in module base class, its ribbon and command-bar controls and Excel events.
Imports System.ComponentModel
Imports Microsoft.Win32

Namespace AddinExpress.MSO

    Public Enum ADXOfficeHostApp
        ohaNone = 0
        ohaExcel = 1
        ohaWord = 2
        ohaOutlook = 4
    End Enum
    Public Enum ADXMsoButtonStyle
        adxMsoButtonAutomatic = 0
        adxMsoButtonIcon = 1
        adxMsoButtonCaption = 2
        adxMsoButtonIconAndCaption = 3
        adxMsoButtonIconAndWrapCaption = 7
    End Enum
    <Flags>
    Public Enum ADXRibbons
        msrNone = 0
        msrExcelWorkbook = 2
    End Enum
    Public Enum ADXRibbonXControlSize
        Regular = 0
        Large = 1
    End Enum

    Public Interface IRibbonControl
        ReadOnly Property Id As String
        ReadOnly Property Tag As String
        ReadOnly Property Context As Object
    End Interface

    ''' <summary>
    ''' The module Excel loads. The host (see examples/ExcelHost) hands it the Excel application with
    ''' ConnectToHost, which wires its components and raises the start-up events, and presses its
    ''' buttons with ClickControl.
    ''' </summary>
    Public Class ADXAddinModule
        Inherits Component
        Private Shared current As ADXAddinModule
        Private ownContainer As IContainer
        Private host As Object
        Public AddinName As String = ""
        Public SupportedApps As ADXOfficeHostApp = ADXOfficeHostApp.ohaExcel

        Public Event AddinInitialize As EventHandler
        Public Event AddinStartupComplete As EventHandler
        Public Event AddinBeginShutdown As EventHandler
        Public Event AddinFinalize As EventHandler

        Public Shared ReadOnly Property CurrentInstance As ADXAddinModule
            Get
                Return current
            End Get
        End Property
        Public ReadOnly Property HostApplication As Object
            Get
                Return host
            End Get
        End Property
        Public ReadOnly Property HostType As ADXOfficeHostApp
            Get
                ' Any non-null host is reported as Excel in this stub, whatever object was passed
                ' to ConnectToHost. Add-in Express instead reports the Office application actually
                ' hosting the add-in, such as Word or Outlook.
                Return If(host Is Nothing, ADXOfficeHostApp.ohaNone, ADXOfficeHostApp.ohaExcel)
            End Get
        End Property
        Public Overridable Function GetContainer() As IContainer
            If ownContainer Is Nothing Then ownContainer = New Container
            Return ownContainer
        End Function
        ''' <summary>
        ''' The body is empty in this stub, so nothing is removed. Add-in Express uses this call to
        ''' uninstall the add-in's command bars and controls from the host.
        ''' </summary>
        Public Overridable Sub UninstallControls()
        End Sub

        ''' <summary>Registers the module's ProgId with Excel for this user (Excel's add-in list, load at start-up).</summary>
        Public Shared Sub ADXRegister(ByVal t As Type)
            ' This stub writes only the per-user Excel add-in key and performs no COM class
            ' registration. Add-in Express also registers the module as a COM server.
            Using key As RegistryKey = Registry.CurrentUser.CreateSubKey("Software\Microsoft\Office\Excel\Addins\" & ProgIdOf(t))
                key.SetValue("FriendlyName", t.Assembly.GetName().Name)
                key.SetValue("LoadBehavior", 3)
                key.SetValue("CodeBase", t.Assembly.Location)
                key.SetValue("Class", t.FullName)
            End Using
        End Sub
        Public Shared Sub ADXUnregister(ByVal t As Type)
            Registry.CurrentUser.DeleteSubKeyTree("Software\Microsoft\Office\Excel\Addins\" & ProgIdOf(t), False)
        End Sub
        Private Shared Function ProgIdOf(ByVal t As Type) As String
            Dim a As Object() = t.GetCustomAttributes(GetType(Runtime.InteropServices.ProgIdAttribute), False)
            Return If(a.Length > 0, CType(a(0), Runtime.InteropServices.ProgIdAttribute).Value, t.FullName)
        End Function

        ' ---- what the host does ----
        ''' <summary>As Excel connecting the add-in: the module gets its host, its Excel event components are wired, then AddinInitialize and AddinStartupComplete are raised.</summary>
        Public Sub ConnectToHost(ByVal hostApplication As Object)
            host = hostApplication
            current = Me
            For Each c As IComponent In GetContainer().Components
                If TypeOf c Is ADXExcelAppEvents Then CType(c, ADXExcelAppEvents).Connect(TryCast(hostApplication, Global.Excel._Application))
            Next
            RaiseEvent AddinInitialize(Me, EventArgs.Empty)
            RaiseEvent AddinStartupComplete(Me, EventArgs.Empty)
        End Sub
        ''' <summary>As Excel closing: AddinBeginShutdown and AddinFinalize, then the events are unwired.</summary>
        Public Sub DisconnectFromHost()
            RaiseEvent AddinBeginShutdown(Me, EventArgs.Empty)
            RaiseEvent AddinFinalize(Me, EventArgs.Empty)
            For Each c As IComponent In GetContainer().Components
                If TypeOf c Is ADXExcelAppEvents Then CType(c, ADXExcelAppEvents).Connect(Nothing)
            Next
            host = Nothing
        End Sub
        ''' <summary>Presses the visible ribbon button with this caption (else the visible command-bar button); False when none is shown.</summary>
        Public Function ClickControl(ByVal caption As String) As Boolean
            For Each c As IComponent In GetContainer().Components
                Dim b As ADXRibbonButton = TryCast(c, ADXRibbonButton)
                If b IsNot Nothing AndAlso b.Visible AndAlso b.Enabled AndAlso String.Equals(b.Caption, caption, StringComparison.OrdinalIgnoreCase) Then b.PerformClick() : Return True
            Next
            For Each c As IComponent In GetContainer().Components
                Dim b As ADXCommandBarButton = TryCast(c, ADXCommandBarButton)
                If b IsNot Nothing AndAlso b.Visible AndAlso b.Enabled AndAlso String.Equals(b.Caption, caption, StringComparison.OrdinalIgnoreCase) Then b.PerformClick() : Return True
            Next
            Return False
        End Function
    End Class

    ''' <summary>Child controls of a bar, tab or group, in order.</summary>
    Public Class ADXControlList
        Inherits List(Of Component)
    End Class

    Public Class ADXCommandBar
        Inherits Component
        Public CommandBarName As String = ""
        Public CommandBarTag As String = ""
        Public Caption As String = ""
        Public Visible As Boolean = True
        Public SupportedApps As ADXOfficeHostApp = ADXOfficeHostApp.ohaExcel
        Public UpdateCounter As Integer
        Public ReadOnly Controls As New ADXControlList
        Public Sub New(ByVal container As IContainer)
            container.Add(Me)
        End Sub
    End Class

    Public Class ADXCommandBarButton
        Inherits Component
        Public Caption As String = ""
        Public ControlTag As String = ""
        Public Image As Integer = -1
        Public ImageList As System.Windows.Forms.ImageList
        Public ImageTransparentColor As System.Drawing.Color
        Public Style As ADXMsoButtonStyle
        Public UpdateCounter As Integer
        Public Visible As Boolean = True
        Public Enabled As Boolean = True
        Public Event Click(ByVal sender As Object)
        Public Sub New(ByVal container As IContainer)
            container.Add(Me)
        End Sub
        ''' <summary>The Office control behind the button.</summary>
        Public ReadOnly Property ControlObj As Object
            Get
                ' Each read gives a new wrapper that passes Enabled and Caption straight through
                ' to this component. Add-in Express gives the Office command-bar control itself,
                ' with its full set of members.
                Return New Global.Microsoft.Office.Core.CommandBarButton(Me)
            End Get
        End Property
        Public Sub PerformClick()
            RaiseEvent Click(Me)
        End Sub
    End Class

    Public Class ADXRibbonTab
        Inherits Component
        Public Caption As String = ""
        Public Id As String = ""
        Public Visible As Boolean = True
        Public Ribbons As ADXRibbons
        Public ReadOnly Controls As New ADXControlList
        ''' <summary>True once Activate made it the tab shown.</summary>
        Public IsActive As Boolean = False
        Public Sub New(ByVal container As IContainer)
            container.Add(Me)
        End Sub
        ''' <summary>
        ''' This stub only sets IsActive and shows nothing. In Add-in Express, Activate switches the
        ''' Office ribbon to this tab.
        ''' </summary>
        Public Sub Activate()
            IsActive = True
        End Sub
    End Class

    Public Class ADXRibbonGroup
        Inherits Component
        Public Caption As String = ""
        Public Id As String = ""
        Public Visible As Boolean = True
        Public ImageTransparentColor As System.Drawing.Color
        Public Ribbons As ADXRibbons
        Public ReadOnly Controls As New ADXControlList
        Public Sub New(ByVal container As IContainer)
            container.Add(Me)
        End Sub
    End Class

    Public Class ADXRibbonButton
        Inherits Component
        Implements IRibbonControl
        Public Caption As String = ""
        Public IdValue As String = ""
        Public Image As Integer = -1
        Public ImageList As System.Windows.Forms.ImageList
        Public ImageTransparentColor As System.Drawing.Color
        Public Ribbons As ADXRibbons
        Public Size As ADXRibbonXControlSize
        Public Visible As Boolean = True
        Public Enabled As Boolean = True
        Public Event OnClick(ByVal sender As Object, ByVal control As IRibbonControl, ByVal pressed As Boolean)
        Public Sub New(ByVal container As IContainer)
            container.Add(Me)
        End Sub
        Public Property Id As String Implements IRibbonControl.Id
            Get
                Return IdValue
            End Get
            Set(ByVal value As String)
                IdValue = value
            End Set
        End Property
        Public ReadOnly Property Tag As String Implements IRibbonControl.Tag
            Get
                ' This stub always returns an empty string. Office's IRibbonControl.Tag gives the
                ' tag set on the control.
                Return ""
            End Get
        End Property
        Public ReadOnly Property Context As Object Implements IRibbonControl.Context
            Get
                ' This stub always returns Nothing. Office passes the window or other host context
                ' in which the control was clicked.
                Return Nothing
            End Get
        End Property
        Public Sub PerformClick()
            ' The pressed argument is always False here, even for a button used as a toggle.
            ' Office passes the button's actual pressed state.
            RaiseEvent OnClick(Me, Me, False)
        End Sub
    End Class

    Public Class ADXExcelSheetBeforeEventArgs
        Inherits EventArgs
        Public ReadOnly Sheet As Object
        Public ReadOnly Range As Object
        Public Cancel As Boolean
        Public Sub New(ByVal sheet As Object, ByVal range As Object, ByVal cancel As Boolean)
            Me.Sheet = sheet
            Me.Range = range
            Me.Cancel = cancel
        End Sub
    End Class

    ''' <summary>Passes the Excel application's events on to the module's handlers.</summary>
    Public Class ADXExcelAppEvents
        Inherits Component
        Private WithEvents app As Global.Excel._Application
        Public Event SheetBeforeDoubleClick(ByVal sender As Object, ByVal e As ADXExcelSheetBeforeEventArgs)
        Public Event SheetChange(ByVal sender As Object, ByVal sheet As Object, ByVal range As Object)
        Public Event SheetSelectionChange(ByVal sender As Object, ByVal sheet As Object, ByVal range As Object)
        Public Event WorkbookOpen(ByVal sender As Object, ByVal hostObj As Object)
        Public Event WorkbookActivate(ByVal sender As Object, ByVal hostObj As Object)
        Public Event SheetActivate(ByVal sender As Object, ByVal hostObj As Object)
        Public Event SheetDeactivate(ByVal sender As Object, ByVal hostObj As Object)
        Public Sub New(ByVal container As IContainer)
            container.Add(Me)
        End Sub
        Friend Sub Connect(ByVal application As Global.Excel._Application)
            app = application
        End Sub
        Private Sub OnDoubleClick(ByVal sh As Object, ByVal target As Global.Excel.Range, ByRef cancel As Boolean) Handles app.SheetBeforeDoubleClick
            Dim e As New ADXExcelSheetBeforeEventArgs(sh, target, cancel)
            RaiseEvent SheetBeforeDoubleClick(Me, e)
            cancel = e.Cancel
        End Sub
        Private Sub OnChange(ByVal sh As Object, ByVal target As Global.Excel.Range) Handles app.SheetChange
            RaiseEvent SheetChange(Me, sh, target)
        End Sub
        Private Sub OnSelectionChange(ByVal sh As Object, ByVal target As Global.Excel.Range) Handles app.SheetSelectionChange
            RaiseEvent SheetSelectionChange(Me, sh, target)
        End Sub
        Private Sub OnWorkbookOpen(ByVal wb As Global.Excel.Workbook) Handles app.WorkbookOpen
            RaiseEvent WorkbookOpen(Me, wb)
        End Sub
        Private Sub OnWorkbookActivate(ByVal wb As Global.Excel.Workbook) Handles app.WorkbookActivate
            RaiseEvent WorkbookActivate(Me, wb)
        End Sub
        Private Sub OnSheetActivate(ByVal sh As Object) Handles app.SheetActivate
            RaiseEvent SheetActivate(Me, sh)
        End Sub
        Private Sub OnSheetDeactivate(ByVal sh As Object) Handles app.SheetDeactivate
            RaiseEvent SheetDeactivate(Me, sh)
        End Sub
    End Class

End Namespace

Namespace AddinExpress.XL
    Public Class ADXBeforeTaskPaneShowEventArgs
        Inherits EventArgs
    End Class

    ''' <summary>A form Excel would dock beside the sheet; here it is a plain form.</summary>
    Public Class ADXExcelTaskPane
        Inherits System.Windows.Forms.Form
        Public Event ADXBeforeTaskPaneShow(ByVal sender As Object, ByVal e As ADXBeforeTaskPaneShowEventArgs)
        Protected Overrides Sub SetVisibleCore(ByVal value As Boolean)
            If value Then RaiseEvent ADXBeforeTaskPaneShow(Me, New ADXBeforeTaskPaneShowEventArgs)
            MyBase.SetVisibleCore(value)
        End Sub
    End Class
End Namespace

Namespace Global.Microsoft.Office.Core
    ''' <summary>The Office command-bar button behind an ADXCommandBarButton.</summary>
    Public Class CommandBarButton
        Private ReadOnly owner As AddinExpress.MSO.ADXCommandBarButton
        Friend Sub New(ByVal owner As AddinExpress.MSO.ADXCommandBarButton)
            Me.owner = owner
        End Sub
        Public Property Enabled As Boolean
            Get
                Return owner.Enabled
            End Get
            Set(ByVal value As Boolean)
                owner.Enabled = value
            End Set
        End Property
        Public Property Caption As String
            Get
                Return owner.Caption
            End Get
            Set(ByVal value As String)
                owner.Caption = value
            End Set
        End Property
    End Class
End Namespace
