Partial Class AddinModule
  Inherits AddinExpress.MSO.ADXAddinModule

  Friend WithEvents ImageList1 As System.Windows.Forms.ImageList

  <System.Diagnostics.DebuggerNonUserCode()> _
  Protected Overrides Sub Dispose(ByVal disposing As Boolean)
    Try
      If disposing AndAlso components IsNot Nothing Then
        components.Dispose()
      End If
    Finally
      MyBase.Dispose(disposing)
    End Try
  End Sub

  'NOTE: The following procedure is required by the Component Designer
  'It can be modified using the Component Designer.
  'Do not modify it using the code editor.
  <System.Diagnostics.DebuggerStepThrough()> _
    Private Sub InitializeComponent()
    Me.components = New System.ComponentModel.Container()
    Dim resources As System.ComponentModel.ComponentResourceManager = New System.ComponentModel.ComponentResourceManager(GetType(AddinModule))
    Me.ImageList1 = New System.Windows.Forms.ImageList(Me.components)
    Me.AdxCommandBar1 = New AddinExpress.MSO.ADXCommandBar(Me.components)
    Me.AdxCommandBarButtonImport = New AddinExpress.MSO.ADXCommandBarButton(Me.components)
    Me.AdxCommandBarButtonExtract = New AddinExpress.MSO.ADXCommandBarButton(Me.components)
    Me.AdxCommandBarButtonClear = New AddinExpress.MSO.ADXCommandBarButton(Me.components)
    Me.AdxCommandBarButtonFind = New AddinExpress.MSO.ADXCommandBarButton(Me.components)
    Me.AdxCommandBarFile = New AddinExpress.MSO.ADXCommandBarButton(Me.components)
    Me.AdxCommandBarButtonDesign = New AddinExpress.MSO.ADXCommandBarButton(Me.components)
    Me.AdxCommandBarButtonSetup = New AddinExpress.MSO.ADXCommandBarButton(Me.components)
    Me.AdxCommandBarButtonHelp = New AddinExpress.MSO.ADXCommandBarButton(Me.components)
    Me.AdxCommandBarButtonUlk = New AddinExpress.MSO.ADXCommandBarButton(Me.components)
    Me.AdxCommandBarButtonSupport = New AddinExpress.MSO.ADXCommandBarButton(Me.components)
    Me.AdxRibbonTab1 = New AddinExpress.MSO.ADXRibbonTab(Me.components)
    Me.AdxRibbonGroup1 = New AddinExpress.MSO.ADXRibbonGroup(Me.components)
    Me.AdxRibbonButtonImport = New AddinExpress.MSO.ADXRibbonButton(Me.components)
    Me.AdxRibbonButton1 = New AddinExpress.MSO.ADXRibbonButton(Me.components)
    Me.AdxRibbonButtonClear = New AddinExpress.MSO.ADXRibbonButton(Me.components)
    Me.AdxRibbonButtonFind = New AddinExpress.MSO.ADXRibbonButton(Me.components)
    Me.AdxRibbonGetFile = New AddinExpress.MSO.ADXRibbonButton(Me.components)
    Me.AdxRibbonGroup2 = New AddinExpress.MSO.ADXRibbonGroup(Me.components)
    Me.AdxRibbonButtonDesign = New AddinExpress.MSO.ADXRibbonButton(Me.components)
    Me.AdxRibbonButtonSetup = New AddinExpress.MSO.ADXRibbonButton(Me.components)
    Me.AdxRibbonButtonHelp = New AddinExpress.MSO.ADXRibbonButton(Me.components)
    Me.AdxRibbonButton3 = New AddinExpress.MSO.ADXRibbonButton(Me.components)
    Me.AdxRibbonButtonSupport = New AddinExpress.MSO.ADXRibbonButton(Me.components)
    Me.adxExcelEvents = New AddinExpress.MSO.ADXExcelAppEvents(Me.components)
    '
    'ImageList1
    '
    Me.ImageList1.ImageStream = CType(resources.GetObject("ImageList1.ImageStream"), System.Windows.Forms.ImageListStreamer)
    Me.ImageList1.TransparentColor = System.Drawing.Color.Transparent
    Me.ImageList1.Images.SetKeyName(0, "Import.gif")
    Me.ImageList1.Images.SetKeyName(1, "Extract.gif")
    Me.ImageList1.Images.SetKeyName(2, "SpreadSheet 1.ico")
    Me.ImageList1.Images.SetKeyName(3, "Find.ico")
    Me.ImageList1.Images.SetKeyName(4, "Spreadsheet 1 Edit.ico")
    Me.ImageList1.Images.SetKeyName(5, "Spreadsheet 1 Configuration.ico")
    Me.ImageList1.Images.SetKeyName(6, "Help File.ico")
    Me.ImageList1.Images.SetKeyName(7, "Symbol Unsecured.ico")
    Me.ImageList1.Images.SetKeyName(8, "Folder 1 Down.ico")
    Me.ImageList1.Images.SetKeyName(9, "Help 1.ico")
    Me.ImageList1.Images.SetKeyName(10, "Data Green.ico")
    '
    'AdxCommandBar1
    '
    Me.AdxCommandBar1.CommandBarName = "PostTrans 200"
    Me.AdxCommandBar1.CommandBarTag = "b3a0cabc-95ce-4d4f-beb3-9210cc0f3ad1"
    Me.AdxCommandBar1.Controls.Add(Me.AdxCommandBarButtonImport)
    Me.AdxCommandBar1.Controls.Add(Me.AdxCommandBarButtonExtract)
    Me.AdxCommandBar1.Controls.Add(Me.AdxCommandBarButtonClear)
    Me.AdxCommandBar1.Controls.Add(Me.AdxCommandBarButtonFind)
    Me.AdxCommandBar1.Controls.Add(Me.AdxCommandBarFile)
    Me.AdxCommandBar1.Controls.Add(Me.AdxCommandBarButtonDesign)
    Me.AdxCommandBar1.Controls.Add(Me.AdxCommandBarButtonSetup)
    Me.AdxCommandBar1.Controls.Add(Me.AdxCommandBarButtonHelp)
    Me.AdxCommandBar1.Controls.Add(Me.AdxCommandBarButtonUlk)
    Me.AdxCommandBar1.Controls.Add(Me.AdxCommandBarButtonSupport)
    Me.AdxCommandBar1.SupportedApps = AddinExpress.MSO.ADXOfficeHostApp.ohaExcel
    Me.AdxCommandBar1.UpdateCounter = 12
    '
    'AdxCommandBarButtonImport
    '
    Me.AdxCommandBarButtonImport.Caption = "Import"
    Me.AdxCommandBarButtonImport.ControlTag = "78ea9f11-70a9-4591-94f4-9823eb68878f"
    Me.AdxCommandBarButtonImport.Image = 0
    Me.AdxCommandBarButtonImport.ImageList = Me.ImageList1
    Me.AdxCommandBarButtonImport.ImageTransparentColor = System.Drawing.Color.Transparent
    Me.AdxCommandBarButtonImport.Style = AddinExpress.MSO.ADXMsoButtonStyle.adxMsoButtonIconAndWrapCaption
    Me.AdxCommandBarButtonImport.UpdateCounter = 7
    '
    'AdxCommandBarButtonExtract
    '
    Me.AdxCommandBarButtonExtract.Caption = "Extract"
    Me.AdxCommandBarButtonExtract.ControlTag = "9737c314-bbf3-45bc-bc3f-8659d3343f52"
    Me.AdxCommandBarButtonExtract.Image = 1
    Me.AdxCommandBarButtonExtract.ImageList = Me.ImageList1
    Me.AdxCommandBarButtonExtract.ImageTransparentColor = System.Drawing.Color.Transparent
    Me.AdxCommandBarButtonExtract.Style = AddinExpress.MSO.ADXMsoButtonStyle.adxMsoButtonIconAndWrapCaption
    Me.AdxCommandBarButtonExtract.UpdateCounter = 7
    '
    'AdxCommandBarButtonClear
    '
    Me.AdxCommandBarButtonClear.Caption = "Clear"
    Me.AdxCommandBarButtonClear.ControlTag = "4ad79955-544f-403b-8776-8e929e4c5a5e"
    Me.AdxCommandBarButtonClear.Image = 2
    Me.AdxCommandBarButtonClear.ImageList = Me.ImageList1
    Me.AdxCommandBarButtonClear.ImageTransparentColor = System.Drawing.Color.Transparent
    Me.AdxCommandBarButtonClear.Style = AddinExpress.MSO.ADXMsoButtonStyle.adxMsoButtonIconAndWrapCaption
    Me.AdxCommandBarButtonClear.UpdateCounter = 8
    '
    'AdxCommandBarButtonFind
    '
    Me.AdxCommandBarButtonFind.Caption = "Find"
    Me.AdxCommandBarButtonFind.ControlTag = "53101119-166e-483e-bfd2-84bf90127fb9"
    Me.AdxCommandBarButtonFind.Image = 3
    Me.AdxCommandBarButtonFind.ImageList = Me.ImageList1
    Me.AdxCommandBarButtonFind.ImageTransparentColor = System.Drawing.Color.Transparent
    Me.AdxCommandBarButtonFind.Style = AddinExpress.MSO.ADXMsoButtonStyle.adxMsoButtonIconAndWrapCaption
    Me.AdxCommandBarButtonFind.UpdateCounter = 7
    '
    'AdxCommandBarFile
    '
    Me.AdxCommandBarFile.Caption = "File"
    Me.AdxCommandBarFile.ControlTag = "5fd44306-cc60-4d93-8718-2a2e8655a337"
    Me.AdxCommandBarFile.Image = 8
    Me.AdxCommandBarFile.ImageList = Me.ImageList1
    Me.AdxCommandBarFile.ImageTransparentColor = System.Drawing.Color.Transparent
    Me.AdxCommandBarFile.Style = AddinExpress.MSO.ADXMsoButtonStyle.adxMsoButtonIconAndWrapCaption
    Me.AdxCommandBarFile.UpdateCounter = 7
    '
    'AdxCommandBarButtonDesign
    '
    Me.AdxCommandBarButtonDesign.Caption = "Tags"
    Me.AdxCommandBarButtonDesign.ControlTag = "b1054e92-73e2-488d-bdc0-92ab09b7ea15"
    Me.AdxCommandBarButtonDesign.Image = 4
    Me.AdxCommandBarButtonDesign.ImageList = Me.ImageList1
    Me.AdxCommandBarButtonDesign.ImageTransparentColor = System.Drawing.Color.Transparent
    Me.AdxCommandBarButtonDesign.Style = AddinExpress.MSO.ADXMsoButtonStyle.adxMsoButtonIconAndWrapCaption
    Me.AdxCommandBarButtonDesign.UpdateCounter = 7
    '
    'AdxCommandBarButtonSetup
    '
    Me.AdxCommandBarButtonSetup.Caption = "Setup"
    Me.AdxCommandBarButtonSetup.ControlTag = "71ecb67c-054b-47fa-b2c3-694c35dc52d9"
    Me.AdxCommandBarButtonSetup.Image = 5
    Me.AdxCommandBarButtonSetup.ImageList = Me.ImageList1
    Me.AdxCommandBarButtonSetup.ImageTransparentColor = System.Drawing.Color.Transparent
    Me.AdxCommandBarButtonSetup.Style = AddinExpress.MSO.ADXMsoButtonStyle.adxMsoButtonIconAndWrapCaption
    Me.AdxCommandBarButtonSetup.UpdateCounter = 7
    '
    'AdxCommandBarButtonHelp
    '
    Me.AdxCommandBarButtonHelp.Caption = "Examples"
    Me.AdxCommandBarButtonHelp.ControlTag = "b81ef24e-3217-4062-8a23-3334dc7555d6"
    Me.AdxCommandBarButtonHelp.Image = 6
    Me.AdxCommandBarButtonHelp.ImageList = Me.ImageList1
    Me.AdxCommandBarButtonHelp.ImageTransparentColor = System.Drawing.Color.Transparent
    Me.AdxCommandBarButtonHelp.Style = AddinExpress.MSO.ADXMsoButtonStyle.adxMsoButtonIconAndWrapCaption
    Me.AdxCommandBarButtonHelp.UpdateCounter = 9
    '
    'AdxCommandBarButtonUlk
    '
    Me.AdxCommandBarButtonUlk.Caption = "Unlock"
    Me.AdxCommandBarButtonUlk.ControlTag = "4a98d52d-05f0-428a-9347-56c468191d89"
    Me.AdxCommandBarButtonUlk.Image = 7
    Me.AdxCommandBarButtonUlk.ImageList = Me.ImageList1
    Me.AdxCommandBarButtonUlk.ImageTransparentColor = System.Drawing.Color.Transparent
    Me.AdxCommandBarButtonUlk.Style = AddinExpress.MSO.ADXMsoButtonStyle.adxMsoButtonIconAndWrapCaption
    Me.AdxCommandBarButtonUlk.UpdateCounter = 7
    '
    'AdxCommandBarButtonSupport
    '
    Me.AdxCommandBarButtonSupport.Caption = "Support"
    Me.AdxCommandBarButtonSupport.ControlTag = "8d666e6e-f69a-4771-ba81-7f6919f779ea"
    Me.AdxCommandBarButtonSupport.Image = 9
    Me.AdxCommandBarButtonSupport.ImageList = Me.ImageList1
    Me.AdxCommandBarButtonSupport.ImageTransparentColor = System.Drawing.Color.Transparent
    Me.AdxCommandBarButtonSupport.Style = AddinExpress.MSO.ADXMsoButtonStyle.adxMsoButtonIconAndCaption
    Me.AdxCommandBarButtonSupport.UpdateCounter = 9
    '
    'AdxRibbonTab1
    '
    Me.AdxRibbonTab1.Caption = "PostTrans 200"
    Me.AdxRibbonTab1.Controls.Add(Me.AdxRibbonGroup1)
    Me.AdxRibbonTab1.Controls.Add(Me.AdxRibbonGroup2)
    Me.AdxRibbonTab1.Id = "adxRibbonTab_2da95f2fc4e446bfa770b0e31b3e6762"
    Me.AdxRibbonTab1.Ribbons = CType(CType(AddinExpress.MSO.ADXRibbons.msrExcelWorkbook, AddinExpress.MSO.ADXRibbons), AddinExpress.MSO.ADXRibbons)
    '
    'AdxRibbonGroup1
    '
    Me.AdxRibbonGroup1.Caption = "Operations"
    Me.AdxRibbonGroup1.Controls.Add(Me.AdxRibbonButtonImport)
    Me.AdxRibbonGroup1.Controls.Add(Me.AdxRibbonButton1)
    Me.AdxRibbonGroup1.Controls.Add(Me.AdxRibbonButtonClear)
    Me.AdxRibbonGroup1.Controls.Add(Me.AdxRibbonButtonFind)
    Me.AdxRibbonGroup1.Controls.Add(Me.AdxRibbonGetFile)
    Me.AdxRibbonGroup1.Id = "adxRibbonGroup_501e28bf99a541d1966fd64884aa4a20"
    Me.AdxRibbonGroup1.ImageTransparentColor = System.Drawing.Color.Transparent
    Me.AdxRibbonGroup1.Ribbons = CType(CType(AddinExpress.MSO.ADXRibbons.msrExcelWorkbook, AddinExpress.MSO.ADXRibbons), AddinExpress.MSO.ADXRibbons)
    '
    'AdxRibbonButtonImport
    '
    Me.AdxRibbonButtonImport.Caption = "Import"
    Me.AdxRibbonButtonImport.Id = "adxRibbonButton_440b8b97bb424a7b9f2f981f3eef6e9b"
    Me.AdxRibbonButtonImport.Image = 0
    Me.AdxRibbonButtonImport.ImageList = Me.ImageList1
    Me.AdxRibbonButtonImport.ImageTransparentColor = System.Drawing.Color.Transparent
    Me.AdxRibbonButtonImport.Ribbons = CType(CType(AddinExpress.MSO.ADXRibbons.msrExcelWorkbook, AddinExpress.MSO.ADXRibbons), AddinExpress.MSO.ADXRibbons)
    Me.AdxRibbonButtonImport.Size = AddinExpress.MSO.ADXRibbonXControlSize.Large
    '
    'AdxRibbonButton1
    '
    Me.AdxRibbonButton1.Caption = "Extract"
    Me.AdxRibbonButton1.Id = "adxRibbonButton_938088bf47c946bea8d8c39df9431c75"
    Me.AdxRibbonButton1.Image = 1
    Me.AdxRibbonButton1.ImageList = Me.ImageList1
    Me.AdxRibbonButton1.ImageTransparentColor = System.Drawing.Color.Transparent
    Me.AdxRibbonButton1.Ribbons = CType(CType(AddinExpress.MSO.ADXRibbons.msrExcelWorkbook, AddinExpress.MSO.ADXRibbons), AddinExpress.MSO.ADXRibbons)
    Me.AdxRibbonButton1.Size = AddinExpress.MSO.ADXRibbonXControlSize.Large
    '
    'AdxRibbonButtonClear
    '
    Me.AdxRibbonButtonClear.Caption = "Clear"
    Me.AdxRibbonButtonClear.Id = "adxRibbonButton_504e078ad54e413ba4327636fe3986a4"
    Me.AdxRibbonButtonClear.Image = 2
    Me.AdxRibbonButtonClear.ImageList = Me.ImageList1
    Me.AdxRibbonButtonClear.ImageTransparentColor = System.Drawing.Color.Transparent
    Me.AdxRibbonButtonClear.Ribbons = CType(CType(AddinExpress.MSO.ADXRibbons.msrExcelWorkbook, AddinExpress.MSO.ADXRibbons), AddinExpress.MSO.ADXRibbons)
    Me.AdxRibbonButtonClear.Size = AddinExpress.MSO.ADXRibbonXControlSize.Large
    '
    'AdxRibbonButtonFind
    '
    Me.AdxRibbonButtonFind.Caption = "Find"
    Me.AdxRibbonButtonFind.Id = "adxRibbonButton_0c128728c91f4520a149fb4bbe6bbe84"
    Me.AdxRibbonButtonFind.Image = 3
    Me.AdxRibbonButtonFind.ImageList = Me.ImageList1
    Me.AdxRibbonButtonFind.ImageTransparentColor = System.Drawing.Color.Transparent
    Me.AdxRibbonButtonFind.Ribbons = CType(CType(AddinExpress.MSO.ADXRibbons.msrExcelWorkbook, AddinExpress.MSO.ADXRibbons), AddinExpress.MSO.ADXRibbons)
    Me.AdxRibbonButtonFind.Size = AddinExpress.MSO.ADXRibbonXControlSize.Large
    '
    'AdxRibbonGetFile
    '
    Me.AdxRibbonGetFile.Caption = "File"
    Me.AdxRibbonGetFile.Id = "adxRibbonButton_29e6dbd7512d4555af8379662b2485b2"
    Me.AdxRibbonGetFile.Image = 8
    Me.AdxRibbonGetFile.ImageList = Me.ImageList1
    Me.AdxRibbonGetFile.ImageTransparentColor = System.Drawing.Color.Transparent
    Me.AdxRibbonGetFile.Ribbons = CType(CType(AddinExpress.MSO.ADXRibbons.msrExcelWorkbook, AddinExpress.MSO.ADXRibbons), AddinExpress.MSO.ADXRibbons)
    Me.AdxRibbonGetFile.Size = AddinExpress.MSO.ADXRibbonXControlSize.Large
    Me.AdxRibbonGetFile.Visible = False
    '
    'AdxRibbonGroup2
    '
    Me.AdxRibbonGroup2.Caption = "Design and Setup"
    Me.AdxRibbonGroup2.Controls.Add(Me.AdxRibbonButtonDesign)
    Me.AdxRibbonGroup2.Controls.Add(Me.AdxRibbonButtonSetup)
    Me.AdxRibbonGroup2.Controls.Add(Me.AdxRibbonButtonHelp)
    Me.AdxRibbonGroup2.Controls.Add(Me.AdxRibbonButton3)
    Me.AdxRibbonGroup2.Controls.Add(Me.AdxRibbonButtonSupport)
    Me.AdxRibbonGroup2.Id = "adxRibbonGroup_2ddc8f6307164a8f966bafd7492182d3"
    Me.AdxRibbonGroup2.ImageTransparentColor = System.Drawing.Color.Transparent
    Me.AdxRibbonGroup2.Ribbons = CType(CType(AddinExpress.MSO.ADXRibbons.msrExcelWorkbook, AddinExpress.MSO.ADXRibbons), AddinExpress.MSO.ADXRibbons)
    '
    'AdxRibbonButtonDesign
    '
    Me.AdxRibbonButtonDesign.Caption = "Tags"
    Me.AdxRibbonButtonDesign.Id = "adxRibbonButton_5670c7c5475b458ab9e1570471a69c8e"
    Me.AdxRibbonButtonDesign.Image = 4
    Me.AdxRibbonButtonDesign.ImageList = Me.ImageList1
    Me.AdxRibbonButtonDesign.ImageTransparentColor = System.Drawing.Color.Transparent
    Me.AdxRibbonButtonDesign.Ribbons = CType(CType(AddinExpress.MSO.ADXRibbons.msrExcelWorkbook, AddinExpress.MSO.ADXRibbons), AddinExpress.MSO.ADXRibbons)
    Me.AdxRibbonButtonDesign.Size = AddinExpress.MSO.ADXRibbonXControlSize.Large
    '
    'AdxRibbonButtonSetup
    '
    Me.AdxRibbonButtonSetup.Caption = "Setup"
    Me.AdxRibbonButtonSetup.Id = "adxRibbonButton_af1d47982572406897761d31895b9456"
    Me.AdxRibbonButtonSetup.Image = 5
    Me.AdxRibbonButtonSetup.ImageList = Me.ImageList1
    Me.AdxRibbonButtonSetup.ImageTransparentColor = System.Drawing.Color.Transparent
    Me.AdxRibbonButtonSetup.Ribbons = CType(CType(AddinExpress.MSO.ADXRibbons.msrExcelWorkbook, AddinExpress.MSO.ADXRibbons), AddinExpress.MSO.ADXRibbons)
    Me.AdxRibbonButtonSetup.Size = AddinExpress.MSO.ADXRibbonXControlSize.Large
    '
    'AdxRibbonButtonHelp
    '
    Me.AdxRibbonButtonHelp.Caption = "Examples"
    Me.AdxRibbonButtonHelp.Id = "adxRibbonButton_59c0a974bec24e86b346ebf58bb28136"
    Me.AdxRibbonButtonHelp.Image = 6
    Me.AdxRibbonButtonHelp.ImageList = Me.ImageList1
    Me.AdxRibbonButtonHelp.ImageTransparentColor = System.Drawing.Color.Transparent
    Me.AdxRibbonButtonHelp.Ribbons = CType(CType(AddinExpress.MSO.ADXRibbons.msrExcelWorkbook, AddinExpress.MSO.ADXRibbons), AddinExpress.MSO.ADXRibbons)
    Me.AdxRibbonButtonHelp.Size = AddinExpress.MSO.ADXRibbonXControlSize.Large
    '
    'AdxRibbonButton3
    '
    Me.AdxRibbonButton3.Caption = "Unlock"
    Me.AdxRibbonButton3.Id = "adxRibbonButton_6fa85480a9954e68bba2c35f2811147e"
    Me.AdxRibbonButton3.Image = 7
    Me.AdxRibbonButton3.ImageList = Me.ImageList1
    Me.AdxRibbonButton3.ImageTransparentColor = System.Drawing.Color.Transparent
    Me.AdxRibbonButton3.Ribbons = CType(CType(AddinExpress.MSO.ADXRibbons.msrExcelWorkbook, AddinExpress.MSO.ADXRibbons), AddinExpress.MSO.ADXRibbons)
    Me.AdxRibbonButton3.Size = AddinExpress.MSO.ADXRibbonXControlSize.Large
    Me.AdxRibbonButton3.Visible = False
    '
    'AdxRibbonButtonSupport
    '
    Me.AdxRibbonButtonSupport.Caption = "Support"
    Me.AdxRibbonButtonSupport.Id = "adxRibbonButton_18bc3e57c39a46d78b437c9aa43107a7"
    Me.AdxRibbonButtonSupport.Image = 9
    Me.AdxRibbonButtonSupport.ImageList = Me.ImageList1
    Me.AdxRibbonButtonSupport.ImageTransparentColor = System.Drawing.Color.Transparent
    Me.AdxRibbonButtonSupport.Ribbons = CType(CType(AddinExpress.MSO.ADXRibbons.msrExcelWorkbook, AddinExpress.MSO.ADXRibbons), AddinExpress.MSO.ADXRibbons)
    Me.AdxRibbonButtonSupport.Size = AddinExpress.MSO.ADXRibbonXControlSize.Large
    '
    'adxExcelEvents
    '
    '
    'AddinModule
    '
    Me.AddinName = "PostTrans200"
    Me.SupportedApps = AddinExpress.MSO.ADXOfficeHostApp.ohaExcel

  End Sub
  Private WithEvents AdxCommandBar1 As AddinExpress.MSO.ADXCommandBar
  Friend WithEvents AdxCommandBarButtonImport As AddinExpress.MSO.ADXCommandBarButton
  Friend WithEvents AdxCommandBarButtonExtract As AddinExpress.MSO.ADXCommandBarButton
  Friend WithEvents AdxCommandBarButtonClear As AddinExpress.MSO.ADXCommandBarButton
  Friend WithEvents AdxCommandBarButtonFind As AddinExpress.MSO.ADXCommandBarButton
  Friend WithEvents AdxCommandBarFile As AddinExpress.MSO.ADXCommandBarButton
  Friend WithEvents AdxCommandBarButtonDesign As AddinExpress.MSO.ADXCommandBarButton
  Friend WithEvents AdxCommandBarButtonSetup As AddinExpress.MSO.ADXCommandBarButton
  Friend WithEvents AdxCommandBarButtonHelp As AddinExpress.MSO.ADXCommandBarButton
  Friend WithEvents AdxCommandBarButtonUlk As AddinExpress.MSO.ADXCommandBarButton
  Private WithEvents AdxRibbonTab1 As AddinExpress.MSO.ADXRibbonTab
  Friend WithEvents AdxRibbonGroup1 As AddinExpress.MSO.ADXRibbonGroup
  Friend WithEvents AdxRibbonButtonImport As AddinExpress.MSO.ADXRibbonButton
  Friend WithEvents AdxRibbonButton1 As AddinExpress.MSO.ADXRibbonButton
  Friend WithEvents AdxRibbonButtonClear As AddinExpress.MSO.ADXRibbonButton
  Friend WithEvents AdxRibbonButtonFind As AddinExpress.MSO.ADXRibbonButton
  Friend WithEvents AdxRibbonGetFile As AddinExpress.MSO.ADXRibbonButton
  Friend WithEvents AdxRibbonGroup2 As AddinExpress.MSO.ADXRibbonGroup
  Friend WithEvents AdxRibbonButtonDesign As AddinExpress.MSO.ADXRibbonButton
  Friend WithEvents AdxRibbonButtonSetup As AddinExpress.MSO.ADXRibbonButton
  Friend WithEvents AdxRibbonButtonHelp As AddinExpress.MSO.ADXRibbonButton
  Friend WithEvents AdxRibbonButton3 As AddinExpress.MSO.ADXRibbonButton
  Private WithEvents adxExcelEvents As AddinExpress.MSO.ADXExcelAppEvents
  Friend WithEvents AdxRibbonButtonSupport As AddinExpress.MSO.ADXRibbonButton
  Friend WithEvents AdxCommandBarButtonSupport As AddinExpress.MSO.ADXCommandBarButton

End Class
