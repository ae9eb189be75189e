'###############################
'Class to get Stock BOM Extra data
'################################

Public Class extractStockBOMExtraCriteria
    ''' <summary>
    ''' Filled by GetBOMExtraCrtieria; all five stay False when BOM versioning is off.
    ''' </summary>
    Public InpNew As Boolean = False
    Public InpActive As Boolean = False
    Public InpObsolete As Boolean = False
    Public InpRetired As Boolean = False
    Public InpLatestOnly As Boolean = False

    ''' <summary>
    ''' Shows the version question only when BOM versioning is on; otherwise the flags keep their
    ''' current values.
    ''' </summary>
    Public Sub GetBOMExtraCrtieria()

        If acc.curDB.manufacturing.bom.defaults.useBomVersioning = True Then
            Dim frm As New frmExtractStockBOMExtraQuestion
            With frm
                .Text = "Extract BOM Version - " & acc.curDB.getFormCaption
                .ShowDialog()
            End With
            ' Read after ShowDialog returns, so they reflect the checkboxes however the form was
            ' closed; InpNew comes from the control InpNew2.
            Me.InpNew = frm.InpNew2.Checked
            Me.InpActive = frm.InpActive.Checked
            Me.InpObsolete = frm.InpObsolete.Checked
            Me.InpLatestOnly = frm.InpLatestOnly.Checked
            Me.InpRetired = frm.InpRetired.Checked
            frm.Dispose()
            frm = Nothing
        End If
    End Sub
End Class
