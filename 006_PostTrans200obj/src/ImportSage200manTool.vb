' Imports tool and machine resources into Sage 200 Manufacturing from template rows. For each row,
' ImportRow reads the code tag (ID 8) and looks the record up. It then deletes the record, or
' edits or creates it by walking every template tag. Automatic tags are written straight into the
' business object's Fields by SQL name. Manually handled tag IDs set groups and cost headings, or
' collect nominal code parts for validation after the loop. Next the nominal and overhead accounts
' are resolved, RowImportEndProcess runs, and Update is retried while the shared exception handler
' asks for it.
Imports Sage.Manufacturing.AccountsBusinessObjects
Imports Sage.Manufacturing
Imports PostTrans200
Imports Sage.Accounting
Imports Sage.Accounting.SOP
Imports Sage.Accounting.PurchaseOrderProcessing
Imports Sage.Common.Data
Imports Sage.Common.DataAccess
Imports Sage.Common.Collections
Imports Sage.Accounting.NominalLedger
Imports Sage.MMS.Common.Interfaces
Imports Sage.Manufacturing.BusinessObjects
Imports Sage.Manufacturing.BusinessObjects.Machines
Imports Sage.Manufacturing.BusinessObjects.Tools
Imports acc = PostTrans200.Globals.acc
Partial Public Class ImportSage200manTool : Inherits ImportCommon
  Public Sub New()
  End Sub ' New
  ''' <summary>
  ''' Sets the tool import type, then shows an HTML summary naming the target company with the usual
  ''' caveats; the import runs only when the dialog returns "OK", so cancelling leaves the database
  ''' untouched.
  ''' </summary>
  Public Sub Import() 'YESNO
    importType = zSage200importType.Sage200manTool 'Set import type
    Dim txtTitle As String = "Import Tool Register Items"
    Dim txtMessage As String = ""
    ' On the demo company the message first warns that the Manufacturing module is required; the
    ' import is still offered.
    If registration.IsUseingDemoCompany = True Then
      txtMessage &= "This type of import requires the <strong>PostTrans Manufacturing Module</strong></br>"
    End If
    txtMessage &= "Importing into:<b>" & acc.CurrentOLECode & " " & acc.curDB.CompanyList_Name & "</b> <small>(Changed in [Setup] window)</small><br><br>"

    txtMessage &= templateStructure.tagDefinitions.GetDevNotesIfNeedBe()
    txtMessage &= "</br></br><small><b><strong>Please note:</strong></b> Every effort has been made to make sure this software " &
      "posts the correct data, but due to it’s complexity and combination of uses, please verify the " &
      "imported transactions for your specific use.<br><br>" &
      "For efficiency PostTrans reads and stores sundry data such as Nominal, VAT, Analysis Codes etc. " &
      "records in memory.  If changes are made in Sage 200, which PostTrans has not reread press [Setup] " &
      "and select ‘Options >> Clear Cached Data’ menu option</small>"
    ' Each underscore in the assembled text, including any from the dev notes, becomes five
    ' non-breaking spaces, e.g. "_Note" renders indented by five spaces.
    txtMessage = txtMessage.Replace("_", "&nbsp;&nbsp;&nbsp;&nbsp;&nbsp;")

    Dim opt As New zWindowManager.SummaryDisplayOptionsClass
    opt.HideCancelALLBut = True

    If windowManager.frmSummaryDisplay(templateStructControl.GetCurrentAlCell, True, txtTitle, txtMessage, opt) = "OK" Then
      Me.Import_Static_TopLevel()
    End If
  End Sub
  ''' <summary>
  ''' Always reports the tags as valid; no per-import checks are done here.
  ''' </summary>
  Public Function validateTags() As Boolean
    Return True
  End Function
  ''' <summary>
  ''' Imports one template row as a tool resource. It returns True when the row was saved, deleted
  ''' or reported, and False when a lookup check, a refused deletion or a stop error ended it. Jumps
  ''' to endLine call LineEnd with errString before returning; jumps to endOK skip LineEnd.
  ''' </summary>
  Public Overrides Function ImportRow() As Boolean
    Dim rowReturn As Boolean
    Dim id As Long = 0
    Dim errString As String = ""
    rowReturn = False
    Dim isAdd As Boolean = False
    Dim alreadyPostedCode As Boolean = False
    Dim alreadyPostedDescription As String = ""
    Dim lastExceptionLocation As String = ""
    'Trans
    Const tagUseCode As Long = 8
    Const tagDescription As Long = 9
    ' Tag 8 holds the record code and tag 9 the description; the code is read with the second flag
    ' True and the description with False, and the description is only shown in the status line.
    Dim tagUseCodeString As String = templateStructure.TagRowImportGetString(templateStructure.tagDefinitions.GetTagByID(tagUseCode), True, False)
    Dim tag As zTag = templateStructure.tagDefinitions.GetTagByID(tagUseCode)
    Dim tagDescriptionString As String = templateStructure.TagRowImportGetString(templateStructure.tagDefinitions.GetTagByID(tagDescription), False, False)
    ' Rejects codes longer than the tag's TextLength, e.g. an 11-character code against a length
    ' of 10; if the reporter says to stop, the row ends through LineEnd, otherwise processing
    ' continues with that code.
    If Len(tagUseCodeString) > tag.TextLength Then
      errString = "Code '" & tagUseCodeString & "' cannot not be longer than " & tag.TextLength
      If templateStructure.extractStopOnAndReportAnyErrors(errString, tag.TagID) = True Then GoTo endLine
    End If
    setLastPos(ProcName & ":Find record " & tagUseCodeString, "")
    windowManager.frmStatusUpdate("", "Importing record:" & tagUseCodeString & " " & tagDescriptionString)
    ''''''''''''''''''''''''''
    'Find record to edit
    '''''''''''''''''''''''''
    Dim myTool As Sage.Manufacturing.BusinessObjects.Tools.ToolResource = Nothing
    ' A blank code skips the lookup, and a code that is not found also leaves myTool as Nothing,
    ' so in both cases a new tool is created below.
    If tagUseCodeString <> "" Then 'Can be blank if we have a taglist to update
      If acc.curDB.manufacturing.tools.GetRecord(tagUseCodeString, False) = False Then
        'Record Not found
      Else
        ' The found object is kept before the lookup's cache is soft-reset, so myTool remains the
        ' record being edited.
        myTool = acc.curDB.manufacturing.tools.rec
        acc.curDB.manufacturing.tools.ResetCacheSoft()
      End If
    End If
    ' Nominal code, cost centre and department parts arrive in separate manual tags and are
    ' gathered here so they can be validated together after the tag loop.
    Dim accountGlCode, accountGlCostCentre, accountGlDepartment As String
    accountGlCode = "" : accountGlCostCentre = "" : accountGlDepartment = ""

    Dim AccountOverheadGlCode, AccountOverheadGlCostCentre, AccountOverheadGlDepartment As String
    AccountOverheadGlCode = "" : AccountOverheadGlCostCentre = "" : AccountOverheadGlDepartment = ""

    '''''''''''''''''''''''''''
    ' Delete record ?
    '''''''''''''''''''''''''''
    If templateStructure.RowGetShouldDelete() = True Then 'Should we Delete this record
      setLastPos(ProcName & ":Delete record " & tagUseCodeString, "")
      ' If deletion is refused, the row returns False without calling LineEnd.
      If templateStructure.warnAboutDeletion(0) = False Then GoTo endOK 'Option not allowed to do deletions
      If IsNothing(myTool) = False Then
        Try
          lastExceptionLocation = "Sage.Manufacturing.BusinessObjects.Tools.ToolResource"
          ' Registers the tool with the exception handler under the same location name later
          ' passed to HandleException.
          acc.exceptionHandler.AddAllowables(myTool, lastExceptionLocation)
500:      Try
            ' When HandleException returns True the code jumps back to label 500 and repeats the
            ' Delete; otherwise the failure is counted and written to core tag 1 as
            ' DELETE_NOTALLOWED with the message.
            CType(myTool, PersistentBusinessObject).Delete()
            Count_Delete += 1
            deleteRow.deletedRow(0, 0)
          Catch ex As Sage.Accounting.Exceptions.SageAccountingException
            Dim stopError As Boolean = False
            If acc.exceptionHandler.HandleException(myTool, lastExceptionLocation, "Delete Record",
             ex, errString, stopError, "") Then GoTo 500
            Count_Error += 1
            'Override any forced core tag values
            templateStructure.RowExtractTagSet(1, "DELETE_NOTALLOWED:" & errString, True)
            ' A stop error ends the row with False and skips LineEnd.
            If stopError = True Then
              rowReturn = False
              GoTo endOK
            End If
          Catch ex As Exception
            templateStructure.RowExtractTagSet(1, "DELETE_NOTALLOWED:" & ex.Message, True)
            Count_Error += 1
          End Try
        Catch ex As Exception
          ' The outer handler catches failures from AddAllowables and anything else raised outside
          ' the inner Try.
          Count_Error += 1
          templateStructure.RowExtractTagSet(1, "DELETE_NOTALLOWED:" & ex.Message, True)
        End Try
      Else
        ' Deleting a code that was not found counts as an error and marks tag 1 as
        ' DELETE_CANNOT_FIND.
        Count_Error += 1
        'Override any forced core tag values
        templateStructure.RowExtractTagSet(1, "DELETE_CANNOT_FIND", True)
      End If
      ' Every delete path reaching here returns True, including the error ones, because the
      ' outcome is already recorded in tag 1; LineEnd is not called.
      rowReturn = True
      GoTo endOK
    End If

    '''''''''''''''''''''
    ' Load or Create
    '''''''''''''''''''''
    If IsNothing(myTool) = False Then
      'Load of an Add not yet saved
    Else
      ' isAdd steers later steps: TagRowImportGet receives it, and constant template defaults are
      ' applied only to new records.
      isAdd = True
      myTool = Sage.Manufacturing.BusinessObjects.Tools.Factories.ToolResourceFactory.Factory.CreateNew()
    End If
    ''''''''''''''''''''''''''''''''''''
    ' Loop through all tags questions
    ''''''''''''''''''''''''''''''''''''
    setLastPos(ProcName & " : Initialisation Do Tags ", "")
    ' Walks every defined tag once; tags with an Excel column are read from the row, the others
    ' are constants taken from the template.
    For Each tagKeyPair As KeyValuePair(Of Long, zTag) In templateStructure.tagDefinitions.tagList
      Dim tg As zTag = tagKeyPair.Value
      ' Debugger stop for tags flagged STOPcode, only on a development machine.
      If runningOnDevMachine = True Then
        If tg.STOPcode = True Then System.Diagnostics.Debugger.Break()
      End If
      If tg.ExcelColumnNo > 0 Then                      'Did this tag come from a template import
        ' Read-only (formula) columns are skipped entirely.
        If tagKeyPair.Value.ReadOnlyValue = True Then GoTo nextTag  'Do not EXTRACT a formula

        setLastPos(ProcName & ":Get value record " & tagUseCodeString, "")
        If runningOnDevMachine = True Then
          If tg.STOPcode = True Then System.Diagnostics.Debugger.Break()
        End If
        'templateStructure.TagRowImportGet also calls GetTransform and adjusts for encrypetion etc.
        Dim newTagValue As Object = templateStructure.TagRowImportGet(tagKeyPair.Value, isAdd, False, True, False, True)
        Dim processed As Boolean = False 'Set to true when successfully processed
        ' In this loop manual tags are not written to Fields; processed stays False, so only the
        ' Select Case below acts on them.
        If tg.ProcessManuallyImport = True Then 'Manually handle the import (ie can not fully be described by templateStructure.DescribeTable or has more control restrictions)
          setLastPos(ProcName & ":Get value record " & tagUseCodeString & " " & tg.PostransName & " = " & tg.SQLName, "X") '' EXTRA INFO
          If runningOnDevMachine = True Then
            If tg.STOPcode = True Then System.Diagnostics.Debugger.Break()
          End If
          processed = False
          '
          ' SPECIAL LOGIC RETRIEVAL CODE GOES HERE.
          '
          Select Case tagKeyPair.Value.TagID
            Case 11
              ' Tag 11 names a tool group; a match is assigned to ToolResourceGroup, a miss sets
              ' errString, which the check after this block reports against tag 11.
              If acc.curDB.manufacturing.toolsGroup.GetRecord(CStr(newTagValue), False) = True Then
                myTool.ToolResourceGroup = acc.curDB.manufacturing.toolsGroup.rec
                acc.curDB.manufacturing.toolsGroup.ResetCacheSoft()
              Else
                errString = "Invalid Labour Group '" & newTagValue & "'"
              End If
            Case 22
              ' Tag 22 resolves a cost heading the same way.
              If acc.curDB.manufacturing.costHeading.GetRecord(CType(newTagValue, String), False) = True Then
                myTool.CostHeading = acc.curDB.manufacturing.costHeading.costHeading
                acc.curDB.manufacturing.costHeading.ResetCacheSoft()
              Else
                errString = "Invalid Cost Heading '" & newTagValue & "'"
              End If
            ' Tags 13, 16 and 19 carry the nominal account parts and 14, 17 and 20 the overhead
            ' account parts; they are only stored here and applied after the loop.
            Case 13
              accountGlCode = newTagValue
            Case 16
              accountGlCostCentre = newTagValue
            Case 19
              accountGlDepartment = newTagValue
            Case 14
              AccountOverheadGlCode = newTagValue
            Case 17
              AccountOverheadGlCostCentre = newTagValue
            Case 20
              AccountOverheadGlDepartment = newTagValue
            Case Else
          End Select
        Else 'Automatic easy import function
          setAutoImportErrorMessage(tagKeyPair.Value)
          ' Tags with a ConID are checked against their lookup first; a failure returns the row as
          ' False without LineEnd.
          If tg.ConID > 0 Then 'Do we need a lookup validate
            If accLookup.validate(tagKeyPair.Value) = False Then GoTo endOK
          End If
          processed = True
        End If

        If processed = True Then
          ' LastErrorPosition2 describes the field being set, so a failure on the next line can be
          ' located.
          LastErrorPosition2 = "Setting PostTrans tag '" & tg.PostransName & "' which is defined as Sage 200 fieldname '" & tg.SQLName & "' = " & newTagValue
          CType(myTool, PersistableBusinessObject).Fields.Item(tg.SQLName).Value = newTagValue
          ' id counts how many fields were written for this row.
          id += 1
        End If

        ' Runs after every column tag, so an error set by a manual lookup can stop the row
        ' straight away.
        If templateStructure.extractStopOnAndReportAnyErrors(errString, tg.TagID) = True Then GoTo endLine
      Else            'Constant tag so set valuue from template
        ' Template constants are written only for new tools; on edits the existing record's values
        ' stay.
        If isAdd = True Then 'Only add a constant for adds 
          If tg.DefaultValue <> "" Then
            setLastPos(ProcName & " : Set default value " & tagUseCodeString & " " & tg.PostransName & " = " & tg.DefaultValue, "X") '' EXTRA INFO
            CType(myTool, PersistableBusinessObject).Fields.Item(tg.SQLName).Value = templateStructure.TagRowImportGetDefaultValue(tagKeyPair.Value)
          End If
        Else 'Do not set default value for edit cause0s this done with dat fill in SetTagValue() above
        End If
      End If
nextTag:
    Next
    ' For both accounts, a supplied code is validated together with its cost centre and
    ' department; a failure is reported against tag 48 with MtNom or MtOvr appended, and the row
    ' ends through LineEnd.
    Dim CostcentreId As Long = 0
    If accountGlCode <> "" Then
      If acc.curDB.gl.validateWithCcDep(accountGlCode, accountGlCostCentre, accountGlDepartment,
      CostcentreId, errString, SageLine200gl.NominalTypeEnum.none,
      SageLine200gl.NominalMajTypeEnum.none, True, "") = False Then
        templateStructure.extractStopOnAndReportAnyErrors(errString & "  In tag MtNom", 48)
        GoTo endLine
      End If
      ' The account is replaced only when CostcentreId after validation differs from the
      ' NLNominalAccount currently linked, so a matching account is left alone.
      If CostcentreId <> myTool.NominalAccount.NLNominalAccount Then
        myTool.NominalAccount = acc.curDB.gl.getObjmanNominalAccount(accountGlCode, accountGlCostCentre, accountGlDepartment)
      End If
    End If
    ' CostcentreId is passed again here, so this comparison uses whatever the overhead validation
    ' leaves in it.
    If AccountOverheadGlCode <> "" Then
      If acc.curDB.gl.validateWithCcDep(AccountOverheadGlCode, AccountOverheadGlCostCentre, AccountOverheadGlDepartment,
      CostcentreId, errString, SageLine200gl.NominalTypeEnum.none,
      SageLine200gl.NominalMajTypeEnum.none, True, "") = False Then
        templateStructure.extractStopOnAndReportAnyErrors(errString & "  In tag MtOvr", 48)
        GoTo endLine
      End If
      If CostcentreId <> myTool.OverheadNominalAccount.NLNominalAccount Then
        myTool.OverheadNominalAccount = acc.curDB.gl.getObjmanNominalAccount(AccountOverheadGlCode, AccountOverheadGlCostCentre, AccountOverheadGlDepartment)
      End If
    End If

    'Complete this row/record Add or update
    templateStructure.RowImportEndProcess() 'Do required for each row like custom values and dynamic data up

    setLastPos(ProcName & " : End of process", "X") '' EXTRA INFO
    '''''''''''''''''''
    'Update Database
    '''''''''''''''''''
    Dim lastExceptionMessage As Object
    ' The add or update text is handed to the exception handler to describe the failing operation.
    If isAdd = True Then
      lastExceptionMessage = "Add Labour rec " & tagUseCodeString
    Else
      lastExceptionMessage = "Update Labour rec " & tagUseCodeString
    End If
    lastExceptionLocation = "Sage.Manufacturing.BusinessObjects.Tools.ToolResource"
    acc.exceptionHandler.AddAllowables(myTool, lastExceptionLocation)
    ' Retries Update while HandleException returns True, after it has had the chance to adjust the
    ' record. A stop error returns False without LineEnd. Any other SageAccountingException, or a
    ' general exception that sets errString, falls through to Exit Do; the row still returns True
    ' and LineEnd reports the message.
    Do
      Try
        CType(myTool, PersistentBusinessObject).Update()
      Catch ex As Sage.Accounting.Exceptions.SageAccountingException
        Dim stopError As Boolean = False
        If acc.exceptionHandler.HandleException(myTool, lastExceptionLocation, lastExceptionMessage,
     ex, errString, stopError, "") Then Continue Do 'Transform record and tryagain
        If stopError = True Then
          rowReturn = False
          GoTo endOK
        End If
      Catch ex As Exception
        errString = "The " & TableName & " could not be written. " & ex.Message
      End Try
      Exit Do 'Can only get here with a succesfull update
    Loop
    rowReturn = True
    GoTo endLine
' Reached both by jumps and by falling through after a save; LineEnd receives errString, which is
' empty when nothing failed, and isAdd, then control falls into endOK.
endLine:
    LineEnd(errString, isAdd)

endOK:
    Return rowReturn
  End Function

  ''' <summary>
  ''' Runs the same row pipeline for machine resources, using the machine lookups, machine groups
  ''' and machine factory.
  ''' </summary>
  Public Class ImportSage200manMachine : Inherits ImportCommon
    Public Sub New()
    End Sub ' New
    ''' <summary>
    ''' Sets the machine import type and starts the import straight away, with no confirmation
    ''' dialog.
    ''' </summary>
    Public Sub Import()
      importType = zSage200importType.Sage200manMachine 'Set import type
      Me.Import_Static_TopLevel()
    End Sub
    Public Function validateTags() As Boolean
      Return True
    End Function
    ''' <summary>
    ''' Differs from the tool version in the lookup: a code that is given but not found reports an
    ''' error against tag 8 and returns False without LineEnd, so new machines are created only when
    ''' the code is blank.
    ''' </summary>
    Public Overrides Function ImportRow() As Boolean
      Dim rowReturn As Boolean
      Dim id As Long = 0
      Dim errString As String = ""
      rowReturn = False
      Dim isAdd As Boolean = False
      Dim alreadyPostedCode As Boolean = False
      Dim alreadyPostedDescription As String = ""
      Dim lastExceptionLocation As String = ""
      Const tagUseCode As Long = 8
      Const tagDescription As Long = 9
      Dim tagUseCodeString As String = templateStructure.TagRowImportGetString(templateStructure.tagDefinitions.GetTagByID(tagUseCode), True, False)
      Dim tag As zTag = templateStructure.tagDefinitions.GetTagByID(tagUseCode)
      Dim tagDescriptionString As String = templateStructure.TagRowImportGetString(templateStructure.tagDefinitions.GetTagByID(tagDescription), False, False)
      If Len(tagUseCodeString) > tag.TextLength Then
        errString = "Code '" & tagUseCodeString & "' cannot not be longer than " & tag.TextLength
        If templateStructure.extractStopOnAndReportAnyErrors(errString, tag.TagID) = True Then GoTo endLine
      End If
      setLastPos(ProcName & ":Find record " & tagUseCodeString, "")
      windowManager.frmStatusUpdate("", "Importing record:" & tagUseCodeString & " " & tagDescriptionString)
      ''''''''''''''''''''''''''
      'Find record to edit
      '''''''''''''''''''''''''
      Dim myMachine As Sage.Manufacturing.BusinessObjects.Machines.MachineResource = Nothing
      If tagUseCodeString <> "" Then
        If acc.curDB.manufacturing.machines.GetRecord(tagUseCodeString, False) = False Then
          errString = "Cannot find Record '" & tagUseCodeString & "'"
          templateStructure.extractStopOnAndReportAnyErrors(errString, tagUseCode)
          GoTo endOK 'Record Not found
        End If
        myMachine = acc.curDB.manufacturing.machines.rec
        acc.curDB.manufacturing.machines.ResetCacheSoft()
      End If

      '''''''''''''''''''''''''''
      ' Delete record ?
      '''''''''''''''''''''''''''
      If templateStructure.RowGetShouldDelete() = True Then 'Should we Delete this record
        setLastPos(ProcName & ":Delete record " & tagUseCodeString, "")
        ' A refused deletion returns False without LineEnd, as in the tool import.
        If templateStructure.warnAboutDeletion(0) = False Then GoTo endOK 'Option not allowed to do deletions
        If IsNothing(myMachine) = False Then
          Try
            lastExceptionLocation = "Sage.Manufacturing.BusinessObjects.Machines.MachineResource"
            acc.exceptionHandler.AddAllowables(myMachine, lastExceptionLocation)
500:        Try
              CType(myMachine, PersistentBusinessObject).Delete()
              Count_Delete += 1
              deleteRow.deletedRow(0, 0)
            Catch ex As Sage.Accounting.Exceptions.SageAccountingException
              Dim stopError As Boolean = False
              ' A True from HandleException jumps back to label 500 and repeats the Delete.
              If acc.exceptionHandler.HandleException(myMachine, lastExceptionLocation, "Delete Record",
               ex, errString, stopError, "") Then GoTo 500
              Count_Error += 1
              'Override any forced core tag values
              templateStructure.RowExtractTagSet(1, "DELETE_NOTALLOWED:" & errString, True)
              If stopError = True Then
                rowReturn = False
                GoTo endOK
              End If
            Catch ex As Exception
              templateStructure.RowExtractTagSet(1, "DELETE_NOTALLOWED:" & ex.Message, True)
              Count_Error += 1
            End Try
          Catch ex As Exception
            Count_Error += 1
            templateStructure.RowExtractTagSet(1, "DELETE_NOTALLOWED:" & ex.Message, True)
          End Try
        Else
          Count_Error += 1
          'Override any forced core tag values
          templateStructure.RowExtractTagSet(1, "DELETE_CANNOT_FIND", True)
        End If
        ' Delete outcomes are recorded in tag 1, so the row returns True without LineEnd.
        rowReturn = True
        GoTo endOK
      End If

      '''''''''''''''''''''
      ' Load or Create
      '''''''''''''''''''''
      If IsNothing(myMachine) = False Then
        'Existing record
      Else
        ' isAdd is passed to TagRowImportGet and limits template defaults to new machines.
        isAdd = True
        myMachine = Sage.Manufacturing.BusinessObjects.Machines.Factories.MachineResourceFactory.Factory.CreateNew()
      End If

      Dim accountGlCode, accountGlCostCentre, accountGlDepartment As String
      accountGlCode = "" : accountGlCostCentre = "" : accountGlDepartment = ""

      Dim AccountOverheadGlCode, AccountOverheadGlCostCentre, AccountOverheadGlDepartment As String
      AccountOverheadGlCode = "" : AccountOverheadGlCostCentre = "" : AccountOverheadGlDepartment = ""

      ''''''''''''''''''''''''''''''''''''
      ' Loop through all tags questions
      ''''''''''''''''''''''''''''''''''''
      setLastPos(ProcName & " : Initialisation Do Tags ", "")
      For Each tagKeyPair As KeyValuePair(Of Long, zTag) In templateStructure.tagDefinitions.tagList
        Dim tg As zTag = tagKeyPair.Value
        If runningOnDevMachine = True Then
          If tg.STOPcode = True Then System.Diagnostics.Debugger.Break()
        End If
        If tg.ExcelColumnNo > 0 Then                      'Did this tag come from a template import
          If tagKeyPair.Value.ReadOnlyValue = True Then GoTo nextTag  'Do not EXTRACT a formula

          setLastPos(ProcName & ":Get value record " & tagUseCodeString, "")
          If runningOnDevMachine = True Then
            If tg.STOPcode = True Then System.Diagnostics.Debugger.Break()
          End If
          Dim newTagValue As Object = templateStructure.TagRowImportGet(tagKeyPair.Value, isAdd, False, True, False, True)
          Dim processed As Boolean = False 'Set to true when successfully processed
          If tg.ProcessManuallyImport = True Then 'Manually handle the import
            setLastPos(ProcName & ":Get value record " & tagUseCodeString & " " & tg.PostransName & " = " & tg.SQLName, "X") '' EXTRA INFO
            If runningOnDevMachine = True Then
              If tg.STOPcode = True Then System.Diagnostics.Debugger.Break()
            End If
            processed = False
            Select Case tagKeyPair.Value.TagID
              Case 11
                ' Tag 11 assigns a machine resource group; a miss sets errString for the check
                ' after the block.
                If acc.curDB.manufacturing.machinesGroup.GetRecord(CStr(newTagValue), False) = True Then
                  myMachine.MachineResourceGroup = acc.curDB.manufacturing.machinesGroup.rec
                  acc.curDB.manufacturing.machinesGroup.ResetCacheSoft()
                Else
                  errString = "Invalid Labour Group '" & newTagValue & "'"
                End If
              Case 22
                If acc.curDB.manufacturing.costHeading.GetRecord(CStr(newTagValue), False) = True Then
                  myMachine.CostHeading = acc.curDB.manufacturing.costHeading.costHeading
                  acc.curDB.manufacturing.costHeading.ResetCacheSoft()
                Else
                  errString = "Invalid Cost Heading '" & newTagValue & "'"
                End If
              Case 13
                accountGlCode = newTagValue
              Case 16
                accountGlCostCentre = newTagValue
              Case 19
                accountGlDepartment = newTagValue
              Case 14
                AccountOverheadGlCode = newTagValue
              Case 17
                AccountOverheadGlCostCentre = newTagValue
              Case 20
                AccountOverheadGlDepartment = newTagValue
              Case Else
            End Select
          Else 'Automatic easy import function
            setAutoImportErrorMessage(tagKeyPair.Value)
            If tg.ConID > 0 Then 'Do we need a lookup validate
              ' A failed lookup validation returns False without LineEnd.
              If accLookup.validate(tagKeyPair.Value) = False Then GoTo endOK
            End If
            processed = True
          End If

          If processed = True Then
            LastErrorPosition2 = "Setting PostTrans tag '" & tg.PostransName & "' which is defined as Sage 200 fieldname '" & tg.SQLName & "' = " & newTagValue
            CType(myMachine, PersistableBusinessObject).Fields.Item(tg.SQLName).Value = newTagValue
            id += 1
          End If

          If templateStructure.extractStopOnAndReportAnyErrors(errString, tg.TagID) = True Then GoTo endLine
        Else            'Constant tag so set value from template
          ' Defaults from the template are applied only to new machines.
          If isAdd = True Then 'Only add a constant for adds
            If tg.DefaultValue <> "" Then
              setLastPos(ProcName & " : Set default value " & tagUseCodeString & " " & tg.PostransName & " = " & tg.DefaultValue, "X") '' EXTRA INFO
              CType(myMachine, PersistableBusinessObject).Fields.Item(tg.SQLName).Value = templateStructure.TagRowImportGetDefaultValue(tagKeyPair.Value)
            End If
          End If
        End If
nextTag:
      Next
      Dim CostcentreId As Long = 0
      ' The account parts collected from tags 13, 16 and 19 are validated together and reported
      ' against tag 48 on failure.
      If accountGlCode <> "" Then
        If acc.curDB.gl.validateWithCcDep(accountGlCode, accountGlCostCentre, accountGlDepartment,
        CostcentreId, errString, SageLine200gl.NominalTypeEnum.none,
        SageLine200gl.NominalMajTypeEnum.none, True, "") = False Then
          templateStructure.extractStopOnAndReportAnyErrors(errString & "  In tag MtNom", 48)
          GoTo endLine
        End If
        ' The account is swapped only when the validated id differs from the linked one.
        If CostcentreId <> myMachine.NominalAccount.NLNominalAccount Then
          myMachine.NominalAccount = acc.curDB.gl.getObjmanNominalAccount(accountGlCode, accountGlCostCentre, accountGlDepartment)
        End If
      End If
      If AccountOverheadGlCode <> "" Then
        If acc.curDB.gl.validateWithCcDep(AccountOverheadGlCode, AccountOverheadGlCostCentre, AccountOverheadGlDepartment,
        CostcentreId, errString, SageLine200gl.NominalTypeEnum.none,
        SageLine200gl.NominalMajTypeEnum.none, True, "") = False Then
          templateStructure.extractStopOnAndReportAnyErrors(errString & "  In tag MtOvr", 48)
          GoTo endLine
        End If
        ' CostcentreId here holds whatever the overhead validation left in it.
        If CostcentreId <> myMachine.OverheadNominalAccount.NLNominalAccount Then
          myMachine.OverheadNominalAccount = acc.curDB.gl.getObjmanNominalAccount(AccountOverheadGlCode, AccountOverheadGlCostCentre, AccountOverheadGlDepartment)
        End If
      End If

      'Complete this row/record Add or update
      templateStructure.RowImportEndProcess()

      setLastPos(ProcName & " : End of process", "X") '' EXTRA INFO
      '''''''''''''''''''
      'Update Database
      '''''''''''''''''''
      Dim lastExceptionMessage As Object
      If isAdd = True Then
        lastExceptionMessage = "Add Labour rec " & tagUseCodeString
      Else
        lastExceptionMessage = "Update Labour rec " & tagUseCodeString
      End If
      lastExceptionLocation = "Sage.Manufacturing.BusinessObjects.Machines.MachineResource"
      acc.exceptionHandler.AddAllowables(myMachine, lastExceptionLocation)
      ' Same retry loop as the tool import: repeat Update while HandleException returns True, stop
      ' on a stop error, otherwise leave with errString for LineEnd.
      Do
        Try
          CType(myMachine, PersistentBusinessObject).Update()
        Catch ex As Sage.Accounting.Exceptions.SageAccountingException
          Dim stopError As Boolean = False
          If acc.exceptionHandler.HandleException(myMachine, lastExceptionLocation, lastExceptionMessage,
       ex, errString, stopError, "") Then Continue Do 'Transform record and tryagain
          If stopError = True Then
            rowReturn = False
            GoTo endOK
          End If
        Catch ex As Exception
          errString = "The " & TableName & " could not be written. " & ex.Message
        End Try
        Exit Do 'Can only get here with a succesfull update
      Loop
      rowReturn = True
      GoTo endLine
' LineEnd reports errString and isAdd, then falls through to the return.
endLine:
      LineEnd(errString, isAdd)

endOK:
      Return rowReturn
    End Function
  End Class
End Class
