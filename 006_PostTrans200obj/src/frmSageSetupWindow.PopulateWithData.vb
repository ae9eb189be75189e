' Chooses which setup tabs and controls the Sage setup window shows, based on the template
' identifier returned by templateStructControl.GetCurrentAlCell(). An empty identifier hides
' nearly every tab and sets DontSave. Otherwise IsStaticTemplate() splits the work into static
' templates and transaction templates, and the identifier text picks the pages within each branch.
' The method also sets switchTabVisible, then loads the settings and refreshes the registration
' and help text once the tab set is fixed.
Partial Class frmSageSetupWindow
    Inherits System.Windows.Forms.Form

    ''' <summary>
    ''' When True, populateWithData makes a second SaveLoadSettings call with -1 after the call with
    ''' 0.
    ''' </summary>
    Dim FirstTime As Boolean
    Dim DontSave As Boolean
    ''' <summary>
    ''' Holds which switch layout applies: none by default, or discountPrice, NOM, ADJ or otherTrans
    ''' depending on the template identifier.
    ''' </summary>
    Dim switchTabVisible As switchTab


    ''' <summary>
    ''' Pages are only ever removed here, never added back, so this should run once on a freshly
    ''' built form with every tab still present.
    ''' </summary>
    Public Sub populateWithData()
        ' Without an upgrade contract the upgrade button is disabled and the label explains why.
        If Not registrationV2.isAllowedToUpgrade Then
            Me.Button85.Enabled = False
            Me.Label17.Text = "No upgrade contract"
        End If

        ' The Misc tab survives only if Ctrl is held down at the moment this runs.
        If My.Computer.Keyboard.CtrlKeyDown = False Then
            TabControl1.TabPages.Remove(TabMisc)
        End If

        ' An empty identifier gives no way to tell static from transaction templates, so the code
        ' hides every optional page and sets DontSave.
        If templateStructControl.GetCurrentAlCell() = "" Then
            'unknow if template is static, so hide as much as possible
            DontSave = True
            TabControl2.TabPages.Remove(TabLAccount)
            TabControl2.TabPages.Remove(TabLStock)
            TabControl1.TabPages.Remove(TabSwitches)
            TabControl1.TabPages.Remove(TabJournal)
            TabControl1.TabPages.Remove(TabAdj)
            TabControl1.TabPages.Remove(TabOrder)
            TabControl2.TabPages.Remove(TabLAccount)
            TabControl1.TabPages.Remove(TabDisc)
            TabControl1.TabPages.Remove(TabLookup)
            TabControl1.TabPages.Remove(TabPrinting)
            TabControl1.TabPages.Remove(TabImport)
            TabControl1.TabPages.Remove(TabRegister)
            TabControl1.TabPages.Remove(TabStock)
            TabControl1.TabPages.Remove(TabBOM)
            TabControl1.TabPages.Remove(TabProject)
            TabControl1.TabPages.Remove(TabStaticSwitches)
            TabControl1.TabPages.Remove(TabBins)

        Else

        TabControl2.TabPages.Remove(TabLAccount)
        TabControl2.TabPages.Remove(TabLStock)
        switchTabVisible = switchTab.none
        If templateStructControl.IsStaticTemplate() Then

            Dim HasBOM As Boolean = False
            ' The check is a case-insensitive prefix match on 13 characters, so "sage200manbomx"
            ' becomes "SAGE200MANBOMX" and starts with "SAGE200MANBOM", which keeps the Stock and
            ' BOM tabs.
            If Strings.Left(UCase(templateStructControl.GetCurrentAlCell()), 13) = "SAGE200MANBOM" Then HasBOM = True
            If UCase(templateStructControl.GetCurrentAlCell()) = "SAGE200STK" Then HasBOM = True
            If HasBOM = False Then
                TabControl1.TabPages.Remove(TabStock)
                TabControl1.TabPages.Remove(TabBOM)
            End If
            ' Bins needs an exact match, unlike the BOM and project checks, which test prefixes.
            If UCase(templateStructControl.GetCurrentAlCell()) <> "SAGE200STKBIN" Then
                TabControl1.TabPages.Remove(TabBins)
            End If
            ' An 11-character prefix check, so "Sage200ProjTime" gives "SAGE200PROJ" and keeps the
            ' Project tab.
            If Strings.Left(UCase(templateStructControl.GetCurrentAlCell()), 11) <> "SAGE200PROJ" Then
                TabControl1.TabPages.Remove(TabProject)
            End If
            TabControl1.TabPages.Remove(TabSwitches)
            TabControl1.TabPages.Remove(TabRegister)
            TabControl1.TabPages.Remove(TabJournal)
            TabControl1.TabPages.Remove(TabAdj)
            ' These controls are hidden for static templates, and Label56 gets column-list help
            ' text even though it is hidden.
            txtA66.Visible = False
            Button39.Visible = False
            Label56.Visible = False
            Label61.Visible = False
            Label56.Text = "This is a list of COLUMN refs, comma delimited, which the cursor will follow in each row of the sheet.  The Last column ref will cause the cursor to go down one line and back to the start column."
            GroupBox19.Text = ""
            TabControl2.TabPages.Remove(TabLAccount)
            ' Only the three discount identifiers keep the Disc tab, and they set the
            ' discountPrice switch layout.
            If UCase(templateStructControl.GetCurrentAlCell()) = "SAGE200DISCSTK" Or _
                UCase(templateStructControl.GetCurrentAlCell()) = "SAGE200DISCGRP" Or _
                UCase(templateStructControl.GetCurrentAlCell()) = "SAGE200DISC" Then
                switchTabVisible = switchTab.discountPrice
            Else
                TabControl1.TabPages.Remove(TabDisc)
            End If
            ' Customer and supplier templates keep the Lookup tab, and this comparison is
            ' case-sensitive.
            If templateStructControl.GetCurrentAlCell() = "SAGE200CUST" Or templateStructControl.GetCurrentAlCell() = "SAGE200SUPP" Then
                TabControl2.TabPages.Remove(TabSwitches)
            Else
                TabControl1.TabPages.Remove(TabLookup)
            End If
            TabControl1.TabPages.Remove(TabPrinting)

        Else
            ' Transaction templates never use the static-only pages, so those are dropped before
            ' the per-type choice below.
            TabControl1.TabPages.Remove(TabStaticSwitches)
            TabControl1.TabPages.Remove(TabDisc)
            TabControl1.TabPages.Remove(TabStock)
            TabControl1.TabPages.Remove(TabBOM)
            TabControl1.TabPages.Remove(TabProject)
            TabControl1.TabPages.Remove(TabBins)

            Select Case UCase(templateStructControl.GetCurrentAlCell())
                ' Receipt drops both Adj and Journal and uses the NOM switch layout.
                Case "SAGE200TRANSRECEIPT"
                    TabControl1.TabPages.Remove(TabSwitches)
                    TabControl1.TabPages.Remove(TabRegister)
                    TabControl2.TabPages.Remove(TabLSwitches)
                    TabControl2.TabPages.Remove(TabLAccount)
                    TabControl2.TabPages.Remove(TabLStock)
                    TabControl2.TabPages.Remove(TabLAddressLookup)
                    TabControl1.TabPages.Remove(TabAdj)
                    switchTabVisible = switchTab.NOM
                    TabControl1.TabPages.Remove(TabPrinting)
                    TabControl1.TabPages.Remove(TabJournal)
                ' Same as receipt, except the Journal tab stays.
                Case "SAGE200TRANSNOM", "SAGE200TRANSCASH"
                    TabControl1.TabPages.Remove(TabSwitches)
                    TabControl1.TabPages.Remove(TabRegister)
                    TabControl2.TabPages.Remove(TabLSwitches)
                    TabControl2.TabPages.Remove(TabLAccount)
                    TabControl2.TabPages.Remove(TabLStock)
                    TabControl2.TabPages.Remove(TabLAddressLookup)
                    TabControl1.TabPages.Remove(TabAdj)
                    switchTabVisible = switchTab.NOM
                    TabControl1.TabPages.Remove(TabPrinting)
                ' Adjustment keeps Adj, drops Journal and selects the ADJ layout.
                Case "SAGE200TRANSADJ"
                    TabControl1.TabPages.Remove(TabSwitches)
                    TabControl1.TabPages.Remove(TabRegister)
                    TabControl2.TabPages.Remove(TabLSwitches)
                    TabControl2.TabPages.Remove(TabLAccount)
                    TabControl2.TabPages.Remove(TabLStock)
                    TabControl2.TabPages.Remove(TabLAddressLookup)
                    TabControl1.TabPages.Remove(TabJournal)
                    switchTabVisible = switchTab.ADJ
                    TabControl1.TabPages.Remove(TabPrinting)
                ' Project time and expense templates drop Adj as well, yet they share the ADJ
                ' switch layout.
                Case "SAGE200PROJTIME", "SAGE200PROJEXP"
                    TabControl1.TabPages.Remove(TabAdj)
                    TabControl1.TabPages.Remove(TabSwitches)
                    TabControl1.TabPages.Remove(TabRegister)
                    TabControl2.TabPages.Remove(TabLSwitches)
                    TabControl2.TabPages.Remove(TabLAccount)
                    TabControl2.TabPages.Remove(TabLStock)
                    TabControl2.TabPages.Remove(TabLAddressLookup)
                    TabControl1.TabPages.Remove(TabJournal)
                    switchTabVisible = switchTab.ADJ
                    TabControl1.TabPages.Remove(TabPrinting)
                ' Any other transaction keeps the Switches and Lookup pages and drops Journal, Adj
                ' and Register.
                Case Else
                    TabControl1.TabPages.Remove(TabJournal)
                    TabControl1.TabPages.Remove(TabAdj)
                    TabControl1.TabPages.Remove(TabRegister)
                    switchTabVisible = switchTab.otherTrans

            End Select
        End If
        End If

        ' Settings are loaded only after the tab set is final, then the registration and help text
        ' are refreshed.
        SaveLoadSettings(0)
        If FirstTime Then SaveLoadSettings(-1)
        doRegText(False)
        updatetxtHelp(0, -1)
    End Sub

End Class
