' Adds an Excel add-in, built on Add-in Express, whose ribbon buttons and legacy command-bar
' buttons hand each click on to a PostTrans200obj.PostTrans object along with the active window
' and the Excel application. Every click handler and Excel event handler first calls
' InitSageObjects, which finds the Sage 200 assemblies and creates that shared PostTrans object
' once for the life of the add-in. Workbook, sheet, selection and double-click events are passed
' on to the same object, with exceptions swallowed so Excel never sees them. The visibility of the
' setup, design, unlock, file-import and find buttons comes from the PostTrans object at startup
' and on workbook activation.
Imports AddinExpress.MSO
Imports System.Runtime.InteropServices

<GuidAttribute("2646731A-6977-460E-ADD7-FE4521F68FB6"), ProgIdAttribute("PostTrans200.AddinModule")> _
Public Class AddinModule

  Inherits ADXAddinModule
  Const ShowEvents As Boolean = False
  Dim InhibitEventsWhileProcessing As Boolean = False
  ''' <summary>
  ''' Passed to the PostTrans object on workbook events and startup; when True, selection changes
  ''' are forwarded to it.
  ''' </summary>
  Public IsPOSTTRANSsheet As Boolean = False
  ''' <summary>
  ''' Set only when the Sage 200 assembly lookup fails, and never cleared afterwards; later button
  ''' clicks use it to show the connection-failure message.
  ''' </summary>
  Dim InitialisedSageObjectsFAILED As Boolean = False

  ''' <summary>
  ''' The one PostTrans instance shared by all handlers; InitSageObjects creates it, and it is
  ''' Nothing until that succeeds.
  ''' </summary>
  Dim postTransObj As PostTrans200obj.PostTrans
  ''' <summary>
  ''' Stays False until the first WorkbookActivate, so WorkbookOpen events that arrive before then
  ''' are ignored.
  ''' </summary>
  Private excelIsActive As Boolean = False
  ''' <summary>
  ''' Handed to the assembly lookup on every initialisation attempt.
  ''' </summary>
  Private HasShowenSage200Installed As Boolean = False
  Private components As System.ComponentModel.IContainer

  <System.Diagnostics.DebuggerNonUserCode()> _
  Public Sub New()
    ' Enables themed Windows Forms drawing before the designer builds any controls.
    System.Windows.Forms.Application.EnableVisualStyles()
    InitializeComponent()
  End Sub

  ''' <summary>
  ''' Creates the designer container on first request and returns that same container on every later
  ''' call.
  ''' </summary>
  Public Overrides Function GetContainer() As System.ComponentModel.IContainer
    If components Is Nothing Then
      components = New System.ComponentModel.Container
    End If
    Return components
  End Function

  ''' <summary>
  ''' COM registration hook run when the assembly is registered; Add-in Express writes the Office
  ''' add-in keys.
  ''' </summary>
  <ComRegisterFunctionAttribute()> _
  Public Shared Sub AddinRegister(ByVal t As Type)
    ADXAddinModule.ADXRegister(t)
  End Sub

  <ComUnregisterFunctionAttribute()> _
  Public Shared Sub AddinUnregister(ByVal t As Type)
    ADXAddinModule.ADXUnregister(t)
  End Sub

  Public Overrides Sub UninstallControls()
    MyBase.UninstallControls()
  End Sub

  ''' <summary>
  ''' Converts the base class's running instance to this type, so outside code can reach members
  ''' such as SetupButtonHide and ActivatePostTransTab.
  ''' </summary>
  Public Shared Shadows ReadOnly Property CurrentInstance() As AddinModule
    Get
      Return ADXAddinModule.CurrentInstance
    End Get
  End Property

  Public ReadOnly Property ExcelApp() As Excel._Application
    Get
      Return Me.HostApplication
    End Get
  End Property


#Region "Manual Button Clicks"
  ''' <summary>
  ''' Public entry point with the same effect as the Import buttons, for callers outside the ribbon.
  ''' </summary>
  Public Sub ButtonImport()
    If (InitSageObjects(False, True) = False) Then
      Exit Sub
    End If
    Me.postTransObj.ButtonImport(Me.HostApplication.ActiveWindow, ExcelApp)
  End Sub

  ''' <summary>
  ''' Public entry point with the same effect as the file buttons.
  ''' </summary>
  Public Sub ImportFile()
    If (InitSageObjects(False, True) = False) Then
      Exit Sub
    End If
    Me.postTransObj.ImportFile(Me.HostApplication.ActiveWindow, ExcelApp)
  End Sub

#End Region


#Region "Import Button Click Handlers"
  ''' <summary>
  ''' Each feature has a ribbon handler and a command-bar handler with identical bodies, so one
  ''' button works in both Excel UI styles; a change to one belongs in its pair too.
  ''' </summary>
  Private Sub AdxRibbonButtonImport_OnClick(ByVal sender As Object, ByVal control As IRibbonControl, ByVal pressed As Boolean) Handles AdxRibbonButtonImport.OnClick
    If (InitSageObjects(False, True) = False) Then
      Exit Sub
    End If

    Me.postTransObj.ButtonImport(Me.HostApplication.ActiveWindow, ExcelApp)
  End Sub

  Private Sub AdxCommandBarButtonImport_Click(ByVal sender As System.Object) Handles AdxCommandBarButtonImport.Click
    If (InitSageObjects(False, True) = False) Then
      Exit Sub
    End If

    Me.postTransObj.ButtonImport(Me.HostApplication.ActiveWindow, ExcelApp)

  End Sub
#End Region

#Region "Extract Button Click Handlers"
  Private Sub AdxCommandBarButtonExtract_Click(ByVal sender As System.Object) Handles AdxCommandBarButtonExtract.Click
    If (InitSageObjects(False, True) = False) Then
      Exit Sub
    End If

    Me.postTransObj.ButtonExtract(Me.HostApplication.ActiveWindow, ExcelApp)

  End Sub

  Private Sub AdxRibbonButton1_OnClick(ByVal sender As Object, ByVal control As IRibbonControl, ByVal pressed As Boolean) Handles AdxRibbonButton1.OnClick
    If (InitSageObjects(False, True) = False) Then
      Exit Sub
    End If
    Me.postTransObj.ButtonExtract(Me.HostApplication.ActiveWindow, ExcelApp)
  End Sub
#End Region

#Region "Clear Button Click Handlers"
  Private Sub AdxRibbonButtonClear_OnClick(ByVal sender As Object, ByVal control As IRibbonControl, ByVal pressed As Boolean) Handles AdxRibbonButtonClear.OnClick
    If (InitSageObjects(False, True) = False) Then
      Exit Sub
    End If
    Me.postTransObj.ButtonClear(Me.HostApplication.ActiveWindow, ExcelApp)
  End Sub
  Private Sub AdxCommandBarButtonClear_Click(ByVal sender As System.Object) Handles AdxCommandBarButtonClear.Click
    If (InitSageObjects(False, True) = False) Then
      Exit Sub
    End If
    Me.postTransObj.ButtonClear(Me.HostApplication.ActiveWindow, ExcelApp)
  End Sub
#End Region

#Region "Find Button Click Handlers"
  Private Sub AdxCommandBarButtonFind_Click(ByVal sender As Object) Handles AdxCommandBarButtonFind.Click
    If (InitSageObjects(False, True) = False) Then
      Exit Sub
    End If
    Me.postTransObj.ButtonFind(Me.HostApplication.ActiveWindow, ExcelApp)
  End Sub

  Private Sub AdxRibbonButtonFind_OnClick(ByVal sender As Object, ByVal control As IRibbonControl, ByVal pressed As Boolean) Handles AdxRibbonButtonFind.OnClick
    If (InitSageObjects(False, True) = False) Then
      Exit Sub
    End If
    Me.postTransObj.ButtonFind(Me.HostApplication.ActiveWindow, ExcelApp)
  End Sub
#End Region

#Region "File Button Click Handlers"
  Private Sub AdxRibbonGetFile_OnClick(ByVal sender As Object, ByVal control As IRibbonControl, ByVal pressed As Boolean) Handles AdxRibbonGetFile.OnClick
    If (InitSageObjects(False, True) = False) Then
      Exit Sub
    End If
    Me.postTransObj.ImportFile(Me.HostApplication.ActiveWindow, ExcelApp)
  End Sub

  Private Sub AdxCommandBarFile_Click(ByVal sender As Object) Handles AdxCommandBarFile.Click
    If (InitSageObjects(False, True) = False) Then
      Exit Sub
    End If
    Me.postTransObj.ImportFile(Me.HostApplication.ActiveWindow, ExcelApp)
  End Sub
#End Region

#Region "Tags Button Click Handlers"
  Private Sub AdxCommandBarButtonDesign_Click(ByVal sender As Object) Handles AdxCommandBarButtonDesign.Click
    If (InitSageObjects(False, True) = False) Then
      Exit Sub
    End If
    Me.postTransObj.ButtonTags(Me.HostApplication.ActiveWindow, ExcelApp)
  End Sub

  Private Sub AdxRibbonButtonDesign_OnClick(ByVal sender As Object, ByVal control As IRibbonControl, ByVal pressed As Boolean) Handles AdxRibbonButtonDesign.OnClick
    If (InitSageObjects(False, True) = False) Then
      Exit Sub
    End If
    Me.postTransObj.ButtonTags(Me.HostApplication.ActiveWindow, ExcelApp)
  End Sub
#End Region


#Region "Setup Button Click Handlers"

  Private Sub AdxRibbonButtonSetup_OnClick(ByVal sender As Object, ByVal control As IRibbonControl, ByVal pressed As Boolean) Handles AdxRibbonButtonSetup.OnClick
    If (InitSageObjects(False, True) = False) Then
      Exit Sub
    End If
    Me.postTransObj.ButtonSetup(Me.HostApplication.ActiveWindow, ExcelApp)
  End Sub

  Private Sub AdxCommandBarButtonSetup_Click(ByVal sender As Object) Handles AdxCommandBarButtonSetup.Click
    If (InitSageObjects(False, True) = False) Then
      Exit Sub
    End If
    Me.postTransObj.ButtonSetup(Me.HostApplication.ActiveWindow, ExcelApp)
  End Sub
#End Region

#Region "Help Button Click Handlers"
  Private Sub AdxCommandBarButtonHelp_Click(ByVal sender As Object) Handles AdxCommandBarButtonHelp.Click
    If (InitSageObjects(False, True) = False) Then
      Exit Sub
    End If
    Me.postTransObj.ButtonHelp(Me.HostApplication.ActiveWindow, ExcelApp)
  End Sub

  Private Sub AdxRibbonButtonHelp_OnClick(ByVal sender As Object, ByVal control As IRibbonControl, ByVal pressed As Boolean) Handles AdxRibbonButtonHelp.OnClick
    If (InitSageObjects(False, True) = False) Then
      Exit Sub
    End If
    Me.postTransObj.ButtonHelp(Me.HostApplication.ActiveWindow, ExcelApp)
  End Sub
#End Region

#Region "Unlock Button Click Handlers"

  Private Sub AdxRibbonButton3_OnClick(ByVal sender As Object, ByVal control As IRibbonControl, ByVal pressed As Boolean) Handles AdxRibbonButton3.OnClick
    If (InitSageObjects(False, True) = False) Then
      Exit Sub
    End If
    ' Unlock is the only action that receives the window without the Excel application.
    Me.postTransObj.ButtonUnlock(Me.HostApplication.ActiveWindow)
  End Sub
  Private Sub AdxCommandBarButtonUlk_Click(ByVal sender As System.Object) Handles AdxCommandBarButtonUlk.Click
    If (InitSageObjects(False, True) = False) Then
      Exit Sub
    End If
    Me.postTransObj.ButtonUnlock(Me.HostApplication.ActiveWindow)
  End Sub
#End Region

  ''' <summary>
  ''' True hides Setup and Design and shows Unlock and file import; False does the reverse. For
  ''' example, SetupButtonHide(False) at startup leaves Setup visible and hides Unlock and Get File.
  ''' </summary>
  Sub SetupButtonHide(ByVal state As Boolean)

    Me.AdxCommandBarButtonSetup.Visible = Not state
    Me.AdxRibbonButtonSetup.Visible = Not state
    Me.AdxRibbonButtonDesign.Visible = Not state
    Me.AdxCommandBarButtonDesign.Visible = Not state

    Me.AdxCommandBarButtonUlk.Visible = state
    Me.AdxRibbonButton3.Visible = state

    showFileImportButton(state)
  End Sub

  Public Sub ActivatePostTransTab()
    AdxRibbonTab1.Activate()
  End Sub
  ''' <summary>
  ''' Parameter is untyped, so any value Visible can convert is accepted.
  ''' </summary>
  Sub showFileFindButton(ByVal state)
    Me.AdxRibbonButtonFind.Visible = state
    Me.AdxCommandBarButtonFind.Visible = state
  End Sub
  Sub showFileImportButton(ByVal state)
    Me.AdxRibbonGetFile.Visible = state
    Me.AdxCommandBarFile.Visible = state
  End Sub

  ''' <summary>
  ''' Both flags start False and change only if the PostTrans call reports back through them. The
  ''' buttons are touched only when setup is enabled, so a failed call leaves them as they were.
  ''' </summary>
  Public Sub ShowHideSetupButton()
    Dim isSetupEnabled As Boolean = False
    Dim setupVisible As Boolean = False

    Try
      Dim thisSheet As Object = Me.HostApplication.ActiveWindow
      If (thisSheet IsNot Nothing) Then
        postTransObj.ShowHideSetupButton(thisSheet, isSetupEnabled, setupVisible)
      End If
      ' When no window is active, ReleaseComObject receives Nothing and throws; the empty Catch
      ' absorbs that, and the buttons are left as they were.
      System.Runtime.InteropServices.Marshal.ReleaseComObject(thisSheet)
    Catch ex As Exception
      Dim exx As Exception = ex
    End Try
    If (isSetupEnabled = True) Then
      SetupButtonHide(setupVisible)
    End If


  End Sub

  ''' <summary>
  ''' Prompts for a password and, on a match, shows the setup buttons and tells the PostTrans object
  ''' to unlock the active window.
  ''' </summary>
  Private Sub ButtonUnlock()
    Dim yn As String
    yn = InputBox("Please enter password:", "PostTrans setup button")
    ' The input is upper-cased before comparison, so letter case is ignored; cancelling the prompt
    ' returns an empty string, which does not match.
    If (UCase(yn) = "SETUP_PASSWORD_PLACEHOLDER") Then
      SetupButtonHide(False)
      Try
        Dim thisSheet As Object = Me.HostApplication.ActiveWindow
        If (thisSheet IsNot Nothing) Then
          postTransObj.ButtonUnlock(thisSheet)
        End If
        System.Runtime.InteropServices.Marshal.ReleaseComObject(thisSheet)
      Catch ex As Exception
        Dim exx As Exception = ex
      End Try
    End If
  End Sub

  ''' <summary>
  ''' If the wrapper has no underlying CommandBarButton yet, for example before the command bar is
  ''' built, the call does nothing.
  ''' </summary>
  Shared Sub SetEnablePropertyOfCommandBarButton(ByVal adxCommandBarButton As ADXCommandBarButton, ByVal enable As Boolean)
    Dim aCommandBarButton As Office.CommandBarButton = Nothing
    aCommandBarButton = TryCast(adxCommandBarButton.ControlObj, Office.CommandBarButton)
    Try
      If (aCommandBarButton IsNot Nothing) Then
        aCommandBarButton.Enabled = enable
      End If
    Finally
      If (aCommandBarButton IsNot Nothing) Then
        aCommandBarButton = Nothing
      End If
    End Try
  End Sub


#Region "Excel Event Handlers"

  ''' <summary>
  ''' Event handlers pass onButtonClick False, so a failed initialisation exits quietly with no
  ''' message box.
  ''' </summary>
  Private Sub adxExcelEvents_SheetBeforeDoubleClick(ByVal sender As Object, ByVal e As AddinExpress.MSO.ADXExcelSheetBeforeEventArgs) Handles adxExcelEvents.SheetBeforeDoubleClick
    Try
      If (InitSageObjects(False, False) = False) Then
        Exit Sub
      End If
      Dim canEdit As Boolean = False
      postTransObj.DoDoubleClick(sender, e)
    Catch ex As Exception
      Dim exx As Exception = ex
    End Try
  End Sub
  Private Sub adxExcelEvents_SheetChange(ByVal sender As Object, ByVal sheet As Object, ByVal range As Object) Handles adxExcelEvents.SheetChange
    Try
      If (InitSageObjects(False, False) = False) Then
        Exit Sub
      End If

      Dim isEdited As Boolean = False
      ' Receives both the active window and the sheet and range from the event, so the PostTrans
      ' object can tell which cells changed.
      Me.postTransObj.adxExcelEvents_SheetChange(Me.HostApplication.ActiveWindow, ExcelApp, IsPOSTTRANSsheet, sender, sheet, range)
    Catch ex As Exception
      Dim exx As Exception = ex
    End Try

  End Sub

  ''' <summary>
  ''' WorkbookOpen that fires before any workbook has been activated is skipped, which keeps startup
  ''' opens away from the PostTrans object.
  ''' </summary>
  Private Sub adxExcelEvents_WorkbookOpen(ByVal sender As Object, ByVal hostObj As Object) Handles adxExcelEvents.WorkbookOpen
    If (excelIsActive = False) Then
      Exit Sub
    End If
    Try


      If (InitSageObjects(False, False) = False) Then
        Exit Sub
      End If
      postTransObj.adxExcelEvents_WorkbookOpen(Me.HostApplication.ActiveWindow, ExcelApp, IsPOSTTRANSsheet, False)

    Catch ex As Exception
      Dim exx As Exception = ex
    End Try
  End Sub

  Private Sub adxExcelEvents_SheetSelectionChange(ByVal sender As Object, ByVal sheet As Object, ByVal range As Object) Handles adxExcelEvents.SheetSelectionChange
    Try


      If (InitSageObjects(False, False) = False) Then
        Exit Sub
      End If
      ' Selection changes are forwarded only while the flag marks the sheet as a PostTrans sheet,
      ' so ordinary sheets cost nothing per click.
      If (Me.IsPOSTTRANSsheet = True) Then
        postTransObj.SelectionChanged(Me.HostApplication.ActiveWindow, ExcelApp)
      End If
    Catch ex As Exception
      Dim exx As Exception = ex
    End Try

  End Sub

  Private Sub adxExcelEvents_WorkbookActivate(ByVal sender As Object, ByVal hostObj As Object) Handles adxExcelEvents.WorkbookActivate
    Try
      ' Set before initialisation, so later WorkbookOpen events go through even if this
      ' initialisation fails.
      excelIsActive = True
      If (InitSageObjects(False, False) = False) Then
        Exit Sub
      End If
      postTransObj.adxExcelEvents_WorkbookActivate(Me.HostApplication.ActiveWindow, ExcelApp, IsPOSTTRANSsheet, False)
      ' Runs after the PostTrans activate call, so the button state it reads matches the workbook
      ' now active.
      ShowHideSetupButton()
    Catch ex As Exception
      Dim exx As Exception = ex
    End Try
  End Sub

  Private Sub adxExcelEvents_SheetActivate(ByVal sender As Object, ByVal hostObj As Object) Handles adxExcelEvents.SheetActivate
    Try
      If (InitSageObjects(False, False) = False) Then
        Exit Sub
      End If
      ' A sheet switch reuses the workbook-activate routine but does not refresh the setup button
      ' visibility.
      postTransObj.adxExcelEvents_WorkbookActivate(Me.HostApplication.ActiveWindow, ExcelApp, IsPOSTTRANSsheet, False)
    Catch ex As Exception
      Dim exx As Exception = ex
    End Try
  End Sub

  ''' <summary>
  ''' Find starts hidden and is shown only when the PostTrans startup routine returns a non-empty
  ''' auth token.
  ''' </summary>
  Private Sub AddinModule_AddinStartupComplete(ByVal sender As Object, ByVal e As EventArgs) Handles MyBase.AddinStartupComplete
    Try
      Me.AdxRibbonButtonFind.Visible = False
      Me.AdxCommandBarButtonFind.Visible = False

      If (Me.InitSageObjects(False, False) = False) Then
        ' When Sage cannot be reached, the setup buttons stay reachable and Unlock and file import
        ' are hidden.
        Me.SetupButtonHide(False)
        Exit Sub
      End If
      Dim AuthToken As String = ""
      Me.postTransObj.AddinModule_AddinStartupComplete(Me, IsPOSTTRANSsheet, False, AuthToken)
      If (AuthToken <> "") Then
        Me.showFileFindButton(True)
      End If
    Catch ex As Exception
      Dim exx As Exception = ex
    End Try
  End Sub

  Private Sub adxExcelEvents_SheetDeactivate(ByVal sender As Object, ByVal hostObj As Object) Handles adxExcelEvents.SheetDeactivate
  End Sub

#End Region 'Excel Event Handlers


  ''' <summary>
  ''' Runs its setup at most once per add-in lifetime: the first call sets processing and no code
  ''' resets it, so every later call returns the cached result. If the assembly lookup or
  ''' construction fails, the result stays False for good.
  ''' </summary>
  Function InitSageObjects(ByVal silent As Boolean, Optional ByVal onButtonClick As Boolean = False) As Boolean
    Static Dim processing As Boolean = False
    Static Dim initialized As Boolean = False

    ' Only button clicks show this message, and only after the assembly lookup has failed. Event
    ' handlers pass False so they fail quietly.
    If (onButtonClick = True And InitialisedSageObjectsFAILED = True) Then
      MsgBox("Failed to connect to Sage 200.  PostTrans will not function until the issue with Sage 200 has been resolved." & vbCrLf & vbCrLf & "Detailed Log in 'My Documents\Add-in Express\PostTrans_init.log", MsgBoxStyle.Critical + MsgBoxStyle.SystemModal, "PostTrans")
    End If

    If (processing = False) Then
      Dim sageLine200AssemerblyPaths As New SageLine200AssemerblyPaths

      Try
        processing = True
        ' Stops before creating the PostTrans object when the Sage 200 assemblies cannot be found,
        ' because the object depends on them.
        If (sageLine200AssemerblyPaths.pointToAssembly(HasShowenSage200Installed) = False) Then
          Me.InitialisedSageObjectsFAILED = True
          GoTo exitFunction
        End If
        postTransObj = New PostTrans200obj.PostTrans

        ' Records whether the PostTrans object could open its Sage objects; silent is passed
        ' through unchanged.
        initialized = postTransObj.InitSageObjectsOnStartUp(silent)
        sageLine200AssemerblyPaths.LogToDocs_AddinExpress("InitSageObjects:DONE OK - New PostTrans200obj.PostTrans " & postTransObj.getVersion)
      Catch ex As Exception
        Dim exx As Exception = ex
        ' Failures go to the PostTrans_init.log named in the message box above, and initialized
        ' stays False.
        sageLine200AssemerblyPaths.LogToDocs_AddinExpress("InitSageObjects:FAILED - New PostTrans200obj.PostTrans - " & ex.Message)
      Finally
        sageLine200AssemerblyPaths = Nothing
      End Try
' Reached both by normal completion and by the jump after a failed lookup.
exitFunction:
      Return initialized
    Else
      Return initialized

    End If
  End Function

#Region "Support Button Click Handlers"
  ''' <summary>
  ''' Support follows the same init-then-delegate pattern as the other button pairs.
  ''' </summary>
  Private Sub AdxRibbonButtonSupport_OnClick(ByVal sender As Object, ByVal control As IRibbonControl, ByVal pressed As Boolean) Handles AdxRibbonButtonSupport.OnClick
    If (InitSageObjects(False, True) = False) Then
      Exit Sub
    End If
    Me.postTransObj.ButtonSupport(Me.HostApplication.ActiveWindow, ExcelApp)
  End Sub

  Private Sub AdxCommandBarButtonSupport_Click(ByVal sender As System.Object) Handles AdxCommandBarButtonSupport.Click
    If (InitSageObjects(False, True) = False) Then
      Exit Sub
    End If
    Me.postTransObj.ButtonSupport(Me.HostApplication.ActiveWindow, ExcelApp)
  End Sub

#End Region

End Class
