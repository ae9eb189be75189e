' Offers three operations for bill-of-materials (BOM) records during an import. It converts a
' component stock item into a built item after the user agrees, carries out per-row commands
' (delete, retire, activate, create new version), and activates a version after making the
' currently active one obsolete. Each accounting call is wrapped the same way: the record is first
' registered with the shared exception handler, and any failure is passed to HandleException. The
' handler can ask for a retry, let processing go on, or stop the whole run. Results go back
' through ByRef counters and onto the current import row through templateStructure, or onto every
' row with the same key through writeToAllSameRows.
Imports Sage.Manufacturing.BusinessObjects

''' <summary>
''' Keeps no state of its own. Every method acts on shared objects: the current stock record in
''' acc.curDB and the current row in templateStructure. The caller must position both before
''' calling.
''' </summary>
Friend Class ImportSage200manBOMversion

    ''' <summary>
    ''' Returns True only if the user answers Yes and the stock record's update succeeds. A No
    ''' answer, an abandoned retry or any other exception returns False, and nothing is retried
    ''' without the handler asking for it.
    ''' </summary>
    Public Function convertToBuilt(SiParent As String, bomRecord As Sage.Manufacturing.BusinessObjects.BillOfMaterials.BomRecord) As Boolean
        convertToBuilt = False
        If MsgBox("Stock item '" & SiParent & "' is a component.  Change to a Built Item?", MsgBoxStyle.YesNo + MsgBoxStyle.Question, Globals.ApplicationName) = MsgBoxResult.Yes Then
            ' The default manufacturing warehouse is set on the current stock record before its
            ' BOM item type is changed, so the later Update saves both changes together.
            acc.curDB.manufacturing.bom.warehouse.setDefaulManufacturingWarehouse(acc.curDB.stock.rec, 0)
            Dim allowableObj As String = "Sage.Accounting.Stock.StockItems"
            Dim ErrExtract As String = ""
            Dim errDescription As String = SiParent + " convert to built item"

            ' Registers the stock record with the exception handler under the same object name
            ' that is passed to HandleException below.
            acc.exceptionHandler.AddAllowables(acc.curDB.stock.rec, allowableObj)

            ' The loop runs once, because of the Exit Do after the Try. It repeats only when a
            ' handler response leads to Continue Do.
            Do
                Try
                    acc.curDB.stock.rec.BOMItemType = Sage.Accounting.Stock.BOMItemTypeEnum.Sage200BillOfMaterials
                    ' The record is cast to the persistent-object base type so that Update can be
                    ' called with flag value 4, cast to UpdateFlags. The result is set to True
                    ' only after Update returns without throwing.
                    CType(acc.curDB.stock.rec, Sage.ObjectStore.PersistentObject).Update(CType(4, Sage.ObjectStore.UpdateFlags))
                    convertToBuilt = True

                Catch exErr As Sage.Accounting.Exceptions.SageAccountingException
                    Dim errResponse As Integer
                    Dim stopProcessing As Boolean = False

                    errResponse = acc.exceptionHandler.HandleException(bomRecord, allowableObj, errDescription, exErr, ErrExtract, stopProcessing, "")

                    ' A non-zero response repeats the update. For example, if the handler returns
                    ' 1, the type is set again and Update is retried. With a response of 0, the
                    ' result stays False whether or not stopProcessing is set; both paths end the
                    ' loop.
                    If errResponse <> 0 Then
                        Continue Do
                    ElseIf stopProcessing Then
                        convertToBuilt = False
                        Exit Try
                    Else
                        Exit Do
                    End If

                Catch ex As Exception
                    ' Any exception other than the accounting library's is shown to the user, ends
                    ' the attempt, and returns False.
                    MsgBox("Could not convert to built item. " & ex.Message, MsgBoxStyle.Critical, Globals.ApplicationName)
                    convertToBuilt = False

                    Exit Do
                End Try

                Exit Do
            Loop
        End If
    End Function

    ''' <summary>
    ''' Dispatches one import-row command code for a BOM record. It returns False only when the user
    ''' declines the deletion warning or the exception handler sets stopProcessing. All other
    ''' failures increase Count_Error, write an error message on the row, and still return True. An
    ''' unknown code does nothing.
    ''' </summary>
    Public Function runCommand(writeToAllSameRows As ImportSage200manBOMLines.ImportSage200manBOMitemwriteToAllSameRows,
                               SbCommand As String, deleteRow As ImportCommon.deleteRowClass,
                               ByRef BOMrec As Sage.Manufacturing.BusinessObjects.BillOfMaterials.BomRecord, recID As String,
                               SiVersion As String, useBomVersioning As Boolean, ProcName As String,
                               ByRef Count_Delete As Long, ByRef Count_Error As Long, ByRef extraOnEndOfPosted As String, calledFromBOMitems As Boolean) As Boolean

        Dim objWithError As String = ""
        Dim ErrExtract As String = ""
        objWithError = "Sage.Manufacturing.BusinessObjects.BillOfMaterials.BomRecord"

        ' "Y" and "X" delete the record. "R" retires it, "A" activates it, and "N" or "C" creates
        ' a new version. The last three commands act only when useBomVersioning is True; otherwise
        ' they fall through to the True result.
        Select Case SbCommand
            Case "Y", "X"
                setLastPos(ProcName & ":Delete record " & recID, "")
                ' Stops the run before anything is deleted if templateStructure.warnAboutDeletion
                ' returns False.
                If templateStructure.warnAboutDeletion(0) = False Then
                    runCommand = False
                    Exit Function
                End If
                ' A missing record counts as an error and marks the row DELETE_CANNOT_FIND,
                ' without calling Delete.
                If IsNothing(BOMrec) = False Then
                    Try
                        acc.exceptionHandler.AddAllowables(BOMrec, objWithError)

                        Do
                            Try
                                ' With versioning on, a checked-out record is checked in before
                                ' Delete is called.
                                If useBomVersioning = True Then
                                    If BOMrec.IsCheckedOut = True Then
                                        BOMrec.VersionCoordinator.CheckIn()
                                    End If
                                End If
                                BOMrec.Delete()

                                ' The delete counter and deleteRow.deletedRow run only when Delete
                                ' returns without throwing, so a failed delete never counts as
                                ' deleted.
                                Count_Delete += 1
                                deleteRow.deletedRow(0, 0)

                            Catch eX As Sage.Accounting.Exceptions.SageAccountingException

                                Dim errResponse As Integer
                                Dim stopProcessing As Boolean = False

                                errResponse = acc.exceptionHandler.HandleException(BOMrec, objWithError, "Delete Record", eX, ErrExtract, stopProcessing, "")

                                ' A non-zero handler response retries the check-in and delete. A
                                ' zero response counts one error and writes DELETE_NOTALLOWED with
                                ' the extracted message. It then either stops the run, if
                                ' stopProcessing is set, or ends this row.
                                If errResponse <> 0 Then
                                    Continue Do

                                Else
                                    Count_Error += 1
                                    templateStructure.RowExtractTagSet(1, "DELETE_NOTALLOWED:" & ErrExtract, True)

                                    If stopProcessing = True Then
                                        runCommand = False
                                        Exit Function
                                    End If
                                    Exit Do
                                End If

                            Catch ex As Exception
                                templateStructure.RowExtractTagSet(1, "DELETE_NOTALLOWED:" & ex.Message, True)
                                Count_Error += 1

                                Exit Do
                            End Try
                            Exit Do
                        Loop
                    Catch ex As Exception
                        Count_Error += 1
                        templateStructure.RowExtractTagSet(1, "DELETE_NOTALLOWED:" & ex.Message, True)
                    End Try
                Else
                    Count_Error += 1
                    templateStructure.RowExtractTagSet(1, "DELETE_CANNOT_FIND", True)
                End If

            Case "R"
                'Retired
                If useBomVersioning = True Then
                    Try
                        acc.exceptionHandler.AddAllowables(BOMrec, objWithError)

                        Try
                            Dim ExtraDescription As String = ""
                            ' Retires the version, writes a history entry, and then reads the
                            ' version string used in the row messages.
                            BOMrec.VersionCoordinator.Retire()
                            BOMrec.HistoryCoordinator.LogHistoryEntry(BomHistoryType.Updated, "New BOM record Retired.", "Using PostTrans")
                            ExtraDescription = acc.curDB.manufacturing.bom.bomCodeVersion.getBOMversionString(BOMrec)

                            ' When called from the BOM item lines, the status is written to every
                            ' row with the same recID. Otherwise only the current row is updated:
                            ' tag 27 gets the status code and label, tag 3 is cleared, tag 1 gets
                            ' the message, and tag 24 gets the version string.
                            If calledFromBOMitems = True Then
                                writeToAllSameRows.writeVersionNo(recID, SiVersion, "", "", "Set Retired", False, False)
                            Else
                                templateStructure.RowCurrent_SetCellValueByTagID(27, "R,Retired")
                                templateStructure.RowCurrent_SetCellValueByTagID(3, "")
                                templateStructure.RowExtractTagSet(1, "Set Retired" & ExtraDescription, True)
                                templateStructure.RowCurrent_SetCellValueByTagID(24, ExtraDescription) ' This is the 'new' column
                            End If
                            ' Builds up the posted-status suffix. For example, a version string V
                            ' gives ":RetiredV" appended to whatever the caller already passed in.
                            extraOnEndOfPosted += ":Retired" & ExtraDescription

                        Catch Ex As Sage.Accounting.Exceptions.SageAccountingException
                            Dim stopProcessing As Boolean = False
                            ' The handler's return value is ignored here, so a retire is never
                            ' retried. The error is counted and written to the row.
                            acc.exceptionHandler.HandleException(BOMrec, objWithError, "Retire Record", Ex, ErrExtract, stopProcessing, "")
                            Count_Error += 1
                            templateStructure.RowExtractTagSet(1, "ERROR:COMMAND:" & ErrExtract, True)
                            If stopProcessing = True Then
                                runCommand = False
                                Exit Function
                            End If
                            Exit Try
                        Catch ex As Exception
                            templateStructure.RowExtractTagSet(1, "ERROR:COMMAND:" & ex.Message, True)
                            Count_Error += 1
                            Exit Try
                        End Try
                    Catch ex As Exception
                        Count_Error += 1
                        templateStructure.RowExtractTagSet(1, "ERROR:COMMAND:" & ex.Message, True)
                        Exit Try
                    End Try
                End If

            Case "A"  'Active
                If useBomVersioning = True Then
                    Try
                        acc.exceptionHandler.AddAllowables(BOMrec, objWithError)

                        Try
                            Dim ExtraDescription As String = ""
                            ' The flag is set on the coordinator before Activate is called.
                            ' makeActive, by contrast, makes the existing active version obsolete
                            ' itself before activating.
                            BOMrec.VersionCoordinator.MakeActiveBomsObsoleteOnActivate = True
                            BOMrec.VersionCoordinator.Activate()
                            BOMrec.HistoryCoordinator.LogHistoryEntry(BomHistoryType.Updated, "New BOM record activated.", "Using PostTrans")
                            ExtraDescription = acc.curDB.manufacturing.bom.bomCodeVersion.getBOMversionString(BOMrec)
                            If calledFromBOMitems = True Then
                                writeToAllSameRows.writeVersionNo(recID, SiVersion, "", "", "Set ACTIVE", True, False)
                            Else
                                templateStructure.RowCurrent_SetCellValueByTagID(27, "A,Active")
                                templateStructure.RowCurrent_SetCellValueByTagID(3, "")
                                templateStructure.RowExtractTagSet(1, "Set ACTIVE" & ExtraDescription, True)
                                templateStructure.RowCurrent_SetCellValueByTagID(24, ExtraDescription) ' This is the 'new' column
                            End If
                            extraOnEndOfPosted += ":ACTIVE" & ExtraDescription

                        Catch Ex As Sage.Accounting.Exceptions.SageAccountingException
                            Dim stopProcessing As Boolean = False
                            acc.exceptionHandler.HandleException(BOMrec, objWithError, "Activate Record", Ex, ErrExtract, stopProcessing, "")
                            Count_Error += 1
                            templateStructure.RowExtractTagSet(1, "ERROR:COMMAND:" & ErrExtract, True)
                            If stopProcessing = True Then
                                runCommand = False
                                Exit Function
                            End If
                            Exit Try
                        Catch ex As Exception
                            templateStructure.RowExtractTagSet(1, "ERROR:COMMAND:" & ex.Message, True)
                            Count_Error += 1
                            Exit Try
                        End Try
                    Catch ex As Exception
                        Count_Error += 1
                        templateStructure.RowExtractTagSet(1, "ERROR:COMMAND:" & ex.Message, True)
                        Exit Try
                    End Try
                End If

            ' "N" and "C" both create a new version. Because BOMrec is ByRef, everything after the
            ' creation, including the caller's later use, works on the new version's record.
            Case "N", "C"
                'New
                If useBomVersioning = True Then
                    Try
                        acc.exceptionHandler.AddAllowables(BOMrec, objWithError)

                        Try
                            Dim objCode As String

                            '   Need to get a new rec- need to get a new rec as createnewversion only works once but not for every version, so the record here will
                            '   be from the original- after creating a new version there will be another record that is being linked to.  Only way is to trap errors then reget record
                            '   must be done inside first 'try'
                            Try
                                ' BOMrec is ByRef, so the caller continues with the record of the
                                ' new version. If creation throws, the error goes on to the
                                ' handlers below, which count it and report it on the row.
                                BOMrec = BOMrec.VersionCoordinator.CreateNewVersion()
                            Catch Ex As Exception
                                Throw
                            End Try

                            ' The version string is read from the new record, so the row shows the
                            ' created version rather than the one it was copied from.
                            objCode = acc.curDB.manufacturing.bom.bomCodeVersion.getBOMversionString(BOMrec)
                            If calledFromBOMitems = True Then
                                ' The key for the matching rows is read from the import row's tag
                                ' 8 rather than from recID.
                                Dim key1 = templateStructure.TagRowImportGetString(templateStructure.tagDefinitions.GetTagByID(8), True, False)
                                writeToAllSameRows.writeVersionNo(key1, SiVersion, objCode, "", "Created New Version", True, True)
                            Else
                                templateStructure.RowCurrent_SetCellValueByTagID(27, "N,New")
                                templateStructure.RowCurrent_SetCellValueByTagID(3, "")
                                templateStructure.RowCurrent_SetCellValueByTagID(24, objCode)
                                templateStructure.RowExtractTagSet(1, "Created New Version", True)
                            End If
                            extraOnEndOfPosted += ":NEW " & objCode

                        Catch Ex As Sage.Accounting.Exceptions.SageAccountingException
                            Dim stopProcessing As Boolean = False
                            ' If CreateNewVersion threw, BOMrec still refers to the original
                            ' record, so that record is the one passed to the handler.
                            acc.exceptionHandler.HandleException(BOMrec, objWithError, "Create New Version", Ex, ErrExtract, stopProcessing, "")
                            Count_Error += 1
                            templateStructure.RowExtractTagSet(1, "ERROR:COMMAND:" & ErrExtract, True)
                            If stopProcessing = True Then
                                runCommand = False
                                Exit Function
                            End If
                            Exit Try
                        Catch ex As Exception
                            templateStructure.RowExtractTagSet(1, "ERROR:COMMAND:" & ex.Message, True)
                            Count_Error += 1
                            Exit Try
                        End Try
                    Catch ex As Exception
                        Count_Error += 1
                        templateStructure.RowExtractTagSet(1, "ERROR:COMMAND:" & ex.Message, True)
                        Exit Try
                    End Try
                End If

        End Select

        ' Reached after every handled command, including commands that failed but did not set
        ' stopProcessing.
        runCommand = True
    End Function

    ''' <summary>
    ''' Activates Rec after first finding the BOM's currently active version by recID and making it
    ''' obsolete. It returns True only when that whole sequence and the row update succeed; every
    ''' caught failure leaves the result False.
    ''' </summary>
    Public Function makeActive(writeToAllSameRows As ImportSage200manBOMLines.ImportSage200manBOMitemwriteToAllSameRows, Rec As Sage.Manufacturing.BusinessObjects.BillOfMaterials.BomRecord,
                               recID As String, SiVersion As String, useBomVersioning As Boolean, ProcName As String,
                               ByRef Count_Delete As Long, ByRef Count_Error As Long, extraOnEndOfPosted As String, calledFromBOMitems As Boolean) As Boolean

        Dim objWithError As String = ""
        Dim ErrExtract As String = ""
        makeActive = False

        objWithError = "Sage.Manufacturing.BusinessObjects.BillOfMaterials.BomRecord"

        Try
            acc.exceptionHandler.AddAllowables(Rec, objWithError)

            Try
                ' getActiveVersion may return Nothing. In that case nothing is made obsolete and
                ' vers stays empty, so only ":ACTIVE" is appended.
                Dim activeBOM = acc.curDB.manufacturing.bom.getActiveVersion(recID)
                Dim vers = ""

                If Not activeBOM Is Nothing Then
                    ' Captures the old version's number before it is made obsolete. For example,
                    ' if the active version's MostRecentBomVersionNumber is 3, vers becomes ":3"
                    ' and the suffix added is ":ACTIVE:3".
                    vers = ":" & activeBOM.VersionCoordinator.MostRecentBomVersionNumber
                    activeBOM.VersionCoordinator.MakeObsolete()
                    activeBOM.HistoryCoordinator.LogHistoryEntry(BomHistoryType.Obsoleted, "Made Obsolete.", "Using PostTrans")
                    activeBOM = Nothing
                End If
                ' Activation comes after the old version is made obsolete. If MakeObsolete throws,
                ' Rec is not activated and the error is reported instead.
                Rec.VersionCoordinator.Activate()
                Rec.HistoryCoordinator.LogHistoryEntry(BomHistoryType.Updated, "New BOM record activated.", "Using PostTrans")
                If calledFromBOMitems = True Then
                    writeToAllSameRows.writeVersionNo(recID, SiVersion, "", "", "Set ACTIVE", True, False)
                Else
                    templateStructure.RowCurrent_SetCellValueByTagID(27, "A,Active")
                    templateStructure.RowExtractTagSet(1, "Set ACTIVE", True)
                End If
                extraOnEndOfPosted += ":ACTIVE" & vers
                makeActive = True
            Catch Ex As Sage.Accounting.Exceptions.SageAccountingException
                Dim stopProcessing As Boolean = False
                acc.exceptionHandler.HandleException(Rec, objWithError, "Make Active", Ex, ErrExtract, stopProcessing, "")
                Count_Error += 1
                templateStructure.RowExtractTagSet(1, "ERROR:COMMAND:" & ErrExtract, True)
                If stopProcessing = True Then
                    makeActive = False
                    Exit Function
                End If
            Catch ex As Exception
                templateStructure.RowExtractTagSet(1, "ERROR:COMMAND:" & ex.Message, True)
                Count_Error += 1
            End Try
        Catch ex As Exception
            Count_Error += 1
            templateStructure.RowExtractTagSet(1, "ERROR:COMMAND:" & ex.Message, True)
        End Try

    End Function

End Class 'ImportSage200manBOMversion
